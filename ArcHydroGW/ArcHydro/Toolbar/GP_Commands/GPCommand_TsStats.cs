/*
 * Toolbar command that runs the MakeTimeSeriesStatistics geoprocessing tool from ArcMap or
 * ArcScene. OnCreate keeps the host application when the hook is one of those two. OnClick then
 * passes that application and the tool name to ExecuteGPCommand, which runs the tool without
 * supplying any parameters. The finalizer releases the stored COM reference to the application.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DisplayUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;

using SourceGrid;

using ArcHydroGW;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
    /// <summary>
    /// The fixed GUID and ProgId are the identity the command is registered and created under by
    /// the host, so changing either gives it a different identity.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("A2300B68-1C39-4a43-99CD-889950D6A395")]
    [ProgId("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_TsStats")]
    public class GPCommand_TsStats : ESRI.ArcGIS.SystemUI.ICommand
    {
        #region Class Members
        private IApplication m_application;
        private bool m_enabled;

        #endregion

        #region Constructor and Destructor
        public GPCommand_TsStats()
        {
            // Set true here and again in OnCreate, and nothing sets it false, so the command is
            // enabled from the moment it is created.
            m_enabled = true;
        }

        ~GPCommand_TsStats()
        {
            if (m_application != null)
            {
                Marshal.ReleaseComObject(m_application);
            }
        }
        #endregion

        #region ICommand Members

        public int Bitmap
        {
            get { return 0; }
        }
        public string Caption
        {
            get { return "Make Time Series Statistics"; }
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
            get { return "Runs the Make Time Series Statistics Command"; }
        }
        public string Name
        {
            get { return "Arc Hydro GW Tools_Make Time Series Statistics"; }
        }

        public void OnClick()
        {
            ExecuteGPFunction();
        }

        public void OnCreate(object hook)
        {
            // A null hook, or one that is neither application type, leaves m_application null, and
            // ExecuteGPFunction then hands that null on.
            if (hook != null)
            {
                if (hook is ESRI.ArcGIS.ArcMapUI.IMxApplication)
                {
                     m_application = (IApplication)hook;

                    m_enabled = true;
                }
                else if (hook is ESRI.ArcGIS.ArcScene.ISxApplication)
                {
                    m_application = (IApplication)hook;

                    m_enabled = true;
                }
            }
        }

        public string Tooltip
        {
            get { return "Runs the Make Time Series Statistics geoprocessing tool."; }
        }

        #endregion

        #region Other members of Basic Command Template

        public void ExecuteGPFunction()
        {
            // The string has to name the geoprocessing tool to run. ExecuteNoParams starts it with
            // no preset parameter values.
            ExecuteGPCommand theFXOwner = new ExecuteGPCommand(m_application, "MakeTimeSeriesStatistics");
            theFXOwner.ExecuteNoParams();
        }
        #endregion
    }
}
