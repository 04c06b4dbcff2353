// The Arc Hydro Groundwater toolbar's jobs run through the host on a document and data each test
// writes: a user's steps fill and answer the dialogs the commands open; tools get the host's clicks.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ArcMapHost;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using Xunit;

namespace ArcHydroGW.Tests
{
    /// <summary>A folder with a geodatabase of wells, their logs and series, and a document.</summary>
    internal class GwData
    {
        /// <summary>
        /// Each GwData gets a new folder with a unique name, so one test's writes and imports never
        /// reach another test's files.
        /// </summary>
        internal readonly string Folder = Path.Combine(Path.GetTempPath(), "gwjobs-" + Guid.NewGuid().ToString("N"));
        internal string Gdb => Path.Combine(Folder, "gw.gdb");

        internal GwData()
        {
            // Each table file is plain text. Its first line gives the kind of dataset, the next
            // gives tab-separated name:type fields, and each line after that is one row.
            Directory.CreateDirectory(Gdb);
            // The two wells have HydroIDs 11 and 12 and OBJECTIDs 1 and 2. That is why the import
            // tests pick their new rows with "OBJECTID > 2" and expect HydroIDs 13, 14 and 15.
            Write("Well", "!features point Z", "OBJECTID:oid\tShape:geometry\tHydroID:integer\tName:string(20)\tElev:double",
                "1\tPOINT Z (100 200 50)\t11\tMW-1\t50", "2\tPOINT Z (300 400 60)\t12\tMW-2\t60");
            // Each zone's WellID is left empty by the trailing tab. Zone 1 covers x 0 to 10 and
            // zone 2 covers x 10 to 20, so the click at (15, 5) falls in zone 2 and (5, 5) falls
            // in zone 1.
            Write("Zone", "!features polygon", "OBJECTID:oid\tShape:geometry\tHGUID:integer\tWellID:integer",
                "1\tPOLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))\t1\t", "2\tPOLYGON ((10 0, 20 0, 20 10, 10 10, 10 0))\t2\t");
            Write("HGU", "!table", "OBJECTID:oid\tHGUID:integer\tHGUName:string(20)", "1\t1\tSand", "2\t2\tClay", "3\t3\tGravel");
            // Well 11 has two log rows and well 12 has one. The borehole tests start from these 3
            // rows, and the GP test expects one bore line per row.
            Write("BoreholeLog", "!table", "OBJECTID:oid\tWellID:integer\tTopElev:double\tBotElev:double\tHGUID:integer",
                "1\t11\t50\t40\t1", "2\t11\t40\t20\t2", "3\t12\t60\t45\t3");
            // The rows of feature 11 are stored out of date order (values 5, 3, 4). The grapher
            // test expects 3, 4, 5, which shows that the series is sorted by TSDateTime.
            Write("TimeSeries", "!table", "OBJECTID:oid\tFeatureID:integer\tTSTypeID:integer\tTSDateTime:date\tTSValue:double",
                "1\t11\t1\t2020-01-03 00:00:00\t5", "2\t11\t1\t2020-01-01 00:00:00\t3", "3\t11\t1\t2020-01-02 00:00:00\t4",
                "4\t12\t1\t2020-01-01 00:00:00\t10", "5\t12\t1\t2020-01-02 00:00:00\t20", "6\t12\t1\t2020-01-03 00:00:00\t60");
            // BoreLine has fields but no rows, so any bore line found later was made by a tool.
            Write("BoreLine", "!features polyline Z", "OBJECTID:oid\tShape:geometry\tWellID:integer\tHGUID:integer");
            // A 6 x 6 ASCII grid with 10-unit cells, where the cell in row r and column c holds
            // 100 - 2r - c. Row 0, column 0 holds 100 and row 5, column 5 holds 85, so values fall
            // towards the south and the east.
            File.WriteAllText(Path.Combine(Folder, "dem.asc"), "ncols 6\nnrows 6\nxllcorner 0\nyllcorner 0\ncellsize 10\nNODATA_value -9999\n" +
                string.Join("\n", Enumerable.Range(0, 6).Select(r => string.Join(" ", Enumerable.Range(0, 6).Select(c => 100 - 2 * r - c)))) + "\n");
            // The document's paths are relative to the folder. It lists the three feature classes
            // and the grid as layers, and the other tables as standalone tables.
            File.WriteAllText(Doc, "layer gw.gdb/Well.tab\nlayer gw.gdb/Zone.tab\nlayer gw.gdb/BoreLine.tab\nlayer dem.asc\n" +
                "table gw.gdb/HGU.tab\ntable gw.gdb/TimeSeries.tab\ntable gw.gdb/BoreholeLog.tab\n");
            // The document opens in the shared host, so every test that builds a GwData works on
            // its own copy. Tests that need other layers rewrite and reopen a document after this.
            TestHost.Host.OpenDocument(Doc);
        }

        internal string Doc => Path.Combine(Folder, "gw.mxd");

        /// <summary>
        /// Overwrites the whole table file. The lines are joined with newlines and end with one.
        /// </summary>
        internal void Write(string name, params string[] lines) =>
            File.WriteAllText(Path.Combine(Gdb, name + ".tab"), string.Join("\n", lines) + "\n");

        internal ITable Table(string name) => (ITable)ESRI.ArcGIS.StandIn.StandInData.OpenDataset(Path.Combine(Gdb, name + ".tab"));

        /// <summary>
        /// Returns one field's values in cursor order for the rows the where clause picks; an empty
        /// clause picks all rows. Geometries come back as WKT and other values as invariant-culture
        /// text, so 10.5 reads "10.5" whatever the machine's culture is, and a DBNull reads "".
        /// </summary>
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

    }

    /// <summary>The user before the host's windows: each step acts on the dialog with that title
    /// when it is the window on top (filling its controls, pressing its buttons); a dialog no step
    /// expects is written down and closed after a second, and every dialog after 30 seconds.</summary>
    internal sealed class User
    {
        /// <summary>
        /// Steps run strictly in the order they were added. A step runs only once it is the next
        /// step and its matcher accepts the window on top.
        /// </summary>
        readonly System.Collections.Generic.List<Tuple<Func<Form, bool>, Action<Form>>> m_steps =
            new System.Collections.Generic.List<Tuple<Func<Form, bool>, Action<Form>>>();
        /// <summary>
        /// Holds a description of each dialog acted on or closed, in order. Tests read the last one
        /// for a message's text, and Run's failed assertion prints all of them.
        /// </summary>
        internal readonly System.Collections.Generic.List<string> Seen = new System.Collections.Generic.List<string>();
        /// <summary>
        /// Instance members of any access, so that protected handlers such as OnClick and private
        /// fields can be reached by reflection.
        /// </summary>
        const System.Reflection.BindingFlags Members = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic;

        /// <summary>
        /// Matches by title prefix, so an empty title matches any window.
        /// </summary>
        internal User On(string title, Action<Form> act) => On(f => f.Text.StartsWith(title), act);

        internal User On(Func<Form, bool> dialog, Action<Form> act)
        {
            m_steps.Add(Tuple.Create(dialog, act));
            return this;
        }

        /// <summary>Fills the dialog's controls (name=value) and presses a button.</summary>
        internal User On(string title, string button, params string[] fills) => On(title, f =>
        {
            // Each fill is split at its first '=', so a value may itself contain '='. A null
            // button fills the dialog and leaves it open.
            foreach (string fill in fills) Fill(f, fill.Substring(0, fill.IndexOf('=')), fill.Substring(fill.IndexOf('=') + 1));
            if (button != null) Press(f, button);
        });

        /// <summary>
        /// Looks first for a descendant control with that name, then for a field of the form with
        /// that name. It returns null when neither exists or the found object is not a T.
        /// </summary>
        internal static T Get<T>(Control f, string name) where T : class =>
            f.Controls.Find(name, true).OfType<T>().FirstOrDefault() ?? f.GetType().GetField(name, Members)?.GetValue(f) as T;

        /// <summary>A text box's text, a combo box's item, a check box as a click sets it.</summary>
        internal static void Fill(Form f, string name, string value)
        {
            Control c = Get<Control>(f, name);
            if (c == null) throw new ArgumentException(f.Text + " has no control " + name);
            // A check box is toggled through OnClick, and only when its state differs from the
            // value, so its click handlers run as they would for a user. A value it already has
            // changes nothing.
            if (c is CheckBox check)
            {
                if (check.Checked != bool.Parse(value))
                    typeof(Control).GetMethod("OnClick", Members).Invoke(check, new object[] { EventArgs.Empty });
            }
            else if (c is ComboBox box && box.Items.Cast<object>().Any(i => box.GetItemText(i) == value))
            {
                // Picked as a user picks it: the choice is also committed.
                box.SelectedItem = box.Items.Cast<object>().First(i => box.GetItemText(i) == value);
                // Setting SelectedItem alone does not raise SelectionChangeCommitted; handlers
                // that wait for a user's commit need this call.
                typeof(ComboBox).GetMethod("OnSelectionChangeCommitted", Members).Invoke(box, new object[] { EventArgs.Empty });
            }
            else if (c is NumericUpDown number) number.Value = decimal.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
            else c.Text = value;
        }

        /// <summary>
        /// Mnemonic ampersands are removed, so "&amp;OK" matches "OK". First throws when there is
        /// no visible button with that text, which fails the step.
        /// </summary>
        internal static void Press(Form f, string button) =>
            All(f).OfType<Button>().First(b => b.Visible && b.Text.Replace("&", "") == button).PerformClick();

        /// <summary>
        /// All descendants depth-first: each control, then its children, before its next sibling.
        /// </summary>
        static System.Collections.Generic.IEnumerable<Control> All(Control c)
        {
            foreach (Control child in c.Controls)
            {
                yield return child;
                foreach (Control d in All(child)) yield return d;
            }
        }

        /// <summary>Chooses a file in the file dialog.</summary>
        internal User ChooseFile(string file) => On(f => f.Text == "Open" && All(f).Any(c => c is Label && c.Text == "File name:"), f =>
        {
            ComboBox name = All(f).OfType<ComboBox>().First(b => b.DropDownStyle == ComboBoxStyle.DropDown);
            // The file's folder first (the dialog may start in a folder this machine lacks), then the file.
            name.Text = Path.GetDirectoryName(file);
            Press(f, "Open");
            name.Text = Path.GetFileName(file);
            Press(f, "Open");
        });

        /// <summary>
        /// Runs the action on this thread while a 50 ms WinForms timer watches the open forms. The
        /// timer ticks only while messages are pumped, for example inside a modal dialog's loop,
        /// which is where the steps act.
        /// </summary>
        internal void Run(Action run)
        {
            // The host's automatic close time is saved and restored in the finally block, so a
            // failing test does not leave it at an hour.
            double wait = Dialogs.CloseAfter;
            // The host leaves the dialogs to the user (it would close them after that many seconds).
            Dialogs.CloseAfter = 3600;
            int step = 0;
            bool busy = false;
            DateTime start = DateTime.Now;
            var since = new System.Collections.Generic.Dictionary<Form, DateTime>();
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                var forms = Application.OpenForms.Cast<Form>().Where(x => x.Visible).ToList();
                // The window on top is the last visible modal form. If no form is modal, it is the
                // last visible form.
                Form top = forms.LastOrDefault(x => x.Modal) ?? forms.LastOrDefault();
                // While an action is queued, ticks do nothing, so the same dialog cannot match a
                // second step before the first one has run.
                if (top == null || busy) return;
                // Records when each form first came on top, for the one-second limit below.
                if (!since.ContainsKey(top)) since[top] = DateTime.Now;
                // After 30 seconds no step runs any more; every dialog is closed instead, and the
                // assertion at the end then fails.
                if (step < m_steps.Count && m_steps[step].Item1(top) && (DateTime.Now - start).TotalSeconds < 30)
                {
                    Action<Form> act = m_steps[step++].Item2;
                    Seen.Add(Dialogs.Describe(top));
                    busy = true;
                    // The action is queued rather than run inside the tick. busy is cleared before
                    // it runs, because pressing a button may open a nested modal dialog, and the
                    // timer must stay free to handle that dialog.
                    top.BeginInvoke(new Action(() => { busy = false; act(top); }));
                }
                else if ((DateTime.Now - since[top]).TotalSeconds > 1 || (DateTime.Now - start).TotalSeconds > 30)
                {
                    Seen.Add(Dialogs.Describe(top));
                    since.Remove(top);
                    top.BeginInvoke(new Action(top.Close));
                }
            };
            timer.Start();
            try { run(); }
            finally { timer.Stop(); Dialogs.CloseAfter = wait; }
            // Every step must have run. A dialog that never appeared, or one that appeared out of
            // order, leaves steps over.
            Assert.True(step == m_steps.Count, "dialogs seen: " + string.Join("\n", Seen));
        }
    }

    public class ArcHydroJobTests
    {
        static Host Host => TestHost.Host;

        /// <summary>
        /// Setup answers that graph the Well layer's HydroID against TimeSeries rows whose
        /// FeatureID matches, with date as x and value as y.
        /// </summary>
        static readonly string[] GrapherSetup = { "cbxSourceLayer=Well", "cbxSourceIDFld=HydroID", "cbxTSTable=TimeSeries",
            "cbxTSIDFld=FeatureID", "cbxTSDateFld=TSDateTime", "cbxTSValueFld=TSValue" };

        [Fact]
        public void TextImportInsertsEachCsvLineAsAPointWithItsAttributesAndHydroID()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "pts.csv");
            File.WriteAllText(csv, "X,Y,Elev,Name\n1000.5,2000.25,10.5,A\n1100,2100,11,B\n1200,2200,12.75,C\n");
            // Steps in the order the dialogs appear: the file dialog, wizard step 1 with a heading
            // row, step 2 with HydroIDs turned on, then the result message.
            var user = new User().ChooseFile(csv)
                .On("File Import Wizard - Step 1", "Next >", "m_togHeadingRow=true")
                .On("File Import Wizard - Step 2", "Finish", "m_togHydroID=true")
                .On("Text Import", "OK");
            user.Run(() => Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand"));
            // The last dialog seen is the Text Import message, which reports the count.
            Assert.Contains("3 features created.", user.Seen.Last());
            Assert.Equal(new[] { "A", "B", "C" }, data.Rows("Well", "Name", "OBJECTID > 2"));
            Assert.Equal(new[] { "10.5", "11", "12.75" }, data.Rows("Well", "Elev", "OBJECTID > 2"));
            Assert.Equal(new[] { "13", "14", "15" }, data.Rows("Well", "HydroID", "OBJECTID > 2"));
            // The point class has Z: its points are made Z aware with Z 0.
            Assert.Equal(new[] { "POINT Z (1000.5 2000.25 0)", "POINT Z (1100 2100 0)", "POINT Z (1200 2200 0)" }, data.Rows("Well", "Shape", "OBJECTID > 2"));
        }

        [Fact]
        public void TextImportIntoATableAddsRows()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "hgu.csv");
            // HGU starts with 3 rows, so the two new rows are the ones with OBJECTID 4 and 5.
            File.WriteAllText(csv, "HGUID,HGUName\n4,Silt\n5,Till\n");
            new User().ChooseFile(csv)
                .On("File Import Wizard - Step 1", "Next >", "m_togHeadingRow=true")
                .On("File Import Wizard - Step 2", "Finish", "m_cbxLayer=HGU")
                .On("Text Import", "OK")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand"));
            Assert.Equal(new[] { "Sand", "Clay", "Gravel", "Silt", "Till" }, data.Rows("HGU", "HGUName"));
            Assert.Equal(new[] { "4", "5" }, data.Rows("HGU", "HGUID", "OBJECTID > 3"));
        }

        [Fact]
        public void FlowDirectionAddsArrowsEveryNCellsAndClearRemovesThem()
        {
            new GwData();
            // The grid layer is selected, so the editor works on it.
            Host.Select("dem", "");
            new User().On("Flow Direction Editor", "Generate", "spinArrowSpacing=2").On("Flow Direction Editor", "Quit")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection"));
            // 3 x 3 arrows on the 6 x 6 grid, each a line and a head.
            Assert.Contains("graphics layer AHGW_FlowDirection: 18 element(s)", Host.Graphics());
            new User().On("Flow Direction Editor", "Clear", "spinArrowSpacing=1").On("Flow Direction Editor", "Quit")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection"));
            // Clear, even at another spacing, removes the whole graphics layer: no line of the
            // host's graphics listing mentions it.
            Assert.DoesNotContain(Host.Graphics(), l => l.Contains("AHGW_FlowDirection"));
        }

        [Fact]
        public void FlowDirectionAtSpacingOneTakesEachCellsOwnNorthAndSouthNeighbours()
        {
            var data = new GwData();
            // A valley across a 4 x 3 grid: heads 12, 10, 8, 10 by row; its floor (row 2) is flat.
            File.WriteAllText(Path.Combine(data.Folder, "valley.asc"), "ncols 3\nnrows 4\nxllcorner 0\nyllcorner 0\ncellsize 10\nNODATA_value -9999\n" +
                "12 12 12\n10 10 10\n8 8 8\n10 10 10\n");
            // A document with only the valley grid replaces the one GwData opened.
            File.WriteAllText(Path.Combine(data.Folder, "valley.mxd"), "layer valley.asc\n");
            Host.OpenDocument(Path.Combine(data.Folder, "valley.mxd"));
            Host.Select("valley", "");
            new User().On("Flow Direction Editor", "Generate", "spinArrowSpacing=1").On("Flow Direction Editor", "Quit")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection"));
            // 12 cells give 9 arrows here. The expected tails below have y 35, 25 and 5, the
            // centres of rows 0, 1 and 3, and none at y 15, the floor row.
            Assert.Contains("graphics layer AHGW_FlowDirection: 18 element(s)", Host.Graphics());
            // Rows 0 and 1 point south, row 3 north: each arrow's tail from its cell's centre.
            var arrows = ((CompositeGraphicsLayerClass)Host.Map.BasicGraphicsLayer).Layers.Single(l => l.Name == "AHGW_FlowDirection").Elements;
            Assert.Equal(new[] { "5 35 > 5 25", "15 35 > 15 25", "25 35 > 25 25", "5 25 > 5 15", "15 25 > 15 15", "25 25 > 25 15",
                "5 5 > 5 15", "15 5 > 15 15", "25 5 > 25 15" },
                arrows.OfType<LineElementClass>().Select(e => (ESRI.ArcGIS.Geometry.IPointCollection)e.Geometry)
                    .Select(p => string.Format("{0} {1} > {2} {3}", p.get_Point(0).X, p.get_Point(0).Y, Math.Round(p.get_Point(1).X, 9), Math.Round(p.get_Point(1).Y, 9))));
        }

        [Fact]
        public void HGUColorManagerSetsAUniqueValueRendererOnHGUIDAndKeepsItsSettings()
        {
            new GwData();
            // Setup opens HGU Setup, which points the manager at the HGU table and its ID and name
            // fields.
            new User().On("HGU Color Manager", "Setup")
                .On("HGU Setup", "OK", "cbxTable=HGU", "cbxIDField=HGUID", "cbxNameField=HGUName")
                // The colour of the second ID: its button, then red in the palette.
                .On("HGU Color Manager", f => User.Get<SourceGrid.Grid>(f, "m_gridData").Controls.OfType<ArcHydroGW.Controls.HGUColorButton>().ElementAt(1).PerformClick())
                .On("Color", f => f.Controls.OfType<Button>().First(b => b.BackColor == System.Drawing.Color.Red).PerformClick())
                .On("HGU Color Manager", "Apply")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand"));
            // Zone is the layer that carries HGUID, and it is the one expected to get the
            // renderer.
            var zone = (IGeoFeatureLayer)Host.FindLayer("Zone");
            var renderer = Assert.IsAssignableFrom<IUniqueValueRenderer>(zone.Renderer);
            Assert.Equal("HGUID", renderer.get_Field(0));
            // The three values match the HGU table's three rows, although the zones only use 1 and
            // 2.
            Assert.Equal(new[] { "1", "2", "3" }, Enumerable.Range(0, renderer.ValueCount).Select(i => renderer.get_Value(i)));
            var red = (ESRI.ArcGIS.Display.IRgbColor)((ESRI.ArcGIS.Display.ISimpleFillSymbol)renderer.get_Symbol("2")).Color;
            Assert.Equal(new[] { 255, 0, 0 }, new[] { red.Red, red.Green, red.Blue });
            // A second click applies the kept table and fields without a setup.
            zone.Renderer = null;
            new User().On("HGU Color Manager", "Apply").Run(() => Host.Run("ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand"));
            Assert.Equal(3, ((IUniqueValueRenderer)zone.Renderer).ValueCount);
        }

        [Fact]
        public void HGUColorManagerRendersOnTheChosenShortIntegerIDField()
        {
            var data = new GwData();
            // The ID field is a small integer. Aquifer uses only units 1 and 3, yet all three unit
            // IDs are expected.
            data.Write("Unit", "!table", "OBJECTID:oid\tUnitID:smallinteger\tUnitName:string(20)", "1\t1\tSand", "2\t2\tClay", "3\t3\tGravel");
            data.Write("Aquifer", "!features polygon", "OBJECTID:oid\tShape:geometry\tUnitID:smallinteger",
                "1\tPOLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))\t1", "2\tPOLYGON ((10 0, 20 0, 20 10, 10 10, 10 0))\t3");
            // The document is rewritten with just these two datasets and reopened, so no HGU table
            // or HGUID layer is there to fall back on.
            File.WriteAllText(data.Doc, "layer gw.gdb/Aquifer.tab\ntable gw.gdb/Unit.tab\n");
            Host.OpenDocument(data.Doc);
            new User().On("HGU Color Manager", "Setup")
                .On("HGU Setup", "OK", "cbxTable=Unit", "cbxIDField=UnitID", "cbxNameField=UnitName")
                .On("HGU Color Manager", "Apply")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand"));
            var renderer = Assert.IsAssignableFrom<IUniqueValueRenderer>(((IGeoFeatureLayer)Host.FindLayer("Aquifer")).Renderer);
            Assert.Equal("UnitID", renderer.get_Field(0));
            Assert.Equal(new[] { "1", "2", "3" }, Enumerable.Range(0, renderer.ValueCount).Select(i => renderer.get_Value(i)));
        }

        /// <summary>The borehole editor with the log table and the first well of the tree chosen,
        /// then the user's edits and the closing button.</summary>
        static void RunBoreholeEditor(Action<Form, SourceGrid.Grid> edit, string button) =>
            new User().On("Borehole Editor", f =>
            {
                User.Fill(f, "cbxBorelines", "BoreholeLog");
                var tree = User.Get<TreeView>(f, "treBoreholes");
                tree.SelectedNode = tree.Nodes[0].Nodes[0];
                edit(f, User.Get<SourceGrid.Grid>(f, "m_gridData"));
                User.Press(f, button);
            }).Run(() => Host.Run("ArcHydroGW.SubsurfaceAnalyst.Wells.BoreholeEditorCommand"));

        /// <summary>A click on a row of the grid, which selects it.</summary>
        static void ClickRow(SourceGrid.Grid grid, int row)
        {
            var flags = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public;
            var cell = (System.Drawing.Rectangle)typeof(SourceGrid.Grid).GetMethod("CellBounds", flags).Invoke(grid, new object[] { row, 1 });
            typeof(Control).GetMethod("OnMouseDown", flags).Invoke(grid, new object[] { new MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0) });
        }

        [Fact]
        public void BoreholeEditorStoresInsertedEditedAndDeletedLogRowsOnOKAndDiscardsThemOnCancel()
        {
            var data = new GwData();
            // After Cancel the log table keeps its 3 rows.
            RunBoreholeEditor((f, grid) => User.Press(f, "Insert"), "Cancel");
            Assert.Equal(3, data.Table("BoreholeLog").RowCount(null));
            RunBoreholeEditor((f, grid) => User.Press(f, "Insert"), "OK");
            Assert.Equal(new[] { "11", "11", "11" }, data.Rows("BoreholeLog", "WellID", "WellID = 11"));
            // The inserted row comes after well 11's two rows, with top 0.
            Assert.Equal(new[] { "50", "40", "0" }, data.Rows("BoreholeLog", "TopElev", "WellID = 11"));
            // The first log row's top edited, the inserted row selected and deleted.
            RunBoreholeEditor((f, grid) =>
            {
                // Grid row 1, column 1 is the first log row's TopElev, as the result 52.5 shows.
                // Row 3 is the row inserted by the OK run above.
                grid[1, 1].Value = 52.5;
                ClickRow(grid, 3);
                User.Press(f, "Delete");
            }, "OK");
            // Two rows remain for well 11: the edited first one and the untouched second.
            Assert.Equal(new[] { "52.5", "40" }, data.Rows("BoreholeLog", "TopElev", "WellID = 11"));
        }

        [Fact]
        public void AssignRelatedIdCopiesTheSourceFieldIntoTheSelectedTarget()
        {
            var data = new GwData();
            // The popup menu the tool shows takes this answer from the queue.
            ESRI.ArcGIS.ArcMapUI.CommandBarClass.PopupChoices.Enqueue("Assign Attribute");
            new User().On("Assign Related Identifier", "OK", "cbxSourceLayer=Well", "cbxSourceField=HydroID", "cbxTargetLayer=Zone", "cbxTargetField=WellID")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.General.AssignRelatedId", new[] { 15.0, 5.0 }, new[] { new[] { 300.0, 400.0, 2 } }));
            // Zone 1 keeps its empty WellID and zone 2 gets 12.
            Assert.Equal(new[] { "", "12" }, data.Rows("Zone", "WellID"));
        }

        [Fact]
        public void AssignRelatedIdAssignsAgainAfterTheFirstAssignment()
        {
            var data = new GwData();
            // Another tool first, so that this one is activated anew and shows its dialog.
            Host.Application.CurrentTool = null;
            ESRI.ArcGIS.ArcMapUI.CommandBarClass.PopupChoices.Enqueue("Assign Attribute");
            // One answer is queued for each assignment the clicks make.
            ESRI.ArcGIS.ArcMapUI.CommandBarClass.PopupChoices.Enqueue("Assign Attribute");
            // Zone 2 gets well 12; then zone 1 is selected and gets well 11.
            new User().On("Assign Related Identifier", "OK", "cbxSourceLayer=Well", "cbxSourceField=HydroID", "cbxTargetLayer=Zone", "cbxTargetField=WellID")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.General.AssignRelatedId", new[] { 15.0, 5.0 },
                    new[] { new[] { 300.0, 400.0, 2 }, new[] { 5.0, 5.0, 1 }, new[] { 100.0, 200.0, 2 } }));
            // Set back to none after the run, so the next run of the tool is activated anew as
            // this one was.
            Host.Application.CurrentTool = null;
            Assert.Equal(new[] { "11", "12" }, data.Rows("Zone", "WellID"));
        }

        [Fact]
        public void TimeSeriesGrapherGraphsTheClickedFeaturesSeriesSortedByDate()
        {
            new GwData();
            // The click at (300, 400) is on MW-2, whose HydroID is 12.
            new User().On("Time Series Grapher Setup", "OK", GrapherSetup)
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher", new[] { 300.0, 400.0 }));
            // The series goes to the graph the document shows (a new one when it has none).
            var graphs = (IDataGraphCollection)Host.Document;
            // The newest graph's last series is the one this click made.
            var series = ((DataGraphTClass)graphs.get_DataGraph(graphs.DataGraphCount - 1)).Series.Last();
            Assert.Equal("12", series.Name);
            // Spaces are removed, so both "FeatureID = 12" and "FeatureID=12" pass.
            Assert.Equal("FeatureID=12", series.WhereClause.Replace(" ", ""));
            Assert.Equal("TSDateTime", series.SortFields.Single().Key);
            // The graph window is shown; the user closes it.
            var shown = DataWindows();
            Assert.Contains(shown, w => w.DataGraphBase == graphs.get_DataGraph(graphs.DataGraphCount - 1));
            // Hiding the windows keeps them from staying on top when a later test's User looks for
            // dialogs.
            foreach (var w in shown) w.Show(false);
        }

        static System.Collections.Generic.List<IDataGraphWindow2> DataWindows()
        {
            var windows = ((ESRI.ArcGIS.Framework.IApplicationWindows)Host.Application).DataWindows;
            // Reset starts the enumeration from the first window; Next returns null after the last
            // one.
            windows.Reset();
            var shown = new System.Collections.Generic.List<IDataGraphWindow2>();
            for (object w = windows.Next(); w != null; w = windows.Next()) shown.Add((IDataGraphWindow2)w);
            return shown;
        }

        [Fact]
        public void TimeSeriesGrapherGraphsWhatItsSetupCommandChoseAndShowsAnErrorForAFeatureWithoutSeries()
        {
            new GwData();
            // A third well, HydroID 14, that has no rows in TimeSeries. Stopping the edit saves it
            // before the tool searches the layer.
            Host.CreateFeature("Well", "POINT Z (500 100 55)", new[] { "HydroID=14" });
            Host.StopEditing();
            // The Setup command's choices are kept and used by the tool's clicks below.
            new User().On("Time Series Grapher Setup", "OK", GrapherSetup)
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetupCommand"));
            // The tool's own setup dialog is cancelled: the clicks use the Setup command's choices.
            var user = new User().On("Time Series Grapher Setup", "Cancel").On("Error", "OK");
            user.Run(() =>
            {
                // Clicks at (100, 200) and (300, 400) hit wells 11 and 12; the one at (500, 100)
                // hits the new well 14, which has no series.
                Host.Run("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher", new[] { 100.0, 200.0 }, new[] { new[] { 300.0, 400.0, 1 }, new[] { 500.0, 100.0, 1 } });
                // Waits while the error message is up, so the User's timer can answer it before
                // Run returns.
                Host.WaitForWindows();
            });
            // The message is matched exactly as the host shows it.
            Assert.Contains("Selected feature has no time series vlaues in table Well", user.Seen.Last());
            // A new graph (the last) for the clicks: the earlier ones have no window shown.
            var state = Host.MapState();
            // The two lines after the last "data graph Well" heading in the host's state listing
            // are the series of the newest graph. Each shows its points in date order.
            var graph = state.Skip(state.FindLastIndex(l => l.StartsWith("data graph Well")) + 1).Take(2);
            Assert.Equal(new[] {
                "  series 11: where FeatureID=11, x TSDateTime, y TSValue: (2020-01-01 00:00:00 3), (2020-01-02 00:00:00 4), (2020-01-03 00:00:00 5)",
                "  series 12: where FeatureID=12, x TSDateTime, y TSValue: (2020-01-01 00:00:00 10), (2020-01-02 00:00:00 20), (2020-01-03 00:00:00 60)" }, graph);
            foreach (var w in DataWindows()) w.Show(false);
        }

        [Fact]
        public void BoreholeInsertWithoutALogTableDoesNothingAndAFieldWithoutALayerWarns()
        {
            var data = new GwData();
            // Without a log table Insert adds no row and throws nothing; Cancel closes the editor.
            File.WriteAllText(Path.Combine(data.Folder, "wells.mxd"), "layer gw.gdb/Well.tab\n");
            Host.OpenDocument(Path.Combine(data.Folder, "wells.mxd"));
            // The host writes its dialogs and errors to the console. The console is captured here
            // and restored in the finally block even if a run throws.
            var console = new StringWriter();
            TextWriter stdout = Console.Out;
            Console.SetOut(console);
            try
            {
                // Queued answers that the host's own dialogs take in order: Insert first, then
                // Cancel.
                Dialogs.Answers.Enqueue("Insert");
                Dialogs.Answers.Enqueue("Cancel");
                Host.Run("ArcHydroGW.SubsurfaceAnalyst.Wells.BoreholeEditorCommand");
                // No layer is selected: choosing a field shows a message, which is closed too.
                Dialogs.Fills.Add(new System.Collections.Generic.KeyValuePair<string, string>("cbxField", "Name"));
                Host.Run("ArcHydroGW.ArcHydro.Toolbar.DefinitionQueryCB");
                Host.WaitForWindows();
            }
            finally { Console.SetOut(stdout); }
            Assert.DoesNotContain("error:", console.ToString());
            // The warning's text is read from the captured log, where each dialog is written with
            // its title in brackets.
            Assert.Contains("dialog: [Warning] No layer selected", console.ToString());
        }

        /// <summary>The combo box of a tool control's window, as a user drops it down and picks an item.</summary>
        static void Pick(Control window, string name, string item)
        {
            // Single throws unless there is exactly one control with that name.
            var box = (ComboBox)window.Controls.Find(name, true).Single();
            typeof(ComboBox).GetMethod("OnDropDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(box, new object[] { EventArgs.Empty });
            box.SelectedItem = item;
        }

        [Fact]
        public void DefinitionQuerySetsTheSelectedLayersExpressionAndAllClearsIt()
        {
            new GwData();
            // The tool control acts on the selected layer, so Well is selected first.
            Host.Select("Well", "");
            var well = (IFeatureLayerDefinition)Host.FindLayer("Well");
            string chosen = null;
            // The host shows the tool control on a toolbar window of its own.
            new User().On("Definition Query", f =>
            {
                Pick(f, "cbxField", "Name");
                Pick(f, "cbDQ", "MW-2");
                // The expression is read right after MW-2 is picked, before All replaces it.
                chosen = well.DefinitionExpression;
                Pick(f, "cbDQ", "All");
                f.Close();
            }).Run(() => { Host.Run("ArcHydroGW.ArcHydro.Toolbar.DefinitionQueryCB"); Host.WaitForWindows(); });
            Assert.Equal("Name = 'MW-2'", chosen);
            Assert.Equal("", well.DefinitionExpression);
        }

        [Fact]
        public void DefinitionQueryOnASubtypeLayerFiltersByTheChosenFieldOrTheSubtypesCode()
        {
            var data = new GwData();
            // Kind is the subtype field, and code 2 is named Monitor. So picking Monitor is
            // expected to give "Kind = 2", not the name.
            data.Write("Pump", "!features point", "!subtypes Kind default=1 1=Supply;2=Monitor",
                "OBJECTID:oid\tShape:geometry\tKind:smallinteger\tName:string(20)", "1\tPOINT (1 1)\t1\tMW-1", "2\tPOINT (2 2)\t2\tMW-2");
            File.WriteAllText(data.Doc, "layer gw.gdb/Pump.tab\n");
            Host.OpenDocument(data.Doc);
            Host.Select("Pump", "");
            var pump = (IFeatureLayerDefinition)Host.FindLayer("Pump");
            string byName = null, byKind = null;
            new User().On("Definition Query", f =>
            {
                // Another field lists its own values; the subtype field lists the subtype names.
                Pick(f, "cbxField", "Name");
                Pick(f, "cbDQ", "MW-2");
                byName = pump.DefinitionExpression;
                Pick(f, "cbxField", "Kind");
                Pick(f, "cbDQ", "Monitor");
                byKind = pump.DefinitionExpression;
                f.Close();
            }).Run(() => { Host.Run("ArcHydroGW.ArcHydro.Toolbar.DefinitionQueryCB"); Host.WaitForWindows(); });
            Assert.Equal("Name = 'MW-2'", byName);
            Assert.Equal("Kind = 2", byKind);
        }

        [Fact]
        public void ModflowQueryFilterSetsTheLayerExpressionFromItsControlsAndKeepsTheOldOne()
        {
            var data = new GwData();
            // Three cells with different k and SPID values, so a wrong expression would not go
            // unnoticed.
            data.Write("Cell3D", "!features polygon", "OBJECTID:oid\tShape:geometry\tk:integer\tSPID:integer\tTotalTime:double",
                "1\tPOLYGON ((0 0, 1 0, 1 1, 0 0))\t1\t1\t10", "2\tPOLYGON ((0 0, 1 0, 1 1, 0 0))\t2\t1\t20", "3\tPOLYGON ((0 0, 1 0, 1 1, 0 0))\t3\t2\t20");
            // The text after "|" gives the layer a starting definition expression of k = 1.
            File.WriteAllText(data.Doc, "layer gw.gdb/Cell3D.tab | k = 1\n");
            Host.OpenDocument(data.Doc);
            Host.Select("Cell3D", "");
            var layer = (IFeatureLayerDefinition)Host.FindLayer("Cell3D");
            string kept = null;
            // The host polls the command's Enabled before the click: the filter reads the selected
            // layer's fields then, and puts its definition query back.
            new User().On("MODFLOW Query Filter", f =>
            {
                // Read when the filter's window is on top; it must still be the starting
                // expression then.
                kept = layer.DefinitionExpression;
                // sclK 3 and sclSPID 2 become "k = 3 AND SPID = 2".
                User.Fill(f, "sclK", "3");
                User.Fill(f, "sclSPID", "2");
                f.Close();
            }).Run(() => { Host.Run("ArcHydroGW.ModflowAnalyst.Toolbar.ToolbarFilter"); Host.WaitForWindows(); });
            Assert.Equal("k = 1", kept);
            Assert.Equal("k = 3 AND SPID = 2", layer.DefinitionExpression);
        }

        [Fact]
        public void AboutShowsItsFormAndRegisterRunsTheRefusingRegistrationProgram()
        {
            new GwData();
            var user = new User().On("About Arc Hydro Groundwater", "OK");
            // Messages are pumped on both sides of a short sleep, so the About form can show and
            // the timer can answer it before Run returns.
            user.Run(() => { Host.Run("ArcHydroGW.ArcHydro.Toolbar.AboutCommand"); Application.DoEvents(); System.Threading.Thread.Sleep(300); Application.DoEvents(); });
            // Exactly one dialog is seen. Its description starts with the title in brackets,
            // followed by the form's text.
            Assert.StartsWith("[About Arc Hydro Groundwater] Arc Hydro Groundwater Toolkit", user.Seen.Single());
            // The registration program is found in the install folder, the host's own.
            string cwd = Environment.CurrentDirectory;
            // The current folder is set to the folder the test program runs from, and restored
            // even if the command throws.
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            try { Host.Run("ArcHydroGW.ArcHydro.Toolbar.RegisterCommand"); }
            finally { Environment.CurrentDirectory = cwd; }
        }

        [Fact]
        public void GPLaunchersOpenTheToolDialogAndTheToolRunsFromIt()
        {
            var data = new GwData();
            // The tool dialog's parameters, named by their controls: points and bore lines, the
            // log table, and its ID, group, top and bottom fields.
            new User().On("CreateBoreLines", "OK", "in_points=Well", "point_id=HydroID", "in_borelines=BoreLine", "boreline_relatedid=WellID",
                "boreline_groupid=HGUID", "in_table=BoreholeLog", "table_relatedid=WellID", "table_groupid=HGUID", "table_top=TopElev", "table_bottom=BotElev")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_Borelines"));
            // One bore line per log row: 3.
            Assert.Equal(3, data.Table("BoreLine").RowCount(null));
            var tools = new[] { "AddToRasterSeries", "MakeTimeSeriesStatistics", "ImportGeoSectionFromXML", "ImportGeoVolumeFromXML",
                "CreateGroundwaterConfig", "OpenGroundwaterConfig", "ImportMODFLOWModel" };
            var user = new User();
            // One Cancel step per tool dialog, in the same order the launchers run below.
            foreach (string tool in tools) user.On(tool, "Cancel");
            user.Run(() =>
            {
                foreach (string launcher in new[] { "RasterSeries", "TsStats", "GeoSection", "GeoVolume", "CreateGWConfig", "OpenGWConfig" })
                    Host.Run("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_" + launcher);
                Host.Run("ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands.GPCommand_ImportModflowModel");
            });
            // Each description starts with "[title]", so the text between the first bracket and
            // ']' is the title. The titles must equal the tools in order, and any extra dialog
            // that was closed would make this fail.
            Assert.Equal(tools, user.Seen.Select(d => d.Substring(1, d.IndexOf(']') - 1)));
        }

        [Fact]
        public void TextImportStopsAtALineWithAnUnreadableCoordinate()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "bad.csv");
            // The second data line has "x" where X should be.
            File.WriteAllText(csv, "X,Y,Name\n1,2,A\nx,3,B\n4,5,C\n");
            var user = new User().ChooseFile(csv)
                .On("File Import Wizard - Step 1", "Next >", "m_togHeadingRow=true")
                .On("File Import Wizard - Step 2", "Finish")
                .On("", "OK");
            user.Run(() => Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand"));
            Assert.Contains("An error occurred in line 2.", user.Seen.Last());
            // The line before it is in; it and the lines after it are not.
            Assert.Equal(new[] { "A" }, data.Rows("Well", "Name", "OBJECTID > 2"));
        }

        [Fact]
        public void TextImportLeavesTheMissingColumnsOfAShortLineEmpty()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "short.csv");
            // The second data line has only X and Y.
            File.WriteAllText(csv, "X,Y,Elev,Name\n1,2,7.5,A\n3,4\n");
            new User().ChooseFile(csv)
                .On("File Import Wizard - Step 1", "Next >", "m_togHeadingRow=true")
                .On("File Import Wizard - Step 2", "Finish")
                .On("Text Import", "OK")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand"));
            // The short line still becomes a point, with an empty Name.
            Assert.Equal(new[] { "A", "" }, data.Rows("Well", "Name", "OBJECTID > 2"));
            Assert.Equal(new[] { "POINT Z (1 2 0)", "POINT Z (3 4 0)" }, data.Rows("Well", "Shape", "OBJECTID > 2"));
        }

        [Fact]
        public void TextImportKeepsAValueEqualToTheNoDataValueWhenTheNoDataFlagIsOff()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "nodata.csv");
            // -999 is an Elev value. Wizard step 2 is left as it is, so the no-data flag stays
            // off.
            File.WriteAllText(csv, "X,Y,Elev,Name\n1,2,-999,A\n");
            new User().ChooseFile(csv)
                .On("File Import Wizard - Step 1", "Next >", "m_togHeadingRow=true")
                .On("File Import Wizard - Step 2", "Finish")
                .On("Text Import", "OK")
                .Run(() => Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand"));
            Assert.Equal(new[] { "-999" }, data.Rows("Well", "Elev", "OBJECTID > 2"));
        }

        [Fact]
        public void TextImportLeavesOutALineWhoseValueDoesNotFitItsField()
        {
            var data = new GwData();
            string csv = Path.Combine(data.Folder, "text.csv");
            // "high" cannot fill the double field Elev, so line B is the one expected to be
            // missing.
            File.WriteAllText(csv, "X,Y,Elev,Name\n1,2,7.5,A\n3,4,high,B\n5,6,8,C\n");
            var user = new User().ChooseFile(csv)
                .On("File Import Wizard - Step 1", "Next >", "m_togHeadingRow=true")
                .On("File Import Wizard - Step 2", "Finish")
                .On("Text Import", "OK");
            user.Run(() => Host.Run("ArcHydroGW.ArcHydro.Import.TextImportCommand"));
            // The count leaves the skipped line out: 2 of 3.
            Assert.Contains("2 features created.", user.Seen.Last());
            Assert.Equal(new[] { "A", "C" }, data.Rows("Well", "Name", "OBJECTID > 2"));
            Assert.Equal(new[] { "7.5", "8" }, data.Rows("Well", "Elev", "OBJECTID > 2"));
        }
    }
}
