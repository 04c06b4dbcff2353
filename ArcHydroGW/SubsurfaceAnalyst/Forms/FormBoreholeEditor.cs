/*
 * Edits borehole log rows for wells. The user picks a point well layer and a standalone log table
 * from the current map (IMxApplication) or scene (ISxApplication) document, and the layer's wells
 * fill a tree. Selecting a well loads the table rows whose WellID equals that well's HydroID into
 * m_BoreLineRows. That list feeds the grid, whose row i + 1 shows list item i, and both paint
 * panels. Grid changes, inserts and deletes are written to the table inside edit sessions that
 * StartEditingCurrentWorkspace opens on first need and records in m_Workspaces. OK saves those
 * sessions if they hold edits, and Cancel stops them without saving.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;

using SourceGrid;
using SourceGrid.Cells;
using SourceGrid.Cells.Views;
using SourceGrid.Cells.Controllers;

using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Controls;

using ArcHydroGW.DataClasses;
using System.Drawing;

namespace ArcHydroGW.SubsurfaceAnalyst.Forms
{
	/// <summary>
	/// Dialog for viewing and editing the borehole log intervals of the wells in a well layer.
	/// It receives the hosting application in the constructor.
	/// </summary>
	public class FormBoreholeEditor : System.Windows.Forms.Form
	{
        /// <summary>
        /// Number of major scale divisions requested over the well's full elevation span;
        /// GetMajorMinorScaleTix turns it into a tick spacing.
        /// </summary>
        private int m_NumMajorDefault = 5;
        /// <summary>
        /// Number of minor divisions over the same span; with the major default of 5 it gives the
        /// integer ratio 20 / 5 = 4 that GetMajorMinorScaleTix uses as minspacing.
        /// </summary>
        private int m_NumMinorDefault = 20;

        /// <summary>
        /// Hosting application; its Document is cast to IMxDocument or ISxDocument to reach the map
        /// or scene that layers and tables are listed from.
        /// </summary>
        private ESRI.ArcGIS.Framework.IApplication m_application;
        /// <summary>
        /// IRow objects of the log table for the selected well, in cursor order; list index i is
        /// shown in grid row i + 1, and StoreEdits and OnBtnDelete rely on that pairing.
        /// </summary>
        ArrayList m_BoreLineRows;
        /// <summary>
        /// IWorkspace objects that StartEditingCurrentWorkspace has recorded, each at most once; OK
        /// and Cancel stop the edit operation and the session on every entry.
        /// </summary>
        ArrayList m_Workspaces;
        /// <summary>
        /// Feature of the selected well, or null when no valid node is selected; supplies the
        /// HydroID for inserted rows and the X/Y shown above the grid.
        /// </summary>
        ESRI.ArcGIS.Geodatabase.IFeature m_Well;
        /// <summary>
        /// Set to true by the Changed event of either grid editor.
        /// </summary>
        bool m_Changed;
        /// <summary>
        /// Shared editors: one instance serves every TopElev/BotElev cell and the other every HGUID
        /// cell, so their key filters and Changed handlers apply grid-wide.
        /// </summary>
        SourceGrid.Cells.Editors.TextBoxNumeric m_dblEditor;
        SourceGrid.Cells.Editors.TextBoxNumeric m_intEditor;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox groupBoreholes;
		private System.Windows.Forms.ComboBox cbxWellLayer;
		private System.Windows.Forms.Label labelWellLayer;
		private System.Windows.Forms.TreeView treBoreholes;
		private System.Windows.Forms.GroupBox groupHGU;
        private System.Windows.Forms.Panel panelHGUTix;
		private System.Windows.Forms.GroupBox groupContacts;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
		private ArcHydroGW.Controls.NumEditBox edtY;
		private System.Windows.Forms.Label labelY;
		private ArcHydroGW.Controls.NumEditBox edtX;
		private System.Windows.Forms.Label labelX;
		private System.Windows.Forms.Button btnDelete;
		private System.Windows.Forms.Button btnInsert;
        private SourceGrid.Grid m_gridData;
        private System.Windows.Forms.ComboBox cbxBorelines;
        private System.Windows.Forms.Label labelVerticalMeasurments;
        private System.Windows.Forms.ImageList imageListBoreholes;
        private System.Windows.Forms.Panel panelProfile;
        private System.Windows.Forms.ToolTip toolTipDelete;
        private System.Windows.Forms.ToolTip toolTipInsert;
        private System.Windows.Forms.ToolTip toolTipTree;

        /// <summary>
        /// Support the retrieval and setting of an application.
        /// </summary>
        public FormBoreholeEditor(ESRI.ArcGIS.Framework.IApplication a_app)
        {
            InitializeComponent();

            m_application = a_app;
            m_BoreLineRows = new ArrayList();
            m_Workspaces = new ArrayList();
            m_Well = null;
            m_Changed = false;
            CenterToParent();

            // The double editor filters keys through CheckDouble and flags m_Changed on any edit;
            // the int editor below does the same with CheckInteger.
            m_dblEditor = new SourceGrid.Cells.Editors.TextBoxNumeric(typeof(double));
            m_dblEditor.KeyPress += new System.Windows.Forms.KeyPressEventHandler(CheckDouble);
            m_dblEditor.Changed += new EventHandler(dblEditor_Changed);

            m_intEditor = new SourceGrid.Cells.Editors.TextBoxNumeric(typeof(int));
            m_intEditor.KeyPress += new System.Windows.Forms.KeyPressEventHandler(CheckInteger);
            m_intEditor.Changed += new EventHandler(intEditor_Changed);

            // No ramp yet and a size of -1, so the first SetupColorRamp call builds a ramp unless
            // the table's largest HGUID is itself -1.
            m_pColorRamp = null;
            m_nMaxColorRampSize = -1;
        }

        /// <summary>
        /// The application reference is dropped when the form is finalized; the application object
        /// is shared with the command that opened the form, so it is not released.
        /// </summary>
        ~FormBoreholeEditor()
        {
            if (m_application != null)
            {
                m_application = null;
            }
        }

        /// <summary>
        /// Lists the names of the focus map's or scene's feature layers whose shape type equals
        /// a_type. It then selects the first entry, or disables the box when none match; an
        /// application that is neither kind leaves the box empty and disabled.
        /// </summary>
        private void FillLayerComboBox(ComboBox a_box, esriGeometryType a_type)
        {
            a_box.Items.Clear();
            if (m_application is IMxApplication)
            {
                IMxDocument pMxDoc = m_application.Document as IMxDocument;
                for (int i = 0; i < pMxDoc.FocusMap.LayerCount; i++)
                {
                    ILayer pLayer;
                    pLayer = pMxDoc.FocusMap.get_Layer(i);
                    AddLayerToCbx(pLayer, a_box, a_type);
                }

                // Decrements the COM wrapper count for the document once the loop has finished
                // reading its layers.
                Marshal.ReleaseComObject(pMxDoc);
            }
            else if (m_application is ISxApplication)
            {
                ISxDocument pSxDoc = m_application.Document as ISxDocument;
                for (int i = 0; i < pSxDoc.Scene.LayerCount; i++)
                {
                    ILayer pLayer;
                    pLayer = pSxDoc.Scene.get_Layer(i);
                    AddLayerToCbx(pLayer, a_box, a_type);
                }

                Marshal.ReleaseComObject(pSxDoc);
            }

            // Setting SelectedIndex raises SelectedIndexChanged, but the well box listens to
            // SelectionChangeCommitted, which only a user's choice raises, so OnLoad fills the
            // tree itself.
            if (a_box.Items.Count > 0)
            {
                a_box.SelectedIndex = 0;
            }
            else
            {
                a_box.Enabled = false;
            }
        }

        /// <summary>
        /// Refreshes the combo box of standalone tables
        /// </summary>
        private void FillTableComboBox(ComboBox a_box)
        {
            a_box.Items.Clear();

            if (m_application is IMxApplication)
            {
                IMxDocument pMxDoc = m_application.Document as IMxDocument;

                // The focus map is cast to IStandaloneTableCollection to reach the tables that are
                // not layers.
                IStandaloneTableCollection psaTabCollection =
                    (IStandaloneTableCollection)pMxDoc.FocusMap;

                for (int i = 0; i < psaTabCollection.StandaloneTableCount; i++)
                {
                    IStandaloneTable pTabStd = psaTabCollection.get_StandaloneTable(i);
                    AddTableToCbx(pTabStd as ESRI.ArcGIS.Geodatabase.ITable, a_box);
                }

                Marshal.ReleaseComObject(pMxDoc);
            }
            else if (m_application is ISxApplication)
            {
                ISxDocument pSxDoc = m_application.Document as ISxDocument;

                IStandaloneTableCollection psaTabCollection =
                    (IStandaloneTableCollection)pSxDoc.Scene;

                for (int i = 0; i < psaTabCollection.StandaloneTableCount; i++)
                {
                    IStandaloneTable pTabStd = psaTabCollection.get_StandaloneTable(i);
                    AddTableToCbx(pTabStd as ESRI.ArcGIS.Geodatabase.ITable, a_box);
                }

                Marshal.ReleaseComObject(pSxDoc);
            }

            // For cbxBorelines this assignment raises SelectedIndexChanged and so runs OnCbxTable,
            // which builds the color ramp for the chosen table.
            if (a_box.Items.Count > 0)
            {
                a_box.SelectedIndex = 0;
            }
            else
            {
                a_box.Enabled = false;
            }
        }

        /// <summary>
        /// Adds the layer's name to the combo box if it is a feature layer of the given shape type
        /// </summary>
        private void AddLayerToCbx(ILayer a_Layer, ComboBox a_box, esriGeometryType a_type)
        {
            // discard everything that is not a featur layer
            //
            if (a_Layer is IFeatureLayer)
            {
                IFeatureLayer pFeatLyr = a_Layer as IFeatureLayer;

                // Only feature layers whose class geometry matches a_type are listed; the combo
                // shows the layer name, which LayersAndTables.GetLayerFromName later resolves from
                // cbxWellLayer.Text.
                if (pFeatLyr.FeatureClass.ShapeType == a_type)
                {
                    a_box.Items.Add(pFeatLyr.Name);
                }
            }
        }

        /// <summary>
        /// Adds the table's name to the combo box
        /// </summary>
        private void AddTableToCbx(ESRI.ArcGIS.Geodatabase.ITable a_Table, ComboBox a_box)
        {
            // Tables that do not implement IDataset have no name to list and are skipped.
            IDataset pDS = a_Table as IDataset;
            if (pDS != null)
            {
                a_box.Items.Add(pDS.Name);
            }
        }

        /// <summary>
        /// Fills the treeview control from the selected well layer
        /// </summary>
        private void FillBoreholeTreeCtl()
        {
            // Rebuilds the tree from scratch under one root node labeled Boreholes; the root's
            // text does not parse as an OID, so selecting it leaves no well loaded.
            treBoreholes.Nodes.Clear();
            ILayer pLayer;
            TreeNode n1 = treBoreholes.Nodes.Add("Boreholes");

            LayersAndTables layNtabs = new LayersAndTables();
            pLayer = layNtabs.GetLayerFromName(cbxWellLayer.Text, m_application);

            if (pLayer != null)
                AddWellsToControl(pLayer, n1);

            treBoreholes.ExpandAll();


            // Repaint the scale and profile panels, which draw whatever m_BoreLineRows currently
            // holds.
            panelHGUTix.Invalidate();
            panelProfile.Invalidate();
        }

        /// <summary>
        /// Adds wells of the passed in layer to the passed in tree node
        /// </summary>
        private void AddWellsToControl(ILayer a_WellLayer, TreeNode a_node)
        {
            // Each well becomes one child node named by its OID, with the HydroID appended when
            // that field exists; GetOID later reads the OID back from the text before the first
            // space.
            if (a_WellLayer is IFeatureLayer)
            {
                IFeatureLayer pLay = a_WellLayer as IFeatureLayer;

                int HydroID = pLay.FeatureClass.FindField("HydroID");
                IQueryFilter qFilter = null;
                if (HydroID != -1)
                {
                    qFilter = new QueryFilterClass();
                    qFilter.WhereClause = "HydroID IS NOT NULL";
                }

                // Every feature of the layer is visited in cursor order, including features whose
                // HydroID is null.
                IFeatureCursor pCursor = pLay.Search(null, false);
                IFeature pFeat = pCursor.NextFeature();
                string szName;

                while (pFeat != null)
                {
                    szName = pFeat.OID.ToString();

                    if (HydroID != -1)
                    {
                        // If the HydroID value cannot be converted to an int, for example when it
                        // is null, the exception is swallowed and the node shows only the OID.
                        // Example: OID 17 with HydroID 305 gives the text "17 (HydroID:  305)".
                        try
                        {
                            object obj;
                            obj = pFeat.get_Value(HydroID);
                            int id = Convert.ToInt32(obj);
                            szName = szName + " (HydroID:  " + id + ")";
                        }
                        catch (Exception)
                        { }
                    }

                    a_node.Nodes.Add(szName);
                    pFeat = pCursor.NextFeature();
                }
            }
        }

        /// <summary>
        /// Returns the rows of a_BorelineTable whose WellID equals the well's HydroID, in cursor
        /// order. The list is empty when either field is missing. Any exception, such as the (int)
        /// cast failing on a null or non-integer HydroID, ends the scan and returns the rows
        /// gathered so far.
        /// </summary>
        private ArrayList GetBoreLineRowsOfWell(IFeature a_Well, ITable a_BorelineTable)
        {
            int HydroID;
            ArrayList aList = new ArrayList();
            try
            {
                int iWellIDofWellTable = a_Well.Fields.FindField("HydroID");
                int iWellIDofBoreLineTable = a_BorelineTable.FindField("WellID");

                if (iWellIDofWellTable != -1 && iWellIDofBoreLineTable != -1)
                {
                    HydroID = (int)a_Well.get_Value(iWellIDofWellTable);
                    ICursor pCsr;
                    IQueryFilter pQueryFilter = new QueryFilterClass();
                    // The HydroID is concatenated as a number, so HydroID 305 gives the clause
                    // "WellID = 305".
                    pQueryFilter.WhereClause = "WellID = " + HydroID;
                    pCsr = a_BorelineTable.Search(pQueryFilter, false);
                    IRow pRow = pCsr.NextRow();

                    while (pRow != null)
                    {
                        aList.Add(pRow);
                        pRow = pCsr.NextRow();
                    }
                }
            }
            catch (System.Exception)
            { }

            return aList;
        }

        /// <summary>
        /// Paints the elevation axis for the selected well: a vertical line near the right edge,
        /// major ticks 6 pixels wide with their elevation drawn as text at the left, and unlabeled
        /// minor ticks 2 pixels wide. Ticks are scaled so that maxz is at the top and minz at the
        /// bottom. The method always returns true.
        /// </summary>
        bool DisplayHGUScaleArea(ref PaintEventArgs e)
        {
            SolidBrush brushText = new SolidBrush(System.Drawing.Color.Black);
            SolidBrush bkgrndBrush = new SolidBrush(System.Drawing.Color.LightGray);
            Pen cntPen = new Pen(System.Drawing.Color.Black);
            int topMargin = 0;
            cntPen.Width = 1;
            PointF tP = new PointF(0.0f, 0.0f);
            Font aFont = new Font("Courier New", 8);

            // The clip rectangle's width and height are used as the drawing extent, and the axis
            // runs 7 pixels in from its right side.
            Rectangle displayClip = e.ClipRectangle;
            int width = displayClip.Width;
            int height = displayClip.Height;
            double offset = width - 7;
            int numMultiples = 0;
            String disText;
            PointF p1, p2;


            // Paint Background in light grey
            e.Graphics.FillRectangle(bkgrndBrush, 0, 0, width, height);
            p1 = new PointF(0.0f, 0.0f);
            p2 = new PointF(0.0f, 0.0f);

            if (m_BoreLineRows.Count > 0) // are there any boreholes that need to be displayed
            {
                double maxz, minz, zscale, rowheight;
                // Both panels scale against the same limits, so a tick at elevation z lines up
                // with the profile rectangle edges at z.
                GetBorelineZLimits(out maxz, out minz);
                zscale = maxz - minz;
                
                int majorTix, minorTix;
                // Worked example: minz = -37 and maxz = 12 give zscale = 49, a major spacing of 5
                // and a minor spacing of 1.
                GetMajorMinorScaleTix(zscale, out majorTix, out minorTix, m_NumMajorDefault, m_NumMinorDefault);
                // Integer division truncates toward zero, so -37 starts at 5 * (int)(-7.4) = -35,
                // just above minz. A positive minz such as 13 starts at 5 * 2 = 10, below minz, so
                // that tick lands past the bottom of the panel.
                numMultiples = majorTix * (int)(minz / majorTix);

                // Ticks run up to the integer part of maxz; with maxz = 12 the major ticks are
                // -35, -30, and so on up to 10.
                while ((numMultiples) <= (int)maxz) 
                {
                    // A zero span, where all elevations are equal, puts every tick at the top edge
                    // instead of dividing by zero.
                    if (Math.Abs(zscale - 0.0) < .00001)
                    {
                        rowheight = 0;
                    }
                    else
                    {
                        // Fraction of the height measured down from the top; in the example, tick
                        // -35 sits at (12 + 35) / 49, about 0.96 of the height.
                        rowheight = (maxz - (numMultiples)) / zscale;
                    }
                    
                    p1.X = (float)(offset - 3);
                    p1.Y = (float)(height * rowheight + topMargin);
                    p2.X = (float)(offset + 3);
                    p2.Y = (float)(height * rowheight + topMargin);
                    e.Graphics.DrawLine(cntPen, p1, p2);

                    // The label's top-left corner is placed at the tick, so the text hangs just
                    // below its tick.
                    disText = string.Format("{0}", numMultiples);
                    tP.X = 2;
                    tP.Y = (float)(height * rowheight + topMargin);
                    e.Graphics.DrawString(disText, aFont, brushText, tP);

                    numMultiples = numMultiples + majorTix;
                }

                // Minor ticks start the same way from a multiple of minorTix and are drawn over
                // the same range without labels.
                numMultiples = minorTix * (int)(minz / minorTix);

                while ((numMultiples) <= (int)maxz)
                {
                    if (Math.Abs(zscale - 0.0) < .00001)
                    {
                        rowheight = 0;
                    }
                    else
                    {
                        rowheight = (maxz - (numMultiples)) / zscale;
                    }

                    p1.X = (float)(offset - 1);
                    p1.Y = (float)(height * rowheight + topMargin);
                    p2.X = (float)(offset + 1);
                    p2.Y = (float)(height * rowheight + topMargin);
                    e.Graphics.DrawLine(cntPen, p1, p2);

                    numMultiples = numMultiples + minorTix;
                }

                // The axis line spans the full height at x = offset, between the left and right
                // ends of the ticks.
                p1.X = (float)offset;
                p1.Y = (float)topMargin;
                p2.X = (float)offset;
                p2.Y = (float)(height + topMargin);
                e.Graphics.DrawLine(cntPen, p1, p2);
            }
            return true;
        }

        /// <summary>
        /// Gets the highest top and the lowest bottom elevation of the borelines of the currently selected well
        /// </summary>
        private void GetBorelineZLimits(out double a_maxz, out double a_minz)
        {
            // Starts at the opposite infinities so the first value read replaces each limit; if no
            // row has the fields, the limits stay infinite.
            a_maxz = double.NegativeInfinity;
            a_minz = double.PositiveInfinity;
            // Any exception ends the scan silently, leaving the limits found in the rows read
            // before it.
            try
            {
                IRow currentRow;
                int ndxTop, ndxBottom;
                double top = 0.0;
                double bottom = 0.0;


                for (int i = 0; i < m_BoreLineRows.Count; i++)
                {
                    currentRow = (IRow)m_BoreLineRows[i];
                    ndxTop = currentRow.Fields.FindField("TopElev");
                    ndxBottom = currentRow.Fields.FindField("BotElev");

                    // bInitializedTop is reset for every row and tells the bottom branch whether
                    // this row's top was a real value.
                    bool bInitializedTop = false;
                    object o;
                    if (ndxTop != -1)
                    {
                        // A null top counts as 0 and still takes part in the maximum.
                        o = currentRow.get_Value(ndxTop);
                        if (o is System.DBNull)
                        { top = 0.0; }
                        else
                        {
                            top = Convert.ToDouble(o);
                            bInitializedTop = true;
                        }
                        a_maxz = (top > a_maxz) ? top : a_maxz;
                    }
                    if (ndxBottom != -1)
                    {
                        o = currentRow.get_Value(ndxBottom);
                        // A null bottom is read as 0, or as the row's own top when that top is a
                        // real value below zero. A row with top -12 and no bottom yields -12, and
                        // one with top 30 yields 0.
                        if (o is System.DBNull)
                        {
                            bottom = 0.0;
                            if (bInitializedTop) {
                                bottom = top < 0 ? top : 0.0;
                            }
                        }
                        else
                        {
                            bottom = Convert.ToDouble(o);
                        }
                        a_minz = (bottom < a_minz) ? bottom : a_minz;
                    }
                }
            } catch (System.Exception) { }
        }

        /// <summary>
        /// Reads one row's TopElev into a_maxz and BotElev into a_minz. A missing field, a null
        /// value or an exception leaves that value at 0, and unlike GetBorelineZLimits a null
        /// bottom is not derived from the top.
        /// </summary>
        private void GetRowZLimits(IRow a_Row, out double a_maxz, out double a_minz)
        {

            int ndxTop = a_Row.Fields.FindField("TopElev");
            int ndxBottom = a_Row.Fields.FindField("BotElev");
            a_maxz = 0.0;
            a_minz = 0.0;

            try
            {
                if (ndxTop != -1)
                {
                    object o = a_Row.get_Value(ndxTop);
                    if (!(o is System.DBNull))
                    {
                        a_maxz = Convert.ToDouble(o);
                    }
                }
                if (ndxBottom != -1)
                {
                    object o = a_Row.get_Value(ndxBottom);
                    if (!(o is System.DBNull))
                    {
                        a_minz = Convert.ToDouble(o);
                    }
                }
            }
            catch (System.Exception)
            { }
        }

		/// <summary>
		/// Picks a major and a minor tick spacing for an elevation span, aiming for a major spacing
		/// that is a whole multiple of the minor one.
		/// </summary>
		private void GetMajorMinorScaleTix(double depth, out int majorjump, out int minorjump, 
                                           int nummajor, int numminor)
		{
			// A zero count is raised to 1 so the division by nummajor below cannot fail.
			if (nummajor == 0) 
				nummajor = 1;   // nummajor is number of major count divisions

			int iter=0;
			// Integer ratio of minor to major divisions, 4 with the defaults; a ratio of 0 is
			// replaced by 10. It bounds how far the minor spacing may shrink.
			int minspacing = numminor / nummajor; // numminor is number of minor count divisions

			if (minspacing == 0) minspacing = 10;

			majorjump = GetScaleJump(depth, nummajor);
			minorjump = GetScaleJump(depth, numminor);

            // Each pass halves the minor spacing; if that drops below majorjump / (1.5 *
            // minspacing), the minor spacing becomes a fifth of the major. The loop ends when the
            // major is a multiple of the minor or after 100 passes. Example with the defaults and
            // depth 75: major 15 and minor 2 give 15 % 2 = 1, so the minor halves to 1. That is
            // below 15 / 6 = 2.5, so it becomes 3, and 15 % 3 = 0 ends the loop.
            while (  (majorjump % minorjump  > 0) && (iter < 100))  // while major isn't a multiple of minor
			{
                iter++;
				minorjump = minorjump / 2;   // ready the minor for jump down
				if (minorjump < majorjump / (minspacing * 1.5))
				{
					minorjump = majorjump/5;
				}
			}
		}
		
		/// <summary>
		/// Divides depth into numtix parts and rounds one part down to a step whose size grows with
		/// it: multiples of 2 below 5, of 5 below 20, of 10 below 50, of 50 below 200, and of 100
		/// above. Results under 1, including those from a zero or negative depth, become 1.
		/// Example: 49 / 5 = 9.8 falls in the band of 5 and gives 5.
		/// </summary>
		private int GetScaleJump (double depth, int numtix)
		{
			int jump = 1;
			double nthdepth;
			nthdepth = depth / numtix;

			if (nthdepth < 5)
			{   jump = ((int)(nthdepth / 2))   * 2;}
			else if (nthdepth < 20)
			{   jump = ((int)(nthdepth / 5))   * 5;}
			else if (nthdepth < 50)
			{   jump = ((int)(nthdepth / 10))  * 10;}
			else if (nthdepth < 200)
			{   jump = ((int)(nthdepth / 50))  * 50;}
			else // large log
			{	jump = ((int)(nthdepth / 100)) * 100; } 
                // don't accept a jump less than 1
			if (jump < 1) jump = 1;

			return jump;
		}


        /// <summary>
        /// Paints one rectangle per log row across the panel width, from the row's top to its
        /// bottom elevation, on the same scale as the scale panel. Each is filled with the ramp
        /// color of its HGUID, or a cycling fallback color when it has none, and outlined in black.
        /// The method always returns true.
        /// </summary>
        bool DisplayHGUProfile(ref PaintEventArgs e)
        {
            int i, width, height;
            SolidBrush grayBrsh = new SolidBrush(Color.LightGray);
            SolidBrush colBrsh;
            Pen blkPen = new Pen(Color.Black);
            blkPen.Width = 1;

            Rectangle displayClip = e.ClipRectangle;
            width = displayClip.Width;
            height = displayClip.Height;

            // Paint Background in light grey
            e.Graphics.FillRectangle(grayBrsh, 0, 0, width, height);

            if (m_BoreLineRows.Count > 0) // are there any boreholes that need to be displayed
            {
                double maxz, minz, zscale;
                GetBorelineZLimits(out maxz, out minz);
                zscale = maxz - minz;

                for (i = 0; i < m_BoreLineRows.Count; i++)
                {
                    double top, bottom, toprel, botrel;
                    IRow currentRow = (IRow)m_BoreLineRows[i];
                    GetRowZLimits(currentRow, out top, out bottom);

                    // When all elevations are equal, every rectangle collapses to zero height at
                    // the top.
                    if (Math.Abs(zscale - 0.0) < .000001)
                    {
                        toprel = 0;
                        botrel = 0;
                    }
                    else
                    {
                        // Fractions of the height measured down from maxz: with maxz 12 and minz
                        // -37, a row from 0 to -10 spans about 0.24 to 0.45 of the height.
                        toprel = (maxz - top) / zscale;
                        botrel = (maxz - bottom) / zscale;
                    }

                    try
                    {
                        // A missing HGUID field, a null value, or a value that is not a boxed int
                        // (so the cast throws) all fall back to GetDummySolidBrush, indexed by row
                        // so that adjacent rows differ.
                        int HGIDF = currentRow.Fields.FindField("HGUID");

                        if (HGIDF != -1)
                        {
                            object o = currentRow.get_Value(HGIDF);

                            if (o is System.DBNull)
                            {
                                colBrsh = GetDummySolidBrush(i);
                            }
                            else
                            {
                                int HGUID = (int)currentRow.get_Value(HGIDF);
                                colBrsh = new SolidBrush(GetColorFromHGUID(HGUID));
                            }
                        }
                        else
                        {
                            colBrsh = GetDummySolidBrush(i);                            
                        }
                    }
                    catch(System.Exception )
                    {
                        colBrsh = GetDummySolidBrush(i);
                    }

                    // Fill first, then outline; the outline is one pixel narrower so its right
                    // edge stays inside the panel.
                    e.Graphics.FillRectangle(colBrsh, 0, (float)(height * toprel), (float)(width), (float)(height * (botrel - toprel)));
                    e.Graphics.DrawRectangle(blkPen, 0, (float)(height * toprel), (float)(width) - 1, (float)(height * (botrel - toprel)));                    
                }
            }

            return true;
        }

        /// <summary>
        /// Method that fires when user selects a different Borehole in the tree.
        /// </summary>
        private void TreeSelection()
        {
            try
            {
                LayersAndTables LT_tables = new LayersAndTables();
                ILayer pLayer;
                ITable pTable = null;

                IFeatureLayer pFeatLyr;
                IFeatureCursor pCursor;
                IQueryFilter pQFilter;
                IFeature pFeature = null;

                // The current well and rows are cleared first, so every early return and every
                // swallowed exception leaves nothing selected and the grid and panels empty.
                m_Well = null;
                m_BoreLineRows.Clear();
                int HydroID;

                // Get the currently selected borehole
                //
                //              Well Selected from Well Layer
                if (treBoreholes.SelectedNode != null)
                {
                    TreeNode currentNode = treBoreholes.SelectedNode;
                    int nodeIndex = currentNode.Index;  // what index this node?
                    String szName = currentNode.Text;   // the ID# of the node that is the borehole name

                    // Both the layer and the log table are looked up by the names currently shown
                    // in the two combo boxes.
                    pLayer = LT_tables.GetLayerFromName(cbxWellLayer.Text, m_application);
                    pTable = LT_tables.GetTableFromName(cbxBorelines.Text, m_application);

                    if (null == pLayer) return;
                    if (null == pTable) return;
                    pFeatLyr = pLayer as IFeatureLayer;
                    if (null == pFeatLyr) return;
                    if (null == pFeatLyr.FeatureClass) return;
                    // The number parsed from the node text is the feature's OID, not its HydroID,
                    // and it is matched against the class's OID field; the root node fails to
                    // parse and returns here.
                    if (!GetOID(szName,out HydroID)) return;
                    pQFilter = new QueryFilterClass();
                    pQFilter.WhereClause = pFeatLyr.FeatureClass.OIDFieldName + " = " + HydroID;
                    
                    // find the selected well
                    pCursor = pFeatLyr.Search(pQFilter, false);
                    pFeature = pCursor.NextFeature();
                    if (null == pFeature) return;
                }

                // Reached with a null feature only when no tree node is selected.
                if ((pFeature != null) && (pTable != null))
                {
                    m_Well = pFeature;
                    // Assigns a new list object rather than filling the old one, so any earlier
                    // reference to the old list no longer follows the selection.
                    m_BoreLineRows = GetBoreLineRowsOfWell(pFeature, pTable);
                }
            }
            catch (System.Exception) { }
        }

        /// <summary>
        /// Returns the integer before the first space of a node text, or the whole text when it has
        /// no space: "17 (HydroID:  305)" gives 17, while "Boreholes" gives false.
        /// </summary>
        private bool GetOID(string szName, out int nOID)
        {
            int index = -1;
            for (int i = 0; i < szName.Length; ++i)
            {
                if (szName[i] == ' ')
                {
                    index = i;
                    // Setting i to the length stops the loop at the first space.
                    i = szName.Length;
                }
            }
            if (index != -1)
            {
                szName = szName.Substring(0, index);
            }
            
            // Make the string a number
            if (!Int32.TryParse(szName, out nOID))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Uses the rows stored in the class to fill the source grid
        /// </summary>
        private void InitializeGrid()
        {
            // Add the columns  -- There will always be four
            int numColumns = 4;
            
            // Initialize the grid's properties
            m_gridData.BorderStyle = BorderStyle.FixedSingle;
            // Column 0 is a fixed row-header column holding each row's OID. Row 0 holds the column
            // headers, so data row i + 1 belongs to m_BoreLineRows[i].
            m_gridData.FixedColumns = 1;
            m_gridData.RowsCount = 1 + m_BoreLineRows.Count;
            m_gridData.ColumnsCount = numColumns;
            m_gridData.AutoStretchColumnsToFitWidth = true;
            m_gridData.Columns[0].Width = 50;
            m_gridData.Columns[0].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;

            // Disable editing of Location in map coordinates
            edtX.Enabled = false;
            // The well location is shown read-only; it comes from the feature's shape in
            // FillGridData.
            edtY.Enabled = false;

            m_gridData[0, 0] = new SourceGrid.Cells.ColumnHeader("OID");
            m_gridData[0, 1] = new SourceGrid.Cells.ColumnHeader("TopElev");
            m_gridData[0, 2] = new SourceGrid.Cells.ColumnHeader("BotElev");
            m_gridData[0, 3] = new SourceGrid.Cells.ColumnHeader("HGUID");

            // Rows are selected, as the designer sets and as Delete reads them.
            m_gridData.SelectionMode = GridSelectionMode.Row;

            m_gridData.Columns[1].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;
            m_gridData.Columns[2].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;
            m_gridData.Columns[3].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;

            // Fill the grid itself
            if (m_BoreLineRows.Count > 0)
            {
                // The body rows come from FillGridData, which also runs on every tree selection
                // and every insert.
                FillGridData();
            }
        }

        /// <summary>
        /// Fills the grid data from the internal array m_BoreLineRows
        /// </summary>
        private void FillGridData()
        {
            int i;

            int topindex = -1, botindex = -1, HGUIDindex = -1;
            int OIDindex = -1;
            IRow pRow;

            double x, y;

            // The well's X and Y are shown when its shape passes the point check; otherwise both
            // boxes are cleared.
            if (GetContactInfo(out x, out y))
            {
                edtX.Text = x.ToString();
                edtY.Text = y.ToString();
            }
            else
            {
                edtX.Text = ""; 
                edtY.Text = "";
            }

            // All body rows are removed before rebuilding, so an empty selection leaves only the
            // header row.
            if (m_gridData.RowsCount > 1)
            {
                m_gridData.Rows.RemoveRange(1, m_gridData.RowsCount - 1);
            }
        
            // we can assume at least one row in borelines;
            if (m_BoreLineRows.Count > 0) 
            {
                // Field indexes are read once from the first row and used for all rows, since
                // every row comes from the same table.
                pRow = (IRow)m_BoreLineRows[0];
                topindex = pRow.Fields.FindField("TopElev");
                botindex = pRow.Fields.FindField("BotElev");
                HGUIDindex = pRow.Fields.FindField("HGUID");
                // The OID column is filled only when the row has an object ID; otherwise the
                // header cell shows 0.
                if (pRow.HasOID)
                {
                    ITable pTable = pRow.Table;
                    if (pTable != null)
                    {
                        string OIDfield = pTable.OIDFieldName;
                        OIDindex = pTable.Fields.FindField(OIDfield);
                    }
                }
            }
            else return;

            SourceGrid.Cells.Views.Cell cellView = new SourceGrid.Cells.Views.Cell();
            cellView.BackColor = m_gridData.BackColor;

            for (i = 0; i < m_BoreLineRows.Count; i++)
            {
                pRow = (IRow)m_BoreLineRows[i];
                m_gridData.Rows.Insert(i + 1);

                string topstr = "";
                string botstr = "";
                string OIDstr = "";
                string HGUIDstr = "";

                // Each value goes through ToString and TryParse with the current culture, and a
                // null value gives an empty string that is shown as 0. StoreEdits reads stored
                // values the same way, so an untouched cell compares equal.
                if (OIDindex != -1) { OIDstr = pRow.get_Value(OIDindex).ToString(); }
                if (topindex != -1)
                {
                    topstr = pRow.get_Value(topindex).ToString();
                }
                if (botindex != -1)
                {
                    botstr = pRow.get_Value(botindex).ToString();
                }
                if (HGUIDindex != -1)
                {
                    HGUIDstr = pRow.get_Value(HGUIDindex).ToString();                    
                }

                int oid;
                if (!Int32.TryParse(OIDstr, out oid))
                {
                    oid = 0;
                }


                double topelev;
                if (!Double.TryParse(topstr, out topelev))
                {
                    topelev = 0.0;
                }
                double  botelev;
                if (!Double.TryParse(botstr, out  botelev))
                {
                     botelev = 0.0;
                }
                int HGUID;
                if (!Int32.TryParse(HGUIDstr, out HGUID))
                {
                    HGUID = 0;
                }

                // Cells are typed double and int; StoreEdits casts their Value back to exactly
                // those types.
                m_gridData[i + 1, 0] = new SourceGrid.Cells.RowHeader(oid);
                
                m_gridData[i + 1, 1] = new SourceGrid.Cells.Cell(topelev, typeof(double));
                m_gridData[i + 1, 1].Editor = m_dblEditor;
                
                m_gridData[i + 1, 2] = new SourceGrid.Cells.Cell(botelev, typeof(double));
                m_gridData[i + 1, 2].Editor = m_dblEditor;

                m_gridData[i + 1, 3] = new SourceGrid.Cells.Cell(HGUID, typeof(int));
                m_gridData[i + 1, 3].Editor = m_intEditor;

            }
        }

        private void intEditor_Changed(Object sender, EventArgs e)
        {
            m_Changed = true;
        }

        private void dblEditor_Changed(Object sender, EventArgs e)
        {
            m_Changed = true;
        }

        /// <summary>
        /// Initializes the UI controls upon loading
        /// </summary>
        private void OnLoad(object sender, System.EventArgs e)
        {
            // Order matters: both combo boxes must be filled before the tree, which reads
            // cbxWellLayer.Text, and before the grid is set up.
            FillLayerComboBox(cbxWellLayer,esriGeometryType.esriGeometryPoint);
            FillTableComboBox(cbxBorelines);
            FillBoreholeTreeCtl();
            InitializeGrid();
        }

        /// <summary>
        /// Code that runs when the OK (apply) button is invoked on the form.
        /// </summary>
        private void OnClkOK(object sender, System.EventArgs e)
        {
            // Pending grid values are written before the sessions are closed, since StoreEdits may
            // itself open one.
            StoreEdits();
            // Setting DialogResult on a modal form closes it once this handler returns.
            this.DialogResult = DialogResult.OK;
            // Each recorded workspace has its edit operation ended and its session stopped, saving
            // only when HasEdits reports changes.
            for (int i = 0; i < m_Workspaces.Count; i++)
            {
                IWorkspace pWork;
                pWork = (IWorkspace)m_Workspaces[i];
                IWorkspaceEdit pWorkspaceEdit = (IWorkspaceEdit)pWork;
                pWorkspaceEdit.StopEditOperation();
                bool bHaveEdits = false;
                pWorkspaceEdit.HasEdits(ref bHaveEdits);
                if (bHaveEdits)
                {
                    pWorkspaceEdit.StopEditing(true);
                }
                else
                {
                    pWorkspaceEdit.StopEditing(false);
                }
            }
        }

        /// <summary>
        /// Code that is invoked when the cancel button is pressed on the form.
        /// </summary>
        private void OnClkCancel(object sender, System.EventArgs e)
        {
            // Stops every recorded session without saving. This discards grid edits already stored
            // and rows inserted or deleted in this dialog.
            this.DialogResult = DialogResult.Cancel;
            for (int i = 0; i < m_Workspaces.Count; i++)
            {
                IWorkspace pWork;
                pWork = (IWorkspace)m_Workspaces[i];
                IWorkspaceEdit pWorkspaceEdit = (IWorkspaceEdit)pWork;
                pWorkspaceEdit.StopEditOperation();
                bool bHaveEdits = false;
                pWorkspaceEdit.HasEdits(ref bHaveEdits);
                
                pWorkspaceEdit.StopEditing(false);
            }

        }

        /// <summary>
        /// Runs only on a user's choice, because SelectionChangeCommitted is not raised when code
        /// sets SelectedIndex.
        /// </summary>
        private void OnWellCbxChanged(object sender, System.EventArgs e)
        {
            FillBoreholeTreeCtl();
        }

        private void PaintHGUScale(object sender, PaintEventArgs e)
        {
            DisplayHGUScaleArea(ref e);
        }

        private void PaintBorelineProfile(object sender, PaintEventArgs e)
        {
            DisplayHGUProfile(ref e);
        }

        private void OnTreeSelectionChanged(object sender, TreeViewEventArgs e)
        {
            // Order matters: StoreEdits must run while the grid and m_BoreLineRows still hold the
            // previous well, since it pairs grid row i + 1 with list item i. Once TreeSelection
            // replaces the list, that pairing no longer holds.
            if (m_gridData.RowsCount > 1)
            {
                StoreEdits();
            }
            TreeSelection();
            // The ramp is rebuilt only if the table's largest HGUID differs from the size of the
            // last successful build.
            SetupColorRamp();

            panelHGUTix.Invalidate();
            panelProfile.Invalidate();

            FillGridData();
        }

        private void OnBtnInsert(object sender, EventArgs e)
        {
            // Pending grid values are stored first because FillGridData below rebuilds every cell
            // from the rows.
            if (m_gridData.RowsCount > 1)
            {
                StoreEdits();
            }

            LayersAndTables LT_tables = new LayersAndTables();
            ITable pTable;
            IRow pRow;
            // The edit session is opened before the row is created in the table.
            StartEditingCurrentWorkspace();
            pTable = LT_tables.GetTableFromName(cbxBorelines.Text, m_application);
            if (pTable == null)
                return;
            pRow = pTable.CreateRow();

            // The new row's WellID is the selected well's HydroID, or -1 when no well is selected;
            // its elevations and HGUID start at 0.
            int HydroID = GetHydroIDFromWell(m_Well);
            double topval = 0.0;
            double botval = 0.0;
            int HGUID = 0;


            int iWellID = pTable.FindField("WellID");
            int iTopElev = pTable.FindField("TopElev");
            int iBotElev = pTable.FindField("BotElev");
            int iHGUID = pTable.FindField("HGUID");

            // Fields missing from the table are skipped; a failing set_Value silently stops the
            // remaining assignments, and the row is still stored.
            try
            {
                if (iWellID != -1)
                {
                    pRow.set_Value(iWellID, HydroID);
                }
                if (iTopElev != -1)
                {
                    pRow.set_Value(iTopElev, topval);
                }
                if (iBotElev != -1)
                {
                    pRow.set_Value(iBotElev, botval);
                }
                if (iHGUID != -1)
                {
                    pRow.set_Value(iHGUID, HGUID);
                }
            }
            catch (System.Exception)
            { }

            pRow.Store();
            // Appended last, matching the new last grid row that FillGridData creates.
            m_BoreLineRows.Add(pRow);

            FillGridData();

        }

        /// <summary>
        /// Deletes every selected grid row and its table row at once, inside the edit session; the
        /// table row stays deleted unless Cancel discards the session.
        /// </summary>
        private void OnBtnDelete(object sender, EventArgs e)
        {
            StartEditingCurrentWorkspace();
            // Walks from the last row upward so that removing a row never shifts rows still to be
            // checked; row 0 is the header and is skipped. Grid row i maps to list index i - 1.
            for (int i = m_gridData.RowsCount - 1; i > 0; --i)
            {
                if (m_gridData.Selection.IsSelectedRow(i))
                {
                    m_gridData.Rows.Remove(i);
                    IRow pRow = (IRow)m_BoreLineRows[i - 1];
                    m_BoreLineRows.RemoveAt(i - 1);
                    pRow.Delete();
                }
            }
        }

        /// <summary>
        /// Returns the well's HydroID, or -1 when a_Well is null or has no HydroID field; the field
        /// value must be a boxed int for the cast to succeed.
        /// </summary>
        private int GetHydroIDFromWell(IFeature a_Well)
        {
            int HydroID = -1;
            if (a_Well == null) return HydroID;
            
            int fldID = a_Well.Fields.FindField("HydroID");
            if (fldID != -1)
            {
                HydroID = (int)a_Well.get_Value(fldID);
            }

            return HydroID;
        }

        public void DEBUG()
        {
        }

        /// <summary>
        /// Writes grid values back to the log rows. For each row it reads the stored values the
        /// same way FillGridData did, compares them with the grid cells, and sets only the fields
        /// that differ. It requires grid row i + 1 to show m_BoreLineRows[i] and the grid to have
        /// at least as many body rows as the list.
        /// </summary>
        public void StoreEdits()
        {
            int i;

            int topindex = -1, botindex = -1, HGUIDindex = -1;
            IRow pRow;

            if (m_BoreLineRows.Count > 0)
            {
                // Indexes from the first row serve all rows, as in FillGridData.
                pRow = (IRow)m_BoreLineRows[0];
                topindex = pRow.Fields.FindField("TopElev");
                botindex = pRow.Fields.FindField("BotElev");
                HGUIDindex = pRow.Fields.FindField("HGUID");
            }
            else return;

            for (i = 0; i < m_BoreLineRows.Count; i++)
            {
                bool dirty = false;
                pRow = (IRow)m_BoreLineRows[i];
                string topstr="";
                string botstr="";
                string HGUIDstr="";

                if (topindex != -1)
                {
                    topstr = pRow.get_Value(topindex).ToString();
                }
                if (botindex != -1)
                {
                    botstr = pRow.get_Value(botindex).ToString();
                }
                if (HGUIDindex != -1)
                {
                    HGUIDstr = pRow.get_Value(HGUIDindex).ToString();
                }

                double topelev;
                if (!Double.TryParse(topstr, out topelev))
                {
                    topelev = 0.0;
                }
                double botelev;
                if (!Double.TryParse(botstr, out botelev))
                {
                    botelev = 0.0;
                }
                int HGUID;
                if (!Int32.TryParse(HGUIDstr, out HGUID))
                {
                    HGUID = 0;
                }
                
                // These Value casts rely on the cells having been created as double and int in
                // FillGridData.
                double dblx = (double)m_gridData[i + 1, 1].Value;
                double dblb = (double)m_gridData[i + 1, 2].Value;

                int intWID = (int)m_gridData[i + 1, 3].Value;


                // HGUID must match exactly, but elevations count as changed only beyond 0.00001,
                // so a stored 100.0 with a grid value of 100.000004 is left alone. A null stored
                // value reads as 0, so a grid value of 0 leaves it null.
                if (HGUIDindex != -1 && intWID != HGUID)
                {
                    // The session is started only when a field actually changes; later calls
                    // return at once because the workspace is already recorded.
                    StartEditingCurrentWorkspace();
                    pRow.set_Value(HGUIDindex, intWID);
                    dirty = true;
                }

                if (topindex != -1 && Math.Abs(dblx - topelev) > .00001)
                {
                    StartEditingCurrentWorkspace();
                    pRow.set_Value(topindex, dblx);
                    dirty = true;
                }
                if (botindex != -1 && Math.Abs(dblb - botelev) > .00001)
                {
                    StartEditingCurrentWorkspace();
                    pRow.set_Value(botindex, dblb);
                    dirty = true;
                }
                // Store runs once per changed row, after all of its fields have been set.
                if (dirty)
                {
                    pRow.Store();
                }
            }
        }

        /// <summary>
        /// On first need, opens an edit session and an edit operation on the log table's workspace.
        /// It records the workspace so that later calls return at once.
        /// </summary>
        private void StartEditingCurrentWorkspace()
        {
            ITable pTable;
            LayersAndTables LT_tables = new LayersAndTables();
            pTable = LT_tables.GetTableFromName(cbxBorelines.Text, m_application);
            if (pTable == null)
                return;
            IDataset pDS = pTable as IDataset;
            IWorkspace pWork = pDS.Workspace;
            int nWorkIdx;
            bool found = false;
            for (nWorkIdx = 0; nWorkIdx < m_Workspaces.Count; nWorkIdx++)
            {
                IWorkspace pTempWork = (IWorkspace)m_Workspaces[nWorkIdx];
                // Workspaces are compared by reference.
                if (pTempWork == pWork)
                    found = true;
            }
            if (found)
                return;
            // The workspace is recorded even when it is already being edited. In that case no
            // session is started here, yet OK and Cancel still stop its operation and session.
            m_Workspaces.Add(pWork);
            IWorkspaceEdit pWorkspaceEdit = (IWorkspaceEdit)pWork;
            if (!pWorkspaceEdit.IsBeingEdited())
            {
                // StartEditing(true) opens the session with undo and redo enabled, and the single
                // edit operation then spans every change until OK or Cancel.
                pWorkspaceEdit.StartEditing(true);
                pWorkspaceEdit.StartEditOperation();
            }
        }

        /// <summary>
        /// Returns the X and Y of the selected well's shape as a point, or false with both values
        /// at 0 when no well is selected or its shape is neither a point nor a multipoint.
        /// </summary>
        private bool GetContactInfo(out double xcontact, out double ycontact)
        {
            xcontact = 0.0; ycontact = 0.0;

            if (m_Well != null)
            {
                IGeometry pGeom = m_Well.Shape;
                if (pGeom.GeometryType == esriGeometryType.esriGeometryPoint ||
                    pGeom.GeometryType == esriGeometryType.esriGeometryMultipoint)
                {
                    IPoint pPoint = pGeom as IPoint;
                    xcontact = pPoint.X;
                    ycontact = pPoint.Y;
                    return true;
                }
                return false;
            }
            return false;
        }


        /// <summary>
        /// Builds a random color ramp with a_size + 1 colors, so indexes 0 through a_size, the
        /// largest HGUID, can each get a color. For a given size the fixed seed yields the same
        /// colors on every build. The ramp is stored, or null on failure, and the method returns
        /// whether creation succeeded.
        /// </summary>
        private bool ColorRamp(int a_size)
        {
            bool success;
            IRandomColorRamp rclrRamp = new RandomColorRampClass();
            // Hue, value and saturation bounds limit the range the random colors are drawn from.
            rclrRamp.StartHue = 5;
            rclrRamp.EndHue = 225;
            rclrRamp.MinValue = 33;
            rclrRamp.MaxValue = 90;
            rclrRamp.MinSaturation = 25;
            rclrRamp.MaxSaturation = 65;
            rclrRamp.Size = a_size + 1;
            rclrRamp.Seed = 42;
            rclrRamp.CreateRamp(out success);

            if (success)
            {
                m_pColorRamp = rclrRamp;
            }
            else
            {
                m_pColorRamp = null;
            }
            return success;
        }

        /// <summary>
        /// Maps an HGUID to its ramp color. It returns black when there is no ramp, when the id
        /// exceeds the ramp size, or when get_Color throws.
        /// </summary>
        private Color GetColorFromHGUID(int a_id)
        {
            if (m_pColorRamp == null) return Color.Black;
            if (m_pColorRamp.Size < a_id) return Color.Black;

            IColor pColor = null;
            try
            {
                pColor = m_pColorRamp.get_Color(a_id);
            }
            catch (System.Exception)
            {
                pColor = null;
                return Color.Black;
            }
            // The ramp color's RGB value supplies red, green and blue, and its Transparency is
            // used as the alpha channel.
            Color topaint = Color.FromArgb(pColor.RGB);
            int nAlpha = pColor.Transparency;
            Color nc = Color.FromArgb(nAlpha, (int)topaint.R, (int)topaint.G, (int)topaint.B);
            return nc;
        }

        /// <summary>
        /// Returns the largest non-null HGUID in the selected log table using a statistics cursor.
        /// It returns 0 when the table or field is missing or any call fails.
        /// </summary>
        private int GetMaxTableHGUIDValue()
        {
            try
            {
                LayersAndTables LT_tables = new LayersAndTables();
                ITable pTable = null;

                pTable = LT_tables.GetTableFromName(cbxBorelines.Text, m_application);
                if (pTable == null)
                    return 0;
                if (pTable.FindField("HGUID") == -1)
                    return 0;
                IQueryFilter pQueryFilter = new QueryFilterClass();
                pQueryFilter.WhereClause = "[HGUID] IS NOT NULL";
                ICursor pCsr = pTable.Search(pQueryFilter, false);
                IDataStatistics pDataStats = new DataStatisticsClass();
                pDataStats.Field = "HGUID";
                pDataStats.Cursor = pCsr;
                ESRI.ArcGIS.esriSystem.IStatisticsResults pStatsRes = pDataStats.Statistics;
                double dblMax = pStatsRes.Maximum;
                int nMax = Convert.ToInt32(dblMax);
                return nMax;
            }
            catch (System.Exception)
            {
                return 0;
            }
        }

        private void SetupColorRamp()
        {

            int newMax = GetMaxTableHGUIDValue();
            // Rebuilds only when the maximum changes. A failed build leaves the ramp null but
            // keeps the old size, so a later call retries only if the maximum differs from the
            // last successful size.
            if (newMax != m_nMaxColorRampSize)
            {
                if (ColorRamp(newMax))
                {
                    m_nMaxColorRampSize = newMax;
                }
            }
        }

        /// <summary>
        /// Ramp used by GetColorFromHGUID, and the largest HGUID it was built for; the size stays
        /// -1 until the first successful build.
        /// </summary>
        private IRandomColorRamp m_pColorRamp;
        private int m_nMaxColorRampSize;

        /// <summary>
        /// When HGUID is not set, we use these brushes for display for now.
        /// </summary>
        private SolidBrush GetDummySolidBrush(int idx)
        {
            SolidBrush blk = new SolidBrush(Color.Black);
            SolidBrush sky = new SolidBrush(Color.Teal);
            SolidBrush rd = new SolidBrush(Color.Red);
            SolidBrush bl = new SolidBrush(Color.Blue);

            SolidBrush ret;
            // Cycles black, blue, teal and red by index, so row 5 is blue; four new brushes are
            // created on each call.
            switch (idx%4)
            {
                case 0: ret = blk; break;
                case 1: ret = bl; break;
                case 2: ret = sky; break;
                case 3: ret = rd; break;
                default: ret = rd; break;
            }

            return ret;
        }

        /// <summary>
        /// A new log table selection refits the ramp to that table's HGUID range.
        /// </summary>
        private void OnCbxTable(object sender, System.EventArgs e)
        {
            SetupColorRamp();
        }

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormBoreholeEditor));
            this.groupBoreholes = new System.Windows.Forms.GroupBox();
            this.cbxBorelines = new System.Windows.Forms.ComboBox();
            this.labelVerticalMeasurments = new System.Windows.Forms.Label();
            this.cbxWellLayer = new System.Windows.Forms.ComboBox();
            this.labelWellLayer = new System.Windows.Forms.Label();
            this.treBoreholes = new System.Windows.Forms.TreeView();
            this.imageListBoreholes = new System.Windows.Forms.ImageList(this.components);
            this.groupHGU = new System.Windows.Forms.GroupBox();
            this.panelProfile = new System.Windows.Forms.Panel();
            this.panelHGUTix = new System.Windows.Forms.Panel();
            this.groupContacts = new System.Windows.Forms.GroupBox();
            this.btnDelete = new System.Windows.Forms.Button();
            this.btnInsert = new System.Windows.Forms.Button();
            this.m_gridData = new SourceGrid.Grid();
            this.edtY = new ArcHydroGW.Controls.NumEditBox();
            this.labelY = new System.Windows.Forms.Label();
            this.edtX = new ArcHydroGW.Controls.NumEditBox();
            this.labelX = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.toolTipInsert = new System.Windows.Forms.ToolTip(this.components);
            this.toolTipDelete = new System.Windows.Forms.ToolTip(this.components);
            this.toolTipTree = new System.Windows.Forms.ToolTip(this.components);
            this.groupBoreholes.SuspendLayout();
            this.groupHGU.SuspendLayout();
            this.groupContacts.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoreholes
            // 
            this.groupBoreholes.Controls.Add(this.cbxBorelines);
            this.groupBoreholes.Controls.Add(this.labelVerticalMeasurments);
            this.groupBoreholes.Controls.Add(this.cbxWellLayer);
            this.groupBoreholes.Controls.Add(this.labelWellLayer);
            this.groupBoreholes.Controls.Add(this.treBoreholes);
            this.groupBoreholes.Location = new System.Drawing.Point(13, 13);
            this.groupBoreholes.Name = "groupBoreholes";
            this.groupBoreholes.Size = new System.Drawing.Size(359, 221);
            this.groupBoreholes.TabIndex = 0;
            this.groupBoreholes.TabStop = false;
            this.groupBoreholes.Text = "Boreholes";
            // 
            // cbxBorelines
            // 
            this.cbxBorelines.FormattingEnabled = true;
            this.cbxBorelines.Location = new System.Drawing.Point(119, 186);
            this.cbxBorelines.Name = "cbxBorelines";
            this.cbxBorelines.Size = new System.Drawing.Size(228, 21);
            this.cbxBorelines.TabIndex = 7;
            this.cbxBorelines.SelectedIndexChanged += new System.EventHandler(this.OnCbxTable);
            // 
            // labelVerticalMeasurments
            // 
            this.labelVerticalMeasurments.AutoSize = true;
            this.labelVerticalMeasurments.Location = new System.Drawing.Point(7, 189);
            this.labelVerticalMeasurments.Name = "labelVerticalMeasurments";
            this.labelVerticalMeasurments.Size = new System.Drawing.Size(106, 13);
            this.labelVerticalMeasurments.TabIndex = 6;
            this.labelVerticalMeasurments.Text = "BoreholeLog  (Table)";
            // 
            // cbxWellLayer
            // 
            this.cbxWellLayer.FormattingEnabled = true;
            this.cbxWellLayer.Location = new System.Drawing.Point(119, 165);
            this.cbxWellLayer.Name = "cbxWellLayer";
            this.cbxWellLayer.Size = new System.Drawing.Size(228, 21);
            this.cbxWellLayer.TabIndex = 2;
            this.cbxWellLayer.SelectionChangeCommitted += new System.EventHandler(this.OnWellCbxChanged);
            // 
            // labelWellLayer
            // 
            this.labelWellLayer.AutoSize = true;
            this.labelWellLayer.Location = new System.Drawing.Point(7, 168);
            this.labelWellLayer.Name = "labelWellLayer";
            this.labelWellLayer.Size = new System.Drawing.Size(110, 13);
            this.labelWellLayer.TabIndex = 1;
            this.labelWellLayer.Text = "Wells (Point Features)";
            // 
            // treBoreholes
            // 
            this.treBoreholes.ImageIndex = 0;
            this.treBoreholes.ImageList = this.imageListBoreholes;
            this.treBoreholes.Location = new System.Drawing.Point(7, 20);
            this.treBoreholes.Name = "treBoreholes";
            this.treBoreholes.SelectedImageIndex = 0;
            this.treBoreholes.Size = new System.Drawing.Size(340, 139);
            this.treBoreholes.TabIndex = 0;
            this.toolTipTree.SetToolTip(this.treBoreholes, "A list of the Boreholes, based on the currently selected Well layer");
            this.treBoreholes.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.OnTreeSelectionChanged);
            // 
            // imageListBoreholes
            // 
            this.imageListBoreholes.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListBoreholes.ImageStream")));
            this.imageListBoreholes.TransparentColor = System.Drawing.Color.Transparent;
            this.imageListBoreholes.Images.SetKeyName(0, "BHImageList.bmp");
            // 
            // groupHGU
            // 
            this.groupHGU.Controls.Add(this.panelProfile);
            this.groupHGU.Controls.Add(this.panelHGUTix);
            this.groupHGU.Location = new System.Drawing.Point(379, 13);
            this.groupHGU.Name = "groupHGU";
            this.groupHGU.Size = new System.Drawing.Size(109, 468);
            this.groupHGU.TabIndex = 1;
            this.groupHGU.TabStop = false;
            this.groupHGU.Text = "HGU";
            // 
            // panelProfile
            // 
            this.panelProfile.Location = new System.Drawing.Point(71, 20);
            this.panelProfile.Name = "panelProfile";
            this.panelProfile.Size = new System.Drawing.Size(30, 442);
            this.panelProfile.TabIndex = 1;
            this.panelProfile.Paint += new System.Windows.Forms.PaintEventHandler(this.PaintBorelineProfile);
            // 
            // panelHGUTix
            // 
            this.panelHGUTix.Location = new System.Drawing.Point(7, 20);
            this.panelHGUTix.Name = "panelHGUTix";
            this.panelHGUTix.Size = new System.Drawing.Size(61, 442);
            this.panelHGUTix.TabIndex = 0;
            this.panelHGUTix.Paint += new System.Windows.Forms.PaintEventHandler(this.PaintHGUScale);
            // 
            // groupContacts
            // 
            this.groupContacts.Controls.Add(this.btnDelete);
            this.groupContacts.Controls.Add(this.btnInsert);
            this.groupContacts.Controls.Add(this.m_gridData);
            this.groupContacts.Controls.Add(this.edtY);
            this.groupContacts.Controls.Add(this.labelY);
            this.groupContacts.Controls.Add(this.edtX);
            this.groupContacts.Controls.Add(this.labelX);
            this.groupContacts.Location = new System.Drawing.Point(13, 240);
            this.groupContacts.Name = "groupContacts";
            this.groupContacts.Size = new System.Drawing.Size(359, 241);
            this.groupContacts.TabIndex = 2;
            this.groupContacts.TabStop = false;
            this.groupContacts.Text = "Contacts";
            // 
            // btnDelete
            // 
            this.btnDelete.Location = new System.Drawing.Point(207, 212);
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.Size = new System.Drawing.Size(75, 23);
            this.btnDelete.TabIndex = 7;
            this.btnDelete.Text = "Delete";
            this.toolTipDelete.SetToolTip(this.btnDelete, "Deletes the currently selected row(s) in the Vertical Measurement Table");
            this.btnDelete.UseVisualStyleBackColor = true;
            this.btnDelete.Click += new System.EventHandler(this.OnBtnDelete);
            // 
            // btnInsert
            // 
            this.btnInsert.Location = new System.Drawing.Point(66, 212);
            this.btnInsert.Name = "btnInsert";
            this.btnInsert.Size = new System.Drawing.Size(75, 23);
            this.btnInsert.TabIndex = 6;
            this.btnInsert.Text = "Insert";
            this.toolTipInsert.SetToolTip(this.btnInsert, "Inserts a new vertical measurement into the table");
            this.btnInsert.UseVisualStyleBackColor = true;
            this.btnInsert.Click += new System.EventHandler(this.OnBtnInsert);
            // 
            // m_gridData
            // 
            this.m_gridData.Location = new System.Drawing.Point(7, 44);
            this.m_gridData.Name = "m_gridData";
            this.m_gridData.OptimizeMode = SourceGrid.CellOptimizeMode.ForRows;
            this.m_gridData.SelectionMode = SourceGrid.GridSelectionMode.Row;
            this.m_gridData.Size = new System.Drawing.Size(340, 162);
            this.m_gridData.TabIndex = 5;
            this.m_gridData.TabStop = true;
            this.m_gridData.ToolTipText = "";
            // 
            // edtY
            // 
            this.edtY.Location = new System.Drawing.Point(155, 13);
            this.edtY.MaxVal = 0F;
            this.edtY.MinVal = 0F;
            this.edtY.Name = "edtY";
            this.edtY.Size = new System.Drawing.Size(100, 20);
            this.edtY.TabIndex = 4;
            this.edtY.Value = 0F;
            // 
            // labelY
            // 
            this.labelY.AutoSize = true;
            this.labelY.Location = new System.Drawing.Point(137, 16);
            this.labelY.Name = "labelY";
            this.labelY.Size = new System.Drawing.Size(17, 13);
            this.labelY.TabIndex = 3;
            this.labelY.Text = "Y:";
            // 
            // edtX
            // 
            this.edtX.Location = new System.Drawing.Point(30, 13);
            this.edtX.MaxVal = 0F;
            this.edtX.MinVal = 0F;
            this.edtX.Name = "edtX";
            this.edtX.Size = new System.Drawing.Size(100, 20);
            this.edtX.TabIndex = 2;
            this.edtX.Value = 0F;
            // 
            // labelX
            // 
            this.labelX.AutoSize = true;
            this.labelX.Location = new System.Drawing.Point(7, 16);
            this.labelX.Name = "labelX";
            this.labelX.Size = new System.Drawing.Size(17, 13);
            this.labelX.TabIndex = 1;
            this.labelX.Text = "X:";
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(332, 487);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 3;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.OnClkOK);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(413, 487);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.OnClkCancel);
            // 
            // FormBoreholeEditor
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(500, 522);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.groupContacts);
            this.Controls.Add(this.groupHGU);
            this.Controls.Add(this.groupBoreholes);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormBoreholeEditor";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "Borehole Editor";
            this.Load += new System.EventHandler(this.OnLoad);
            this.groupBoreholes.ResumeLayout(false);
            this.groupBoreholes.PerformLayout();
            this.groupHGU.ResumeLayout(false);
            this.groupContacts.ResumeLayout(false);
            this.groupContacts.PerformLayout();
            this.ResumeLayout(false);

        }
 		#endregion

        /// <summary>
        /// Key filter for elevation cells: it lets through digits, minus, backspace (code 8) and
        /// the first character of the current culture's decimal separator. Setting Handled
        /// suppresses any other key; the filter does not check where the minus or separator is
        /// placed.
        /// </summary>
        private static void CheckDouble(object sender, KeyPressEventArgs keyArgs)
        {
            bool koolKey = Char.IsNumber(keyArgs.KeyChar) || keyArgs.KeyChar == '-' ||
                keyArgs.KeyChar == (char)8 ||
                keyArgs.KeyChar == NumberFormatInfo.CurrentInfo.NumberDecimalSeparator[0];
            keyArgs.Handled = !koolKey;
        }

        /// <summary>
        /// Same filter for HGUID cells without the decimal separator, so only digits, minus and
        /// backspace reach the editor.
        /// </summary>
        private static void CheckInteger(object sender, KeyPressEventArgs keyArgs)
        {
            bool koolKey = Char.IsNumber(keyArgs.KeyChar) || keyArgs.KeyChar == '-' ||
                keyArgs.KeyChar == (char)8;
            keyArgs.Handled = !koolKey;
        }
	}
}
