/*
 * Provides a toolbar command that opens the help file for the extension. OnCreate enables it only
 * when the hook is an ArcMap or ArcScene application. HelpFile and OnClick build the same path
 * under the install directory returned by GWConfig, and OnClick opens a web page instead when that
 * file does not exist.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;

namespace ArcHydroGW.Utilities
{
	[Guid("f1a78929-114f-402f-b072-1ec643d4e54e")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.Utilities.OpenHelp")]
	public class OpenHelp : ICommand, IToolControl
	{
        #region class members for ICommand

        private IApplication m_app;
        /// <summary>
        /// Stays false until OnCreate sees a supported host, so Enabled is false for any other
        /// hook.
        /// </summary>
        private bool m_enabled;

        #endregion

		public OpenHelp()
		{
		}

        ~OpenHelp()
        {
        }


        #region ICommand Members

        public int Bitmap
        {
            get
            {
                return 0;
            }
        }

        public string Caption
        {
            get
            {
                return "Open Help";
            }
        }

        public string Category
        {
            get
            {
                return "Arc Hydro Groundwater";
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

        /// <summary>
        /// Returns the full path only when the file exists; a missing file or any exception yields
        /// an empty string.
        /// </summary>
        public string HelpFile
        {
            get 
            {
                try
                {
                    string esriInstallPath = GWConfig.GWConfig.GetESRIInstallDir();
                    string helpFile = "ArcHydroGW.chm";

                    // The install directory is joined directly with Help\, so it must already end
                    // in a separator for the path to resolve.
                    string szHelpFile = esriInstallPath + @"Help\" + helpFile;

                    System.IO.FileInfo myFileInfo = new System.IO.FileInfo(szHelpFile);
                    if (myFileInfo.Exists)
                        return szHelpFile;
                    else
                        return "";
                }
                catch (Exception exc)
                {
                    return "";
                }
            }
        }

        public string Message
        {
            get
            {
                return "Opens up the Help file for Arc Hydro Groundwater.";
            }
        }

        public string Name
        {
            get
            {
                return "Arc Hydro Groundwater_OpenHelp";
            }
        }

        public void OnClick()
        {
            try
            {
                string esriInstallPath = GWConfig.GWConfig.GetESRIInstallDir();
                string helpFile = "ArcHydroGW.chm";

                string szHelpFile = esriInstallPath + @"Help\" + helpFile;

                System.IO.FileInfo myFileInfo = new System.IO.FileInfo(szHelpFile);
                // Process.Start on the .chm path opens it with whatever viewer the system
                // associates with that extension; an error from either call is swallowed below.
                if (myFileInfo.Exists)
                    System.Diagnostics.Process.Start(szHelpFile);
                else
                    System.Diagnostics.Process.Start("http://help.example/index.php?title=Main_Page");
            }
            catch (Exception exc)
            {
            }
 
        }

        public void OnCreate(object hook)
        {
            // A null hook leaves the command disabled.
            if (hook == null)
                return;

            if (hook is IMxApplication)
            {
                m_app = (IApplication)hook;
                m_enabled = true;
            }
            else if (hook is ISxApplication)
            {
                m_app = (IApplication)hook;
                m_enabled = true;
            }
        }

        #endregion

        #region IToolControl Members

        public string Tooltip
        {
            get
            {
                return "Open the Help file";
            }
        }

        public int hWnd
        {
            get 
            {
                return 0;
            }
        }

        public void OnFocus(ICompletionNotify complete)
        {
        }

        public bool OnDrop(esriCmdBarType barType)
        {
            // The control may be dropped only on toolbars, not on menus or other bar types.
            if (barType == esriCmdBarType.esriCmdBarTypeToolbar)
                return true;
            return false;
        }

        #endregion
	}

}
