/*
 * Hosts a definition-query form as a control embedded in an ArcMap or ArcScene toolbar. OnCreate
 * builds the form and, when the hook is one of those two applications, gives the form the
 * application and enables the control. The framework then reads hWnd to embed the form's window
 * and calls OnFocus to pass the form a completion notifier. OnClick does nothing, because all
 * interaction happens inside the embedded form.
 */
using System;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using ArcHydroGW.ArcHydro.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using System.Drawing;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    public class DefinitionQueryCB : ICommand, IToolControl
    {
        private IApplication m_app;
        /// <summary>
        /// Stays false unless OnCreate gets an ArcMap or ArcScene hook, so the control is disabled
        /// in any other host.
        /// </summary>
        private bool m_enabled=false;
        private FormDefinitionQuery m_formDQ;

        #region Constructor/Destructor

        public DefinitionQueryCB()
        {
        }

        /// <summary>
        /// Releases the COM reference only when OnCreate stored an application.
        /// </summary>
        ~DefinitionQueryCB()
        {
            if (m_app!=null)
                Marshal.ReleaseComObject(m_app);
        }

        #endregion

        #region ICommand Members

        public void OnClick()
        {
        }

        public string Message
        {
            get
            {
                return "Definition Query";
            }
        }

        public int Bitmap
        {
            get
            {
                //Obtain the Bitmap
                Bitmap icon = null;
                // Any failure to load the resource is swallowed, so the property returns 0 and no
                // icon is shown.
                try
                {
                    icon = Properties.Resources.QueryDef;
                }
                catch (Exception) { }
                //Attempt to obtain an Image
                if (icon != null)
                    return icon.GetHbitmap().ToInt32();
                return 0;
            }
        }

        public void OnCreate(object hook)
        {
            // The form and its control are created before the hook is checked, so hWnd and OnFocus
            // have a form whatever the host turns out to be.
            m_formDQ=new FormDefinitionQuery();
            this.m_formDQ.CreateControl();
            // hook will be either a handle (int) if this is an
            // enhanced control or an ESRI.ArcGIS.Framework.Application
            // in the case of a non-enhanced control.
            if (hook != null)
            {
                if (hook is IMxApplication)
                {
                    m_app = (IApplication)hook;
                    m_formDQ.Application = m_app;
                    m_enabled = true;
                }
                else if (hook is ISxApplication)
                {
                    m_app = (IApplication)hook;
                    m_formDQ.Application = m_app;
                    m_enabled = true;
                }
            }
        }

        public string Caption
        {
            get { return "Definition Query"; }
        }

        public string Tooltip
        {
            get { return "Definition Query"; }
        }

        public int HelpContextID
        {
            get { return 0; }
        }

        public string Name
        {
            get { return "Arc Hydro GW Tools_Definition Query"; }
        }

        public bool Checked
        {
            get { return false; }
        }

        public bool Enabled
        {
            get
            {
                return m_enabled;
            }
        }

        public string HelpFile
        {
            get { return null; }
        }

        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }

        #endregion

        #region IToolControl Members

        public int hWnd
        {
            // Depends on OnCreate having run first, since m_formDQ is null until then.
            get { return m_formDQ.ContainerHwnd; }
        }

        public void OnFocus(ICompletionNotify complete)
        {
            // Each focus replaces the notifier the form held before.
            m_formDQ.CompNotify = complete;
        }

        public bool OnDrop(esriCmdBarType barType)
        {
            // Only toolbars accept the control; menus and all other bar types refuse it.
            if (barType == esriCmdBarType.esriCmdBarTypeToolbar)
                return true;
            return false;
        }
        #endregion
    }
}
