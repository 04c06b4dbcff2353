// The MODFLOW Analyst import tools run through the host's gp: a model's input files come into the
// MODFLOW tables of an empty geodatabase (also as the round trip of the exported hand-made model),
// and its binary output into the output tables, from the OutputFiles table or from the name file.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Xunit;

namespace ArcHydroGW.Tests
{
    public class ImportTests
    {
        /// <summary>
        /// This is a WKT projection passed to ImportMODFLOWModel. CheckGrid looks for its name in
        /// the spatialreference line of the Cell2D table.
        /// </summary>
        const string Prj = "PROJCS['NAD_1983_UTM_Zone_15N',GEOGCS['GCS_North_American_1983',DATUM['D_North_American_1983',SPHEROID['GRS_1980',6378137.0,298.257222101]],PRIMEM['Greenwich',0.0],UNIT['Degree',0.0174532925199433]],PROJECTION['Transverse_Mercator'],UNIT['Meter',1.0]]";

        /// <summary>
        /// Field values come back as objects, so these two helpers convert them for comparisons
        /// against plain numbers.
        /// </summary>
        static int Int(object v) { return Convert.ToInt32(v); }
        static double Dbl(object v) { return Convert.ToDouble(v); }

        [Fact]
        public void ImportTablesReadsTheModelFiles()
        {
            var m = new ImportModel("tables");
            // a table of an earlier import, of a package this model lacks: deleted first
            File.WriteAllText(m.T("GHB.tab"), "!table\nOBJECTID:oid\tIJK:integer\n1\t5\n");
            // a barrier of parameter BARRIER and one of its own
            File.AppendAllText(m.File_("m.nam"), "HFB6 20 m.hfb\n");
            // One barrier joins row 2 columns 2 and 3 of layer 1, which are IJK 6 and 7, with
            // factor 0.5 of parameter BARRIER. The other joins row 1 and row 2 of column 1, which
            // are IJK 1 and 5, with its own value 0.001. The last lines list the one parameter in
            // use.
            m.Write("m.hfb", "1 1 1", "BARRIER HFB 0.002 1", "1 2 2 2 3 0.5", "1 1 1 2 1 0.001", "1", "BARRIER");
            m.ImportTables();
            // The model has no GHB package, so the earlier GHB table must be deleted rather than
            // kept.
            Assert.False(File.Exists(m.T("GHB.tab")));
            var dis = ImportModel.Rows(m.T("DISVars")).Single();
            Assert.Equal(new[] { 2, 3, 4, 4, 2 }, new[] { "NLAY", "NROW", "NCOL", "ITMUNI", "LENUNI" }.Select(f => Int(dis[f])));
            // There are four "R" widths for the 4 columns and three "C" widths for the 3 rows.
            Assert.Equal(new[] { "R 1 100", "R 2 100", "R 3 100", "R 4 100", "C 1 50", "C 2 60", "C 3 70" }, ImportModel.Text(m.T("DELRC"), "Direction", "Num", "Width"));
            // Period 1 is steady state, 10 long, with 1 step. Period 2 is transient, 5 long, with
            // 2 steps and multiplier 1.2.
            Assert.Equal(new[] { "1 10 1 1 SS", "2 5 2 1.2 TR" }, ImportModel.Text(m.T("StressPeriods"), "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR"));
            var basic = ImportModel.Rows(m.T("Basic"));
            // 24 rows is 2 layers times 3 x 4 cells. The rows are read by position below, which
            // assumes they come in IJK order.
            Assert.Equal(24, basic.Count);
            Assert.Equal("1 0 1", string.Join(" ", new[] { "IJK", "IBOUND", "STRT" }.Select(f => Convert.ToString(basic[0][f]))));
            // Index 12 is IJK 13, the first cell of layer 2, since each layer has 12 cells.
            Assert.Equal("13 1 90.5", string.Join(" ", new[] { "IJK", "IBOUND", "STRT" }.Select(f => Convert.ToString(basic[12][f]))));
            // Only the first cell of each layer is compared. Layer 2 is LAYTYP 0, as LPFLayers
            // shows, and its SY field comes back empty.
            Assert.Equal(new[] { "1 10 1 1E-05 0.2", "13 5 0.5 1E-05 " }, ImportModel.Text(m.T("LPFProperties"), "IJK", "HK", "VKA", "SS", "SY").Where((r, i) => i == 0 || i == 12));
            Assert.Equal(new[] { "1 1 1", "2 0 2" }, ImportModel.Text(m.T("LPFLayers"), "Layer", "LAYTYP", "AM_HK"));
            // the well of period 1 stays in period 2 (ITMP -1), the river reaches likewise
            Assert.Equal(new[] { "7 1 -500 6", "7 2 -500 6" }, ImportModel.Text(m.T("WEL"), "IJK", "SPID", "Q", "IFACE"));
            // Reaches at IJK 1 and 2 have the same stage, conductance and bottom in both periods.
            Assert.Equal(new[] { "1 1 95 200 90", "2 1 94 150 89", "1 2 95 200 90", "2 2 94 150 89" }, ImportModel.Text(m.T("RIV"), "IJK", "SPID", "STAGE", "COND", "RBOT"));
            // Twelve rows, one for each IJ of a 3 x 4 layer, carry SPID 1 and RECH 0.002.
            Assert.Equal(12, ImportModel.Text(m.T("RCHArrays"), "IJ", "SPID", "RECH").Count(r => r.EndsWith(" 1 0.002")));
            Assert.Equal("50 30 1 0.001 0.01", ImportModel.Text(m.T("PCG"), "MXITER", "ITER1", "NPCOND", "HCLOSE", "RCLOSE").Single());
            // The fields are joined with spaces, and packages absent from the model give empty
            // fields. BCF is empty, LPF and RIV are 50, WEL is 51, DRN and GHB are empty, RCH is
            // 50, and EVT is empty, which gives " 50 50 51   50 ".
            Assert.Equal(" 50 50 51   50 ", ImportModel.Text(m.T("CBFlags"), "IBCFCB", "ILPFCB", "IRIVCB", "IWELCB", "IDRNCB", "IGHBCB", "IRCHCB", "IEVTCB").Single());
            // IHEDUN 30 is the unit of the binary head file in the name file.
            Assert.Equal("0 0 30 0 1", ImportModel.Text(m.T("OCVars"), "IHEDFM", "IDDNFM", "IHEDUN", "IDDNUN", "IBDOPT").Single());
            Assert.Equal(new[] { "6 7 1 0.5", "1 5 0.001 " }, ImportModel.Text(m.T("HFB6"), "IJK1", "IJK2", "HYDCHR", "FACTOR"));
            Assert.Equal("1 BARRIER HFB 0.002 1", ImportModel.Text(m.T("Params"), "PARAMID", "PARNAM", "PARTYPE", "PARVAL", "KEYVAL").Single());
            Assert.Equal(24, ImportModel.Rows(m.T("CellIndex")).Count);
            // The stored path is the full path of the name file in the model folder.
            Assert.Equal(Path.Combine(m.Model, "m.nam"), ImportModel.Rows(m.T("MDFGlobals")).Single()["NameFilePath"]);
        }

        [Fact]
        public void NameFileEntriesAreRowsAndACommentedEntryIsNotUsed()
        {
            var m = new ImportModel("namefile");
            m.ImportTables();
            var names = ImportModel.Text(m.T("NameFile"), "FileType", "Nunit", "Fname", "Use");
            // Each name-file line becomes a row of type, unit, file name and Use flag. The active
            // head file has Use 1.
            Assert.Contains("DATA(BINARY) 30 m.hed 1", names);
            // The commented DRN entry is kept as a row with Use 0, and no DRN table is made from
            // it.
            Assert.Contains("DRN 19 m.drn 0", names);
            Assert.False(File.Exists(m.T("DRN") + ".tab"));
        }

        [Fact]
        public void APackageTheImportCannotReadStopsItWithItsName()
        {
            var m = new ImportModel("unread", "DIS 11 m.dis", "SFR 12 m.sfr");
            // The run fails, and the message names both the package and its file.
            string output = m.Gp(false, "ImportMODFLOWTables", m.Exe, m.File_("m.nam"), m.Gdb);
            Assert.Contains("The package SFR (m.sfr) can't be read", output);
            m.Write("m.nam", "DIS 11 m.dis", "BAS6 12 m.bas");
            // A BAS6 file the import can't parse stops it with the same form of message.
            m.Write("m.bas", "FREE", "INTERNAL 1 (FREE) -1", "0 1 1");
            output = m.Gp(false, "ImportMODFLOWTables", m.Exe, m.File_("m.nam"), m.Gdb);
            Assert.Contains("The package BAS6 (m.bas) can't be read", output);
        }

        [Fact]
        public void ImportModelGivesTheTablesAndTheGridFeatures()
        {
            var m = new ImportModel("model");
            // The values are the geodatabase, executable, name file, feature dataset Grid,
            // projection, origin x 1000, origin y 2000, angle 30, and the three feature class
            // names.
            m.Gp(true, "ImportMODFLOWModel", m.Gdb, m.Exe, m.File_("m.nam"), "Grid", Prj, "1000", "2000", "30", "Boundary", "Cell2D", "Node2D");
            // DELRC holds 4 column widths plus 3 row widths, which makes 7 rows.
            Assert.Equal(7, ImportModel.Rows(m.T("DELRC")).Count);
            CheckGrid(m.Gdb, new[] { 100.0, 100, 100, 100 }, new[] { 50.0, 60, 70 });
        }

        /// <summary>The Boundary, Cell2D and Node2D features of the grid (rows from the top) at
        /// origin (1000, 2000) turned by 30 degrees, in feature dataset Grid with the projection.</summary>
        static void CheckGrid(string gdb, double[] delr, double[] delc)
        {
            // These are the cosine and sine of 30 degrees (π/6), the angle given to the import.
            double c = Math.Cos(Math.PI / 6), s = Math.Sin(Math.PI / 6);
            // A grid-local point (u, v) is turned 30 degrees counterclockwise and then shifted to
            // the origin (1000, 2000).
            Func<double, double, double[]> map = (u, v) => new[] { 1000 + u * c - v * s, 2000 + u * s + v * c };
            var boundary = ImportModel.Rows(Path.Combine(gdb, "Grid", "Boundary")).Single();
            Assert.Equal(new[] { 1000.0, 2000, 30 }, new[] { "ORIGINX", "ORIGINY", "ANGLE" }.Select(f => Dbl(boundary[f])));
            var cells = ImportModel.Rows(Path.Combine(gdb, "Grid", "Cell2D"));
            var nodes = ImportModel.Rows(Path.Combine(gdb, "Grid", "Node2D"));
            // There is one cell per column and row, and one node per cell.
            Assert.Equal(delr.Length * delc.Length, cells.Count);
            Assert.Equal(cells.Count, nodes.Count);
            // the node of cell (row 1, last column): its centre
            int ij = delr.Length;
            // With widths 100 x 4 and rows 50, 60, 70, u = 400 - 50 = 350 and v = 180 - 25 = 155,
            // counted up from the bottom edge. The map then gives about (1225.609, 2309.234).
            double[] centre = map(delr.Sum() - delr.Last() / 2, delc.Sum() - delc[0] / 2);
            // The node is found by its IJ and its point is read from Shape.
            var node = (ESRI.ArcGIS.Geometry.IPoint)nodes.Single(n => Int(n["IJ"]) == ij)["Shape"];
            Assert.Equal(centre[0], node.X, 6);
            Assert.Equal(centre[1], node.Y, 6);
            // The projection's name must appear in the Cell2D table's text.
            Assert.Contains("!spatialreference NAD_1983_UTM_Zone_15N", File.ReadAllText(Path.Combine(gdb, "Grid", "Cell2D.tab")));
        }

        [Fact]
        public void ExportedModelComesBack()
        {
            // The exported model's folder holds model.gdb, whose tables are the reference for
            // every comparison below.
            string folder = ExportModel.Write();
            // the name file lists the packages exported that the import reads
            File.AppendAllText(Path.Combine(folder, "model.gdb", "NAMEFILE.tab"), string.Join("\n",
                "20\tRIV\t18\tmodel.riv\t1", "21\tRCH\t19\tmodel.rch\t1", "22\tDRN\t20\tmodel.drn\t1", "23\tGHB\t21\tmodel.ghb\t1",
                "24\tCHD\t22\tmodel.chd\t1", "25\tEVT\t23\tmodel.evt\t1", "26\tHFB6\t24\tmodel.hfb\t1", "27\tMULT\t25\tmodel.mlt\t1",
                "28\tZONE\t26\tmodel.zon\t1", "29\tPES\t27\tmodel.pes\t0") + "\n");
            var tools = new[] {
                "ExportDISFile model.dis", "ExportPackageBasic model.ba6", "ExportPackageLPF model.lpf", "ExportPackageBCF model.bcf",
                "ExportPackageWell model.wel", "ExportPackageRiver model.riv", "ExportPackageDrain model.drn", "ExportPackageGHB model.ghb",
                "ExportPackageCHD model.chd", "ExportPackageRecharge model.rch", "ExportPackageEVT model.evt", "ExportOutputControl model.oc",
                "ExportNameFile model.nam", "ExportSolverPCG model.pcg", "ExportSolverSIP model.sip", "ExportSolverSOR model.sor",
                "ExportSolverDE4 model.de4", "ExportSolverGMG model.gmg", "ExportSolverLMG model.lmg", "ExportMLTFile model.mlt",
                "ExportZONFile model.zon", "ExportPackageHFB model.hfb", "ExportPackageCHOB model.chob", "ExportPackageDROB model.drob",
                "ExportPackageRVOB model.rvob", "ExportPackagePES model.pes", "ExportPackageLPFParameters model.lpfp",
                "ExportPackageRCHParameters model.rchp", "ExportPackageEVTParameters model.evtp" };
            // Each entry names an export tool and its file. Only the well export gets IFACE as an
            // auxiliary field, so that WEL can be compared on IFACE.
            foreach (string[] t in tools.Select(t => t.Split(' ')))
                ExportModel.Export(folder, t[0], t[1], t[0] == "ExportPackageWell" ? new[] { ("package_aux_fields", "IFACE") } : new (string, string)[0]);

            string gdb = Path.Combine(folder, "back.gdb"), exe = Path.Combine(folder, "mf2k_ahgw.exe");
            Directory.CreateDirectory(gdb);
            File.WriteAllText(exe, "");
            string doc = Path.Combine(folder, "empty.mxd");
            File.WriteAllText(doc, "");
            // The whole model is imported from model.nam into back.gdb, with the same grid
            // arguments as the hand-made model.
            ImportModel.Gp(doc, true, "ImportMODFLOWModel", gdb, exe, Path.Combine(folder, "model.nam"), "Grid", Prj, "1000", "2000", "30", "Boundary", "Cell2D", "Node2D");

            Func<string, string> Before = t => Path.Combine(folder, "model.gdb", t);
            Func<string, string> After = t => Path.Combine(gdb, t);
            // The exported tables have upper-case names and the imported ones mixed case. Each
            // side is compared as the sorted text of the same fields.
            Action<string, string, string[]> same = (before, after, fields) =>
                Assert.Equal(ImportModel.Text(Before(before), fields).OrderBy(r => r), ImportModel.Text(After(after), fields).OrderBy(r => r));
            same("DISVARS", "DISVars", new[] { "NLAY", "NROW", "NCOL", "ITMUNI", "LENUNI" });
            same("DELRC", "DELRC", new[] { "DIRECTION", "NUM", "WIDTH" });
            // the top of layer 1: MODFLOW's Top array
            Assert.Equal(ImportModel.Text(Before("TOPELEV"), "IJK", "TOPELEV").Take(12), ImportModel.Text(After("TopElev"), "IJK", "TopElev"));
            same("BOTMELEV", "BotmElev", new[] { "IJK", "BOTMELEV" });
            same("DISLAYERS", "DISLayers", new[] { "LAYER", "LAYCBD", "AM_TOPELEV", "AM_BOTMELEV" });
            same("STRESSPERIODS", "StressPeriods", new[] { "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR" });
            same("BASIC", "Basic", new[] { "IJK", "IBOUND", "STRT" });
            same("BASICARRAYMULT", "BasicArrayMult", new[] { "LAYER", "AM_IBOUND", "AM_STRT" });
            same("BASVARS", "BASVars", new[] { "HNOFLO", "HEADNG1" });
            same("LPFPROPERTIES", "LPFProperties", new[] { "IJK", "HK", "VKA", "SS" });
            same("LPFLAYERS", "LPFLayers", new[] { "LAYER", "LAYTYP", "LAYAVG", "CHANI", "LAYVKA", "LAYWET", "AM_HK" });
            same("LPFVARS", "LPFVars", new[] { "HDRY" });
            same("WEL", "WEL", new[] { "IJK", "SPID", "Q", "IFACE" });
            same("RIV", "RIV", new[] { "IJK", "SPID", "STAGE", "COND", "RBOT" });
            same("DRN", "DRN", new[] { "IJK", "SPID", "ELEVATION", "COND" });
            same("GHB", "GHB", new[] { "IJK", "SPID", "BHEAD", "COND" });
            same("CHD", "CHD", new[] { "IJK", "SPID", "SHEAD", "EHEAD" });
            same("RCHVARS", "RCHVars", new[] { "NRCHOP" });
            same("RCHARRAYS", "RCHArrays", new[] { "IJ", "SPID", "RECH" });
            same("EVTARRAYS", "EVTArrays", new[] { "IJ", "SPID", "SURF", "EVTR", "EXPD" });
            same("HFB6", "HFB6", new[] { "IJK1", "IJK2", "HYDCHR" });
            same("ZONES", "Zones", new[] { "ZONEID", "IJ", "IZON" });
            same("MULTIPLIERS", "Multipliers", new[] { "MULTID", "IJ", "RMLT" });
            same("PCG", "PCG", new[] { "MXITER", "ITER1", "NPCOND", "HCLOSE", "RCLOSE", "RELAX", "NBPOL", "IPRPCG", "MUTPCG", "DAMP" });
            same("OCVARS", "OCVars", new[] { "IHEDUN", "IBDOPT" });
            same("CBFlags", "CBFlags", new[] { "ILPFCB", "IRIVCB", "IWELCB", "IRCHCB" });
            // The exported grid has columns 100 to 400 wide and three rows 50 wide, at the same
            // origin and angle.
            CheckGrid(gdb, new[] { 100.0, 200, 300, 400 }, new[] { 50.0, 50, 50 });

            // the packages with parameters, the flow observations and the parameter estimation
            string nam2 = Path.Combine(folder, "model2.nam"), gdb2 = Path.Combine(folder, "back2.gdb");
            // LPF, RCH and EVT point at their parameter files, and CHOB, DROB, RVOB and PES are
            // added on units 40 to 43.
            File.WriteAllLines(nam2, File.ReadAllLines(Path.Combine(folder, "model.nam"))
                .Select(l => l.Replace("model.lpf", "model.lpfp").Replace("model.rch", "model.rchp").Replace("model.evt", "model.evtp"))
                .Concat(new[] { "CHOB 40 model.chob", "DROB 41 model.drob", "RVOB 42 model.rvob", "PES 43 model.pes" }));
            Directory.CreateDirectory(gdb2);
            ImportModel.Gp(doc, true, "ImportMODFLOWTables", exe, nam2, gdb2);
            // Only the imported side moves to back2.gdb. The exported tables stay the reference.
            After = t => Path.Combine(gdb2, t);
            same("Params", "Params", new[] { "PARAMID", "PARNAM", "PARTYPE", "PARVAL" });
            same("PARINSTANCES", "ParInstances", new[] { "PARINSTID", "INSTNAME", "PARAMID" });
            same("CLUSTERS", "Clusters", new[] { "CLUSTERID", "PARINSTID", "LAYER", "ZONEID", "MULTID" });
            same("IZ", "IZ", new[] { "CLUSTERID", "IZ" });
            same("FLOB", "FLOB", new[] { "FLOBID", "FLOBTYPE", "OBSNAM", "IREFSP", "TOFFSET", "HOBS", "STATISTIC", "STATFLAG", "PLOTSYMBOL" });
            same("FLOBFACTORS", "FLOBFactors", new[] { "FLOBID", "IJK", "FACTOR" });
            same("OBSVARS", "OBSVars", new[] { "TOMULTCH", "EVFCH", "TOMULTDR", "EVFDR", "TOMULTRV", "EVFRV" });
            same("PES", "PES", new[] { "MAXITER", "MAXCHANGE", "TOL", "SOSC", "IBEFLG", "IYCFLG", "IOSTAR", "NOPT", "NFIT", "SOSR", "RMAR", "RMARM", "IAP", "IPRCOV", "IPRINT", "LPRINT", "CSA", "FCONV", "LASTX" });
            // LPF read from its parameter file is compared on fewer fields than before.
            same("LPFLAYERS", "LPFLayers", new[] { "LAYER", "LAYTYP", "CHANI" });
            same("LPFPROPERTIES", "LPFProperties", new[] { "IJK", "VKA", "SS" });
        }
    }
}
