/*
 * Toolbar button for ArcMap or ArcScene that starts the CreateBoreLines geoprocessing tool. The
 * host calls OnCreate with its application object, which is kept in m_application only when it is
 * an ArcMap or ArcScene application. OnClick then passes that application and the tool name to
 * ExecuteGPCommand, which runs the tool with no parameters. The other properties supply the fixed
 * caption, category, tooltip and icon that the host shows.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.SystemUI;
using System.Drawing;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
    /// <summary>
    /// The Guid and ProgId identify this command to COM, so changing either one makes it a
    /// different command to the host.
    /// </summary>
    [Guid("3b2eedad-efb9-4d64-989a-d8c733030e12")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_Borelines")]
    public class GPCommand_Borelines : ESRI.ArcGIS.SystemUI.ICommand
    {
        private IApplication m_application;
        private bool m_enabled;

        public GPCommand_Borelines()
        {
            m_enabled = true;
        }

        /// <summary>
        /// Releases the COM reference to the host application that OnCreate stored.
        /// </summary>
        ~GPCommand_Borelines()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }

        public int Bitmap
        {
            // Returns a GDI bitmap handle for the resource icon, with the colour of its top-left
            // pixel made transparent. Returns 0 if the resource is missing or loading it throws.
            get 
            {
                Bitmap bm = null;
                try
                {
                    bm = ArcHydroGW.Properties.Resources.BorelinesBitmap;
                }
                catch (System.Exception ) { }

                if (bm != null)
                {
                    bm.MakeTransparent(bm.GetPixel(0, 0));
                    return bm.GetHbitmap().ToInt32();
                }
                else
                    return 0;
            }
        }
        public string Caption
        {
            get {  return "Create BoreLines"; }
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
            get { return "Runs the Create BoreLine Command"; }
        }
        public string Name
        {
            get {  return "Arc Hydro GW Tools_Create BoreLines"; }
        }

        public void OnClick()
        {
            // call the GP function to create the borelines
            ExecuteGPFunction();
        }
        public void OnCreate(object hook)
        {
            if (hook == null)
                return;

            // A null hook, or any other kind of hook, leaves m_application null, and the command
            // stays enabled either way.
            if (hook is IMxApplication)
            {
                // running in ArcMap
                m_application = hook as IApplication;
                m_enabled = true;

                return;
            }

            if (hook is ISxApplication)
            {
                m_application = hook as IApplication;
                m_enabled = true;
            }
        }
        public string Tooltip
        {
            get { return "Runs the Create Borelines geoprocessing tool."; }
        }

        public void ExecuteGPFunction()
        {
            // create a new instance of the helper
            ExecuteGPCommand gph = new ExecuteGPCommand(m_application, "CreateBoreLines");
            gph.ExecuteNoParams();
        }
    }
}
