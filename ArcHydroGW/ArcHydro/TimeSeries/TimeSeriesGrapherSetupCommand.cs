/*
 * Adds a COM command to ArcMap and ArcScene that opens the Time Series Grapher setup dialog and
 * remembers the choices the user accepts. OnCreate keeps the hook as the application when it is an
 * ArcMap or ArcScene application, and also builds a hook helper. Enabled re-checks the active map
 * or scene on each query. OnClick sends the remembered settings into the setup object taken from
 * TimeSeriesGrapherSetup.Shared. When the dialog returns OK, it reads the new choices back, stores
 * them in its own fields and writes them into that setup object's public fields. A cancelled
 * dialog changes nothing.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Framework;
using ArcHydroGW.ArcHydro.Forms;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.DataManagementTools;
using ArcHydroGW.ArcHydro.Import;

namespace ArcHydroGW.ArcHydro.TimeSeries
{
	/// <summary>
	/// Summary description for TimeSeriesGrapherSetupCommand.
	/// </summary>
	[Guid("2d1b2eb7-d9b4-4973-b313-5717e9e10883")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetupCommand")]
    public class TimeSeriesGrapherSetupCommand : ESRI.ArcGIS.SystemUI.ICommand
    {
        #region Variables
        /// <summary>
        /// Stays null until OnCreate gets an ArcMap or ArcScene hook; while null, Enabled is false.
        /// </summary>
        public ESRI.ArcGIS.Framework.IApplication m_application;
        public ESRI.ArcGIS.Controls.IHookHelper m_HookHelper = null;
        public ILayer m_SourceLayer;
        public IStandaloneTable m_TSTable;
        public string m_SourceLayerUniqueIDFld;
        public string m_TSTableUniqueIDFld;
        public string m_TSTableDateTimeFld;
        public string m_TSTableValueFld;
        public string m_TSTableTypeFld;
        public string m_TSTableTypeValue;
        public string m_TSTableName;
        public bool m_enabled;
        public bool m_bStored;
        public bool[] m_bSelectableLayers;
        public bool m_TSTableTypeEnabled;
        public bool m_Error;
        public ArcHydroGW.ArcHydro.Forms.FormError m_frmErr;
        public FormTimeSeriesGrapher frm;
        private TimeSeriesGrapherSetup m_tsSetup;
        #endregion Variables

        /// Constructor
        public TimeSeriesGrapherSetupCommand()
        {
            // Keeps a reference to the setup object exposed by TimeSeriesGrapherSetup.Shared;
            // OnClick opens the dialog through it and writes accepted values back into it.
            m_tsSetup = TimeSeriesGrapherSetup.Shared;
        }

        #region COM Registration Function(s)
        /// <summary>
        /// COM calls this at registration; the command is listed under both the ArcMap and the
        /// ArcScene command categories.
        /// </summary>
        [ComVisible(false), ComRegisterFunction]
		private static void RegisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryRegistration(registerType);
		}

        [ComUnregisterFunction, ComVisible(false)]
        private static void UnregisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType);
        }

		private static void ArcGISCategoryRegistration(Type registerType)
		{
            // The doubled braces in the format string give literal braces, so the key reads
            // HKEY_CLASSES_ROOT\CLSID\{guid-of-the-type}.
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey);
			ESRI.ArcGIS.ADF.CATIDs.SxCommands.Register(regKey);
		}

        /// <summary>
        /// Mirrors ArcGISCategoryRegistration and removes the same key from both categories.
        /// </summary>
        private static void ArcGISCategoryUnregistration(Type registerType)
        {
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey);
            ESRI.ArcGIS.ADF.CATIDs.SxCommands.Unregister(regKey);
        }
        #endregion COM Registration Function(s)

        /// <summary>
        /// Any exception while loading the TSGrapher resource is swallowed, and 0 is then returned
        /// to mean no button image. Otherwise a new GDI bitmap handle is created on each get and
        /// returned as an int.
        /// </summary>
        public int Bitmap
        {
            get 
            {
                //set the image for the button 
                System.Drawing.Bitmap bitmap = null;
                try
                {
                    bitmap = ArcHydroGW.Properties.Resources.TSGrapher;
                }
                catch (Exception)
                {
                }
                if (bitmap != null)
                    return bitmap.GetHbitmap().ToInt32();
                else
                    return 0;
            }
        }
        public string Caption
        {
            get { return "Time Series Grapher Setup"; }
        }
        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }
        public bool Checked
        {
            get { return false; }
        }
        public bool Enabled
        {
            get 
            {
                // Reset on every query so that an earlier true result does not stick once the
                // document no longer qualifies.
                m_enabled = false;
                // make sure that there is a Source Layer in the map and a TSTable
                if (m_application != null)
                {
                    if (m_application is IMxApplication)
                    {
                        ESRI.ArcGIS.ArcMapUI.IMxDocument pMxDoc = (ESRI.ArcGIS.ArcMapUI.IMxDocument)m_application.Document;
                        // The focus map is cast to IStandaloneTableCollection to count the tables
                        // attached to it. The command is enabled only with at least one layer and
                        // at least one standalone table, for example 3 layers and 0 tables gives
                        // false.
                        IStandaloneTableCollection pSTabColl = (IStandaloneTableCollection)pMxDoc.FocusMap;
                        if (pMxDoc.FocusMap.LayerCount > 0 && pSTabColl.StandaloneTableCount > 0)
                            m_enabled = true;
                        // Releases the runtime callable wrapper for the document obtained in this
                        // branch once the counts are read.
                        Marshal.ReleaseComObject(pMxDoc);
                    }
                    else if (m_application is ESRI.ArcGIS.ArcScene.ISxApplication)
                    {
                        ESRI.ArcGIS.ArcScene.ISxDocument pScDoc = (ESRI.ArcGIS.ArcScene.ISxDocument)m_application.Document;
                        // Same test as the ArcMap branch, made on the scene of the ArcScene
                        // document.
                        IStandaloneTableCollection pSTabColl = (IStandaloneTableCollection)pScDoc.Scene;
                        if (pScDoc.Scene.LayerCount > 0 && pSTabColl.StandaloneTableCount > 0)
                            m_enabled = true;
                        Marshal.ReleaseComObject(pScDoc);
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
            get { return "Setup for the Time Series Grapher"; }
        }
        public string Name
        {
            get { return "Arc Hydro GW Tools_Time Series Grapher Setup"; }
        }
        public void OnClick()
        {
            // Passes the settings kept from the last accepted dialog so the form can be prefilled;
            // on first use these are all null or false.
            // The choices of the form the setup opens are read back from the setup.
            if (m_tsSetup.OpenTimeSeriesGrapherForm(m_application, m_SourceLayer, m_TSTable, m_SourceLayerUniqueIDFld, m_TSTableUniqueIDFld, m_TSTableDateTimeFld, m_TSTableValueFld, m_TSTableTypeEnabled, m_TSTableTypeFld, m_TSTableTypeValue) == DialogResult.OK)
            {
                // get the time series info
                m_TSTable = m_tsSetup.TimeSeriesTable;
                // The dialog's new choices replace the command's remembered values, so the next
                // click prefills with them.
                m_SourceLayer = m_tsSetup.SourceLayer;
                m_SourceLayerUniqueIDFld = m_tsSetup.SourceUniqueIDFldText;
                m_TSTableUniqueIDFld = m_tsSetup.TimeSeriesUniqueIDFld;
                m_TSTableDateTimeFld = m_tsSetup.TimeSeriesDateTimeFld;
                m_TSTableValueFld = m_tsSetup.TimeSeriesValueFld;
                m_TSTableName = m_tsSetup.TimeSeriesTableText;
                m_TSTableTypeFld = m_tsSetup.TimeSeriesTypeFld;
                m_TSTableTypeValue = m_tsSetup.TimeSeriesTypeValue;
                m_TSTableTypeEnabled = m_tsSetup.TimeSeriesTypeEnabled;

                // Copies the accepted values into the setup object's own fields, so that object
                // holds the same settings as this command.
                m_tsSetup.m_TSTable = m_TSTable;
                m_tsSetup.m_SourceLayer = m_SourceLayer;
                m_tsSetup.m_SourceLayerUniqueIDFld = m_SourceLayerUniqueIDFld;
                m_tsSetup.m_TSTableUniqueIDFld = m_TSTableUniqueIDFld;
                m_tsSetup.m_TSTableDateTimeFld = m_TSTableDateTimeFld;
                m_tsSetup.m_TSTableValueFld = m_TSTableValueFld;
                m_tsSetup.m_TSTableTypeFld = m_TSTableTypeFld;
                m_tsSetup.m_TSTableTypeValue = m_TSTableTypeValue;
                m_tsSetup.m_TSTableTypeEnabled = m_TSTableTypeEnabled;
            }
        }
        /// <summary>
        /// A null hook does nothing. A hook that is neither application type leaves m_application
        /// null, but the hook helper is still created for it.
        /// </summary>
        public void OnCreate(object hook)
        {
            if (hook != null)
            {
                // Both branches do the same cast; the type checks only limit which hooks set
                // m_application.
                if (hook is ESRI.ArcGIS.ArcMapUI.IMxApplication)
                    m_application = (IApplication)hook;
                else if (hook is ESRI.ArcGIS.ArcScene.ISxApplication)
                    m_application = (IApplication)hook;
                // Create the hook helper.
                m_HookHelper = new HookHelperClass();
                // Setting Hook lets the helper resolve the map or scene objects from whatever
                // application passed the hook in.
                m_HookHelper.Hook = hook;
            }
        }

        public string Tooltip
        {
            get { return "Time Series Grapher Setup"; }
        }
    }
}
