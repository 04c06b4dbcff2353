using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Resources;

using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.DataSourcesFile;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
    /// <summary>
    /// Command that works in ArcMap/Map/PageLayout
    /// </summary>
    [Guid("CF9A157C-AE5A-4aac-971E-6FBB8DC04BF2")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_GeoVolume")]
    public class GPCommand_GeoVolume : ICommand
    {
        /// <summary>
        /// Stays null until OnCreate receives an ArcMap or ArcScene hook; any other hook leaves it
        /// null for ExecuteGPFunction.
        /// </summary>
        private IApplication m_application;
        private bool m_enabled;

        /// <summary>
        /// Constructor for GPCommand_GeoVolume
        /// </summary>
        public GPCommand_GeoVolume()
        {
            m_enabled = true;
        }

        /// <summary>
        /// Destructor for GPCommand_GeoVolume
        /// </summary>
        ~GPCommand_GeoVolume()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }

        #region Overriden Class Methods

        /// <summary>
        /// Gets the bitmap displayed on the button or menu item
        /// </summary>
        public int Bitmap
        {
            get { return 0; }
        }

		///<summary>Get the caption displayed on the button or menu item.</summary>
		public string Caption 
		{
            get { return "Import GeoVolume From XML"; }
		}

		///<summary>Get the category for the command (e.g. File).</summary>
		public string Category 
		{
            get { return "Arc Hydro GW Tools"; }
		}

        /// <summary>
        /// Checked value
        /// </summary>
        public bool Checked
        {
            get { return false; }
        }

        /// <summary>
        /// Gets whether or not the command is enabled
        /// </summary>
        public bool Enabled
        {
            get
            {
                return m_enabled;
            }
        }

        /// <summary>
        /// Gets the context help ID
        /// </summary>
        public int HelpContextID
        {
            get { return 0; }
        }

        /// <summary>
        /// Gets the help file
        /// </summary>
        public string HelpFile
        {
            get { return null; }
        }

        /// <summary>
        /// Gets the message associated with the command
        /// </summary>
        public string Message
        {
            get { return "Runs the Import GeoVolume From XML Command"; }
        }

		///<summary>Get the command name (e.g. File).</summary>
		public string Name 
		{
            get { return "Arc Hydro GW Tools_" + "Import GeoVolume From XML"; }
		}

        /// <summary>
        /// Called once at the time the command is created
        /// </summary>
        /// <param name="hook">The application object reference</param>
        public void OnCreate(object hook)
        {
            // A null hook leaves the command enabled but without an application.
            if (hook == null)
                return;

            //get application(s)
            if (hook is ESRI.ArcGIS.ArcMapUI.IMxApplication)
            {
                //application is arcmap
                this.m_application = (IApplication)hook;
                m_enabled = true;
                return;
            }
            // ArcScene hooks are accepted the same way as ArcMap hooks and are cast to
            // IApplication.
            if (hook is ESRI.ArcGIS.ArcScene.ISxApplication)
            {
                this.m_application = (IApplication)hook;
                m_enabled = true;
            }
        }

        /// <summary>
        /// Gets the tooltip of the command
        /// </summary>
        public string Tooltip
        {
            get { return "Runs the Import GeoVolume From XML geoprocessing tool."; }
        }

        /// <summary>
        /// Called when the command is clicked
        /// </summary>
        public void OnClick()
        {
            this.ExecuteGPFunction();
        }
        #endregion
        /// <summary>
        /// Public method for executing the command
        /// </summary>
        public void ExecuteGPFunction()
        {
            // The string is the geoprocessing tool name that is run, so it must match the
            // registered tool.
            ExecuteGPCommand pExecuteGPCommand = new ExecuteGPCommand(m_application, "ImportGeoVolumeFromXML");
            pExecuteGPCommand.ExecuteNoParams();
        }
    }
}
