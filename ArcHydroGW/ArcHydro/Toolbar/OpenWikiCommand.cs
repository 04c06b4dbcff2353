/*
 * Adds a toolbar button to ArcMap or ArcScene that opens a fixed online help page through the
 * operating system's default handler for web addresses. OnCreate accepts the host application and
 * turns the button on, and until then Enabled reports false. The other members return fixed text
 * and identifiers that the host reads to place and label the button.
 */
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.ArcMapUI;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    public class OpenWikiCommand: ICommand, IToolControl
    {
        /// <summary>
        /// Host application kept from OnCreate and released in the finalizer; it stays null when
        /// the hook is neither ArcMap nor ArcScene.
        /// </summary>
        private IApplication m_app;
        /// <summary>
        /// Only OnCreate sets this, so the button stays disabled under any other host.
        /// </summary>
        private bool m_enabled;
        #region Constructor
        public OpenWikiCommand()
        {

        }
        ~OpenWikiCommand()
        {
            if (m_app != null)
                Marshal.ReleaseComObject(m_app);
        }
        #endregion
        #region ICommand Members

        public void OnClick()
        {

            // Process.Start hands the address to the shell, which opens it in the default browser;
            // nothing here checks first that a network connection exists.
            Process.Start("http://help.example/index.php?title=Main_Page");
        }

        public string Message
        {
            get { return "Opens up the online help (Internet connection required)"; }
        }

        public int Bitmap
        {
            get
            {
                return 0;
            }
        }
        #endregion

        #region IToolControl Members

        public void OnCreate(object hook)
        {
            if (hook != null)
            {
                if (hook is IMxApplication)
                {
                    m_app = (IApplication)hook;
                    m_enabled = true;
                }
                else if (hook is ISxApplication)
                {
                    m_app = hook as IApplication;
                    m_enabled = true;

                }
            }           
            }

        public string Caption
        {
            get { return "Open Online Help"; }
        }

        public string Tooltip
        {
            get
            {
                return "Bring up the online help";
                        }
        }

        public int HelpContextID
        {
            get
            {
                return 0;
            }
        }

        public string Name
        {
            // The host identifies the command by this name, which joins the category text with a
            // suffix.
            get { return "Arc Hydro GW Tools_OpenWiki"; }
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
            get { return m_enabled; }
        }

        public string HelpFile
        {
            get
            {
                return null;
            }
        }

        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }

        public int hWnd
        {
            get
            {
                return 0;
            }
        }

        public void OnFocus(ESRI.ArcGIS.SystemUI.ICompletionNotify complete)
        {

        }
        #endregion

        #region IToolControl Members


        public bool OnDrop(esriCmdBarType barType)
        {

            // Accepts placement on toolbars only and refuses every other bar type, such as a menu.
            if (barType == esriCmdBarType.esriCmdBarTypeToolbar)
            {
                return true;
            }
            return false;
        }

        #endregion
    }
}
