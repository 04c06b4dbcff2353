/*
 * ArcGIS command that opens the About form when clicked. Every other ICommand member returns a
 * constant: no bitmap, always enabled, never checked and no help topic.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;

using ArcHydroGW.ArcHydro.Forms;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    [Guid("b5597f19-23aa-4eef-a145-61608dc43aea")]
    [ProgId("ArcHydroGW.ArcHydro.Toolbar.AboutCommand")]
    [ClassInterface(ClassInterfaceType.None)]
    public class AboutCommand : ESRI.ArcGIS.SystemUI.ICommand
    {
        #region ICommand members
        /// <summary>
        /// Returning zero supplies no bitmap for the button.
        /// </summary>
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
                return "About...";
            }
        }
        /// <summary>
        /// The category matches the toolkit's other commands, which groups them together in the
        /// customize dialog.
        /// </summary>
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
                return "About the Arc Hydro Groundwater Toolkit";
            }
        }
        public string Name
        {
            get
            {
                return "Arc Hydro GW Tools_About";
            }
        }
        /// <summary>
        /// Show opens the form modelessly and returns at once, and each click creates a new form
        /// instance.
        /// </summary>
        public void OnClick()
        {
            AboutForm dlg = new AboutForm();
            dlg.Show();
        }
        /// <summary>
        /// The hook is ignored because no member needs the application.
        /// </summary>
        public void OnCreate(object hook)
        {
        }
        public string Tooltip
        {
            get
            {
                return "About the Arc Hydro Groundwater Toolkit";
            }
        }
    }
    #endregion
}
