/*
 * Toolbar command for the ArcMap and ArcScene hosts that runs the OpenGroundwaterConfig
 * geoprocessing tool with no parameters. The framework calls OnCreate with its hook, and the
 * command keeps that hook as the application when it is a map or scene application. OnClick then
 * hands that application and the tool name to ExecuteGPCommand. The COM attributes give the class
 * a fixed GUID and ProgId.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
    /// <summary>
    /// Executes the OpenGroundwaterConfig toolbox function.
    /// </summary>
    [Guid("832EFABA-587D-4b7e-B0AC-42EAB9119208")]
    [ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_OpenGWConfig")]
	public class GPCommand_OpenGWConfig : ESRI.ArcGIS.SystemUI.ICommand
	{
        private ESRI.ArcGIS.Framework.IApplication m_application;
        /// <summary>
        /// Set to true in the constructor and again in OnCreate, and never set to false, so Enabled
        /// always reports true.
        /// </summary>
        private bool m_enabled;

        public GPCommand_OpenGWConfig()
		{
            m_enabled = true;
		}

        ~GPCommand_OpenGWConfig()
        {
            // The finalizer releases the COM reference to the host application, but only if
            // OnCreate stored one.
            if (m_application != null)
            {
                Marshal.ReleaseComObject(m_application);
            }
        }

        #region ICommand Members
        public int Bitmap
        {
            get { return 0; }
        }

        public string Caption
        {
            get { return "Open Arc Hydro GW Configuration"; }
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
            get { return "Runs the Open Arc Hydro GW Configuration Command"; }
        }

        public string Name
        {
            get { return "Arc Hydro GW Tools_Open Arc Hydro GW Configuration"; }
        }

        public void OnClick()
        {
            ExecuteGPFunction();
        }

        public void OnCreate(object hook)
        {
            // A null hook, or one that is neither a map nor a scene application, leaves
            // m_application null. ExecuteGPFunction then passes null to ExecuteGPCommand.
            if (hook != null)
            {
                // Check for MXA
                if (hook is IMxApplication)
                {
                    m_application = (IApplication)hook;
                    m_enabled = true;
                    return;
                }

                // Check for Scene App
                if (hook is ISxApplication)
                {
                    m_application = (IApplication)hook;
                    m_enabled = true;
                    return;
                }
            }
        }

        public string Tooltip
        {
            get { return "Runs the Open Arc Hydro GW Configuration geoprocessing tool."; }
        }
        #endregion

        public void ExecuteGPFunction()
        {
            // The second argument is the name of the geoprocessing tool to run. ExecuteNoParams
            // runs it without any parameter values.
            ExecuteGPCommand exgp = new ExecuteGPCommand(m_application, "OpenGroundwaterConfig");
            exgp.ExecuteNoParams();
        }

    }
}
