// A MODFLOW geodatabase made by hand in the stand-ins' data format: a grid of 3 rows, 4 columns
// and 2 layers (DELR 100, DELC 50) at origin (1000, 2000) turned by 30 degrees, its DIS and Basic
// tables (two inactive cells), empty MODFLOW feature classes, a well point, a river line, a
// recharge polygon, MODFLOW target tables and an ASCII-grid raster over the grid.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace ArcHydroGW.Tests
{
    /// <summary>
    /// Builds a model folder under the temporary path in its constructor. The static members
    /// convert between the rotated grid frame, map coordinates, cell numbers and raster values, so
    /// tests can compute expected results.
    /// </summary>
    internal sealed class GridModel
    {
        /// <summary>
        /// These grid sizes set every table written below: 12 cells per layer and 24 cells in all.
        /// </summary>
        internal const int NRow = 3, NCol = 4, NLay = 2;
        internal const double Delr = 100, Delc = 50, X0 = 1000, Y0 = 2000, Angle = 30;
        /// <summary>The inactive cells: IJK 1 (layer 1, row 1, column 1) and IJK 20 (layer 2, row 2, column 4).</summary>
        internal static readonly int[] Inactive = { 1, 20 };
        /// <summary>The river in the grid frame: from (-60, 10) to (340, 140); it enters the grid at u = 0.</summary>
        internal static readonly double[] River = { -60, 10, 340, 140 };
        /// <summary>The recharge polygon in the grid frame: u 160..450, v 20..130 (beyond the grid at u 400).</summary>
        internal static readonly double[] Recharge = { 160, 450, 20, 130 };
        /// <summary>
        /// The Rate value stored on the recharge polygon's single row.
        /// </summary>
        internal const double RechargeRate = 0.002;
        /// <summary>The raster: 18 columns, 14 rows of 25 from (900, 1990); the value of row r (from the top), column c is 100 r + c.</summary>
        internal const double RasterX = 900, RasterY = 1990, RasterCell = 25;
        /// <summary>
        /// The raster's extent in map units: 18 times 25 = 450 wide and 14 times 25 = 350 high, so
        /// its top edge is at y 2340.
        /// </summary>
        internal const int RasterCols = 18, RasterRows = 14;

        internal readonly string Folder, Gdb, Fds, Doc, Ahd;
        /// <summary>Whether the host's geoprocessing has opened the model's groundwater document.</summary>
        internal bool ConfigOpen;

        /// <summary>
        /// Written into the ITMUNI column of DISVars; the constructor's default is 4.
        /// </summary>
        readonly int m_itmuni;

        /// <summary>
        /// The folder name adds the first 8 hex digits of a new Guid, so models built with the same
        /// name do not share a folder.
        /// </summary>
        internal GridModel(string name, int itmuni = 4)
        {
            m_itmuni = itmuni;
            Folder = Path.Combine(Path.GetTempPath(), "gridtest-" + name + "-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Gdb = Path.Combine(Folder, "model.gdb");
            Fds = Path.Combine(Gdb, "Grid");
            Doc = Path.Combine(Folder, "model.mxd");
            Ahd = Path.Combine(Folder, "model.ahd");
            Directory.CreateDirectory(Fds);
            Directory.CreateDirectory(Path.Combine(Folder, "rasters"));
            Write();
        }

        /// <summary>
        /// The "R" format with the invariant culture writes a double that parses back to the same
        /// value, always with a '.' decimal point.
        /// </summary>
        static string Num(double v) { return v.ToString("R", CultureInfo.InvariantCulture); }

        /// <summary>The map point of (u, v) in the grid frame.</summary>
        internal static double[] Map(double u, double v)
        {
            // Rotates (u, v) counterclockwise by Angle about the origin (X0, Y0); for example
            // Map(100, 0) is (1086.60..., 2050).
            double c = Math.Cos(Angle * Math.PI / 180), s = Math.Sin(Angle * Math.PI / 180);
            return new[] { X0 + u * c - v * s, Y0 + u * s + v * c };
        }

        internal static string Xy(double u, double v)
        {
            double[] p = Map(u, v);
            return Num(p[0]) + " " + Num(p[1]);
        }

        /// <summary>The centre of cell (i, j) in the grid frame (rows from the top).</summary>
        internal static double[] CentreUV(int i, int j)
        {
            // Rows count from the top, so a larger i gives a smaller v; cell (2, 3) has its centre
            // at u 250, v 75.
            return new[] { (j - 0.5) * Delr, (NRow - i + 0.5) * Delc };
        }

        /// <summary>
        /// Row-major numbering from 1: IJ(2, 3) = 7. IJK adds 12 per layer, so IJK 20 is row 2,
        /// column 4 of layer 2.
        /// </summary>
        internal static int IJ(int i, int j) { return (i - 1) * NCol + j; }

        internal static string Rect(double u0, double u1, double v0, double v1)
        {
            // The ring starts and ends at (u0, v0) and runs (u0, v1), (u1, v1), (u1, v0) in
            // between.
            return "POLYGON ((" + Xy(u0, v0) + ", " + Xy(u0, v1) + ", " + Xy(u1, v1) + ", " + Xy(u1, v0) + ", " + Xy(u0, v0) + "))";
        }

        /// <summary>The path of a table of the geodatabase / of a feature class of its feature dataset.</summary>
        internal string T(string dataset) { return Path.Combine(Gdb, dataset); }
        internal string F(string dataset) { return Path.Combine(Fds, dataset); }

        void Tab(string folder, string name, params string[] lines)
        {
            // Each table is one .tab file with LF line endings, a final newline and UTF-8 without
            // a byte order mark.
            File.WriteAllText(Path.Combine(folder, name + ".tab"), string.Join("\n", lines) + "\n", new UTF8Encoding(false));
        }

        static string Row(params object[] cells)
        {
            // Cells are joined with tabs; doubles go through Num and everything else through the
            // invariant culture.
            return string.Join("\t", cells.Select(c => c is double ? Num((double)c) : Convert.ToString(c, CultureInfo.InvariantCulture)));
        }

        void Write()
        {
            // Each table file holds a kind line, then a line of tab-separated name:type columns,
            // then one line per row; the MODFLOW feature classes start empty.
            Tab(Fds, "Boundary", "!features polygon", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(30)\tFTYPE:string(30)\tMODELID:integer\tORIGINX:double\tORIGINY:double\tANGLE:double\tWIDTH:double\tHEIGHT:double\tDESCRIPTION:string(50)");
            Tab(Fds, "Boundary2", "!features polygon", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(30)\tORIGINX:double\tORIGINY:double\tANGLE:double");
            Tab(Fds, "Cell2D", "!features polygon", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(30)\tIJ:integer");
            Tab(Fds, "Node2D", "!features point", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(30)\tIJ:integer");
            Tab(Fds, "Cell3D", "!features multipatch Z", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(30)\tIJK:integer");
            Tab(Fds, "Node3D", "!features point Z", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(30)\tIJK:integer");
            Tab(Fds, "RefinePoints", "!features point", "OBJECTID:oid\tShape:geometry\tBaseSize:double\tBias:double\tLimit:double",
                Row(1, "POINT (" + Xy(200, 75) + ")", 10.0, 1.5, 60.0));
            // Well 101 is at the centre of cell (2, 3) and well 102 at the centre of cell (1, 1),
            // the cell that is inactive in layer 1.
            Tab(Fds, "Wells", "!features point", "OBJECTID:oid\tShape:geometry\tWellID:integer",
                Row(1, "POINT (" + Xy(CentreUV(2, 3)[0], CentreUV(2, 3)[1]) + ")", 101),
                Row(2, "POINT (" + Xy(CentreUV(1, 1)[0], CentreUV(1, 1)[1]) + ")", 102));
            Tab(Fds, "Rivers", "!features polyline", "OBJECTID:oid\tShape:geometry\tRiverID:integer",
                Row(1, "LINESTRING (" + Xy(River[0], River[1]) + ", " + Xy(River[2], River[3]) + ")", 7));
            Tab(Fds, "Recharge", "!features polygon", "OBJECTID:oid\tShape:geometry\tZoneID:integer\tRate:double",
                Row(1, Rect(Recharge[0], Recharge[1], Recharge[2], Recharge[3]), 3, RechargeRate));

            // The only DISVars row, with LENUNI 2 and a reference time.
            Tab(Gdb, "DISVars", "!table", "OBJECTID:oid\tNLAY:integer\tNROW:integer\tNCOL:integer\tITMUNI:integer\tLENUNI:integer\tRefTime:date",
                Row(1, 1, 1, 1, m_itmuni, 2, "2020-01-01 00:00:00"));
            Tab(Gdb, "DELRC", "!table", "OBJECTID:oid\tDirection:string(1)\tNum:integer\tWidth:double");
            Tab(Gdb, "DISVars2", "!table", "OBJECTID:oid\tNLAY:integer\tNROW:integer\tNCOL:integer\tITMUNI:integer\tLENUNI:integer\tRefTime:date");
            Tab(Gdb, "DELRC2", "!table", "OBJECTID:oid\tDirection:string(1)\tNum:integer\tWidth:double");
            // One row per cell of layer 1, with OBJECTID and IJK both n; every top is 100.
            var top = Enumerable.Range(1, NRow * NCol).Select(n => Row(n, n, 100.0)).ToList();
            top.Insert(0, "OBJECTID:oid\tIJK:integer\tTopElev:double");
            // Inserted after the column line and at index 0, so the kind line ends up first and
            // the column line second.
            top.Insert(0, "!table");
            Tab(Gdb, "TopElev", top.ToArray());
            // IJK 1 to 12 (layer 1) have bottom 80 and IJK 13 to 24 have bottom 50; every
            // confining-bed bottom is 0.
            var botm = Enumerable.Range(1, NRow * NCol * NLay).Select(n => Row(n, n, n <= NRow * NCol ? 80.0 : 50.0, 0.0)).ToList();
            botm.Insert(0, "OBJECTID:oid\tIJK:integer\tBotmElev:double\tBotmElevCBD:double");
            botm.Insert(0, "!table");
            Tab(Gdb, "BotmElev", botm.ToArray());
            Tab(Gdb, "DISLayers", "!table", "OBJECTID:oid\tLayer:integer\tLAYCBD:integer\tAM_TopElev:double\tAM_BotmElev:double\tAM_BotmElevCBD:double",
                Row(1, 1, 0, 1.0, 1.0, 1.0), Row(2, 2, 0, 1.0, 1.0, 1.0));
            // IBOUND is 0 only for the Inactive cells, and STRT equals the cell's IJK, so IJK 20
            // has IBOUND 0 and STRT 20.
            var basic = Enumerable.Range(1, NRow * NCol * NLay).Select(n => Row(n, n, Inactive.Contains(n) ? 0 : 1, (double)n)).ToList();
            basic.Insert(0, "OBJECTID:oid\tIJK:integer\tIBOUND:integer\tSTRT:double");
            basic.Insert(0, "!table");
            Tab(Gdb, "Basic", basic.ToArray());
            Tab(Gdb, "BasicArrayMult", "!table", "OBJECTID:oid\tLayer:integer\tAM_IBOUND:integer\tAM_STRT:double",
                Row(1, 1, 1, 1.0), Row(2, 2, 1, 1.0));
            Tab(Gdb, "CellIndex", "!table", "OBJECTID:oid\tI:integer\tJ:integer\tK:integer\tIJ:integer\tIJK:integer");
            Tab(Gdb, "WEL", "!table", "OBJECTID:oid\tIJK:integer\tSourceID:integer\tQ:double");
            Tab(Gdb, "WELIJ", "!table", "OBJECTID:oid\tIJ:integer\tSourceID:integer");
            Tab(Gdb, "RIV", "!table", "OBJECTID:oid\tIJK:integer\tSourceID:integer\tLength:double");
            Tab(Gdb, "RchZones", "!table", "OBJECTID:oid\tIJ:integer\tSourceID:integer\tArea:double");
            Tab(Gdb, "RCHArrays", "!table", "OBJECTID:oid\tIJ:integer\tSPID:integer\tRECH:double");
            // Period 1 is steady state (SSTATE 1) and 10 long, period 2 is transient and 5 long;
            // both dates are left empty.
            Tab(Gdb, "StressPeriods", "!table", "OBJECTID:oid\tSPID:integer\tPERLEN:double\tNSTP:integer\tTSMULT:double\tSSTATE:integer\tBegDate:date\tEndDate:date",
                Row(1, 1, 10.0, 1, 1.0, 1, "", ""), Row(2, 2, 5.0, 1, 1.0, 0, "", ""));
            // One output time in each stress period, each at time step 1.
            Tab(Gdb, "OutputTime", "!table", "OBJECTID:oid\tTIMEID:integer\tSPNUM:integer\tTSNUM:integer\tTOTALTIME:double\tPERIODTIME:double\tABSOLUTETIME:date",
                Row(1, 1, 1, 1, 1.5, 1.5, ""), Row(2, 2, 2, 1, 12.0, 2.0, ""));

            var asc = new StringBuilder();
            // An ESRI ASCII grid header; the corner is the lower left, but the rows that follow
            // start at the top.
            asc.Append("ncols " + RasterCols + "\nnrows " + RasterRows + "\nxllcorner " + Num(RasterX) + "\nyllcorner " + Num(RasterY) + "\ncellsize " + Num(RasterCell) + "\nNODATA_value -9999\n");
            for (int r = 0; r < RasterRows; r++)
                asc.Append(string.Join(" ", Enumerable.Range(0, RasterCols).Select(c => (100 * r + c).ToString(CultureInfo.InvariantCulture)))).Append('\n');
            File.WriteAllText(Path.Combine(Folder, "rasters", "top.asc"), asc.ToString());

            // The model's groundwater document: a copy of the installed configuration.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GroundwaterTools.xml"), Ahd);
            // The document lists one layer or table per line, with paths relative to Folder.
            File.WriteAllText(Doc, string.Join("\n",
                "layer model.gdb/Grid/Boundary", "layer model.gdb/Grid/Cell2D", "layer model.gdb/Grid/Node2D",
                "layer model.gdb/Grid/Wells", "layer model.gdb/Grid/Rivers", "layer model.gdb/Grid/Recharge",
                "layer rasters/top.asc", "table model.gdb/Basic", "table model.gdb/CellIndex") + "\n");
        }

        /// <summary>The raster's value at a map point.</summary>
        internal static double RasterAt(double x, double y)
        {
            // Column counted from the left edge and row from the top edge at y 2340; the centre of
            // cell (2, 3) maps to about (1179.0, 2190.0), giving c 11, r 6 and the value 611.
            int c = (int)Math.Floor((x - RasterX) / RasterCell);
            int r = (int)Math.Floor((RasterY + RasterRows * RasterCell - y) / RasterCell);
            return 100 * r + c;
        }
    }
}
