/*
 * Adds a toolbar command to ArcMap or ArcScene that opens the online help page through the
 * system's handler for web addresses. OnCreate keeps the application hook and enables the command
 * only for those two applications. OnClick needs none of that state, and the finalizer releases
 * the kept COM reference.
 */
using System;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Controls;
using System.Windows.Forms;
using ArcHydroGW.DataClasses;
using System.Runtime.InteropServices;
using ArcHydroGW.ModflowAnalyst.Forms;

namespace ArcHydroGW.ModflowAnalyst.Toolbar
{
    /// <summary>
    /// Command that opens the online help.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("72022379-493A-405e-BE0D-2C0895541EC1")]
    [ProgId("ArcHydroGW.ModflowAnalyst.Toolbar.OpenWikiCommand")]
    public class OpenWikiCommand : ESRI.ArcGIS.SystemUI.ICommand, ESRI.ArcGIS.SystemUI.IToolControl
    {
        #region data
        ESRI.ArcGIS.Framework.IApplication m_app;
        private bool m_enabled;
        #endregion

        public OpenWikiCommand()
        {
        }
        //Deconstructor
        ~OpenWikiCommand()
        {
            // m_app is set only when OnCreate received a map or scene application, so the release
            // is guarded.
            if (m_app != null)
            {
                Marshal.ReleaseComObject(m_app);
            }
        }
        public void OnClick()
        {
            // Process.Start hands the address to the shell, which opens it with its registered
            // handler; the page needs an Internet connection.
            System.Diagnostics.Process.Start("http://help.example/index.php?title=Main_Page");
        
        }
        public string Message
        {
            get { return "Opens up the online help (Internet connection required)"; }
        }
        public int Bitmap
        {
            get { return 0; }
        }
        public void OnCreate(object hook)
        {
            // With a null hook nothing is set, so m_enabled keeps its default of false and the
            // command stays disabled.
            if (hook != null)
            {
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
                else
                {
                    m_enabled = false;

                }
            }        
        }
        public string Caption
        {
            get { return "Open Online Help"; }
        }
        public string Tooltip
        {
            get { return "Bring up the online help"; }
        }
        public int HelpContextID
        {
            get { return 0; }
        }
        public string Name
        {
            get { return "MODFLOW Analyst Tools_OpenWiki"; }
        }
        public bool Checked
        {
            get { return false; }
        }
        public bool Enabled
        {
            get { return m_enabled; }
        }
        public string HelpFile
        {
            get { return null; }
        }
        public string Category
        {
            get { return "MODFLOW Analyst Tools"; }
        }
        /// <summary>
        /// Returning 0 means the tool control supplies no window of its own.
        /// </summary>
        public int hWnd
        {
            get
            {
                return 0;
            }
        }

        public void OnFocus(ESRI.ArcGIS.SystemUI.ICompletionNotify complete)
        {
            // This event is only called for custom commands of type esriCmdTypeCommand
            // with the SubType set to 1.
        }

        /// <summary>
        /// Accepts being dropped onto toolbars only; returning false for any other bar type
        /// declines the drop.
        /// </summary>
        public bool OnDrop(ESRI.ArcGIS.SystemUI.esriCmdBarType barType)
        {
            // This event is only called for custom commands of type esriCmdTypeCommand
            // with the SubType set to 1.  Return True to consume the tool drop.
            if (barType == ESRI.ArcGIS.SystemUI.esriCmdBarType.esriCmdBarTypeToolbar) return true;
            return false;
        }
    }
}
