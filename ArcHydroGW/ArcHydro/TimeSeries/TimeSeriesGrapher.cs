/*
 * Plots time series for a clicked map feature, as a command and tool for ArcMap and ArcScene.
 * OnCreate keeps the application hook. OnClick opens the shared setup dialog and, on OK, copies
 * the chosen source layer, table and field names into this object's fields. OnMouseDown reads
 * those settings again from the shared setup object, identifies the feature under the cursor,
 * builds a where clause from its ID, and adds a line series of the matching table rows to a data
 * graph, reusing one that already has a window. The private helpers save, narrow and restore layer
 * selectability through m_bSelectableLayers, gated by m_bStored.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.CartoUI;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;

namespace ArcHydroGW.ArcHydro.TimeSeries
{
    /// <summary>
    /// Summary description for TimeSeriesGrapher.
    /// </summary>
    [Guid("d6ede699-a46a-4c09-9590-f29136e1cb70")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher")]
    public class TimeSeriesGrapher : ESRI.ArcGIS.SystemUI.ICommand, ESRI.ArcGIS.SystemUI.ITool
    {
        /// <summary>
        /// Host application. It is set in OnCreate only for ArcMap or ArcScene hooks, stays null
        /// otherwise, and is released in the finalizer.
        /// </summary>
        private IApplication m_application;
        /// <summary>
        /// Hook helper, set in OnCreate for any non-null hook.
        /// </summary>
        private IHookHelper m_HookHelper;

        /// <summary>
        /// Layer whose features are identified on click. Later casts need it to be a feature layer
        /// that has a geo-feature renderer.
        /// </summary>
        private ILayer m_SourceLayer;
        /// <summary>
        /// Table of time series rows. It is the source data for each graph series and is counted to
        /// check that rows exist.
        /// </summary>
        private IStandaloneTable m_TSTable;
        /// <summary>
        /// ID field in the source layer's feature class. Its value on the clicked feature is
        /// matched against the table ID field below.
        /// </summary>
        private string m_SourceLayerUniqueIDFld;
        private string m_TSTableUniqueIDFld;
        private string m_TSTableDateTimeFld;
        private string m_TSTableValueFld;
        /// <summary>
        /// Type field and value are added to the where clause only when m_TSTableTypeEnabled is
        /// true.
        /// </summary>
        private string m_TSTableTypeFld;
        private string m_TSTableTypeValue;
       
        /// <summary>
        /// Name shown in the no-data message. OnClick sets it from the table text, OnMouseDown from
        /// the source layer text.
        /// </summary>
        private string m_TSTableName;

        /// <summary>
        /// Holds the last result of Enabled. OnKeyDown reads it to decide whether Escape is
        /// handled.
        /// </summary>
        private Boolean m_enabled;
        /// <summary>
        /// True from StoreSelectableLayers until RestoreSelectableLayers.
        /// MakeOnlyThisLayerSelectable does nothing while it is false.
        /// </summary>
        private Boolean m_bStored;
        /// <summary>
        /// Saved Selectable flag per layer position. Non-feature layers are stored as false.
        /// </summary>
        private Boolean[] m_bSelectableLayers;
        private bool m_TSTableTypeEnabled;
        
        /// <summary>
        /// Value reported by the Checked property.
        /// </summary>
        private bool m_Error;
        /// <summary>
        /// Error form built when the clicked feature has no rows in the table.
        /// </summary>
        private ArcHydroGW.ArcHydro.Forms.FormError m_frmErr;


        /// <summary>
        /// Setup object that holds the dialog choices. OnMouseDown reads its properties again on
        /// every click.
        /// </summary>
        private TimeSeriesGrapherSetup m_tsSetup;

    	#region constructor/destructor
        public TimeSeriesGrapher()
        {
            m_enabled = false;
            m_bStored = false;

            m_TSTable = null;
            m_TSTableName = "";

            m_SourceLayerUniqueIDFld = "";
            m_TSTableUniqueIDFld = "";
            m_TSTableDateTimeFld = "";
            m_TSTableValueFld = "";
            m_TSTableTypeFld = "";
            m_TSTableTypeValue = "";
            m_TSTableTypeEnabled = false;

            m_Error = false;

            // Every instance takes the same Shared setup object, so settings chosen in the dialog
            // are seen by each instance.
            m_tsSetup = TimeSeriesGrapherSetup.Shared;
        }
       
       	#region COM Registration Function(s)
		/// <summary>
		/// COM registration hooks, called when the assembly is registered or unregistered for COM.
		/// </summary>
		[ComVisible(false), ComRegisterFunction]
		static void RegisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryRegistration(registerType);
		}

		[ComUnregisterFunction, ComVisible(false)]
		static void UnregisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryUnregistration(registerType);
		}

		#region ArcGIS Component Category Registrar generated code
		/// <summary> 
		/// Required method for ArcGIS Component Category registration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryRegistration(Type registerType)
		{
			// Builds the class's CLSID registry key. The doubled braces produce literal braces,
			// for example HKEY_CLASSES_ROOT\CLSID\{d6ede699-a46a-4c09-9590-f29136e1cb70}.
			String regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			// Registers the class in both the ArcMap and ArcScene command categories, so the tool
			// can be added in either application.
			MxCommands.Register(regKey);
			SxCommands.Register(regKey);
		}
		/// <summary> 
		/// Required method for ArcGIS Component Category unregistration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryUnregistration(Type registerType)
		{
			String regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			MxCommands.Unregister(regKey);
			SxCommands.Unregister(regKey);
		}

		#endregion
		#endregion
      
        /// <summary>
        /// Finalizer that drops this object's COM reference to the application when the command is
        /// collected.
        /// </summary>
        ~TimeSeriesGrapher()
        {
            if (null != m_application)
                Marshal.ReleaseComObject(m_application);
        }
        #endregion

        
        #region Overriden Class Methods

        /// <summary>
        /// Occurs when this command is created
        /// </summary>
        /// <param name="hook">Instance of the application</param>
        public void OnCreate(object hook)
        {
            // A null hook leaves both m_application and m_HookHelper null, so Enabled then reports
            // false.
            if (hook == null)
                return;

            // ARCMAP
            if (hook is IMxApplication)
            {
                // Set the hook
                m_application = (IApplication)hook;
            }
            // ARCSCENE
            else if (hook is ISxApplication)
            {
                // Set the hook
                m_application = (IApplication)hook;
             
            }

            // The hook helper is set for any non-null hook, including hooks that are neither
            // ArcMap nor ArcScene.
            m_HookHelper = new HookHelperClass();
            m_HookHelper.Hook = hook;
        }

        /// <summary>
        /// Occurs when this command is clicked
        /// </summary>
        public void OnClick()
        {
            // Passes the current settings so the dialog can be prefilled. On OK the setup object
            // exposes the new choices.
            DialogResult outcome = m_tsSetup.OpenTimeSeriesGrapherForm(m_application, m_SourceLayer, m_TSTable, m_SourceLayerUniqueIDFld, m_TSTableUniqueIDFld, m_TSTableDateTimeFld, m_TSTableValueFld, m_TSTableTypeEnabled, m_TSTableTypeFld, m_TSTableTypeValue);

            // Any other result keeps the previous settings unchanged.
            if (outcome == DialogResult.OK)
            {

                m_TSTable = m_tsSetup.TimeSeriesTable;
                m_SourceLayer = m_tsSetup.SourceLayer;

                m_SourceLayerUniqueIDFld = m_tsSetup.SourceUniqueIDFldText;
                m_TSTableUniqueIDFld = m_tsSetup.TimeSeriesUniqueIDFld;
                m_TSTableDateTimeFld = m_tsSetup.TimeSeriesDateTimeFld;
                m_TSTableValueFld = m_tsSetup.TimeSeriesValueFld;
                m_TSTableName = m_tsSetup.TimeSeriesTableText;
                m_TSTableTypeFld = m_tsSetup.TimeSeriesTypeFld;
                m_TSTableTypeValue = m_tsSetup.TimeSeriesTypeValue;
                m_TSTableTypeEnabled = m_tsSetup.TimeSeriesTypeEnabled;
                
            }
            

        }

        /// <summary>
        /// Image that appears on the command bar
        /// </summary>
        public int Bitmap
        {
            get
            {
                Bitmap bmp = null;
                try
                {
                    bmp = ArcHydroGW.Properties.Resources.TSGrapher;
                }
                catch (Exception) { }
                if (bmp != null)
                {
                    // The top-left pixel's colour is treated as background and made transparent.
                    System.Drawing.Color bmp_Color = bmp.GetPixel(0, 0);
                    bmp.MakeTransparent(bmp_Color);
                    // Returns a GDI bitmap handle as an int. The getter returns 0 when the
                    // resource cannot be loaded.
                    return bmp.GetHbitmap().ToInt32();
                }
                return 0;
            }
        }

        /// <summary>
        /// Caption for this command
        /// </summary> 
        public string Caption
        {
            get
            {
                return "Time Series Grapher";
            }
        }

        /// <summary>
        /// Category for this command
        /// </summary>
        public string Category
        {
            get
            { return "Arc Hydro GW Tools"; }
        }

        /// <summary>
        /// Determines if this command should be checked in the UI
        /// </summary>
        public bool Checked
        {
            get
            { if (m_Error) return true;else return false; }
        }


        /// <summary>
        /// Determines if this command should be enabled
        /// </summary>
        public Boolean Enabled
        {
            get
            {
                // Reset on every query, so a true result from an earlier call is not returned when
                // there is no application.
                m_enabled = false;
                if (null != m_application)
                {
                    if (m_application is IMxApplication)
                    {
                        IMxDocument m_pDoc = (IMxDocument)m_application.Document;
                        // In ArcMap the command is enabled only when the focus map has at least
                        // one layer.
                        if (m_pDoc.FocusMap.LayerCount > 0)
                            m_enabled = true;
                        // Releases the document reference fetched for this query.
                        Marshal.ReleaseComObject(m_pDoc);
                    }
                    else if (m_application is ISxApplication)
                    {
                        ISxDocument m_pDoc = (ISxDocument)m_application.Document;
                        if (m_pDoc.Scene.LayerCount > 0)
                            m_enabled = true;
                        m_enabled = false;
                        Marshal.ReleaseComObject(m_pDoc);
                    }
                }
                return m_enabled;
           }
        }

        /// <summary>
        /// Help context id
        /// </summary>
        public int HelpContextID
        {
            get
            { return 0; }
        }

        /// <summary>
        /// Help file name
        /// </summary>
        public string HelpFile
        {
            get
            { return null; }
        }

        /// <summary>
        /// Gets the status bar text for this command.
        /// </summary>
        public string Message
        {
            get
            { return "This tool plots a graph from associated time seires"; }
        }

        /// <summary>
        /// This tool's name string  -- used for registering the component
        /// </summary>
        public string Name
        {
            get
            { return "Arc Hydro GW Tools_Graph Time Series"; }
        }

        

        /// <summary>
        /// Handles the tool tip text for this command
        /// </summary>
        public string Tooltip
        {
            get
            { return "Plot graph from associated time seires"; }
        }


        /// <summary>
        /// Cursor shown while the tool is active. It loads an embedded .cur resource on every call
        /// and returns 0 if the resource is missing or fails to load.
        /// </summary>
        public int Cursor
        {
            
            get
            {

                System.Windows.Forms.Cursor cur = null;
                Assembly assem = Assembly.GetExecutingAssembly();
                try
                {
                    // The name must match the embedded resource's full manifest name, which is the
                    // default namespace plus the folder and file.
                    System.IO.Stream streamCur = assem.GetManifestResourceStream("ArcHydroGW.Resources.TSGraphercur.cur");
                    if (streamCur != null)
                        cur = new System.Windows.Forms.Cursor(streamCur);
                }

                catch (System.Exception)
                {
                }

                if (cur != null)
                    return cur.Handle.ToInt32();

                return 0;
            }
        }


        public bool Deactivate()
        {
            // Returning true lets the host switch away from this tool at any time.
            return true;
        }

        public void OnDblClick()
        {
        }

        public void OnKeyUp(int keyCode, int shift)
        {
        }

        public void OnMouseMove(int button, int shift, int x, int y)
        {
        }

        public void OnMouseUp(int button, int shift, int x, int y)
        {
        }

        public bool OnContextMenu(int x, int y)
        {
            return false;
        }

        public void Refresh(int hdc)
        {
            
        }

        public void OnKeyDown(int keyCode, int shift)
        {
            // Escape is handled only if the last Enabled query returned true.
            if (m_enabled)
            {
               
                // 27 is the Escape key code. Setting CurrentTool to null deactivates this tool.
                if (keyCode == 27)  // ESC key
                {
                    m_application.CurrentTool = null;
                    return;
                }
            }
        }

        /// <summary>
        /// Handles a click while the tool is active: finds the feature under the cursor and graphs
        /// its time series.
        /// </summary>
        public void OnMouseDown(int button, int shift, int X, int Y)
        {
            
            // Any exception thrown by the casts or ArcObjects calls below is swallowed by the
            // catch at the end, so a failing click just does nothing.
            try
            {

                
                //#2 ACTIVE LAYER INTERACTIONS
                if (m_application is IMxApplication)
                {
                    IMxApplication pApplication = null;
                    IMxDocument pMxDoc = null;


                    pApplication = (IMxApplication)m_application;
                    pMxDoc = (IMxDocument)m_application.Document;

                    // Settings are refreshed from the shared setup object on each click rather
                    // than taken only from the last OnClick.
                    m_TSTable = m_tsSetup.m_TSTable;
                    m_SourceLayer = m_tsSetup.SourceLayer;
                    m_SourceLayerUniqueIDFld = m_tsSetup.SourceUniqueIDFldText;
                    m_TSTableUniqueIDFld = m_tsSetup.TimeSeriesUniqueIDFld;
                    m_TSTableDateTimeFld = m_tsSetup.TimeSeriesDateTimeFld;
                    m_TSTableValueFld = m_tsSetup.TimeSeriesValueFld;
                    m_TSTableName = m_tsSetup.SourceLayerText;
                    m_TSTableTypeFld = m_tsSetup.TimeSeriesTypeFld;
                    m_TSTableTypeValue = m_tsSetup.TimeSeriesTypeValue;
                    m_TSTableTypeEnabled = m_tsSetup.TimeSeriesTypeEnabled;

                    ArcHydroGW.DataClasses.LayersAndTables TheLAndT = new ArcHydroGW.DataClasses.LayersAndTables();
                    




                    //(1) SELECT A LAYER FROM MAIN DISPLAY
                    int searchTolerance = 0;
                    // Search tolerance in pixels, which sets how far from the feature a click may
                    // land.
                    searchTolerance = pMxDoc.SearchTolerancePixels;
                    IDisplayTransformation pDispT = null;
                    pDispT = pApplication.Display.DisplayTransformation;
                    ESRI.ArcGIS.Display.tagRECT pDispRect; pDispRect = new ESRI.ArcGIS.Display.tagRECT();


                    // Builds a square of 2×tolerance pixels around the click. For example, X=100
                    // with tolerance 3 gives left 97 and right 103.
                    pDispRect.left = X - searchTolerance; pDispRect.right = X + searchTolerance;
                    pDispRect.top = Y - searchTolerance; pDispRect.bottom = Y + searchTolerance;


                    IEnvelope pEnv = null; pEnv = new EnvelopeClass();
                        // Converts the pixel rectangle into map coordinates in pEnv.
                        pDispT.TransformRect(pEnv, ref pDispRect, 5);


                    IBasicDocument pCurrentDoc;
                    pCurrentDoc = (IBasicDocument)m_application.Document;
                    // The envelope takes the focus map's spatial reference, so Identify compares
                    // it in the map's coordinates.
                    pEnv.SpatialReference = pMxDoc.ActiveView.FocusMap.SpatialReference;

                    IIdentify pIdentify = null;
                        // A null source layer casts to null and produces the "No layer" message. A
                        // layer that does not support IIdentify throws and is caught.
                        pIdentify = (IIdentify)m_SourceLayer;

                    if (pIdentify == null)
                    {
                        System.Windows.Forms.MessageBox.Show("No layer");
                        return;
                    }
                   
                    // Identifies features of the source layer only, not the whole map.
                    IArray pIdArr = null; pIdArr = pIdentify.Identify((IGeometry)pEnv);

                   
                    IScreenDisplay pScreenDisplay;

                    IActiveView pActiveView = pMxDoc.ActiveView;
                    pScreenDisplay = pActiveView.ScreenDisplay;
                    IIdentifyObj pIdObj = null;

                    // Only the first identified object is used. Other features overlapping the
                    // click box are ignored.
                    if (pIdArr != null)
                        pIdObj = (IIdentifyObj)pIdArr.get_Element(0); 

                    if (pIdObj == null)
                    {
                        return;
                    }
                    // Flashes the identified feature on screen as feedback.
                    pIdObj.Flash(pScreenDisplay);

                    ILayer pLayer = m_SourceLayer;

                    

                    
                    string LName = null;
                    LName = pLayer.Name;
                    // The as-cast yields null for a non-feature layer. Reading FeatureClass below
                    // then throws, and the catch ends the click.
                    IFeatureLayer pFeatureLayer = pLayer as IFeatureLayer;
                    

                    string pValueDisplayField = null;
                    string pDateTimeField = null;
                    string pSourceUniqueIDField = null;
                    string pTimeSeriesUniqueIDField = null;
                    

                    pValueDisplayField = m_TSTableValueFld;
                    pDateTimeField = m_TSTableDateTimeFld;
                    pSourceUniqueIDField = m_SourceLayerUniqueIDFld;
                    pTimeSeriesUniqueIDField = m_TSTableUniqueIDFld;
                    

                    // Stops silently when no time series table has been set up.
                    ITable pTSTable = (ITable)m_TSTable;
                    if (pTSTable == null)
                        return;

                    
                    //   SQL WHERE FOR ATTRIBUTE SELECTION -- 1st and 2nd conditions are same, whether feature has singleton or not.
                    IField pFld;
                    pFld = null;
                    IField pFld1;
                    pFld1 = null;

                    IFields pFields1 = null; 
                    IFields pFields2 = null;
                    int iN2 = 0;
                    pFields1 = pFeatureLayer.FeatureClass.Fields;
                    pFields2 = pTSTable.Fields;
                    iN2 = pFields1.FieldCount;
                    int FeatureFieldIndex = 0;
                    int TableFieldIndex = 0;
                    // FindField returns -1 when the field name is not present in the fields
                    // collection.
                    TableFieldIndex = pFields2.FindField(pTimeSeriesUniqueIDField);
                    FeatureFieldIndex = pFields1.FindField(pSourceUniqueIDField);

                    IRowIdentifyObject pRowIdentify = null;
                    pRowIdentify = (IRowIdentifyObject)pIdObj;
                    string dataIDStr = "";

                    // When true, the where clause also requires the type field to equal the
                    // configured type value.
                    bool Verification = m_TSTableTypeEnabled;
                    
                    pFld = pFields1.get_Field(FeatureFieldIndex);
                    ESRI.ArcGIS.Geodatabase.esriFieldType pFldType1 = pFld.Type;

                    pFld1 = pFields2.get_Field(TableFieldIndex);

                    ESRI.ArcGIS.Geodatabase.esriFieldType pFldType2 = pFld1.Type;
                    IFeatureLayerDefinition FLayerDef = (IFeatureLayerDefinition)pLayer;
                    string FLayerEx = FLayerDef.DefinitionExpression;
                    string whereClause = null;
                    int dataID;
                    // Integer IDs are inserted unquoted. For example, ID 42 gives "ID=42", or
                    // "ID=42 AND Type=3" with type filtering.
                    if (pFldType1 == ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                    {
                        // The unboxing cast requires the feature's value to be a non-null Int32.
                        dataID = (int)pRowIdentify.Row.get_Value(FeatureFieldIndex);
                        if (!Verification)
                        {
                            whereClause = m_TSTableUniqueIDFld + "=" + dataID;
                            dataIDStr = System.Convert.ToString(dataID);
                        }
                        else if (Verification)
                        {
                            whereClause = m_TSTableUniqueIDFld + "=" + dataID + " AND " + m_TSTableTypeFld + "=" + m_TSTableTypeValue;
                            dataIDStr = System.Convert.ToString(dataID);
                        }

                      }
                    // String IDs are quoted and inner single quotes are doubled, so A'1 becomes
                    // 'A''1'. A null value becomes ''.
                    if (pFldType1 == ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                    {
                        if (!Verification)
                        {
                            dataIDStr = (string)pRowIdentify.Row.get_Value(FeatureFieldIndex);
                            whereClause = m_TSTableUniqueIDFld + "='" + (dataIDStr ?? "").Replace("'", "''") + "'";
                        }
                        else if (Verification)
                        {
                            dataIDStr = (string)pRowIdentify.Row.get_Value(FeatureFieldIndex);
                            whereClause = m_TSTableUniqueIDFld + "='" + (dataIDStr ?? "").Replace("'", "''") + "'" + "  AND " + m_TSTableTypeFld + "=" + m_TSTableTypeValue;
                        }

                    }

                   //Assumptions:
                              // Feature's specified ID field type should be an integer or a string. 
                              // If it is neither, a MessageBox will be displayed.
                              // Moreover, if the field types are not of the same type, a MessageBox will be displayed.
                     
                    switch (pFldType1)
                    {
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger:
                            break;
                        case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString:
                            break;
                        // Any ID field type other than integer or string stops here with a
                        // message, and the where clause is not used.
                        default:
                            System.Windows.Forms.MessageBox.Show("Unique ID fields should be of type integer or string");
                            return;

                    }
                    
                    // The feature and table ID fields must have the same type. For example, an
                    // integer feature ID with a string table ID stops with a message.
                    if (!pFldType1.Equals(pFldType2))
                    {
                        System.Windows.Forms.MessageBox.Show("Unique ID fields should be of the same type");
                        return;
                    }
                    

                    //Checks whether the selected feature has data in the specified table
                    //message is displayed in a FormError in case the selected feature has no corresponding data.

                    IQueryFilter pQF = new QueryFilterClass();
                    pQF.WhereClause = whereClause;
                    // Counts table rows matching the where clause. Zero rows means no series is
                    // added.
                    if (pTSTable.RowCount(pQF) == 0)
                    {
                        string message = "Selected feature has no time series vlaues in table " + m_TSTableName;
                        // The error form is built from the message, and returning skips all graph
                        // work.
                        m_frmErr = new ArcHydroGW.ArcHydro.Forms.FormError(message);
                        return;
                    }

                    //Assumes there is a feature in the layer

                    IGeoFeatureLayer pGeoFeatureLayer = null;
                    pGeoFeatureLayer = (IGeoFeatureLayer)pLayer;
                    ILookupSymbol pLookupSymbol = null;
                    // The renderer must support ILookupSymbol. Otherwise the direct cast throws
                    // and the click ends in the catch.
                    pLookupSymbol = (ILookupSymbol)pGeoFeatureLayer.Renderer;

                    IFeature pFeature = null;
                    pFeature = (IFeature)pRowIdentify.Row;
                    IMarkerSymbol pMarkerSym = null;

                    // The feature's symbol must be a marker symbol, so that its colour can be
                    // copied to the series.
                    pMarkerSym = (IMarkerSymbol)pLookupSymbol.LookupSymbol(false, pFeature);
                    
                    IDataGraphBase pGraph = null;
                    IDataGraphT pGraphT = null;
                    IDataGraphWindow2 pWindow = null;
                    IDataGraphCollection pDataGraphCollection = null;
                     // The ArcMap document is used as the collection of data graphs it holds.
                     pDataGraphCollection = (IDataGraphCollection)pMxDoc;

                    int iCount = 0;
                    iCount = pDataGraphCollection.DataGraphCount;
                    // Scans the document's graphs and stops at the first one with an open window,
                    // leaving pGraph on that graph. If no window is found, pWindow stays null.
                    for (int i = 0; i < iCount; i++)
                    {
                        pGraph = pDataGraphCollection.get_DataGraph(i);


                        pWindow = FindGraphWindow(ref pGraph);
                        if (pWindow != null)
                        {
                            break;
                        }
                    }


                    if (pWindow == null)
                    {
                        // No graph with an open window exists, so a new graph is created. It is
                        // added to the document only after its window is shown.
                        pGraphT = new DataGraphTClass();
                        pGraph = pGraphT;

                        string GraphTemplateFileName = "";
                        // The template path comes from the ARCGISHOME environment variable. The
                        // template loads only if the file exists, and any load error is ignored,
                        // leaving the default layout.
                        GraphTemplateFileName = System.Environment.GetEnvironmentVariable("ARCGISHOME");
                        GraphTemplateFileName += "GraphTemplates\\timeseries.tee";
                        try
                        {
                            if (System.IO.File.Exists(GraphTemplateFileName))
                                pGraphT.LoadTemplate(GraphTemplateFileName);
                        }
                        catch (Exception) { }

                        pGraphT.GeneralProperties.Title = "Add Title"; 
                        pGraphT.LegendProperties.Title = "ID (" + m_SourceLayerUniqueIDFld + ") ; Type ";
                        // Axis 0 takes the value field's name and axis 2 the date field's name.
                        // The value axis is kept linear.
                        pGraphT.get_AxisProperties(0).Title = m_TSTableValueFld;
                        pGraphT.get_AxisProperties(0).Logarithmic = false;
                        pGraphT.get_AxisProperties(2).Title = m_TSTableDateTimeFld;

                        // The graph is named after the source layer.
                        pGraph.Name = LName;
                        
                    }
                    else
                    {
                        // An existing graph window is reused, so each click adds another series to
                        // the same graph.
                        pGraphT = (IDataGraphT)pGraph;
                    }

                    ISeriesProperties pSer = null;
                    // Each click adds one series, so clicking the same feature twice plots it
                    // twice.
                    pSer = pGraphT.AddSeries("line:vertical");

                    pSer.ColorType = ESRI.ArcGIS.CartoUI.esriGraphColorType.esriGraphColorTypeCustom;
                    // The series colour copies the feature's map symbol colour, so the line
                    // matches the feature on the map.
                    pSer.CustomColor = pMarkerSym.Color.RGB;
                    // The series reuses the where clause, so only the clicked feature's rows are
                    // plotted.
                    pSer.WhereClause = whereClause;
                    pSer.InLegend = true;

                    string ValueText = "";
                    // Legend text is the ID alone or, with type filtering, ID plus type value. For
                    // example, ID 42 and type 3 give "42; 3".
                    if (m_TSTableTypeEnabled)
                    {
                        ValueText = dataIDStr + "; " + m_TSTableTypeValue;
                    }
                    else if (!m_TSTableTypeEnabled)
                    {
                        ValueText = dataIDStr;
                    }

                    pSer.Name = ValueText;
                    pSer.SourceData = pTSTable;
                    // Field 0 is the date field and field 1 the value field.
                    pSer.SetField(0, pDateTimeField);
                    pSer.SetField(1, pValueDisplayField);

                    IDataSortSeriesProperties pSortProps = null;
                    pSortProps = (IDataSortSeriesProperties)pSer;
                    int nfld = 0;
                    // Sorts the series on the date field so the line joins points in date order.
                    pSortProps.AddSortingField(pDateTimeField, true, ref nfld);

                    pGraph.UseSelectedSet = true;

                    ITrackCancel pTrackCancel = null;
                    pTrackCancel = new CancelTrackerClass();

                    // Rebuilds the graph's series data before a new window is shown.
                    pGraphT.Update(pTrackCancel);



                    // Only a newly created graph gets a window and is added to the document's
                    // collection, which lets later clicks find and reuse it.
                    if (pWindow == null)
                    {
                        pWindow = new DataGraphWindowClass();
                        pWindow.DataGraphBase = pGraph;
                        pWindow.Application = m_application;
                        pWindow.Show(true);
                        pDataGraphCollection.AddDataGraph(pGraph);
                    }



                    // Releases the document reference taken at the start of the click.
                    Marshal.ReleaseComObject(pMxDoc);
  
                }
                        

            }
            catch(Exception){}

        }


        /// <summary>
        /// Walks the application's data windows and returns the first graph window whose
        /// DataGraphBase is the same reference as the given graph. It returns null when there are
        /// no windows or none match.
        /// </summary>
        private IDataGraphWindow2 FindGraphWindow(ref IDataGraphBase pDataGraphBase)
        {
            IApplicationWindows pApplicationWindows = null;
            pApplicationWindows = (IApplicationWindows)m_application;
            ISet pAllDataWindows = null;
            pAllDataWindows = pApplicationWindows.DataWindows;

            int iCount = 0;
            iCount = pAllDataWindows.Count;

            if (iCount <= 0)
            {
                return null;
            }
            // Rewinds the set so that Next starts from the first window.
            pAllDataWindows.Reset();

            for (int i = 0; i < iCount; i++)
            {
                IDataGraphWindow2 pDataGraphWindow2 = null;
                // The direct cast throws for a data window that is not a graph window. Inside
                // OnMouseDown that ends the click in its catch.
                pDataGraphWindow2 = (IDataGraphWindow2)pAllDataWindows.Next();
                if (pDataGraphWindow2 != null)
                {
                    IDataGraphBase pGraphBase = null;
                    pGraphBase = pDataGraphWindow2.DataGraphBase;
                    if (pDataGraphBase == pGraphBase)
                    {
                        return pDataGraphWindow2;
                    }
                }

            }

            return null;


        }

        /// <summary>
        /// Records each layer's Selectable flag by position in the focus map or scene.
        /// </summary>
        private void StoreSelectableLayers()
        {
            int i, iN;
            if (m_application is IMxApplication)
            {
                IMxDocument pMxDoc = null;
                pMxDoc = (IMxDocument)m_application.Document;
                iN = pMxDoc.FocusMap.LayerCount;
                if (iN > 0)
                {
                    // The array is sized to the layer count at store time. With zero layers it
                    // keeps its earlier contents.
                    m_bSelectableLayers = new bool[iN];
                    for (i = 0; i < iN; i++)
                    {
                        ILayer pLayer = null;
                        pLayer = pMxDoc.FocusMap.get_Layer(i);
                        if (pLayer is IFeatureLayer)
                        {
                            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
                            m_bSelectableLayers[i] = pFeatureLayer.Selectable;
                        }
                        else
                            m_bSelectableLayers[i] = false;
                    }
                }
                Marshal.ReleaseComObject(pMxDoc);
            }
            else if (m_application is ISxApplication)
            {
                ISxDocument pSxDoc = null;
                pSxDoc = (ISxDocument)m_application.Document;
                iN = pSxDoc.Scene.LayerCount;
                if (iN > 0)
                {
                    m_bSelectableLayers = new bool[iN];
                    for (i = 0; i < iN; i++)
                    {
                        ILayer pLayer = null;
                        pLayer = pSxDoc.Scene.get_Layer(i);
                        if (pLayer is IFeatureLayer)
                        {
                            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
                            m_bSelectableLayers[i] = pFeatureLayer.Selectable;
                        }
                        else
                            m_bSelectableLayers[i] = false;

                    }
                }
                Marshal.ReleaseComObject(pSxDoc);
            }
            // Set even when there were no layers to store, which allows the next restore to run.
            m_bStored = true;
        }

        /// <summary>
        /// Writes the saved Selectable flags back by layer position, then clears m_bStored so a
        /// second restore does nothing.
        /// </summary>
        private void RestoreSelectableLayers()
        {
            if (!m_bStored)
                return;
            int i, iN;

            if (m_application is IMxApplication)
            {
                IMxDocument pMxDoc = null;
                pMxDoc = (IMxDocument)m_application.Document;
                iN = pMxDoc.FocusMap.LayerCount;
                if (iN > 0)
                {
                    for (i = 0; i < iN; i++)
                    {
                        ILayer pLayer = null;
                        pLayer = pMxDoc.FocusMap.get_Layer(i);
                        if (pLayer is IFeatureLayer)
                        {
                            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
                            pFeatureLayer.Selectable = m_bSelectableLayers[i];
                        }
                    }
                }
                Marshal.ReleaseComObject(pMxDoc);
            }
            else if (m_application is ISxApplication)
            {
                ISxDocument pSxDoc = null;
                pSxDoc = (ISxDocument)m_application.Document;
                iN = pSxDoc.Scene.LayerCount;
                if (iN > 0)
                {
                    for (i = 0; i < iN; i++)
                    {
                        ILayer pLayer = null;
                        pLayer = pSxDoc.Scene.get_Layer(i);
                        if (pLayer is IFeatureLayer)
                        {
                            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
                            pFeatureLayer.Selectable = m_bSelectableLayers[i];
                        }
                    }
                }
                Marshal.ReleaseComObject(pSxDoc);
            }
            m_bStored = false;
        }

        /// <summary>
        /// Requires a prior StoreSelectableLayers call so that RestoreSelectableLayers can undo the
        /// change. It makes every feature layer unselectable except the one that is the same
        /// reference as a_Layer.
        /// </summary>
        private void MakeOnlyThisLayerSelectable(ILayer a_Layer)
        {
            if (!m_bStored)
                return;
            int i, iN;

            if (m_application is IMxApplication)
            {
                IMxDocument pMxDoc = null;
                pMxDoc = (IMxDocument)m_application.Document;
                iN = pMxDoc.FocusMap.LayerCount;
                if (iN > 0)
                {
                    for (i = 0; i < iN; i++)
                    {
                        ILayer pLayer = null;
                        pLayer = pMxDoc.FocusMap.get_Layer(i);
                        if (pLayer is IFeatureLayer)
                        {
                            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
                            pFeatureLayer.Selectable = false;
                            if (pLayer == a_Layer)
                            {
                                pFeatureLayer.Selectable = true;
                            }
                        }
                    }
                }
                Marshal.ReleaseComObject(pMxDoc);
                return;
            }
            else if (m_application is ISxApplication)
            {
                ISxDocument pSxDoc = null;
                pSxDoc = (ISxDocument)m_application.Document;
                iN = pSxDoc.Scene.LayerCount;
                if (iN > 0)
                {
                    for (i = 0; i < iN; i++)
                    {
                        ILayer pLayer = null;
                        pLayer = pSxDoc.Scene.get_Layer(i);
                        if (pLayer is IFeatureLayer)
                        {
                            IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
                            pFeatureLayer.Selectable = false;
                            if (pLayer == a_Layer)
                            {
                                pFeatureLayer.Selectable = true;
                            }
                        }
                    }
                }
                Marshal.ReleaseComObject(pSxDoc);
            }
        }

        /// <summary>
        /// Refreshes the selection drawing phase and clears the selection in the ArcMap focus map
        /// or the ArcScene scene.
        /// </summary>
        private void ClearAllSelections()
        {
            object pMissing = System.Type.Missing;
            if (m_application is IMxApplication)
            {
                IMxDocument pMxDoc = null;
                pMxDoc = (IMxDocument)m_application.Document;
                IMap pMap = null;
                pMap = (IMap)pMxDoc.FocusMap;
                IActiveView pActiveView = null;
                pActiveView = (IActiveView)pMap;
                pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pMissing, null);
                pMap.ClearSelection();
                Marshal.ReleaseComObject(pMxDoc);
            }
            if (m_application is ISxApplication)
            {
                ISxDocument pSxDoc = null;
                pSxDoc = (ISxDocument)m_application.Document;
                IScene pScene = null;
                pScene = pSxDoc.Scene;
                IActiveView pActiveView = null;
                pActiveView = (IActiveView)pScene;
                pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pMissing, null);
                pScene.ClearSelection();
                Marshal.ReleaseComObject(pSxDoc);
            }
        }
		#endregion
    }
}
