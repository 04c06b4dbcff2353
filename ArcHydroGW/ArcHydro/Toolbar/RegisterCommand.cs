/*
 * ArcGIS command that, when clicked, runs CopyProtD.exe from the toolkit's install folder and
 * waits for it to finish. All other ICommand members return constants: no bitmap, always enabled,
 * never checked and no help.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.ADF.BaseClasses;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

using System.Diagnostics;

using GWConfig;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    [Guid("85141473-2bb4-4281-b4ed-88080c04b13e")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.Toolbar.RegisterCommand")]

    public class RegisterCommand : ESRI.ArcGIS.SystemUI.ICommand
    {

        #region ICommand members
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
                return "Register";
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
            get
            {
                    return false;
            }
        }
        public bool Enabled
        {
            get
            {
                    return true;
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
                return "";
            }
        }
        public string Message
        {
            get
            {
                return "Register the Arc Hydro Groundwater Toolkits";
            }
        }
        public string Name
        {
            get
            {
                return "Arc Hydro GW Tools_Register";
            }
        }
        /// <summary>
        /// The working directory is the path from GWConfig.GWInstallPath, and the file name is
        /// given without a folder. WaitForExit blocks the calling thread, so the application's
        /// interface doesn't respond until the program closes, and Close then frees the Process
        /// resources. If the program can't be started, Start throws, and nothing here catches it.
        /// </summary>
        public void OnClick()
        {
            string strPath = GWConfig.GWConfig.GWInstallPath();
            string mypgmS = @"CopyProtD.exe";

            Process myProc = new Process();
            myProc.EnableRaisingEvents = false;
            myProc.StartInfo.FileName = mypgmS;
            myProc.StartInfo.WorkingDirectory = strPath;

            IGPMessages pMessages = new GPMessagesClass();
            pMessages.AddMessage("\nRegister Arc Hydro Groundwater Toolkits");

            myProc.Start();
            myProc.WaitForExit();
            myProc.Close();

            pMessages.AddMessage("\nFinished running Register Arc Hydro Groundwater Toolkits");

        }
        /// <summary>
        /// The hook is not kept because the command runs without the application.
        /// </summary>
        public void OnCreate(object hook)
        {
        }
        public string Tooltip
        {
            get 
            {
                return "Register the Arc Hydro Groundwater Toolkits";
            }
        }
    }
    #endregion
}
