/*
 * Adds an ArcMap toolbar command that opens the flow direction editor dialog for the layer
 * selected in the table of contents. ArcMap passes its application hook to OnCreate, and the
 * command keeps it in m_application. Enabled uses that hook to check the selected layer each time
 * it is asked, and turns the command on only for raster layers. OnClick builds the editor form
 * from the stored application on first use and shows that same instance modally on later clicks.
 * The static registration methods add the class's CLSID to the ArcMap and ArcScene command
 * categories when the assembly is registered for COM.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;

using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.SystemUI;

using ArcHydroGW.ArcHydro.Forms;

using GW =ArcHydroGW;

namespace ArcHydroGW.ArcHydro.FlowDirection
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("708b1fc0-8c39-4d02-bdd0-62b2b487d621")]
    [ProgId("ArcHydroGW.ArcHydro.FlowDirection.FlowDirection")]
    public class FlowDirection : ESRI.ArcGIS.SystemUI.ICommand
    {
        private bool m_bEnabled;
        private IApplication m_application;
        /// <summary>
        /// Created on the first click and kept for the life of the command, so later clicks reopen
        /// the same form instance.
        /// </summary>
        private FormFlowDirectionEditor m_form = null;

        public FlowDirection()
        {
            m_bEnabled = false;
        }

        /// <summary>
        /// Drops the COM reference to the application hook taken in OnCreate, if one was stored.
        /// </summary>
        ~FlowDirection()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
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
            // The doubled braces are format escapes, so the key ends in the GUID wrapped in single
            // braces, such as CLSID\{708b1fc0-8c39-4d02-bdd0-62b2b487d621}.
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            // Registering under both MxCommands and SxCommands places the command in the ArcMap
            // and the ArcScene command categories.
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey);
            ESRI.ArcGIS.ADF.CATIDs.SxCommands.Register(regKey);

        }
        /// <summary>
        /// Required method for ArcGIS Component Category unregistration -
        /// Do not modify the contents of this method with the code editor.
        /// </summary>
        private static void ArcGISCategoryUnregistration(Type registerType)
        {
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey);
            ESRI.ArcGIS.ADF.CATIDs.SxCommands.Unregister(regKey);
        }
        #endregion
        #endregion

        #region ICommand Members

        public int Bitmap
        {
            get
            {
                // A failure to load the embedded resource is swallowed, which leaves bitmap null
                // so the property returns 0, meaning no image.
                Bitmap bitmap = null;
                try
                {
                    bitmap = GW.Properties.Resources.FlowDirBitmap;
                }
                catch (Exception )
                {
                }

                if (bitmap != null)
                {
                    // The top-left pixel is taken as the background colour and made transparent
                    // across the whole image before its GDI handle is returned as an int.
                    Color coror = bitmap.GetPixel(0,0);
                    bitmap.MakeTransparent(coror);
                    return bitmap.GetHbitmap().ToInt32();
                }
                return 0;
            }
        }

        public string Caption
        {
            get
            {
                return "Flow Direction Generator";
            }
        }

        public string Category
        {
            get
            {
                return "Arc Hydro GW Tools";
            }
        }

        public bool Checked
        {
            get { return false; }
        }

        public bool Enabled
        {
            get
            {
                // Recomputed on every query: stays false without a stored ArcMap hook and becomes
                // true only when the currently selected layer is a raster layer.
                m_bEnabled = false;
                if (m_application != null)
                    if (m_application is IMxApplication)
                    {
                        IMxDocument mxDocument;
                        ILayer layer;
                        mxDocument =  m_application.Document as IMxDocument;
                        layer = mxDocument.SelectedLayer; 

                        if (layer is IRasterLayer)
                            m_bEnabled = true;

                        // Releases the runtime callable wrapper for the document obtained above.
                        Marshal.ReleaseComObject(mxDocument);
                    }
                return m_bEnabled;
            }
        }

        public int HelpContextID
        {
            get
            {
                return 0;
            }
        }

        public string HelpFile
        {
            get
            {
                return null;
            }
        }

        public string Message
        {
            get
            {
                return "This command generates flow direction arrows.";
            }
        }

        public string Name
        {
            get
            {
                return "Arc Hydro GW Tools_Flow Direction Editor";
            }
        }

        public void OnClick()
        {
            // Built lazily from m_application. After a non-ArcMap hook this would be null, but
            // Enabled keeps the command off in that case.
            if (m_form==null)
                m_form = new FormFlowDirectionEditor(m_application);

            m_form.ShowDialog();
        }

        public void OnCreate(object hook)
        {
            // Only ArcMap hooks are kept. Any other hook leaves m_application null and the command
            // disabled.
            if (hook is IMxApplication)
            {
                m_application = (IApplication) hook;
            }
        }

        public string Tooltip
        {
            get
            {
                string sttip ="This command creates flow direction arrows";
                       sttip+=" from the selected raster data set.";
                return sttip;
            }
        }

        #endregion
    }
}
