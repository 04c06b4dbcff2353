/*
 * Registers a toolbar command for ArcMap and ArcScene that runs the CreateGroundwaterConfig
 * geoprocessing tool. OnCreate keeps the application hook. OnClick calls ExecuteGPFunction, which
 * passes that application and the tool name to ExecuteGPCommand and runs it with no parameters.
 */
using System;
using System.Windows.Forms;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_CreateGWConfig")]
    [Guid("3873ACBE-DB56-4ab6-8024-75B69D846665")]
    public class GPCommand_CreateGWConfig : ESRI.ArcGIS.SystemUI.ICommand
    {
        /// <summary>
        /// Host application, set in OnCreate only for ArcMap or ArcScene hooks. It is passed to
        /// ExecuteGPCommand even if it stayed null.
        /// </summary>
        private IApplication m_application;
        private bool m_enabled;


        public GPCommand_CreateGWConfig()
        {
            // Enabled from construction, so the command reports enabled even before OnCreate runs
            // or when the hook is not ArcMap or ArcScene.
            m_enabled = true;
        }

        #region COM Registration Function(s)
        [ComRegisterFunction()]
        [ComVisible(false)]
        static void RegisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType);
        }

        [ComUnregisterFunction()]
        [ComVisible(false)]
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
            // Builds the CLSID registry key with literal braces, for example
            // HKEY_CLASSES_ROOT\CLSID\{3873acbe-db56-4ab6-8024-75b69d846665}. The command is
            // registered under both the ArcMap and ArcScene categories.
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            MxCommands.Register(regKey);
            SxCommands.Register(regKey);

        }
        /// <summary>
        /// Required method for ArcGIS Component Category unregistration - 
        /// Do not modify the contents of this method with the code editor.
        /// </summary>
        private static void ArcGISCategoryUnregistration(Type registerType)
        {
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            MxCommands.Unregister(regKey);
            SxCommands.Unregister(regKey);

        }

        #endregion
        #endregion

        #region Overriden Class Methods

        /// <summary>
        /// Occurs when this command is created
        /// </summary>
        /// <param name="hook">Instance of the application</param>
        public void OnCreate(object hook)
        {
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
            }
        }

        #endregion

        /// <summary>
        /// Finalizer that drops this object's COM reference to the host application.
        /// </summary>
        ~GPCommand_CreateGWConfig()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }

        #region ICommand Members

        public int Bitmap
        {
            get { return 0; }
        }

        public string Caption
        {
            get { return "Create Arc Hydro GW Configuration"; }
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
            get { return m_enabled; }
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
            get { return "Runs the Create Arc Hydro GW Configuration Command"; }
        }

        public string Name
        {
            get { return "Arc Hydro GW Tools_Create Arc Hydro GW Configuration"; }
        }

        /// <summary>
        /// Event handler for a click on this command
        /// </summary>
        public void OnClick()
        {
            ExecuteGPFunction();
        }

        public string Tooltip
        {
            get { return "Runs the Create Arc Hydro GW Configuration geoprocessing tool."; }
        }

        #endregion

        /// <summary>
        /// Public, so other code can also run the tool without a click. Each call builds a new
        /// ExecuteGPCommand for the named tool.
        /// </summary>
        public void ExecuteGPFunction()
        {
            // Create tool dialog
            ExecuteGPCommand GPDialog = new ExecuteGPCommand(m_application, "CreateGroundwaterConfig");

            GPDialog.ExecuteNoParams();


        }

    }
}
