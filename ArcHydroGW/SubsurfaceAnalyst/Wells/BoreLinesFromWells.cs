/*
 * Builds vertical bore-line features from wells and a measurement table inside ArcMap or ArcScene.
 * OnCreate keeps the application and enables the command only there. OnClick shows a modal form
 * for the layer, table and field names, and MakeBoreLinesFromWells runs only if the form reports
 * CreateBoreLines. That method pairs each chosen well with its measurement rows by HydroID. It
 * inserts one two-vertex polyline per row at the well's X and Y, running from the top to the
 * bottom elevation and tagged with the well's HydroID and the row's unit text.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;
using ArcHydroGW.DataClasses;
using ArcHydroGW.SubsurfaceAnalyst.Forms;

namespace ArcHydroGW.SubsurfaceAnalyst.Wells
{
    public class BoreLinesFromWells : ESRI.ArcGIS.SystemUI.ICommand
    {
        #region Class Data
        private IApplication m_application;
        private bool m_enabled;
        /// <summary>
        /// Set in OnClick before MakeBoreLinesFromWells runs, which reads every layer, table and
        /// field name from it.
        /// </summary>
        private FormBoreLinesFromWells m_formBoreLines;
        #endregion

        #region Constructors
        public BoreLinesFromWells()
        {

            m_enabled = false;
        }
        //Deconstructor
        ~BoreLinesFromWells()
        {
            if (m_application != null)
            {
                Marshal.ReleaseComObject(
                       m_application); 
            }
        }
        #endregion

        #region Methods
        public void MakeBoreLinesFromWells()
        {
            ESRI.ArcGIS.Geodatabase.ITable pTable;
            string HGUID;
            int idx;
            IMxDocument mxDoc = null;
            ISxDocument sxDoc = null;
            ILayer pLayer;
            IFeatureLayer pFLayer;
            ESRI.ArcGIS.Geodatabase.IFeatureClass pFClass;
            IFeatureCursor pBoreLineFCursorInsert;
            IFeatureBuffer pBoreLineFBuffer;
            IFeatureLayer pFLayerWell;
            ESRI.ArcGIS.Geodatabase.IFeatureClass pFClassWell;
            //Check to see if we have a MapDocument or a SceneDocument open
            if (m_application.Document is IMxDocument)
            {
                mxDoc = (IMxDocument)m_application.Document;
            }
            else if (m_application.Document is ISxDocument)
            {
                sxDoc = (ISxDocument)m_application.Document;
            }
            else
                return;

            // If we have a MAPDOCUMENT
            if (mxDoc != null)
            {
                LayersAndTables lt = new LayersAndTables();

                // Note: all the layers we want are in the mapdocument
                pTable = lt.GetTableFromName(m_formBoreLines.MeasurementTableText, mxDoc);
                // Make sure that the feature we are attaching to exists
                pLayer = lt.GetLayerFromName(m_formBoreLines.BoreLineText, mxDoc);
                pFLayer = (IFeatureLayer)pLayer;
                pFClass = pFLayer.FeatureClass;

                // Insert(true) opens a buffered insert cursor, so features may stay in memory
                // until the Flush at the end. One feature buffer is reused for every line.
                pBoreLineFCursorInsert = pFClass.Insert(true);
                pBoreLineFBuffer = pFClass.CreateFeatureBuffer();

                pLayer = lt.GetLayerFromName(m_formBoreLines.WellText, mxDoc);
                pFLayerWell = (IFeatureLayer)pLayer;
                pFClassWell = pFLayerWell.FeatureClass;
            }
            else // We have a SCENEDOCUMENT
            {
                LayersAndTables lt = new LayersAndTables();

                // Note: all the layers we want are in the scenedocument
                pTable = lt.GetTableFromName(m_formBoreLines.MeasurementTableText, sxDoc);
                // Make sure that the feature we are attaching to exists
                pLayer = lt.GetLayerFromName(m_formBoreLines.BoreLineText, sxDoc);
                pFLayer = (IFeatureLayer)pLayer;
                pFClass = pFLayer.FeatureClass;

                pBoreLineFCursorInsert = pFClass.Insert(true);
                pBoreLineFBuffer = pFClass.CreateFeatureBuffer();

                pLayer = lt.GetLayerFromName(m_formBoreLines.WellText, sxDoc);
                pFLayerWell = (IFeatureLayer)pLayer;
                pFClassWell = pFLayerWell.FeatureClass;

            }

            //Using the WELL layer, find any selected wells, and make into cursor
            IFeatureSelection pFS = (IFeatureSelection)pFLayerWell;
            ISelectionSet pSelWells = pFS.SelectionSet;
            IFeatureCursor pCWell;

            // A selection restricts the run to the selected wells. With no selection, the user
            // confirms a run over every well, and Cancel returns before any feature is inserted.
            if (pSelWells.Count > 0)
            {
                //Only run on selected wells
                ICursor pCursorWell;
                pSelWells.Search(null, false, out pCursorWell);
                pCWell = (IFeatureCursor)pCursorWell;
            }
            else
            {
                pCWell = pFLayerWell.Search(null, false);   //look at all wells
                if (MessageBox.Show("No wells selected, create BoreLines for all wells?", "BoreLines From Wells",
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.Cancel)
                    return;
            }
            IFields pWellFields = pFClassWell.Fields;
            // Field positions are looked up once by name: the well's HydroID, the bore line's
            // WellID, and the form's top and bottom elevation fields in the measurement table.
            long WellHydFld = pWellFields.FindField("HydroID");
            long BoreHydIdFld = pFLayer.FeatureClass.FindField("WellID");
            long pTopElevaFld = pTable.FindField(m_formBoreLines.TopElevFldText);
            long pBotElevaFld = pTable.FindField(m_formBoreLines.BotElevFldText);

            
            //now look at the wells
            ESRI.ArcGIS.Geodatabase.IQueryFilter pQueryFilter = new QueryFilterClass();

            IFeature pWell = pCWell.NextFeature();
            long numBoreLines = 0;
            while (pWell != null)
            {
                // HydroID is unboxed straight to int, so the field must hold 32-bit integers. The
                // same value filters the measurement table; for example, HydroID 42 gives the
                // clause HydroID = 42, so the table needs its own HydroID field holding the well's
                // id.
                idx = (int)pWell.get_Value((int)WellHydFld);
                pQueryFilter.WhereClause = "HydroID = " + idx;
                ICursor pCTables = pTable.Search(pQueryFilter, false);
                


                IPoint pPoints = new PointClass();
                pPoints = (IPoint)pWell.Shape;
                IPoint pPoint1 = new PointClass();
                IPoint pPoint2 = new PointClass();

                // pPoint1 takes the object from the well's Shape, replacing the new point made
                // above, while pPoint2 copies only X and Y. Both are made Z-aware so their Z
                // values carry into the polyline.
                pPoint1 = pPoints;
                pPoint2.X = pPoints.X;
                pPoint2.Y = pPoints.Y;
                IZAware pZAware;
                IZAware pZAware2;
                pZAware = (IZAware)pPoint1;
                pZAware.ZAware = true;
                pZAware2 = (IZAware)pPoint2;
                pZAware2.ZAware = true;

                // now a row is a measurement
                IRow pRow = pCTables.NextRow();

                // Each measurement row gives one line. Its top and bottom Z are written onto the
                // same two point objects before AddPoint, so each row overwrites the previous
                // row's Z.
                while (pRow != null)
                {
                    // A row with a null elevation makes no line.
                    if (pRow.get_Value((int)pTopElevaFld) is DBNull || pRow.get_Value((int)pBotElevaFld) is DBNull)
                    {
                        pRow = pCTables.NextRow();
                        continue;
                    }
                    IPointCollection pPointColl = new PolylineClass();
                    pPoint1.Z = Convert.ToDouble(pRow.get_Value((int)pTopElevaFld));
                    pPoint2.Z = Convert.ToDouble(pRow.get_Value((int)pBotElevaFld));
                    IZAware pZawareColl = (IZAware)pPointColl;
                    pZawareColl.ZAware = true;

                    object missing = Type.Missing;
                    pPointColl.AddPoint(pPoint1, ref missing, ref missing);
                    pPointColl.AddPoint(pPoint2, ref missing, ref missing);

                    IPolyline pLineTemp = new PolylineClass();
                    pLineTemp = (IPolyline)pPointColl;

                    IFields pBorelineFields = pFClass.Fields;
                    // Both the bore line's unit field and the table's unit field are named in the
                    // form, and the table value is stored as text through ToString.
                    long HGUText = pBorelineFields.FindField(m_formBoreLines.BoreLineHGUText);
                    long TableHGUNum = pTable.FindField(m_formBoreLines.TableHGUText); //this gets the text we are using
                    object a = pRow.get_Value((int)TableHGUNum);
                    HGUID = a.ToString();

                    pBoreLineFBuffer.Shape = pLineTemp;
                    pBoreLineFBuffer.set_Value((int)BoreHydIdFld, idx);
                    pBoreLineFBuffer.set_Value((int)HGUText, HGUID);
                    // TopElev and BotElev are optional on the bore line class and are written only
                    // when FindField finds them, since it returns -1 otherwise.
                    int topElevIdx = pFClass.FindField("TopElev");
                    if (topElevIdx != -1)
                        pBoreLineFBuffer.set_Value(topElevIdx, pPoint1.Z);
                    int botElevIdx = pFClass.FindField("BotElev");
                    if (botElevIdx != -1)
                        pBoreLineFBuffer.set_Value(botElevIdx, pPoint2.Z);
                    // Start Insertion 
                    pBoreLineFCursorInsert.InsertFeature(pBoreLineFBuffer);
                    pRow = pCTables.NextRow(); // next measurement
                }


                pWell = pCWell.NextFeature();  // Next Well
                // numBoreLines counts wells processed, not lines inserted, and includes wells with
                // no rows. The status bar updates after every tenth well, at 10, 20 and so on.
                numBoreLines++;
                if (numBoreLines % 10 == 0)
                    m_application.StatusBar.set_Message(0, "Created borelines for " + numBoreLines + " Wells");
            }
            // Flush writes any buffered inserts, and releasing the cursor frees its COM reference
            // before the view refresh.
            pBoreLineFCursorInsert.Flush();
            Marshal.ReleaseComObject(pBoreLineFCursorInsert);

            // The document type is tested again to choose the refresh: the scene graph invalidates
            // the bore line layer, or the map redraws its geography and selection phases for that
            // layer only.
            if (m_application.Document is ISxDocument)
            {
                sxDoc.Scene.SceneGraph.Invalidate(pFLayer, true, true);
                Marshal.ReleaseComObject(sxDoc);
            }
            else if (m_application.Document is IMxDocument)
            {
                mxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography | esriViewDrawPhase.esriViewGeoSelection, pFLayer, null);
                Marshal.ReleaseComObject(mxDoc);
            }
            m_application.StatusBar.set_Message(0, "Done creating borelines for " + numBoreLines + " Wells");
        }
        #endregion
        #region Overriden Class Methods
        /// <summary>
        /// The form is created on each click and shown modally, so MakeBoreLinesFromWells runs only
        /// after the user closes it, and only when the form set CreateBoreLines.
        /// </summary>
        public void OnClick()
        {
            if (m_application != null)
            {
                m_formBoreLines = new FormBoreLinesFromWells(m_application);
                m_formBoreLines.CreateControl();
                m_formBoreLines.ShowDialog();
                if (m_formBoreLines.CreateBoreLines)
                    MakeBoreLinesFromWells();
                m_formBoreLines.Close();
            }
        }
        public string Message
        {
            get { return "Make BoreLines from Wells and a related table"; }
        }
        public int Bitmap
        {
            get { return 0; }
        }
        public void OnCreate(object hook)
        {
            // A null hook, or an application other than ArcMap or ArcScene, leaves the command
            // disabled.
            if (hook != null)
            {
                if (hook is IMxApplication)
                {
                    m_application = (IApplication)hook;
                    m_enabled = true;
                }
                else if (hook is ISxApplication)
                {
                    m_application = (IApplication)hook;
                    m_enabled = true;
                }
                else
                {
                    m_enabled = false;
                    
                }
            }
        }
        public string Caption
        {
            get { return "Make BoreLines From Wells"; }
        }
        public string Tooltip
        {
            get { return null; }
        }
        public int HelpContextID
        {
            get { return 0; }
        }
        public string Name
        {
            get { return "Arc Hydro GW Tools_Make BoreLines From Wells"; }
        }
        public bool Checked
        {
            get { return false; }
        }
        public bool Enabled
        {
            get
            {
                return m_enabled;
            }
        }
        public string HelpFile
        {
            get { return null; }
        }
        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }
        #endregion

    }
}
