// The Arc Hydro Groundwater toolbar's jobs run through the host on a document and data each test
// writes: the user's choices are the host's fills, answers, popups and clicks.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ArcMapHost;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ArcHydroGW.Tests
{
    /// <summary>A folder with a geodatabase of wells, their logs and series, and a document.</summary>
    internal class GwData
    {
        internal readonly string Folder = Path.Combine(Path.GetTempPath(), "gwjobs-" + Guid.NewGuid().ToString("N"));
        internal string Gdb => Path.Combine(Folder, "gw.gdb");

        internal GwData()
        {
            Directory.CreateDirectory(Gdb);
            Write("Well", "!features point Z", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tName:string(20)\tElev:double",
                "1\tPOINT Z (100 200 50)\t11\tMW-1\t50", "2\tPOINT Z (300 400 60)\t12\tMW-2\t60");
            Write("Zone", "!features polygon", "OBJECTID:oid\tShape:geometry\tHGUID:integer\tWellID:integer",
                "1\tPOLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))\t1\t", "2\tPOLYGON ((10 0, 20 0, 20 10, 10 10, 10 0))\t2\t");
            Write("HGU", "!table", "OBJECTID:oid\tHGUID:integer\tHGUName:string(20)", "1\t1\tSand", "2\t2\tClay", "3\t3\tGravel");
            Write("BoreholeLog", "!table", "OBJECTID:oid\tWellID:integer\tTopElev:double\tBotElev:double\tHGUID:integer",
                "1\t11\t50\t40\t1", "2\t11\t40\t20\t2", "3\t12\t60\t45\t3");
            Write("TimeSeries", "!table", "OBJECTID:oid\tFeatureID:integer\tTSTypeID:integer\tTSDateTime:date\tTSValue:double",
                "1\t11\t1\t2020-01-03 00:00:00\t5", "2\t11\t1\t2020-01-01 00:00:00\t3", "3\t11\t1\t2020-01-02 00:00:00\t4",
                "4\t12\t1\t2020-01-01 00:00:00\t10", "5\t12\t1\t2020-01-02 00:00:00\t20", "6\t12\t1\t2020-01-03 00:00:00\t60");
            Write("BoreLine", "!features polyline Z", "OBJECTID:oid\tShape:geometry\tWellID:integer\tHGUID:integer");
            File.WriteAllText(Path.Combine(Folder, "dem.asc"), "ncols 6\nnrows 6\nxllcorner 0\nyllcorner 0\ncellsize 10\nNODATA_value -9999\n" +
                string.Join("\n", Enumerable.Range(0, 6).Select(r => string.Join(" ", Enumerable.Range(0, 6).Select(c => 100 - 2 * r - c)))) + "\n");
            File.WriteAllText(Doc, "layer gw.gdb/Well.tab\nlayer gw.gdb/Zone.tab\nlayer gw.gdb/BoreLine.tab\nlayer dem.asc\n" +
                "table gw.gdb/HGU.tab\ntable gw.gdb/TimeSeries.tab\ntable gw.gdb/BoreholeLog.tab\n");
            TestHost.Host.OpenDocument(Doc);
        }

        internal string Doc => Path.Combine(Folder, "gw.mxd");

        internal void Write(string name, params string[] lines) =>
            File.WriteAllText(Path.Combine(Gdb, name + ".tab"), string.Join("\n", lines) + "\n");

        internal ITable Table(string name) => (ITable)ESRI.ArcGIS.StandIn.StandInData.OpenDataset(Path.Combine(Gdb, name + ".tab"));

        internal string[] Rows(string name, string field, string where = "")
        {
            ITable t = Table(name);
            int i = t.FindField(field);
            ICursor c = t.Search(new QueryFilterClass { WhereClause = where }, false);
            var list = new System.Collections.Generic.List<string>();
            for (IRow r = c.NextRow(); r != null; r = c.NextRow()) {
                object v = r.get_Value(i);
                list.Add(v is ESRI.ArcGIS.Geometry.IGeometry g ? ESRI.ArcGIS.Geometry.GeometryText.ToWkt(g) : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
            }
            return list.ToArray();
        }

        internal static void Fill(string control, string value) =>
            Dialogs.Fills.Add(new System.Collections.Generic.KeyValuePair<string, string>(control, value));

        internal static void Answer(params string[] buttons) { foreach (string b in buttons) Dialogs.Answers.Enqueue(b); }
    }

    public class ArcHydroJobTests
    {
        static Host Host => TestHost.Host;

        [Fact]
        public void TextImportInsertsEachCsvLineAsAPointWithItsAttributesAndHydroID()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "pts.csv");
            File.WriteAllText(csv, "X,Y,Elev,Name\n1000.5,2000.25,10.5,A\n1100,2100,11,B\n1200,2200,12.75,C\n");
            GwData.Fill("FileName", csv);
            GwData.Answer("Open");
            GwData.Fill("m_togHeadingRow", "true");
            GwData.Answer("Next >");
            GwData.Fill("m_togHydroID", "true");
            GwData.Answer("Finish");
            Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand");
            Assert.Equal(new[] { "A", "B", "C" }, data.Rows("Well", "Name", "OBJECTID > 2"));
            Assert.Equal(new[] { "10.5", "11", "12.75" }, data.Rows("Well", "Elev", "OBJECTID > 2"));
            Assert.Equal(new[] { "13", "14", "15" }, data.Rows("Well", "HydroID", "OBJECTID > 2"));
            var shapes = data.Rows("Well", "Shape", "OBJECTID > 2");
            Assert.Equal("POINT Z (1000.5 2000.25 0)", shapes[0]);
        }

        [Fact]
        public void FlowDirectionAddsArrowsEveryNCellsAndClearRemovesThem()
        {
            new GwData();
            Host.Select("dem", "");
            GwData.Fill("spinArrowSpacing", "2");
            GwData.Answer("Generate", "Quit");
            Host.Run("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection");
            // 3 x 3 arrows on the 6 x 6 grid, each a line and a head.
            Assert.Contains("graphics layer AHGW_FlowDirection: 18 element(s)", Host.Graphics());
            GwData.Answer("Clear", "Quit");
            Host.Run("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection");
            Assert.DoesNotContain(Host.Graphics(), l => l.Contains("AHGW_FlowDirection"));
        }

        [Fact]
        public void HGUColorManagerSetsAUniqueValueRendererOnHGUIDAndKeepsItsSettings()
        {
            new GwData();
            GwData.Answer("Setup");
            GwData.Fill("cbxTable", "HGU");
            GwData.Fill("cbxIDField", "HGUID");
            GwData.Fill("cbxNameField", "HGUName");
            GwData.Answer("OK", "Apply");
            Host.Run("ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand");
            var zone = (IGeoFeatureLayer)Host.FindLayer("Zone");
            var renderer = Assert.IsAssignableFrom<IUniqueValueRenderer>(zone.Renderer);
            Assert.Equal("HGUID", renderer.get_Field(0));
            Assert.Equal(3, renderer.ValueCount);
            // A second click applies the kept table and fields without a setup.
            zone.Renderer = null;
            GwData.Answer("Apply");
            Host.Run("ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand");
            Assert.Equal(3, ((IUniqueValueRenderer)zone.Renderer).ValueCount);
        }

        /// <summary>Runs the borehole editor, choosing the first well of the tree and pressing the
        /// given buttons in turn.</summary>
        static void RunBoreholeEditor(params string[] buttons)
        {
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                Form f = Application.OpenForms.Cast<Form>().FirstOrDefault(x => x.Visible && x.GetType().Name == "FormBoreholeEditor");
                if (f == null) return;
                timer.Stop();
                var flags = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic;
                ((ComboBox)f.GetType().GetField("cbxBorelines", flags).GetValue(f)).SelectedItem = "BoreholeLog";
                var tree = (TreeView)f.GetType().GetField("treBoreholes", flags).GetValue(f);
                tree.SelectedNode = tree.Nodes[0].Nodes[0];
                foreach (string b in buttons)
                    f.Controls.Find("btn" + b, true).OfType<Button>().Single().PerformClick();
            };
            timer.Start();
            double wait = Dialogs.CloseAfter;
            Dialogs.CloseAfter = 2;
            try { Host.Run("ArcHydroGW.SubsurfaceAnalyst.Wells.BoreholeEditorCommand"); }
            finally { Dialogs.CloseAfter = wait; timer.Stop(); }
        }

        [Fact]
        public void BoreholeEditorStoresAnInsertedLogRowOnOKAndDiscardsItOnCancel()
        {
            var data = new GwData();
            RunBoreholeEditor("Insert", "Cancel");
            Assert.Equal(3, data.Table("BoreholeLog").RowCount(null));
            RunBoreholeEditor("Insert", "OK");
            Assert.Equal(new[] { "11", "11", "11" }, data.Rows("BoreholeLog", "WellID", "WellID = 11"));
        }

        [Fact]
        public void AssignRelatedIdCopiesTheSourceFieldIntoTheSelectedTarget()
        {
            var data = new GwData();
            GwData.Fill("cbxSourceLayer", "Well");
            GwData.Fill("cbxSourceField", "HydroID");
            GwData.Fill("cbxTargetLayer", "Zone");
            GwData.Fill("cbxTargetField", "WellID");
            GwData.Answer("OK");
            ESRI.ArcGIS.ArcMapUI.CommandBarClass.PopupChoices.Enqueue("Assign Attribute");
            Host.Run("ArcHydroGW.ArcHydro.General.AssignRelatedId", new[] { 15.0, 5.0 }, new[] { new[] { 300.0, 400.0, 2 } });
            Assert.Equal(new[] { "", "12" }, data.Rows("Zone", "WellID"));
        }

        [Fact]
        public void TimeSeriesGrapherGraphsTheClickedFeaturesSeriesSortedByDate()
        {
            new GwData();
            foreach (var f in new[] { "cbxSourceLayer=Well", "cbxSourceIDFld=HydroID", "cbxTSTable=TimeSeries", "cbxTSIDFld=FeatureID", "cbxTSDateFld=TSDateTime", "cbxTSValueFld=TSValue" })
                GwData.Fill(f.Split('=')[0], f.Split('=')[1]);
            GwData.Answer("OK");
            Host.Run("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher", new[] { 300.0, 400.0 });
            var graphs = (ESRI.ArcGIS.Carto.IDataGraphCollection)Host.Document;
            Assert.Equal(1, graphs.DataGraphCount);
            var graph = (DataGraphTClass)graphs.get_DataGraph(0);
            var series = Assert.Single(graph.Series);
            Assert.Contains("FeatureID", series.WhereClause);
            Assert.Contains("12", series.WhereClause);
            Assert.Equal("TSDateTime", series.SortFields.Single().Key);
            Assert.True(((ESRI.ArcGIS.Framework.IApplicationWindows)Host.Application).DataWindows.Count > 0);
        }

        [Fact]
        public void TimeSeriesGrapherSetupCommandKeepsTheChoicesOfItsForm()
        {
            new GwData();
            foreach (var f in new[] { "cbxSourceLayer=Well", "cbxSourceIDFld=HydroID", "cbxTSTable=TimeSeries", "cbxTSIDFld=FeatureID", "cbxTSDateFld=TSDateTime", "cbxTSValueFld=TSValue" })
                GwData.Fill(f.Split('=')[0], f.Split('=')[1]);
            GwData.Answer("OK");
            var cmd = (ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetupCommand)Host.Run("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetupCommand");
            Assert.Equal("Well", cmd.m_SourceLayer.Name);
            Assert.Equal("TSValue", cmd.m_TSTableValueFld);
        }

        [Fact]
        public void AboutShowsItsFormAndRegisterRunsTheRefusingRegistrationProgram()
        {
            new GwData();
            int seen = Dialogs.Seen.Count;
            Host.Run("ArcHydroGW.ArcHydro.Toolbar.AboutCommand");
            Host.WaitForWindows();
            Assert.Contains(Dialogs.Seen.Skip(seen), d => d.StartsWith("[About Arc Hydro Groundwater]"));
            string cwd = Environment.CurrentDirectory;
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            try { Host.Run("ArcHydroGW.ArcHydro.Toolbar.RegisterCommand"); }
            finally { Environment.CurrentDirectory = cwd; }
        }

        [Fact]
        public void GPLaunchersOpenTheToolDialogAndTheToolRunsFromIt()
        {
            var data = new GwData();
            foreach (var f in new[] { "in_points=Well", "point_id=HydroID", "in_borelines=BoreLine", "boreline_relatedid=WellID", "boreline_groupid=HGUID",
                "in_table=BoreholeLog", "table_relatedid=WellID", "table_groupid=HGUID", "table_top=TopElev", "table_bottom=BotElev" })
                GwData.Fill(f.Split('=')[0], f.Split('=')[1]);
            GwData.Answer("OK");
            Host.Run("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_Borelines");
            Assert.Equal(3, data.Table("BoreLine").RowCount(null));
            int seen = Dialogs.Seen.Count;
            foreach (string launcher in new[] { "RasterSeries", "TsStats", "GeoSection", "GeoVolume", "CreateGWConfig", "OpenGWConfig" })
                Host.Run("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_" + launcher);
            Host.Run("ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands.GPCommand_ImportModflowModel");
            Assert.Equal(new[] { "AddToRasterSeries", "MakeTimeSeriesStatistics", "ImportGeoSectionFromXML", "ImportGeoVolumeFromXML",
                "CreateGroundwaterConfig", "OpenGroundwaterConfig", "ImportMODFLOWModel" },
                Dialogs.Seen.Skip(seen).Select(d => d.Substring(1, d.IndexOf(']') - 1)));
        }

        /// <summary>The combo box of a tool control's window, as a user drops it down and picks an item.</summary>
        static void Pick(Control window, string name, string item)
        {
            var box = (ComboBox)window.Controls.Find(name, true).Single();
            typeof(ComboBox).GetMethod("OnDropDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { EventArgs.Empty });
            box.SelectedItem = item;
        }

        [Fact]
        public void DefinitionQuerySetsTheSelectedLayersExpressionAndAllClearsIt()
        {
            new GwData();
            Host.Select("Well", "");
            var control = (ESRI.ArcGIS.SystemUI.IToolControl)Host.Run("ArcHydroGW.ArcHydro.Toolbar.DefinitionQueryCB");
            Control window = Control.FromHandle(new IntPtr(control.hWnd));
            Pick(window, "cbxField", "Name");
            Pick(window, "cbDQ", "MW-2");
            var well = (IFeatureLayerDefinition)Host.FindLayer("Well");
            Assert.Equal("Name = 'MW-2'", well.DefinitionExpression);
            Pick(window, "cbDQ", "All");
            Assert.Equal("", well.DefinitionExpression);
        }

        [Fact]
        public void ModflowQueryFilterSetsTheLayerExpressionFromItsControlsAndKeepsTheOldOne()
        {
            var data = new GwData();
            data.Write("Cell3D", "!features polygon", "OBJECTID:oid\tShape:geometry\tk:integer\tSPID:integer\tTotalTime:double",
                "1\tPOLYGON ((0 0, 1 0, 1 1, 0 0))\t1\t1\t10", "2\tPOLYGON ((0 0, 1 0, 1 1, 0 0))\t2\t1\t20", "3\tPOLYGON ((0 0, 1 0, 1 1, 0 0))\t3\t2\t20");
            File.WriteAllText(data.Doc, "layer gw.gdb/Cell3D.tab | k = 1\n");
            Host.OpenDocument(data.Doc);
            Host.Select("Cell3D", "");
            var control = (ESRI.ArcGIS.SystemUI.IToolControl)Host.Run("ArcHydroGW.ModflowAnalyst.Toolbar.ToolbarFilter");
            // The host polls a command's Enabled: the filter reads the selected layer's fields then.
            Assert.True(((ESRI.ArcGIS.SystemUI.ICommand)control).Enabled);
            var layer = (IFeatureLayerDefinition)Host.FindLayer("Cell3D");
            Assert.Equal("k = 1", layer.DefinitionExpression);
            Control window = Control.FromHandle(new IntPtr(control.hWnd));
            ((NumericUpDown)window.Controls.Find("sclK", true).Single()).Value = 3;
            ((NumericUpDown)window.Controls.Find("sclSPID", true).Single()).Value = 2;
            Assert.Equal("k = 3 AND SPID = 2", layer.DefinitionExpression);
        }

        [Fact]
        public void TextImportStopsAtALineWithAnUnreadableCoordinate()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "bad.csv");
            File.WriteAllText(csv, "X,Y,Name\n1,2,A\nx,3,B\n4,5,C\n");
            GwData.Fill("FileName", csv);
            GwData.Answer("Open");
            GwData.Fill("m_togHeadingRow", "true");
            GwData.Answer("Next >", "Finish");
            int seen = Dialogs.Seen.Count;
            Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand");
            Assert.Contains(Dialogs.Seen.Skip(seen), d => d.Contains("An error occurred in line 2."));
        }
    }
}
