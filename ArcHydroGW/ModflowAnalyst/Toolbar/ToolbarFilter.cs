/*
 * Provides a toolbar control for ArcMap or ArcScene that hosts a query form for filtering MODFLOW
 * feature layers by layer number K, stress period ID or a time field. OnCreate builds the form,
 * binds it to the host application and caches the document objects through Init. Each read of
 * Enabled checks the form's chosen time field and the currently selected layer. When either has
 * changed, UpdateToolbar briefly lifts the layer's definition expression, reads the field maxima
 * and distinct time values, and loads those ranges and the values already in the definition into
 * the form. The form is what appears on the toolbar, through hWnd.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Analyst3D;
using System.Runtime.InteropServices;
using System.Drawing;
using ArcHydroGW.ModflowAnalyst.Forms;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ModflowAnalyst.Toolbar
{
	/// <summary>
	/// COM registration attributes: the fixed Guid and ProgId let the host create the class, and no
	/// automatic class interface is generated.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
    [Guid("E3A6C4FF-A999-4bfa-BB4D-BAA787AB7999")]
    [ProgId("ArcHydroGW.ModflowAnalyst.Toolbar.ToolbarFilter")]
    public class ToolbarFilter : ESRI.ArcGIS.SystemUI.ICommand, IToolControl
	{
        private const string K_VALUE = "k";
        private const string SPID_VALUE = "SPID";
        /// <summary>
        /// Name of the time field searched for in the layer; it starts as TotalTime and follows the
        /// form's TimeValue whenever Enabled sees that value change.
        /// </summary>
        private string m_TimeValue = "TotalTime";
        private IApplication m_app;
        private bool m_enabled;
        private FormQuery m_formQF;
        /// <summary>
        /// Last layer handed to UpdateToolbar; Enabled compares against it so the form is refreshed
        /// only when the selection moves to another layer.
        /// </summary>
        private ILayer m_CurLayer = null;
        /// <summary>
        /// All layers in the latest multi-layer selection, rebuilt from empty on each CurrentLayer
        /// call.
        /// </summary>
        private ILayer[] m_CurLayers = null;
        /// <summary>
        /// Cached by Init: in ArcMap the map and layout are set and the scene stays null; in
        /// ArcScene the scene is set and the layout is set to null.
        /// </summary>
        private IMxDocument m_pMxDoc = null;
        private ISxDocument m_pSxDoc = null;
        private IMap m_pMap = null;
        private IScene m_pScene = null;
        private IPageLayout m_pLayout = null;

        public ToolbarFilter()
        {
            // Starts as an empty array, not null, because GrowArray returns null for a null array
            // and could not extend it.
            m_CurLayers = new ILayer[] { };
        }
        /// <summary>
        /// Releases the COM references held for the documents and the application when the object
        /// is finalized.
        /// </summary>
        ~ToolbarFilter()
        {
            if(m_pMxDoc != null)
                Marshal.ReleaseComObject(m_pMxDoc);
            if(m_pSxDoc != null)
                Marshal.ReleaseComObject(m_pSxDoc);
            if(m_app != null)
                Marshal.ReleaseComObject(m_app);
        }
        #region ICommand Members

        public int Bitmap
        {
            get
            {
                Bitmap instance = null;
                try
                {
                    instance = ArcHydroGW.Properties.Resources.KFilter;
                }
                catch (Exception ex)
                {
                }

                if (instance != null)
                {
                    // GetHbitmap creates a GDI bitmap handle, returned as an int; 0 comes back
                    // when the resource is missing or cannot be loaded.
                    return instance.GetHbitmap().ToInt32();
                }
                return 0;

            }
        }

        public string Caption
        {
            get
            {
                return "MODFLOW Query Filter";
            }
        }
        public string Category
        {
            get
            {
                return "MODFLOW Analyst Tools";
            }
        }

        public bool Checked
        {
            get
            {
                return false;
            }
        }

        public bool Enabled
        {
            get
            {
                // On every read the form's items are switched to match m_enabled, and a change of
                // the form's time field triggers a refresh that rebuilds the value list for the
                // new field.
                if (m_formQF != null)
                {
                    m_formQF.EnableItems(m_enabled);
                    if (m_TimeValue != m_formQF.TimeValue)
                    {
                        m_TimeValue = m_formQF.TimeValue;
                        UpdateToolbar();
                    }
                }

                int numselected;
                // A refresh also follows whenever the selection points to a different layer; a
                // null selection leaves the last layer and the form as they were.
                ILayer selectedLayer = CurrentLayer(out numselected);
                if (selectedLayer != null && selectedLayer != m_CurLayer)
                {
                    m_CurLayer = selectedLayer;
                    UpdateToolbar();
                }

                return m_enabled;
            }
        }

        public int HelpContextID
        {
       
            get
            {
                return 0;
            }
        }

        public string HelpFile
        {
            get
            {
                return null;
            }
        }

        public string Message
        {
            get
            {
                return "MODFLOW Query Filter";
            }
        }

        public string Name
        {
            get
            {
                return "MODFLOW Analyst Tools_MODFLOW Query Filter";
            }
        }

        public void OnClick()
        {

        }

        public void OnCreate(object hook)
        {
            // The form and its window are created before the hook is checked, so hWnd has a form
            // to return for any hook.
            m_formQF = new FormQuery();
            m_formQF.CreateControl();

            if (hook != null)
            {
                if (hook is IMxApplication)
                {
                    m_app = (IApplication)hook;
                    m_formQF.Application = m_app;
                    m_enabled = true;
                }
                else if (hook is ISxApplication)
                {
                    m_app = (IApplication)hook;
                    m_formQF.Application = m_app;
                    m_enabled = true;
                }

                // Init runs for every non-null hook and caches the host's document objects.
                Init();
            }
        }
        public string Tooltip
        {
            get
            {
                return "MODFLOW Query based on K (Layer), Stress Period ID (SPID), or Time";
            }
        }

        #endregion

        #region IToolControl Members

        public bool OnDrop(esriCmdBarType barType)
        {
            if (barType == esriCmdBarType.esriCmdBarTypeToolbar)
            {
                return true;
            }
            return false;
        }

        public void OnFocus(ICompletionNotify complete)
        {
            // The completion callback the host passes on focus goes to the form.
            m_formQF.CompNotify = complete;
        }

        public int hWnd
        {
            // The host embeds this window handle, which belongs to the form, as the control on the
            // toolbar.
            get { return m_formQF.FormHwnd; }
        }

        #endregion
        #region Private Functions
        // A method that returns the currently selected or "current layer" and the number of layers selected.
        private ILayer CurrentLayer(out int numselected)
        {
            // Both outputs are reset first, so a call that finds nothing leaves numselected at 0
            // and m_CurLayers empty. A single selected layer returns with a count of 1. A selected
            // set is walked with Reset and Next, skipping non-layer items, and its last layer is
            // returned with the count found: a set of layer, table, layer gives 2 and the second
            // layer. Any other selection, or none, returns null.
            numselected = 0;
            m_CurLayers = new ILayer[] { };

            if (m_app.Document is IMxDocument)
            {
                IMxDocument mxdoc = (IMxDocument)m_app.Document;
                if (mxdoc.SelectedItem == null)
                {
                    Marshal.ReleaseComObject(mxdoc);
                    return null;
                }
                // You selected a layer.
                if (mxdoc.SelectedItem is ILayer)
                {
                    numselected = 1;
                    Marshal.ReleaseComObject(mxdoc);
                    return mxdoc.SelectedItem as ILayer;
                }
                // You selected one or more layers.
                else if (mxdoc.SelectedItem is ISet)
                {
                    int i = 0;
                    ILayer layer = null;
                    ISet set = mxdoc.SelectedItem as ISet;
                    set.Reset();
                    object Obj = set.Next();
                    while (Obj != null)
                    {
                        if (Obj is ILayer)
                        {
                            i++;
                            layer = Obj as ILayer; //The last ILayer is the return parameter.
                            // Grows by one slot per layer, so the array holds exactly the layers
                            // found so far.
                            m_CurLayers = GrowArray(m_CurLayers, m_CurLayers.Length + 1);
                            m_CurLayers[m_CurLayers.Length - 1] = layer; 
                        }   
                        Obj = set.Next();
                    }
                    numselected = i;
                    Marshal.ReleaseComObject(mxdoc);
                    return layer;
                }
                else  //Something else.
                    Marshal.ReleaseComObject(mxdoc);
            }
            else if (m_app.Document is ISxDocument)
            {
                ISxDocument scdoc = (ISxDocument)m_app.Document;
                if (scdoc.SelectedItem == null)
                    return null;
                // You selected a layer.
                if (scdoc.SelectedItem is ILayer)
                {
                    numselected = 1;
                    return scdoc.SelectedItem as ILayer;
                }
                // You selected one or more layers.
                else if (scdoc.SelectedItem is ISet)
                {
                    int i = 0;
                    ILayer layer = null;
                    ISet set = scdoc.SelectedItem as ISet;
                    set.Reset();
                    object obj = set.Next();
                    while (obj != null)
                    {
                        if (obj is ILayer)
                        {
                            i++;
                            layer = obj as ILayer; //The last ILayer is the return parameter.
                            m_CurLayers = GrowArray(m_CurLayers, m_CurLayers.Length + 1);
                            m_CurLayers[m_CurLayers.Length - 1] = layer;
                        }
                        obj = set.Next();
                    }
                    numselected = i;
                    return layer;
                }
                else //Something else.
                    Marshal.ReleaseComObject(scdoc);
            }
            return null;
        }

        // A method that initiates mxdoc and scdoc.
        private void Init()
        {
            // Picks the document of whichever host is active: ArcMap supplies the focus map and
            // page layout, and ArcScene supplies the scene.
            if (m_app.Document is IMxDocument)
            {
                m_pMxDoc = (IMxDocument)m_app.Document;
                m_pMap = m_pMxDoc.FocusMap;
                m_pLayout = m_pMxDoc.PageLayout;
            }
            else if (m_app.Document is ISxDocument)
            {
                m_pSxDoc = (ISxDocument)m_app.Document;
                m_pScene = m_pSxDoc.Scene;
                m_pLayout = null;
            }
        }

        // A method that updates the enabled state of the tools
        // based on the current selection.
        private void UpdateToolbar()
        {
           // Works only on feature layers; any other layer type leaves the form untouched. The
           // outer catch swallows every exception, so a failure partway keeps whatever ranges and
           // values the form has already received.
           try{
            int maxklayer = 0;
            int maxspid = 0;
            string[] timelist = null;
            bool kset = false;
            bool spidset = false;
            bool timeset = false;

            IFeatureLayer fLayer = null;
            if (m_CurLayer is IFeatureLayer)
            {
                fLayer = (IFeatureLayer)m_CurLayer;
            }

            if (fLayer != null)
            {
                string qryfield;
                // FindFilterField returns -1 when the feature class lacks the field; otherwise it
                // outputs the matching field name, which the where clauses below use.
                int isqryfield = ToolbarFilterHelper.FindFilterField(fLayer.FeatureClass, "k", out qryfield);
                string spfield;
                int isCellFilter = ToolbarFilterHelper.FindFilterField(fLayer.FeatureClass, SPID_VALUE, out spfield);
                string kperfield;
                int isPeriodFilter = ToolbarFilterHelper.FindFilterField(fLayer.FeatureClass, m_TimeValue, out kperfield);
                // With none of K, SPID or the time field present there is nothing to filter on, so
                // the form is turned off and the definition expression is never touched.
                if (isqryfield == -1 && isCellFilter == -1 && isPeriodFilter == -1)
                {
                    // Disable
                    m_formQF.EnableItems(false);
                    return;
                }

                // clear any existing def expression
                string existingdef = "";
                // The definition expression is taken off while the statistics run, so the maxima
                // and time values cover every feature and not only the filtered subset. The
                // expression is put back just below, even when a step between throws.
                existingdef = ClearDefinitionExpression(fLayer);
                try{
                IFeatureCursor KCursor;
                IQueryFilter KFilter;
                if (isqryfield != -1)
                {

                    KFilter = new QueryFilterClass();
                    // IS NOT NULL keeps empty values out of the statistics, so the maximum comes
                    // from populated rows only.
                    KFilter.WhereClause = qryfield + " IS NOT NULL";

                    //Get the max kstep number
                    KCursor = fLayer.Search(KFilter, false);
                    maxklayer = GetMaxFieldValue(KCursor, qryfield);
                    kset = true;
                }

                IFeatureCursor SPCursor;
                IQueryFilter SPFilter;
                if (isCellFilter != -1)
                {
                    SPFilter = new QueryFilterClass();
                    SPFilter.WhereClause = spfield + " IS NOT NULL";

                    SPCursor = fLayer.Search(SPFilter, false);
                    maxspid = GetMaxFieldValue(SPCursor, spfield);
                    spidset = true;
                }
                // Passes both maxima with their flags; a field that is absent reaches the form as
                // 0 with its flag set to false.
                m_formQF.SetMaxScl(maxklayer, kset, maxspid, spidset);

                IFeatureCursor UtimeCursor;
                IQueryFilter UtimeFilter;

                if (isPeriodFilter != -1)
                {
                    UtimeFilter = new QueryFilterClass();
                    // ORDER BY is appended to the where clause so the cursor returns rows sorted
                    // on the time field.
                    UtimeFilter.WhereClause = kperfield + " IS NOT NULL ORDER BY " + kperfield;
                    UtimeCursor = fLayer.Search(UtimeFilter, false);
                    timelist = GetUniqueTimeValues(UtimeCursor, kperfield);
                    timeset = true;
                }
                // timelist is still null when the time field is absent, and timeset is false in
                // that case.
                m_formQF.SetCbxItems(timelist, timeset);
                } finally {
                SetDefinitionExpression(fLayer, existingdef);
                }

                //find the existing values of kstep num and spid num from definition
                int kvalue = 0;
                int spvalue = 0;
                string timevalue = "";
                // This runs after the finally block, so it reads the restored expression and shows
                // which values the user had already filtered on.
                IFeatureLayerDefinition fDEF = fLayer as IFeatureLayerDefinition;
                string curDEF = fDEF.DefinitionExpression;
                if (isqryfield != -1)
                {
                    kvalue = FindExistingValueFromQuery(qryfield, curDEF);
                }
                if (isCellFilter != -1)
                {
                    spvalue = FindExistingValueFromQuery(spfield, curDEF);
                }
                if (isPeriodFilter != -1)
                {
                    // character separator for date field.
                    string sep = ComesFromFileGDB(fLayer) ? @"'" : "#";
                    timevalue = FindExistingStringValueFromQuery(kperfield, curDEF, sep);
                }

                m_formQF.SetSclValues(kvalue, spvalue);
                m_formQF.SetCbxValue(timevalue);
            }
            }
            catch (Exception ex)
            {
            }
        }

        // a method that gets the max klayer or max spid from a searching run
        private int GetMaxFieldValue(IFeatureCursor pCursor, string a_fieldname)
        {
            // Runs IDataStatistics over the cursor and converts the maximum with Convert.ToInt32,
            // which rounds to the nearest integer with ties to even: 4.6 gives 5 and 2.5 gives 2.
            // Any exception, including an overflow in the conversion, yields 0.
            double result;
            int intresult = 0;
            try{
            IDataStatistics pDStat = new DataStatisticsClass();
             pDStat.Field = a_fieldname;
             pDStat.Cursor = pCursor as ICursor;

             IStatisticsResults pSResult = pDStat.Statistics;
             result = pSResult.Maximum;
             intresult = Convert.ToInt32(result);
            }
            catch (Exception ex)
            {
                intresult = 0;
            }
            return intresult;
        }
        /// <summary>
        /// Collects the distinct values of the field as strings through UniqueValues. An exception
        /// before the array is created returns null, a later one returns the values collected so
        /// far, and a field with no values gives an empty array.
        /// </summary>
        private string[] GetUniqueTimeValues(IFeatureCursor pCursor, string a_fieldname)
        {
            string[] retvalues = null;
            try
            {

                int k = 0;
                IDataStatistics pDStat = new DataStatisticsClass();
                pDStat.Field = a_fieldname;
                pDStat.Cursor = pCursor as ICursor;

                // The array starts empty and grows by one for each value.
                retvalues = new string[0];

                IEnumerator uvenum = pDStat.UniqueValues;
                uvenum.Reset();
                while (uvenum.MoveNext())
                {
                    Object o = uvenum.Current;
                    string uv = o.ToString();
                    retvalues = GrowArray(retvalues, retvalues.Length + 1);
                    retvalues[k] = uv;
                    k++;
                }
            }
            catch (Exception ex)
            {
            }
            return retvalues;
        }

        // returns the integer value assigned to the field in the query
        private int FindExistingValueFromQuery(string a_fieldname, string a_query)
        {
            // Finds the first occurrence of the field name followed by " = " and parses the text
            // after it, up to the next space. With field k and "k = 3 AND SPID = 2", the text is
            // cut to "3 AND SPID = 2", then to "3", giving 3. A missing field, empty text or text
            // that is not an integer gives 0.
            int i;
            int intvalue = 0;
            string new_expression = a_query;

            string fieldEquals = a_fieldname + " = ";
            if(new_expression.Contains(fieldEquals))
            {
                i = new_expression.IndexOf(fieldEquals);
                // Passing the length minus i keeps the text from the match onward; when the match
                // starts at 0, Right returns the whole string, which gives the same result.
                new_expression = StringHelper.Right(new_expression, new_expression.Length - i);
                new_expression = StringHelper.Right(new_expression, new_expression.Length - fieldEquals.Length);
                int subcommaind = new_expression.IndexOf(@" ");
                if(subcommaind != -1)
                {
                    new_expression = StringHelper.Left(new_expression, subcommaind);
                }
                if (new_expression.Length > 0)
                {
                    if (!int.TryParse(new_expression, out intvalue))
                    {
                        intvalue = 0;
                    }
                }
             }
             return intvalue;
        }
        // Returns the value between the separators assigned to the field in the query.
        private string FindExistingStringValueFromQuery(string a_fieldname, string a_query, string a_dateseparator)
        {
            // After cutting to the text that follows "field = ", the value is whatever lies
            // between the first separator and the next one. With ' and "TotalTime = '10.5' AND k =
            // 1", the rest is "'10.5' AND k = 1", i is 0, j is 4, and Substring(1, 4) gives 10.5.
            // Without a pair of separators the whole remaining text is returned, and a missing
            // field gives an empty string.
            int i;
            int j;
            string new_expression = a_query;
            
            string stringvalue = "";
            string fieldEquals = a_fieldname + " = ";

            if (new_expression.Contains(fieldEquals))
            {
                i = new_expression.IndexOf(fieldEquals);
                new_expression = StringHelper.Right(new_expression, new_expression.Length - i);
                new_expression = StringHelper.Right(new_expression, new_expression.Length - fieldEquals.Length);

                i = new_expression.IndexOf(a_dateseparator);
                // When no separator is found, i is -1, so the requested length equals the full
                // length and Right returns the text unchanged.
                string remnant = StringHelper.Right(new_expression, new_expression.Length - i - 1);
                j = remnant.IndexOf(a_dateseparator);

                if(i!=-1 && j!=-1)
                    new_expression = new_expression.Substring(i + 1, j);

                 stringvalue = new_expression;
             }
            
             
             return stringvalue;
        }
        /// <summary>
        /// Returns a larger copy with the old items at the front and nulls after them; growing a
        /// 2-item array to 3 copies both items and leaves slot 2 for the caller to fill. A size no
        /// larger than the current length returns the same array, and a null array returns null.
        /// </summary>
        private ILayer[] GrowArray(ILayer[] pOldArray, int pNewSize)
        {
            int i = 0;
		    ILayer[] pNewArray = null;
		    
            if (pOldArray != null) 
            {
                if (pNewSize <= pOldArray.Length)
                {
                    pNewArray = pOldArray;
                }
                else
		        {
			        pNewArray = new ILayer[pNewSize];
			        foreach ( ILayer obj in pOldArray) 
                    {
				        pNewArray[i] = obj;
				        i++;
			        }
		        }
	        }
	        return pNewArray;
        }
        private string[] GrowArray(string[] pOldArray, int pNewSize)
        {
            int i = 0;
            string[] pNewArray = null;
            if (pOldArray != null)
            {
                if (pNewSize <= pOldArray.Length)
                {
                    pNewArray = pOldArray;
                }
                else
                {
                    pNewArray = new string[pNewSize];
                    foreach (string obj in pOldArray)
                    {
                        pNewArray[i] = obj;
                        i++;
                    }
                }
            }
            return pNewArray;
        }

        // pLayer is a feature layer from Hydrogeologic units
        // returns the current definition expression (if there is a current one), along with clearing the current definition.
        private string ClearDefinitionExpression(IFeatureLayer pLayer)
        {
            // Returns the layer's current definition expression and then sets it to empty, so the
            // searches that follow cover all features. If the cast or the property access fails,
            // an empty string is returned, and the caller later restores an empty expression.
            string currentexpression = "";

            try
            {
                IFeatureLayerDefinition pLyrDef = (IFeatureLayerDefinition)pLayer;
                currentexpression = pLyrDef.DefinitionExpression;
                pLyrDef.DefinitionExpression = "";
            }
            catch (Exception ex)
            {
                currentexpression = "";
            }
            return currentexpression;
        }
        /// <summary>
        /// Puts back an expression saved by ClearDefinitionExpression; any failure is swallowed and
        /// leaves the layer as it is.
        /// </summary>
        private void SetDefinitionExpression(IFeatureLayer pLayer, string expression)
        {
            try
            {
                IFeatureLayerDefinition pLyrDef = (IFeatureLayerDefinition)pLayer;
                pLyrDef.DefinitionExpression = expression;
            }
            catch (Exception e)
            {
            }
        }
        #endregion

        /// <summary>
        /// Compares the CLSID of the layer's workspace factory with the fixed GUID as strings; the
        /// comparison is exact and case-sensitive, so both values must be formatted alike.
        /// UpdateToolbar uses the result to choose the date separator.
        /// </summary>
        protected bool ComesFromFileGDB(IFeatureLayer pFL)
        {
            IWorkspace pWS;
            IFeatureClass pFC = pFL.FeatureClass;
            IDataset pDS = pFC as IDataset;
            pWS = pDS.Workspace;
            bool isFGDB = false;

            //GUID for the file geodatabase: {71FE75F0-EA0C-4406-873E-B7D53748AE7E}
            UID pUID = new UIDClass();
            pUID.Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}";
            //
            // Get the geodatabase CLSID from the workspacefactory property.
            UID pFGDBUID = pWS.WorkspaceFactory.GetClassID();

            // Convert the UIDs to strings and compare to identify the type of geodatabase.
            //
            string val1 = pUID.Value.ToString();
            string val2 = pFGDBUID.Value.ToString();

            // If the GUID strings match, then the workspace is a file geodatabase.

            if (val1 == val2) isFGDB = true;

            return isFGDB;
        }
    }
}
