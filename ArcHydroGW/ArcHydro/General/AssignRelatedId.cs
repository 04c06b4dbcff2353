/*
 * Provides a map tool that copies one field value from a feature in a source layer into a field of
 * a feature in a target layer. OnClick opens a dialog to choose the two layers and fields, records
 * each layer's selectable flag, and leaves only the target layer selectable. A left click then
 * selects one target feature at the clicked point. A right click opens a one-item shortcut menu
 * whose command, if clicked, switches selection to the source layer, picks the source feature at
 * the same spot and writes its value into the target feature. Deactivate puts the recorded
 * selectable flags back; point picking acts only in ArcMap, and in ArcScene the tool reports
 * itself disabled.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.ADF;


namespace ArcHydroGW.ArcHydro.General
{
    /// <summary>
    /// With no class interface generated, COM clients reach the tool only through ICommand and
    /// ITool; the fixed Guid is the CLSID used by the registration functions below.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("299111f0-6d20-4836-a204-8e037efab9ae")]
    [ProgId("ArcHydroGW.ArcHydro.General.AssignRelatedId")]
    public class AssignRelatedId : ICommand, ITool
    {
        #region Private Variables

        /// <summary>
        /// Set in OnCreate only when the hook is an ArcMap or ArcScene application, and released in
        /// the finalizer; most members test it with "is IMxApplication" or "is ISxApplication" to
        /// choose a code path.
        /// </summary>
        private IApplication m_application;
        /// <summary>
        /// Gives the current active view and focus map for pointer handling; assigned for any
        /// non-null hook, even one that is not an ArcMap or ArcScene application.
        /// </summary>
        private IHookHelper m_HookHelper = null;

        private IActiveView           m_ActiveView;
        private ILayer                m_TargetLayer;
        private ILayer                m_SourceLayer;
        /// <summary>
        /// Field names and layers picked in the dialog, kept between clicks so the next OnClick can
        /// prefill the form with them.
        /// </summary>
        private string                m_TargetFieldName;
        private string                m_SourceFieldName;
        private bool                  m_enabled;
        /// <summary>
        /// True between a mouse-down that stored a click point and the SelectBasedOnPoint call that
        /// consumes it; SelectBasedOnPoint does nothing while it is false.
        /// </summary>
        private bool                  m_inUse;
        /// <summary>
        /// Guards the selectable-flag snapshot: MakeOnlyThisLayerSelectable and
        /// RestoreSelectableLayers both return early unless StoreSelectableLayers has run since the
        /// last restore.
        /// </summary>
        private bool                  m_bStored;
        /// <summary>
        /// Last click converted to map coordinates, used as the selection shape when no rubber-band
        /// envelope is available.
        /// </summary>
        private IPoint                m_pPoint = null;
        private INewEnvelopeFeedback  m_EnvelopeFeedback = null;
        /// <summary>
        /// Each layer's selectable flag, indexed by its position in the map or scene, so a restore
        /// matches flags to layers by position only.
        /// </summary>
        private bool[]                m_bSelectableLayers;

        #endregion

        #region Constructor & Destructor

        public AssignRelatedId()
        {
            m_enabled = false;
            m_inUse = false;
            m_bStored = false;
            m_SourceFieldName = "";
            m_TargetFieldName = "";
            m_TargetLayer = null;
            m_SourceLayer = null;
            m_EnvelopeFeedback = null;
            m_pPoint = null;
        }

        /// <summary>
        /// Releases the COM reference to the application held since OnCreate.
        /// </summary>
        ~AssignRelatedId()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }

        #endregion

        #region Registration Functions

        [ComRegisterFunction(), ComVisible(false)]
        static void RegisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType);
        }

        [ComUnregisterFunction(), ComVisible(false)]
        static void UnregisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType);
        }

        /// <summary>
        /// For the GUID above, the format string yields
        /// HKEY_CLASSES_ROOT\CLSID\{299111f0-6d20-4836-a204-8e037efab9ae}, the doubled braces
        /// becoming literal braces; that key is then added to both the ArcMap and ArcScene command
        /// categories.
        /// </summary>
        static void ArcGISCategoryRegistration(Type registerType)
        {
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            MxCommands.Register(regKey);
            SxCommands.Register(regKey);
        }
        /// <summary>
        /// Mirrors ArcGISCategoryRegistration with the same key, removing the class from both
        /// command categories.
        /// </summary>
        static void ArcGISCategoryUnregistration(Type registerType)
        {
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            MxCommands.Unregister(regKey);
            SxCommands.Unregister(regKey);
        }

        #endregion

        #region ICommand Implementations
        /// <summary>
        /// Returns a GDI bitmap handle for the button image, or 0 when the resource cannot be
        /// loaded; the colour of the top-left pixel is made transparent first.
        /// </summary>
        public int Bitmap
        {
            get
            {
                Bitmap bitmap = null;

                try
                {
                    bitmap = ArcHydroGW.Properties.Resources.AssignRelatedId;
                }
                catch (Exception) { }

                if (bitmap != null)
                {
                    bitmap.MakeTransparent(bitmap.GetPixel(0, 0));
                    return bitmap.GetHbitmap().ToInt32();
                }
                else
                    return 0;
            }
        }
        public string Caption
        {
            get { return "Assign Related ID"; }
        }
        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }
        public bool Checked
        {
            get { return false; }
        }
        /// <summary>
        /// True only in ArcMap when the focus map holds at least one layer; always false in
        /// ArcScene and before OnCreate has stored an application.
        /// </summary>
        public bool Enabled
        {
            get
            {
                m_enabled = false;
                if (m_application != null)
                {
                    if (m_application is IMxApplication)
                    {
                        IMxDocument document = (IMxDocument)m_application.Document;
                        if (document.FocusMap.LayerCount > 0)
                            m_enabled = true;
                        Marshal.ReleaseComObject(document);
                    }
                    else
                        if (m_application is ISxApplication)
                        {
                            m_enabled = false;
                        }
                }

                return m_enabled;
            }
        }
        public int HelpContextID
        {
            get { return 0; }
        }
        public string HelpFile
        {
            get { return null; }
        }
        public string Message
        {
            get { return "This command assigns a value from one feature's field to another feature"; }
        }
        public string Name
        {
            get { return "Arc Hydro GW Tools_Assign Related Identifier"; }
        }

        /// <summary>
        /// The dialog starts from the previously chosen layers and fields. On OK the choices are
        /// saved and the selectable flags are snapshotted before any are changed, since
        /// MakeOnlyThisLayerSelectable does nothing without a snapshot. Selections are then cleared
        /// so the first pick starts from nothing.
        /// </summary>
        public void OnClick()
        {
            Forms.FormAssignRelatedId form = new Forms.FormAssignRelatedId(m_application, m_SourceLayer, m_TargetLayer, 
                                                                           m_SourceFieldName, m_TargetFieldName);
            if (form.ShowDialog() == DialogResult.OK)
            {
                m_SourceFieldName = form.SourceFieldText;
                m_TargetFieldName = form.TargetFieldText;
                m_TargetLayer = form.TargetLayer;
                m_SourceLayer = form.SourceLayer;
                // Turn off selection for all other layers and turn it on for this layer
                StoreSelectableLayers();
                MakeOnlyThisLayerSelectable(m_TargetLayer);
                // Clear all selections.
                ClearAllSelections();
            }
            else
            {
                // Need to turn off this tool here because OK wasn't clicked.
                ICommandBars commandBars;
                ICommandItem commandItem;

                IUID uid = new UIDClass();

                // On cancel, the host's standard Select Features tool is made the current tool so
                // this tool is not left active without layers chosen; the UID differs between
                // ArcMap and ArcScene.
                if (m_application is IMxApplication)
                {
                    uid.Value = "esriArcMapUI.SelectFeaturesTool";
                }
                else
                    if (m_application is ISxApplication)
                    {
                        uid.Value = "esriArcScene.SxSelectFeaturesTool";
                    }

                commandBars = m_application.Document.CommandBars;
                commandItem = commandBars.Find(uid, false, false);

                // If the select tool cannot be found among the command bars, the current tool is
                // left unchanged.
                if (commandItem != null)
                    m_application.CurrentTool = commandItem;
            }
        }
        /// <summary>
        /// Only ArcMap and ArcScene hooks are stored as the application; any other non-null hook
        /// still sets up the hook helper, but m_application stays null.
        /// </summary>
        public void OnCreate(object hook)
        {
            if (hook != null)
            {
                if (hook is IMxApplication)
                {
                    m_application = (IApplication)hook;
                }
                else
                    if (hook is ISxApplication)
                    {
                        m_application = (IApplication)hook;
                    }

                m_HookHelper = new HookHelperClass();
                m_HookHelper.Hook = hook;
            }
        }
        public string Tooltip
        {
            get { return "This command assigns a value from one feature's field to another feature"; }
        }

        #endregion

        #region ITool Implementations
        /// <summary>
        /// Loads the embedded cursor resource on every call and returns its handle, or 0 when the
        /// stream is missing or cannot be read as a cursor.
        /// </summary>
        public int Cursor
        {
            get
            {
                // Load the custom cursor from the embedded resources
                Cursor miCursor = null;

                System.Reflection.Assembly thisExe;
                thisExe = System.Reflection.Assembly.GetExecutingAssembly();

                try
                {
                    System.IO.Stream resourceStream = thisExe.GetManifestResourceStream("ArcHydroGW.Resources.IDSelectFeatures.cur");
                    if (resourceStream != null)
                    {
                        miCursor = new Cursor(resourceStream);
                    }
                }
                catch (Exception) { }

                if ((Cursor)null != miCursor)
                {
                    // Return the handle to the custom cursor.
                    return miCursor.Handle.ToInt32();
                }
                else
                    return 0;
            }
        }
        /// <summary>
        /// Puts back the selectable flags recorded in OnClick and clears the snapshot flag;
        /// returning true allows the tool to be deactivated.
        /// </summary>
        public bool Deactivate()
        {
            RestoreSelectableLayers();

            return true;
        }
        /// <summary>
        /// Builds a shortcut menu holding one command (the AssignAttribute class, subtype 1) and
        /// shows it. The rest runs only when that item was chosen and its Clicked flag is set. Any
        /// exception makes the method return false; otherwise it returns true, whether or not an
        /// assignment happened.
        /// </summary>
        public bool OnContextMenu(int x, int y)
        {
            // Create the context menu and add our command in it.
            ICommandBar commandBar = m_application.Document.CommandBars.Create("AssignAttribute", esriCmdBarType.esriCmdBarTypeShortcutMenu);
            UID pUid = new UIDClass();
            pUid.Value = "ArcHydroGW.ArcHydro.General.AssignAttribute";
            pUid.SubType = 1;
            object missing = Type.Missing;
            commandBar.Add(pUid, ref missing);

            try
            {
                ICommandItem command = commandBar.Popup(0, 0);
                if (command != null)
                {
                    ICommand assign = command.Command;

                    // The cast relies on the chosen menu item being the AssignAttribute command
                    // added just above.
                    AssignAttribute selectionCommand = (AssignAttribute)assign;
                    if (selectionCommand.Clicked)
                    {
                        // Get the selected feature from the context menu command before clearing selections.
                        IRow targetRow = GetSelectedRow(m_TargetLayer);
                        // Clear all selected features.
                        ClearAllSelections();
                        // Make only the source layer selectable.
                        MakeOnlyThisLayerSelectable(m_SourceLayer);
                        // Set up tool for selecting this layer. Should only select this layer.
                        SetSelectionPoint(x, y);
                        // The right-click coordinates are reused to pick the source feature. Only
                        // the source layer is selectable at this point, so the single-feature
                        // selection can land only there.
                        SelectBasedOnPoint();
                        // Get the selected feature from the source layer now.
                        IRow sourceRow = GetSelectedRow(m_SourceLayer);
                        // Asign values from source row to target row using the fields.
                        AssignValues(sourceRow, targetRow);
                        // Clear the selection
                        ClearAllSelections();
                        // Make the target layer selectable again for the next assignment.
                        MakeOnlyThisLayerSelectable(m_TargetLayer);
                    }
                }
            }
            catch (Exception) { return false; }
            return true;
        }
        /// <summary>
        /// Double clicks, key releases, mouse moves and refresh calls need no handling for this
        /// tool.
        /// </summary>
        public void OnDblClick()
        {
        }
        /// <summary>
        /// Key code 27 (Escape) cancels a pending pick: with m_inUse false, the next
        /// SelectBasedOnPoint returns without selecting, and the foreground is redrawn to remove
        /// any feedback.
        /// </summary>
        public void OnKeyDown(int keyCode, int shift)
        {
            if (m_inUse)
            {
                if (keyCode == 27)
                {
                    m_EnvelopeFeedback = null;
                    m_inUse = false;
                    IActiveView activeView;
                    object data = Type.Missing;

                    activeView = m_HookHelper.ActiveView;
                    activeView.PartialRefresh(esriViewDrawPhase.esriViewForeground, data, null);
                }
            }
        }
        public void OnKeyUp(int keyCode, int shift)
        {
        }
        /// <summary>
        /// Button 2 (right) is ignored here, so a right click does not store a point or start a
        /// pick; its handling is left to OnContextMenu.
        /// </summary>
        public void OnMouseDown(int button, int shift, int x, int y)
        {
            if (button == 2)
                return;
            
            SetSelectionPoint(x, y);
            return;
        }
        public void OnMouseMove(int button, int shift, int x, int y)
        {
        }
        /// <summary>
        /// Runs for every button, but selects only if the matching mouse-down stored a point and
        /// set m_inUse.
        /// </summary>
        public void OnMouseUp(int button, int shift, int x, int y)
        {
            SelectBasedOnPoint();
            return;
        }
        public void Refresh(int hdc)
        {
        }

        #endregion

        #region Private Functions
        /// <summary>
        /// Converts the pixel search tolerance into map units by mapping screen x = 0 and x =
        /// tolerance to map X and taking the difference. For example, a tolerance of 3 pixels at 2
        /// map units per pixel gives 6. Outside ArcMap, or with no selection environment, it
        /// returns 0, so only features under the exact point can be picked.
        /// </summary>
        private double ExpandEnvelopeDist(IDisplayTransformation a_DT)
        {
            //We need to choose how large an area around the mouse-click location to use.
            //We are going to use the SelectionEnvironment's 
            //search tolerance in ArcMap to control this. 
            IPoint aPoint;
            ISelectionEnvironment selectionEnvironment;
            double expanddist = 0.0;
            double tolmapmin;
            double tolmapmax;
            int userTol = 0;
            if (m_application is IMxApplication)
            {
                IMxApplication ipmxapp = (IMxApplication)m_application;
                selectionEnvironment = ipmxapp.SelectionEnvironment;
                if (selectionEnvironment != null)
                {
                    userTol = selectionEnvironment.SearchTolerance;
                    aPoint = a_DT.ToMapPoint(0, 0);
                    tolmapmin = aPoint.X;
                    aPoint = a_DT.ToMapPoint(userTol, 0);
                    tolmapmax = aPoint.X;
                    expanddist = Math.Abs(tolmapmax - tolmapmin);
                }
            }
            return expanddist;
        }
        /// <summary>
        /// Snapshots each layer's selectable flag by position, recording false for layers that are
        /// not feature layers. With zero layers the previous array is kept, but m_bStored is still
        /// set.
        /// </summary>
        private void StoreSelectableLayers()
        {
            int i, count;
            ILayer eachLayer;
            IFeatureLayer aFeatureLayer;

            if (m_application is IMxApplication)
            {
                IMxDocument document = (IMxDocument)m_application.Document;
                count = document.FocusMap.LayerCount;
                if (count > 0)
                {
                    m_bSelectableLayers = new bool[count];
                    for (i = 0; i < count; i++)
                    {
                        eachLayer = document.FocusMap.get_Layer(i);
                        if (eachLayer is IFeatureLayer)
                        {
                            aFeatureLayer = (IFeatureLayer)eachLayer;
                            m_bSelectableLayers[i] = aFeatureLayer.Selectable;
                        }
                        else
                        {
                            m_bSelectableLayers[i] = false;
                        }
                    }
                }
                Marshal.ReleaseComObject(document);
            }
            else
                if (m_application is ISxApplication)
                {
                    ISxDocument document = (ISxDocument)m_application.Document;
                    count = document.Scene.LayerCount;
                    if (count > 0)
                    {
                        m_bSelectableLayers = new bool[count];
                        for (i = 0; i < count; i++)
                        {
                            eachLayer = document.Scene.get_Layer(i);
                            if (eachLayer is IFeatureLayer)
                            {
                                aFeatureLayer = (IFeatureLayer)eachLayer;
                                m_bSelectableLayers[i] = aFeatureLayer.Selectable;
                            }
                            else
                            {
                                m_bSelectableLayers[i] = false;
                            }
                        }
                    }
                    Marshal.ReleaseComObject(document);
                }
            m_bStored = true;
        }
        /// <summary>
        /// Applies the snapshot back by layer position and clears m_bStored so a second call is a
        /// no-op.
        /// </summary>
        private void RestoreSelectableLayers()
        {
            if (!m_bStored)
                return;

            int i, count;
            ILayer eachLayer;
            IFeatureLayer aFeatureLayer;

            if (m_application is IMxApplication)
            {
                IMxDocument document = (IMxDocument)m_application.Document;
                // Limits the loop to the shorter of the current layer count and the snapshot
                // length, so layers added since the snapshot do not index past the array; a null
                // snapshot gives 0 and nothing is restored.
                count = Math.Min(document.FocusMap.LayerCount, m_bSelectableLayers == null ? 0 : m_bSelectableLayers.Length);
                if (count > 0)
                {
                    for (i = 0; i < count; i++)
                    {
                        eachLayer = document.FocusMap.get_Layer(i);
                        if (eachLayer is IFeatureLayer)
                        {
                            aFeatureLayer = (IFeatureLayer)eachLayer;
                            aFeatureLayer.Selectable = m_bSelectableLayers[i];
                        }
                    }
                }
                Marshal.ReleaseComObject(document);
            }
            else
                if (m_application is ISxApplication)
                {
                    ISxDocument document = (ISxDocument)m_application.Document;
                    count = document.Scene.LayerCount;
                    if (count > 0)
                    {
                        m_bSelectableLayers = new bool[count];
                        for (i = 0; i < count; i++)
                        {
                            eachLayer = document.Scene.get_Layer(i);
                            if (eachLayer is IFeatureLayer)
                            {
                                aFeatureLayer = (IFeatureLayer)eachLayer;
                                aFeatureLayer.Selectable = m_bSelectableLayers[i];
                            }
                        }
                    }
                    Marshal.ReleaseComObject(document);
                }
            m_bStored = false;
        }
        /// <summary>
        /// Turns Selectable off for every feature layer and back on for the one that is the same
        /// COM object as a_Layer. If a_Layer is not in the map, no layer stays selectable. Does
        /// nothing unless a snapshot exists, so the user's flags can always be restored.
        /// </summary>
        private void MakeOnlyThisLayerSelectable(ILayer a_Layer)
        {
            if (!m_bStored)
                return;

            int i, count;
            ILayer eachLayer;
            IFeatureLayer aFeatureLayer;

            if (m_application is IMxApplication)
            {
                IMxDocument document = (IMxDocument)m_application.Document;
                count = document.FocusMap.LayerCount;
                if (count > 0)
                {
                    for (i = 0; i < count; i++)
                    {
                        eachLayer = document.FocusMap.get_Layer(i);
                        if (eachLayer is IFeatureLayer)
                        {
                            aFeatureLayer = (IFeatureLayer)eachLayer;
                            aFeatureLayer.Selectable = false;
                            if (eachLayer == a_Layer)
                            {
                                aFeatureLayer.Selectable = true;
                            }
                        }
                    }
                }
                Marshal.ReleaseComObject(document);
            }
            else
                if (m_application is ISxApplication)
                {
                    ISxDocument document = (ISxDocument)m_application.Document;
                    count = document.Scene.LayerCount;
                    if (count > 0)
                    {
                        m_bSelectableLayers = new bool[count];
                        for (i = 0; i < count; i++)
                        {
                            eachLayer = document.Scene.get_Layer(i);
                            if (eachLayer is IFeatureLayer)
                            {
                                aFeatureLayer = (IFeatureLayer)eachLayer;
                                aFeatureLayer.Selectable = false;
                                if (eachLayer == a_Layer)
                                {
                                    aFeatureLayer.Selectable = true;
                                }
                            }
                        }
                    }
                    Marshal.ReleaseComObject(document);
                }
        }
        /// <summary>
        /// Redraws the selection phase and then clears the selection on the whole map or scene;
        /// OnContextMenu therefore reads the target row before calling this.
        /// </summary>
        private void ClearAllSelections()
        {
            object data = Type.Missing;

            if (m_application is IMxApplication)
            {
                IMxDocument document = (IMxDocument)m_application.Document;
                IMap map = document.FocusMap;

                IActiveView activeView = (IActiveView)map;
                activeView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, data, null);
                map.ClearSelection();
                Marshal.ReleaseComObject(document);
            }
            else
                if (m_application is ISxApplication)
                {
                    ISxDocument document = (ISxDocument)m_application.Document;
                    IScene map = document.Scene;

                    IActiveView activeView = (IActiveView)map;
                    activeView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, data, null);
                    map.ClearSelection();
                    Marshal.ReleaseComObject(document);
                }
        }
        /// <summary>
        /// Records the click in map coordinates and sets m_inUse; it does nothing outside ArcMap.
        /// </summary>
        private void SetSelectionPoint(int x, int y)
        {
            IPageLayout pageLayout = null;

            if (m_application is IMxApplication)
            {
                m_ActiveView = m_HookHelper.ActiveView;

                // Is the active view a page layout?
                try
                {
                    // Casting a view that is not a page layout throws, which is caught here and
                    // treated as data view.
                    pageLayout = (IPageLayout)m_ActiveView;
                }
                catch (Exception)
                {
                    pageLayout = null;
                }

                // In layout view the click is first converted to page coordinates and hit-tested
                // against the map frames; a click on no frame returns without storing a point.
                if (pageLayout != null)
                {
                    IScreenDisplay screenDisplay = m_ActiveView.ScreenDisplay;
                    IDisplayTransformation displayTransformation = screenDisplay.DisplayTransformation;
                    IPoint mapPoint = displayTransformation.ToMapPoint(x, y);

                    IMap map2 = m_ActiveView.HitTestMap(mapPoint);
                    if (map2 == null)
                        return;

                    IMap map1 = m_HookHelper.FocusMap;

                    if (map1 == map2)
                    {
                        object data = Type.Missing;

                        m_ActiveView = m_HookHelper.ActiveView;
                        map1 = m_ActiveView.FocusMap;
                        m_ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, data, null);
                    }
                }

                // The point is converted with the focus map's own display transformation, not the
                // layout's, so it lands in that map's coordinates in both data and layout view.
                IActiveView av = (IActiveView)m_ActiveView.FocusMap;
                IScreenDisplay screenDisplay2 = av.ScreenDisplay;
                IDisplayTransformation dt = screenDisplay2.DisplayTransformation;

                m_pPoint = dt.ToMapPoint(x, y);
                m_inUse = true;
            }
        }
        /// <summary>
        /// Uses the rubber-band envelope when one is active and non-empty, otherwise the stored
        /// click point. It then grows that shape by the search tolerance and selects at most one
        /// feature from the selectable layers. Afterwards the pick state is reset so a new
        /// mouse-down is needed; selection happens only in ArcMap.
        /// </summary>
        private void SelectBasedOnPoint()
        {
            IGeometry geometry;
            IEnvelope envelope;
            IActiveView activeView;
            IScreenDisplay screenDisplay;
            IDisplayTransformation displayTransformation;
            object data = Type.Missing;

            if (!m_inUse)
                return;

            double expanddist;
            if (m_EnvelopeFeedback == null)
            {
                geometry = m_pPoint;
            }
            else
            {
                envelope = m_EnvelopeFeedback.Stop();
                geometry = (IGeometry)envelope;
                bool b_empty = geometry.IsEmpty;
                if (b_empty)
                {
                    geometry = m_pPoint;
                }
            }

            if (m_application is IMxApplication)
            {
                IMap map = m_HookHelper.FocusMap;

                activeView = (IActiveView)map;
                screenDisplay = activeView.ScreenDisplay;
                displayTransformation = screenDisplay.DisplayTransformation;

                ISpatialReference reference = map.SpatialReference;
                // The shape takes the map's spatial reference so the search box is expressed in
                // the same coordinate system as the map.
                geometry.SpatialReference = reference;
                expanddist = ExpandEnvelopeDist(displayTransformation);
                envelope = geometry.Envelope;
                // A point's envelope has no size; expanding it by the tolerance distance (not as a
                // ratio) turns it into a small search box around the click.
                envelope.Expand(expanddist, expanddist, false);
                // The third argument asks for a single feature. Because only one layer is
                // selectable, the result falls in that layer.
                map.SelectByShape(envelope, null, true);
                IEnvelope selectedExtent = activeView.Extent;
                activeView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, data, selectedExtent);
                m_EnvelopeFeedback = null;
                m_inUse = false;
            }
        }
        /// <summary>
        /// Returns the first row of the layer's current selection, or null when nothing is
        /// selected. A layer that is not a feature layer makes the cast throw, which is caught and
        /// also gives null.
        /// </summary>
        private IRow GetSelectedRow(ILayer a_Layer)
        {
            IRow aRow = null;
            try
            {
                IFeatureLayer aFeatureLayer = (IFeatureLayer)a_Layer;
                if (aFeatureLayer != null)
                {
                    // Get the selected feature.
                    IFeatureSelection featureSelection = (IFeatureSelection)aFeatureLayer;
                    ISelectionSet selectionSet = featureSelection.SelectionSet;
                    ICursor cursor = null;
                    // The null filter returns every selected row, and a non-recycling cursor gives
                    // a row object that stays valid after the cursor advances.
                    selectionSet.Search(null, false, out cursor);

                    if (cursor != null)
                        aRow = cursor.NextRow();
                }
            }
            catch (Exception) { }

            return aRow;
        }
        /// <summary>
        /// Copies one value from the source row into the target row and stores the target. It is
        /// skipped when either field name is empty or either row is null. A field name not found
        /// gives index -1, so the get or set throws and the exception is caught, leaving the target
        /// unchanged.
        /// </summary>
        private void AssignValues(IRow a_SourceRow, IRow a_TargetRow)
        {
            if (m_SourceFieldName.Length == 0 || m_TargetFieldName.Length == 0)
                return;
            if (a_SourceRow == null || a_TargetRow == null)
                return;

            try
            {
                int sourceFieldIndex = a_SourceRow.Fields.FindField(m_SourceFieldName);
                int targetFieldIndex = a_TargetRow.Fields.FindField(m_TargetFieldName);

                object sourceValue = a_SourceRow.get_Value(sourceFieldIndex);
                a_TargetRow.set_Value(targetFieldIndex, sourceValue);
                // Store writes the changed value to the target table; without it, set_Value would
                // only change the row object in memory.
                a_TargetRow.Store();
            }
            catch (Exception) { }
        }

        #endregion
    }
}
