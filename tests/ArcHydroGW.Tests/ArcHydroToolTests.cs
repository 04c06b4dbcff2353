// The Arc Hydro groundwater tools as the host runs them on a document the test writes: their
// dialogs filled and answered, their clicks on the map, the popup menu choice.
using System;
using System.IO;
using System.Linq;
using ArcMapHost;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.StandIn;
using Xunit;

namespace ArcHydroGW.Tests
{
    public class ArcHydroToolTests
    {
        const string T = "\t";

        /// <summary>A document with wells (HydroID 101-103), two cells around wells 102 and 103,
        /// a time series table and a 3 x 2 grid with one NoData cell.</summary>
        static string WriteDocument()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ArcHydroGW.Tests", Guid.NewGuid().ToString("N"));
            string gdb = Path.Combine(folder, "data.gdb");
            Directory.CreateDirectory(gdb);
            File.WriteAllLines(Path.Combine(gdb, "Wells.tab"), new[] { "!features point", "OBJECTID:oid" + T + "Shape:geometry" + T + "HydroID:integer",
                "1" + T + "POINT (10 10)" + T + "101", "2" + T + "POINT (20 20)" + T + "102", "3" + T + "POINT (30 30)" + T + "103" });
            File.WriteAllLines(Path.Combine(gdb, "Cells.tab"), new[] { "!features polygon", "OBJECTID:oid" + T + "Shape:geometry" + T + "WellID:integer",
                "1" + T + "POLYGON ((15 15, 25 15, 25 25, 15 25, 15 15))" + T, "2" + T + "POLYGON ((25 25, 35 25, 35 35, 25 35, 25 25))" + T });
            File.WriteAllLines(Path.Combine(gdb, "TimeSeries.tab"), new[] { "!table", "OBJECTID:oid" + T + "FeatureID:integer" + T + "TsTime:date" + T + "TsValue:double",
                "1" + T + "102" + T + "2020-01-01 00:00:00" + T + "5.5", "2" + T + "103" + T + "2020-01-01 00:00:00" + T + "7" });
            File.WriteAllLines(Path.Combine(folder, "dem.asc"), new[] { "ncols 3", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999", "1 2 3", "4 -9999 6" });
            File.WriteAllLines(Path.Combine(folder, "tools.mxd"), new[] { "layer data.gdb/Wells", "layer data.gdb/Cells", "layer dem.asc", "table data.gdb/TimeSeries" });
            return folder;
        }

        /// <summary>Opens the document and runs a command as the run verb does: fills (--fill),
        /// answers (--answer) and popup choices (--popup) queued, then the clicks.</summary>
        static void Run(Host host, string folder, string progId, string[] fills, string[] answers, string[] popups, double[] click, params double[][] clicks)
        {
            host.OpenDocument(Path.Combine(folder, "tools.mxd"));
            Dialogs.Fills.Clear();
            Dialogs.Answers.Clear();
            CommandBarClass.PopupChoices.Clear();
            foreach (string f in fills) Dialogs.Fills.Add(new System.Collections.Generic.KeyValuePair<string, string>(f.Split('=')[0], f.Split('=')[1]));
            foreach (string a in answers) Dialogs.Answers.Enqueue(a);
            foreach (string p in popups) CommandBarClass.PopupChoices.Enqueue(p);
            host.Run(progId, click, clicks);
        }

        [Fact]
        public void AssignRelatedIdCopiesTheSourceValueIntoTheClickedTarget()
        {
            string folder = WriteDocument();
            var host = TestHost.Host;
            lock (host)
            {
                Run(host, folder, "ArcHydroGW.ArcHydro.General.AssignRelatedId",
                    new[] { "cbxSourceLayer=Wells", "cbxSourceField=HydroID", "cbxTargetLayer=Cells", "cbxTargetField=WellID" },
                    new[] { "OK" }, new[] { "Assign Attribute" }, new double[] { 21, 21 }, new double[] { 21, 21, 2 });
                StandInData.SaveAll();
            }
            string[] rows = File.ReadAllLines(Path.Combine(folder, "data.gdb", "Cells.tab")).Skip(2).ToArray();
            Assert.Equal("102", rows[0].Split('\t')[2]);
            Assert.Equal("", rows[1].Split('\t')[2]);
        }

        [Fact]
        public void TimeSeriesGrapherAddsASeriesPerClickedWell()
        {
            string folder = WriteDocument();
            var host = TestHost.Host;
            lock (host)
            {
                Run(host, folder, "ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher",
                    new[] { "cbxSourceLayer=Wells", "cbxSourceIDFld=HydroID", "cbxTSTable=TimeSeries", "cbxTSIDFld=FeatureID", "cbxTSDateFld=TsTime", "cbxTSValueFld=TsValue" },
                    new[] { "OK" }, new string[0], new double[] { 20, 20 }, new double[] { 30, 30, 1 });
                var graph = (DataGraphTClass)host.Document.get_DataGraph(host.Document.DataGraphCount - 1);
                Assert.Equal(new[] { "FeatureID=102", "FeatureID=103" }, graph.Series.Select(s => s.WhereClause).ToArray());
            }
        }

        [Fact]
        public void FlowDirectionDrawsAnArrowOnEveryCellWithAValue()
        {
            string folder = WriteDocument();
            var host = TestHost.Host;
            lock (host)
            {
                host.OpenDocument(Path.Combine(folder, "tools.mxd"));
                host.Select("dem", "");
                Dialogs.Answers.Clear();
                Dialogs.Answers.Enqueue("Generate");
                Dialogs.Answers.Enqueue("Quit");
                host.Run("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection");
                // a line and an arrow head for each of the five cells with a value
                Assert.Contains("graphics layer AHGW_FlowDirection: 10 element(s)", host.Graphics());
            }
        }
    }
}
