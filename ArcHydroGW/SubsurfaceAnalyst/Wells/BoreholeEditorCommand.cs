/*
 * ArcGIS command that opens the borehole and well editor form for the current ArcMap or ArcScene
 * application. OnCreate keeps the hook only when it is one of those two application types, and
 * both Enabled and OnClick rely on that stored reference. The command registers itself in the
 * ArcMap and ArcScene command categories under its CLSID key. A finalizer releases the
 * application's COM reference.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;

using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.ADF.CATIDs;

namespace ArcHydroGW.SubsurfaceAnalyst.Wells
{
    [Guid("ae1a1a9e-c2cc-4fe4-99e0-9f4e7eb0cf8f")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.SubsurfaceAnalyst.Wells.BoreholeEditorCommand")]
    public class BoreholeEditorCommand : ICommand
    {
        #region Class Instance Variables
        /// <summary>
        /// This flag is recomputed from scratch on each Enabled query and carries no state between
        /// calls.
        /// </summary>
        private bool m_bEnabled;
        /// <summary>
        /// Set by OnCreate. It stays null for any other hook, which keeps the command disabled.
        /// </summary>
        private IApplication m_application;
        /// <summary>
        /// Holds the editor form opened last; OnClick replaces it with a new instance each time.
        /// </summary>
        private ArcHydroGW.SubsurfaceAnalyst.Forms.FormBoreholeEditor m_formBHE;
        #endregion

        public BoreholeEditorCommand()
        { 
        }

        /// <summary>
        /// When the object is finalized, this releases the COM reference to the application, but
        /// only if OnCreate stored one.
        /// </summary>
        ~BoreholeEditorCommand()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }

        #region Component Category Registration

        [ComVisible(false)]
        [ComRegisterFunction]
        static void RegisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType);
        }

        [ComVisible(false)]
        [ComUnregisterFunction]
        static void UnregisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType);
        }

        static void ArcGISCategoryRegistration(Type registerType)
        {
            // Doubled braces print literal braces, so a GUID g gives the key
            // HKEY_CLASSES_ROOT\CLSID\{g}. The command is registered under that key in both the
            // ArcMap and ArcScene command categories.
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            MxCommands.Register(regKey);
            SxCommands.Register(regKey);
        }
        static void ArcGISCategoryUnregistration(Type registerType)
        {
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            MxCommands.Unregister(regKey);
            SxCommands.Unregister(regKey);
        }

        #endregion

        #region ICommand Implementation

        /// <summary>
        /// Any exception while loading the resource is swallowed, and 0 (no image) is returned.
        /// Otherwise the colour of the top-left pixel is made transparent, and a GDI bitmap handle
        /// is returned as an int.
        /// </summary>
        public int Bitmap
        {
            get 
            {
                Bitmap bmp = null;
                try
                {
                    bmp = ArcHydroGW.Properties.Resources.BoreholeWellEditor;
                }
                catch (Exception)
                {}

                if (bmp != null)
                {
                    bmp.MakeTransparent(bmp.GetPixel(0, 0));
                    return bmp.GetHbitmap().ToInt32();
                }
                else
                {
                    return 0;
                }
            }
        }
        public string Caption
        {
            get { return "Borehole/Well Editor"; }
        }
        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }
        public bool Checked
        {
            get { return false; }
        }
        /// <summary>
        /// Returns true only when the stored application is ArcMap with at least one layer in its
        /// focus map, or ArcScene with at least one layer in its scene; with no application it
        /// returns false. The document's COM reference is released after each check.
        /// </summary>
        public bool Enabled
        {
            get 
            {
                m_bEnabled = false;

                //Need to perform this check because this code is also called when being used as a standalone app. 
                //If called in AE, the Application will not be null.
                if (m_application != null)
                {
                    if (m_application is ESRI.ArcGIS.ArcMapUI.IMxApplication)
                    {
                        IMxDocument pMxDoc = (IMxDocument)m_application.Document;

                        if (pMxDoc.FocusMap.LayerCount > 0)
                        {
                            m_bEnabled = true;
                        }
                        else
                        {
                            m_bEnabled = false;
                        }
                        Marshal.ReleaseComObject(pMxDoc);
                    }
                    else if (m_application is ESRI.ArcGIS.ArcScene.ISxApplication)
                    {
                        ISxDocument pSxDoc = (ISxDocument)m_application.Document;

                        if (pSxDoc.Scene.LayerCount > 0)
                        {
                            m_bEnabled = true;
                        }
                        else
                        {
                            m_bEnabled = false;
                        }
                        Marshal.ReleaseComObject(pSxDoc);
                    }
                }

                return m_bEnabled;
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
            get { return "This command manages Boreholes and Wells"; }
        }
        public string Name
        {
            get { return "Arc Hydro GW Tools_Borehole/Well Editor"; }
        }
        /// <summary>
        /// Passes the stored application to the form and shows it modally, so OnClick returns only
        /// when the form closes.
        /// </summary>
        public void OnClick()
        {
            m_formBHE = new ArcHydroGW.SubsurfaceAnalyst.Forms.FormBoreholeEditor(m_application);
            
            m_formBHE.ShowDialog();
        }
        /// <summary>
        /// The hook is stored only when it is an ArcMap or ArcScene application; a null hook or any
        /// other type leaves m_application null.
        /// </summary>
        public void OnCreate(object hook)
        {
            if (hook != null)
            {
                if (hook is ESRI.ArcGIS.ArcMapUI.IMxApplication)
                {
                    m_application = (IApplication)hook;
                }
                else if (hook is ESRI.ArcGIS.ArcScene.ISxApplication)
                {
                    m_application = (IApplication)hook;
                }
            }

        }
        /// <summary>
        /// The tooltip is Message extended with the data-model phrase.
        /// </summary>
        public string Tooltip
        {
            get 
            { 
                string strtemp = "This command manages Boreholes and Wells";
                strtemp += @" as part of the Arc Hydro Groundwater Data Model";
                return strtemp; 
            }
        }

        #endregion
    }
}
