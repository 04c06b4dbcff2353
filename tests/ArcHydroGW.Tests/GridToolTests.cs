// The MODFLOW Analyst grid, table, view and stress-period tools run through the host's gp on a
// MODFLOW geodatabase written by hand (GridModel), in the order a modeller runs them; each test
// checks the rows and shapes the tools wrote.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.StandIn;
using Xunit;
using Nts = NetTopologySuite.Geometries;

namespace ArcHydroGW.Tests
{
    public class GridToolTests
    {
        /// <summary>
        /// Serialises every Gp call in this class, because the host's open document and Console.Out
        /// belong to the whole process. C# locks are re-entrant, so the nested Gp call below takes
        /// the lock again on the same thread without blocking.
        /// </summary>
        static readonly object Gate = new object();

        /// <summary>Opens the model's document in the host and runs the tool as the gp verb does
        /// (the first run of a model opens its groundwater document for the tools that follow);
        /// the messages it printed.</summary>
        static string Gp(GridModel m, bool succeeds, string tool, params string[] values)
        {
            lock (Gate)
            {
                // ConfigOpen is set before the nested call, so that call sees it already true and
                // goes straight to its tool. If the flag were set afterwards, each nested call
                // would open the config again and recurse without end.
                if (!m.ConfigOpen)
                {
                    m.ConfigOpen = true;
                    Gp(m, true, "OpenGroundwaterConfig", m.Ahd, "GridModel");
                }
                // The model's document is reopened on every run, so the tool works on this model
                // even after another test opened a different document.
                TestHost.Host.OpenDocument(m.Doc);
                var output = new StringWriter();
                // Console.Out is swapped for a buffer so the tool's messages can be returned. The
                // finally block puts the old writer back even when RunTool throws, so later output
                // is not lost into the buffer.
                TextWriter console = Console.Out;
                Console.SetOut(output);
                bool ok;
                try { ok = ArcMapHost.Host.RunTool(tool, values); }
                finally { Console.SetOut(console); }
                // Checks the outcome both ways: a run expected to fail must return false. The
                // captured messages go in the assertion text so a failure shows what the tool
                // printed.
                Assert.True(ok == succeeds, tool + ": " + output);
                return output.ToString();
            }
        }

        /// <summary>The rows of a table or feature class: each field by name.</summary>
        static List<Dictionary<string, object>> Rows(string path)
        {
            // A null filter on Search returns every row. Each value is copied into a dictionary at
            // once, so nothing holds on to the row objects after the loop.
            var table = (ITable)StandInData.OpenDataset(path);
            var rows = new List<Dictionary<string, object>>();
            ICursor cursor = table.Search(null, false);
            for (IRow row = cursor.NextRow(); row != null; row = cursor.NextRow())
            {
                // Field names match ignoring case, so the same table can be read as r["Width"] or
                // r["WIDTH"], as the tests below do. Values are kept as returned, DBNull included.
                var r = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < row.Fields.FieldCount; i++) r[row.Fields.get_Field(i).Name] = row.get_Value(i);
                rows.Add(r);
            }
            return rows;
        }

        static Nts.Geometry Shape(Dictionary<string, object> row)
        {
            // Reads the geometry from the field named "Shape" and converts it for the area,
            // contains and coordinate checks.
            return NtsGeometry.ToNts((IGeometry)row["Shape"]);
        }

        /// <summary>
        /// Convert accepts the boxed short, int or double a field may hold, so tests compare values
        /// without caring about the stored field type.
        /// </summary>
        static int Int(object v) { return Convert.ToInt32(v); }
        static double Dbl(object v) { return Convert.ToDouble(v); }

        /// <summary>Asserts the ring's corners are the grid-frame corners given, to a millimetre.</summary>
        static void Corners(Nts.Geometry shape, params double[][] uv)
        {
            // A closed ring repeats its first point at the end, so dropping the last coordinate
            // leaves one entry per corner. A rectangle gives four.
            var corners = shape.Coordinates.Take(shape.Coordinates.Length - 1).ToList();
            // The count check, together with finding every expected corner below, makes any extra
            // vertex fail the assertion as well.
            Assert.Equal(uv.Length, corners.Count);
            foreach (double[] c in uv)
            {
                // Map turns grid-frame u, v (u along the rows, v up the columns) into map x, y
                // using the model's origin and rotation.
                double[] p = GridModel.Map(c[0], c[1]);
                Assert.True(corners.Any(q => Math.Abs(q.X - p[0]) < 1e-3 && Math.Abs(q.Y - p[1]) < 1e-3), "no corner at " + p[0] + " " + p[1]);
            }
        }

        /// <summary>
        /// Builds the grid's boundary and DIS tables. Cells, and the tests that check these tables,
        /// start from this.
        /// </summary>
        static void Grid(GridModel m)
        {
            // Origin 1000, 2000, angle 30, width 400 and height 150, in the order the assertion on
            // the boundary's fields reads them back.
            Gp(m, true, "BuildBoundaryRectangle", m.F("Boundary"), "1000", "2000", "30", "400", "150");
            // 3 rows and 4 columns over the 400 by 150 boundary give four R widths of 400 / 4 =
            // 100 and three C widths of 150 / 3 = 50. The trailing 2, 4, 2 come back as NLAY,
            // ITMUNI and LENUNI.
            Gp(m, true, "BoundaryToDIS", m.F("Boundary"), "3", "4", m.T("DISVars"), m.T("DELRC"), "2", "4", "2");
        }

        /// <summary>
        /// Runs in this order because Node2D is made from Cell2D, which needs the boundary and DIS
        /// tables from Grid.
        /// </summary>
        static void Cells(GridModel m)
        {
            Grid(m);
            Gp(m, true, "CreateMODFLOWCell2D", m.F("Boundary"), m.T("DISVars"), m.T("DELRC"), m.F("Cell2D"));
            Gp(m, true, "CreateModflowNode2D", m.F("Cell2D"), m.F("Node2D"));
            Gp(m, true, "CreateCellIndexTable", m.T("DISVars"), m.T("CellIndex"));
        }

        static string[] Points(GridModel m, string table, int layer, bool active, bool overwrite)
        {
            // The layer, active-only and overwrite flags are passed as text. Active-only false
            // keeps wells in inactive cells, and overwrite true clears the target table before
            // writing.
            return new[] { m.F("Wells"), "WellID", m.T(table), layer.ToString(), active ? "true" : "false", overwrite ? "true" : "false", m.F("Cell2D"), m.T("Basic"), m.T("CellIndex") };
        }

        [Fact]
        public void BoundaryRectangleToDisAndBack()
        {
            var m = new GridModel("dis");
            Grid(m);
            var boundary = Rows(m.F("Boundary")).Single();
            Corners(Shape(boundary), new[] { 0.0, 0 }, new[] { 0.0, 150 }, new[] { 400.0, 150 }, new[] { 400.0, 0 });
            Assert.Equal(new[] { 1000.0, 2000, 30, 400, 150 }, new[] { "ORIGINX", "ORIGINY", "ANGLE", "WIDTH", "HEIGHT" }.Select(f => Dbl(boundary[f])));

            var dis = Rows(m.T("DISVars")).Single();
            Assert.Equal(new[] { 2, 3, 4, 4, 2 }, new[] { "NLAY", "NROW", "NCOL", "ITMUNI", "LENUNI" }.Select(f => Int(dis[f])));
            Assert.Equal(new DateTime(2020, 1, 1), dis["RefTime"]);
            var delrc = Rows(m.T("DELRC")).Select(r => r["Direction"] + " " + r["Num"] + " " + Dbl(r["Width"])).ToList();
            Assert.Equal(new[] { "R 1 100", "R 2 100", "R 3 100", "R 4 100", "C 1 50", "C 2 50", "C 3 50" }, delrc);

            // Rebuilds the boundary from the DIS tables, the origin and the angle alone. Matching
            // corners and angle show the round trip loses nothing.
            Gp(m, true, "DISToBoundary", m.T("DISVars"), m.T("DELRC"), "1000", "2000", "30", m.F("Boundary2"));
            var back = Rows(m.F("Boundary2")).Single();
            Corners(Shape(back), new[] { 0.0, 0 }, new[] { 0.0, 150 }, new[] { 400.0, 150 }, new[] { 400.0, 0 });
            Assert.Equal(30.0, Dbl(back["ANGLE"]));
        }

        [Fact]
        public void RefinePointsGiveSmallerCellsNearThePoint()
        {
            var m = new GridModel("refine");
            Gp(m, true, "BuildBoundaryRectangle", m.F("Boundary"), "1000", "2000", "30", "400", "150");
            Gp(m, true, "BoundaryToDISRefinePoints", m.F("Boundary"), m.F("RefinePoints"), "BaseSize", "Bias", "Limit", m.T("DISVars2"), m.T("DELRC2"), "2", "4", "2");
            var delrc = Rows(m.T("DELRC2"));
            double[] delr = delrc.Where(r => (string)r["Direction"] == "R").OrderBy(r => Int(r["Num"])).Select(r => Dbl(r["Width"])).ToArray();
            double[] delc = delrc.Where(r => (string)r["Direction"] == "C").OrderBy(r => Int(r["Num"])).Select(r => Dbl(r["Width"])).ToArray();
            var dis = Rows(m.T("DISVars2")).Single();
            // One C width per row and one R width per column. The sums below must still cover the
            // full 400 by 150 boundary.
            Assert.Equal(delc.Length, Int(dis["NROW"]));
            Assert.Equal(delr.Length, Int(dis["NCOL"]));
            Assert.Equal(400, delr.Sum(), 6);
            Assert.Equal(150, delc.Sum(), 6);
            // Every width is positive and at most 60.
            Assert.All(delr.Concat(delc), w => Assert.True(w <= 60 + 1e-9 && w > 0));
            // The refine point is at u 200, v 75: the column and row holding it have the base size.
            int col = 0;
            // The loop runs its increment after col++, so u is always the right edge of column
            // col. It stops at the first column whose right edge reaches 200. With widths 60, 60,
            // 60, 10, for example, u goes 60, 120, 180, 190, ..., and col ends on the column
            // holding u 200.
            for (double u = delr[0]; u < 200; u += delr[col]) col++;
            Assert.Equal(10, delr[col], 6);
            Assert.Equal(10, delc.Min(), 6);
            // Both outer columns are wider than the refined one, so widths grow away from the
            // point.
            Assert.True(delr[0] > delr[col] && delr[delr.Length - 1] > delr[col]);
        }

        [Fact]
        public void Cell2DAndNode2DMakeTheRotatedCells()
        {
            var m = new GridModel("cell2d");
            Cells(m);
            var cells = Rows(m.F("Cell2D"));
            Assert.Equal(Enumerable.Range(1, 12), cells.Select(c => Int(c["IJ"])).OrderBy(x => x));
            foreach (var cell in cells)
            {
                // IJ counts along rows: i = (ij - 1) / 4 + 1 and j = (ij - 1) % 4 + 1. Row 1 is at
                // the top, so v0 = (3 - i) * 50. For example, ij 7 gives row 2, column 3, u0 200
                // and v0 50.
                int ij = Int(cell["IJ"]), i = (ij - 1) / 4 + 1, j = (ij - 1) % 4 + 1;
                double u0 = (j - 1) * 100, v0 = (3 - i) * 50;
                Corners(Shape(cell), new[] { u0, v0 }, new[] { u0, v0 + 50 }, new[] { u0 + 100, v0 + 50 }, new[] { u0 + 100, v0 });
                Assert.NotNull(cell["HydroID"]);
            }
            var nodes = Rows(m.F("Node2D"));
            Assert.Equal(12, nodes.Count);
            foreach (var node in nodes)
            {
                int ij = Int(node["IJ"]);
                // Each node must sit at its cell's centre, mapped to x, y within a micrometre.
                double[] uv = GridModel.CentreUV((ij - 1) / 4 + 1, (ij - 1) % 4 + 1), p = GridModel.Map(uv[0], uv[1]);
                var c = Shape(node).Coordinate;
                Assert.True(Math.Abs(c.X - p[0]) < 1e-6 && Math.Abs(c.Y - p[1]) < 1e-6);
            }
        }

        [Fact]
        public void CellIndexAndThe3DCellsOfActiveCells()
        {
            var m = new GridModel("cell3d");
            Cells(m);
            var index = Rows(m.T("CellIndex"));
            Assert.Equal(24, index.Count);
            // IJK numbers layer by layer: (K - 1) * 12 + IJ. For example, K 2, I 1, J 1 gives 13.
            Assert.All(index, r => Assert.Equal((Int(r["K"]) - 1) * 12 + (Int(r["I"]) - 1) * 4 + Int(r["J"]), Int(r["IJK"])));
            Assert.All(index, r => Assert.Equal((Int(r["I"]) - 1) * 4 + Int(r["J"]), Int(r["IJ"])));

            string[] dis = { m.F("Boundary"), m.T("DISVars"), m.T("DELRC"), m.T("TopElev"), m.T("BotmElev"), m.T("DISLayers"), m.T("Basic"), m.T("BasicArrayMult") };
            Gp(m, true, "CreateMODFLOWCell3D", dis.Concat(new[] { m.F("Cell3D") }).ToArray());
            Gp(m, true, "CreateMODFLOWNode3D", dis.Concat(new[] { m.F("Node3D") }).ToArray());
            // Only IJK values not listed in GridModel.Inactive get a 3D cell and a node.
            var active = Enumerable.Range(1, 24).Except(GridModel.Inactive).ToList();
            var cells = Rows(m.F("Cell3D"));
            Assert.Equal(active, cells.Select(c => Int(c["IJK"])).OrderBy(x => x));
            foreach (var cell in cells)
            {
                double[] z = Shape(cell).Coordinates.Select(c => c.Z).ToArray();
                // IJK 1 to 12 is layer 1, spanning z 80 to 100; layer 2 spans 50 to 80. The node
                // check expects the middle of each span, 90 and 65.
                bool top = Int(cell["IJK"]) <= 12;
                Assert.Equal(top ? 80 : 50, z.Min());
                Assert.Equal(top ? 100 : 80, z.Max());
            }
            var nodes = Rows(m.F("Node3D"));
            Assert.Equal(active, nodes.Select(c => Int(c["IJK"])).OrderBy(x => x));
            foreach (var node in nodes)
            {
                int ij = (Int(node["IJK"]) - 1) % 12 + 1;
                double[] uv = GridModel.CentreUV((ij - 1) / 4 + 1, (ij - 1) % 4 + 1), p = GridModel.Map(uv[0], uv[1]);
                var c = Shape(node).Coordinate;
                Assert.True(Math.Abs(c.X - p[0]) < 1e-6 && Math.Abs(c.Y - p[1]) < 1e-6, "node of IJK " + node["IJK"]);
                Assert.Equal(Int(node["IJK"]) <= 12 ? 90 : 65, c.Z);
            }
        }

        [Fact]
        public void NewGridTablesGetTypedFieldsThatTheToolsAfterThemRead()
        {
            var m = new GridModel("new");
            Gp(m, true, "BuildBoundaryRectangle", m.F("Boundary"), "1000", "2000", "30", "400", "150");
            Gp(m, true, "BoundaryToDIS", m.F("Boundary"), "3", "4", m.T("NewDIS"), m.T("NewDELRC"), "2", "4", "2");
            // The new tables must hold typed values, an int NLAY and double widths, since the
            // later tools read them as such.
            Assert.IsType<int>(Rows(m.T("NewDIS")).Single()["NLAY"]);
            Assert.All(Rows(m.T("NewDELRC")), r => Assert.IsType<double>(r["WIDTH"]));
            Gp(m, true, "CreateMODFLOWCell2D", m.F("Boundary"), m.T("NewDIS"), m.T("NewDELRC"), m.F("NewCell2D"));
            Gp(m, true, "CreateCellIndexTable", m.T("NewDIS"), m.T("NewCellIndex"));
            // No OrderBy here, so the index rows must also come back in IJK order.
            Assert.Equal(Enumerable.Range(1, 24), Rows(m.T("NewCellIndex")).Select(r => (int)r["IJK"]));
            string[] dis = { m.F("Boundary"), m.T("NewDIS"), m.T("NewDELRC"), m.T("TopElev"), m.T("BotmElev"), m.T("DISLayers"), m.T("Basic"), m.T("BasicArrayMult") };
            // Cell3D is an input that the tool fills (it must exist): the model's empty one.
            Gp(m, true, "CreateMODFLOWCell3D", dis.Concat(new[] { m.F("Cell3D") }).ToArray());
            Gp(m, true, "CreateMODFLOWNode3D", dis.Concat(new[] { m.F("NewNode3D") }).ToArray());
            Assert.Equal(12, Rows(m.F("NewCell2D")).Count);
            // 24 cells less the two inactive ones leaves 22 rows in the filled Cell3D.
            Assert.Equal(22, Rows(m.F("Cell3D")).Count);
            Assert.Equal(Enumerable.Range(1, 24).Except(GridModel.Inactive), Rows(m.F("NewNode3D")).Select(r => (int)r["IJK"]).OrderBy(x => x));
        }

        [Fact]
        public void PointsLinesAndPolygonsToModflowWriteTheirCells()
        {
            var m = new GridModel("overlay");
            Cells(m);
            Gp(m, true, "PointsToMODFLOW", Points(m, "WEL", 1, true, true));
            var wells = Rows(m.T("WEL"));
            // Only well 101, in cell IJ 7 of layer 1, is written. Well 102 sits in an inactive
            // cell and active-only is on.
            Assert.Equal(new[] { "7 101" }, wells.Select(r => r["IJK"] + " " + r["SourceID"]));

            Gp(m, true, "LinesToMODFLOW", m.F("Rivers"), "RiverID", m.T("RIV"), "Length", "2", "true", "true", m.F("Cell2D"), m.T("Basic"), m.T("CellIndex"));
            var river = Rows(m.T("RIV"));
            double[] r0 = GridModel.River;
            // Taking River's entries 0 and 2 as the u of its ends, this is the line's whole length
            // times the share of its u span that lies between u 0 and its end.
            double clipped = Math.Sqrt(Math.Pow(r0[2] - r0[0], 2) + Math.Pow(r0[3] - r0[1], 2)) * r0[2] / (r0[2] - r0[0]);
            Assert.Equal(clipped, river.Sum(r => Dbl(r["Length"])), 6);
            // Layer 2 was asked for, so every IJK lies in 13 to 24. The Distinct check below shows
            // each cell gets a single row.
            Assert.All(river, r => Assert.InRange(Int(r["IJK"]), 13, 24));
            Assert.All(river, r => Assert.Equal(7, Int(r["SourceID"])));
            Assert.Equal(river.Count, river.Select(r => Int(r["IJK"])).Distinct().Count());

            Gp(m, true, "PolygonsToMODFLOW", m.F("Recharge"), "ZoneID", m.T("RchZones"), "Area", "1", "true", "true", m.F("Cell2D"), m.T("Basic"), m.T("CellIndex"));
            var zones = Rows(m.T("RchZones"));
            double[] z = GridModel.Recharge;
            // The zones cover u from z[0] to the grid edge at 400 and v from z[2] to z[3]. Areas
            // are summed over the nine IJ cells of columns 2 to 4.
            Assert.Equal((400 - z[0]) * (z[3] - z[2]), zones.Sum(r => Dbl(r["Area"])), 6);
            Assert.Equal(new[] { 2, 3, 4, 6, 7, 8, 10, 11, 12 }, zones.Select(r => Int(r["IJ"])).OrderBy(x => x));

            // An overwrite that a later check refuses (layer 2 on an IJ table) keeps the target's rows.
            Assert.Contains("parameter must be 1", Gp(m, false, "LinesToMODFLOW", m.F("Rivers"), "RiverID", m.T("RchZones"), "Area", "2", "true", "true", m.F("Cell2D"), m.T("Basic"), m.T("CellIndex")));
            // Both refusals come after overwrite was asked for; the count shows the nine zone rows
            // were not cleared.
            Assert.Contains("parameter must be 1", Gp(m, false, "PolygonsToMODFLOW", m.F("Recharge"), "ZoneID", m.T("RchZones"), "Area", "2", "true", "true", m.F("Cell2D"), m.T("Basic"), m.T("CellIndex")));
            Assert.Equal(9, Rows(m.T("RchZones")).Count);
        }

        [Fact]
        public void ArraysFromPolygonsAndRasterWriteTheValueAtEachNode()
        {
            var m = new GridModel("arrays");
            Cells(m);
            Gp(m, true, "MODFLOWArrayFromPolygons", m.F("Recharge"), "Rate", m.T("RCHArrays"), "RECH", m.F("Node2D"), m.T("CellIndex"), "#", "1");
            var rch = Rows(m.T("RCHArrays"));
            // Cells are picked by their nodes, so only columns 3 and 4 qualify, where RchZones
            // also took column 2 by area. The final "1" is written as SPID.
            Assert.Equal(new[] { 3, 4, 7, 8, 11, 12 }, rch.Select(r => Int(r["IJ"])).OrderBy(x => x));
            Assert.All(rch, r => Assert.Equal(GridModel.RechargeRate, Dbl(r["RECH"])));
            Assert.All(rch, r => Assert.Equal(1, Int(r["SPID"])));

            Gp(m, true, "MODFLOWArrayFromRaster", Path.Combine(m.Folder, "rasters", "top.asc"), m.T("TopElev"), "TopElev", m.F("Node2D"), m.T("CellIndex"), "1");
            var top = Rows(m.T("TopElev"));
            Assert.Equal(12, top.Count);
            foreach (var r in top)
            {
                // TopElev has one row per 2D cell, so its IJK holds 1 to 12 and is unpacked like
                // IJ.
                int ij = Int(r["IJK"]);
                double[] uv = GridModel.CentreUV((ij - 1) / 4 + 1, (ij - 1) % 4 + 1), p = GridModel.Map(uv[0], uv[1]);
                Assert.Equal(GridModel.RasterAt(p[0], p[1]), Dbl(r["TopElev"]));
            }
        }

        [Fact]
        public void IboundToPolygonGivesOnePolygonPerLayerOverTheActiveCells()
        {
            var m = new GridModel("ibound");
            Cells(m);
            Gp(m, true, "IBOUNDToPolygon", m.F("Cell2D"), m.T("Basic"), "IBOUND", m.T("CellIndex"), m.F("IBOUNDPoly"));
            var polygons = Rows(m.F("IBOUNDPoly"));
            Assert.Equal(new[] { 1, 2 }, polygons.Select(p => Int(p["K"])).OrderBy(x => x));
            // Each layer has 11 active cells of 100 by 50, so each polygon's area is 11 * 5000.
            Assert.All(polygons, p => Assert.Equal(11 * 5000, Shape(p).Area, 3));
            // Layer 1 lacks cell (1, 1), layer 2 cell (2, 4).
            double[] c11 = GridModel.Map(50, 125), c24 = GridModel.Map(350, 75);
            var first = Shape(polygons.Single(p => Int(p["K"]) == 1));
            var second = Shape(polygons.Single(p => Int(p["K"]) == 2));
            Assert.False(first.Contains(new Nts.Point(c11[0], c11[1])));
            Assert.True(first.Contains(new Nts.Point(c24[0], c24[1])));
            Assert.False(second.Contains(new Nts.Point(c24[0], c24[1])));
            // The tool must not leave its IBOUND_temp table behind.
            Assert.False(File.Exists(m.F("IBOUND_temp.tab")));
        }

        [Fact]
        public void ModflowFeaturesJoinATableToCell2DWithFilterAndLayer()
        {
            var m = new GridModel("views");
            Cells(m);
            // Joins STRT and IBOUND to Cell2D, keeping rows where STRT > 16 on layer 2; "true"
            // limits the result to active cells.
            Gp(m, true, "CreateMODFLOWFeatures", m.F("Cell2D"), m.T("Basic"), "STRT;IBOUND", m.T("Basic"), m.T("CellIndex"), m.F("BasicL2"), "STRT > 16", "2", "true");
            var joined = Rows(m.F("BasicL2"));
            // Layer 2 (IJK 13-24) with STRT (= IJK) above 16, active: without IJK 20.
            Assert.Equal(new[] { 17.0, 18, 19, 21, 22, 23, 24 }, joined.Select(r => Dbl(r["STRT"])).OrderBy(x => x));
            // In layer 2, STRT equals IJK, so IJ = STRT - 12.
            Assert.All(joined, r => Assert.Equal(Dbl(r["STRT"]) - 12, Int(r["IJ"])));
            Assert.All(joined, r => Assert.Equal(5000, Shape(r).Area, 3));

            Gp(m, true, "MakeMODFLOWFeatureLayer", m.F("Cell2D"), m.T("Basic"), "STRT", m.T("Basic"), m.T("CellIndex"), "BasicLayer", "STRT > 16", "2", "true");
            var layers = MapClass.AllLayers(TestHost.Host.Map).Where(l => l.Name == "BasicLayer").Cast<IFeatureLayer>().ToList();
            // The map layer must use the same filter, layer and active choice, so it holds the
            // same seven features.
            Assert.Equal(7, Assert.Single(layers).FeatureClass.FeatureCount(null));
        }

        [Fact]
        public void StressPeriodAndOutputTimesGetTheirDates()
        {
            var m = new GridModel("times");
            Gp(m, true, "AddSPStartAndEnd", m.Gdb);
            var periods = Rows(m.T("StressPeriods"));
            // Each period's end date is the next period's begin date.
            Assert.Equal(new[] { new DateTime(2020, 1, 1), new DateTime(2020, 1, 11) }, periods.Select(r => (DateTime)r["BegDate"]));
            Assert.Equal(new[] { new DateTime(2020, 1, 11), new DateTime(2020, 1, 16) }, periods.Select(r => (DateTime)r["EndDate"]));

            Gp(m, true, "AddAbsoluteTime", m.T("DISVars"), m.T("OutputTime"));
            Assert.Equal(new[] { new DateTime(2020, 1, 2, 12, 0, 0), new DateTime(2020, 1, 13) }, Rows(m.T("OutputTime")).Select(r => (DateTime)r["ABSOLUTETIME"]));
        }

        [Fact]
        public void DeleteModflowTablesRemovesTheModflowTablesOnly()
        {
            var m = new GridModel("delete");
            Gp(m, true, "DeleteMODFLOWTables", m.Gdb);
            // Ordinal order makes the expected list exact, with upper case sorting before lower.
            var left = Directory.GetFiles(m.Gdb, "*.tab").Select(Path.GetFileNameWithoutExtension).OrderBy(n => n, StringComparer.Ordinal);
            Assert.Equal(new[] { "DELRC2", "DISVars2", "RchZones", "WELIJ" }, left);
            // Tables inside the feature dataset folder are counted apart; ten of them stay.
            Assert.Equal(10, Directory.GetFiles(m.Fds, "*.tab").Length);
        }

        [Fact]
        public void ActiveCellsOnlySkipsInactiveCells()
        {
            var m = new GridModel("active");
            Cells(m);
            // Well 102 is in cell (1, 1), inactive in layer 1.
            Gp(m, true, "PointsToMODFLOW", Points(m, "WEL", 1, false, true));
            // With active-only off, well 102 is written to IJK 1, next to well 101 in IJK 7.
            Assert.Equal(new[] { "1 102", "7 101" }, Rows(m.T("WEL")).Select(r => r["IJK"] + " " + r["SourceID"]).OrderBy(x => x));
            Gp(m, true, "PointsToMODFLOW", Points(m, "WEL", 1, true, true));
            Assert.Equal(new[] { "7 101" }, Rows(m.T("WEL")).Select(r => r["IJK"] + " " + r["SourceID"]));
        }

        [Fact]
        public void OverwriteClearsTheTargetAndALayerOnAnIJTableIsRefused()
        {
            var m = new GridModel("overwrite");
            Cells(m);
            Gp(m, true, "PointsToMODFLOW", Points(m, "WEL", 2, false, false));
            Gp(m, true, "PointsToMODFLOW", Points(m, "WEL", 2, false, false));
            // Two appending runs of two wells each give four rows.
            Assert.Equal(4, Rows(m.T("WEL")).Count);
            Gp(m, true, "PointsToMODFLOW", Points(m, "WEL", 2, false, true));
            // With overwrite on, only one run's rows stay: well 102 at IJ 1 gives 13 and well 101
            // at IJ 7 gives 19 on layer 2.
            Assert.Equal(new[] { 13, 19 }, Rows(m.T("WEL")).Select(r => Int(r["IJK"])).OrderBy(x => x));

            string messages = Gp(m, false, "PointsToMODFLOW", Points(m, "WELIJ", 2, false, false));
            Assert.Contains("MODFLOW Layer ID(K) parameter must be 1", messages);
            // The refused run wrote nothing to the IJ table.
            Assert.Empty(Rows(m.T("WELIJ")));
            Gp(m, true, "PointsToMODFLOW", Points(m, "WELIJ", 1, false, false));
            Assert.Equal(new[] { 1, 7 }, Rows(m.T("WELIJ")).Select(r => Int(r["IJ"])).OrderBy(x => x));
            Gp(m, false, "PointsToMODFLOW", Points(m, "WELIJ", 2, false, true));
            // The refused overwrite keeps the two rows written by the layer 1 run.
            Assert.Equal(2, Rows(m.T("WELIJ")).Count);
        }

        [Fact]
        public void AddSPStartAndEndRefusesATimeUnitOfZero()
        {
            // The second argument builds the model with a time unit of 0, which the tool must
            // refuse.
            var m = new GridModel("itmuni", 0);
            string messages = Gp(m, false, "AddSPStartAndEnd", m.Gdb);
            Assert.Contains("ITMUNI can not be 0", messages);
            // No period gets a begin date; an empty value may come back as DBNull or null.
            Assert.All(Rows(m.T("StressPeriods")), r => Assert.True(r["BegDate"] is DBNull || r["BegDate"] == null));
        }
    }
}
