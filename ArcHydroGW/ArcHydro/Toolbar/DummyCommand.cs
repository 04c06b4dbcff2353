using System;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using System.Runtime.InteropServices;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    /// <summary>
    /// Toolbar command used for testing; it makes a system beep and calls native test libraries.
    /// </summary>
    public class DummyCommand : ICommand
    {
        private IApplication m_application;
        private bool m_enabled;

        [DllImport("User32.dll")]
        static extern bool MessageBeep(UInt32 beepType);
        [DllImport("TestDll.dll")]
        static extern double fnTestSum(double a, double b);

        [DllImport("TestDll.dll")]
        static extern double fnTestDifference(double a, double b);

        [DllImport("TestDll.dll")]
        static extern double fnTestProduct(double a, double b);

        [DllImport("ModflowLink.dll")]
        static extern void fnDisPackage1([MarshalAs(UnmanagedType.LPStr)] string filename, out int a_NLAY, out int a_NROW, out int a_NCOL, out int a_NPER, out int a_ITMUNI, out int a_LENUNI);

        public DummyCommand()
        {
            m_enabled = false;
        }

        #region Overriden Class Methods

        /// <summary>
        /// The finalizer releases the COM application reference so the host is not kept alive by
        /// this command.
        /// </summary>
        ~DummyCommand()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }


        public void OnClick()
        {
            // insert beep and sound fun here
            Random rnd = new Random();
            // Next(0,4) excludes 4, so the value is 0 to 3 and the case 4 branch is never reached.
            int num = rnd.Next(0,4);
            switch (num)
            {
                case 0:
                    MessageBeep(64);
                    break;
                case 1:
                    MessageBeep(48);
                    break;
                case 2:
                    MessageBeep(16);
                    break;
                case 3:
                    MessageBeep(32);
                    break;
                case 4:
                    MessageBeep(0);
                    break;
            }

            double a=2;
            double b=1.5;

            // Each native block catches a missing library or entry point, so the command still
            // runs on machines without these files.
            try
            {
                double sum = fnTestSum(a, b);

                double diff = fnTestDifference(a, b);

                double prod = fnTestProduct(a, b);
            }
            catch (DllNotFoundException)
            {
            }
            catch (EntryPointNotFoundException)
            {
            }

            // ModflowLink.dll test code

            try
            {

                string filename = @"C:\quick\GMS\Models\ModflowLink\DebugP.mdb";

                // These starting values are overwritten, since out parameters are set by the
                // native call.
                int NLAY = 5;
                int NROW = 2000;
                int NCOL = 1375;
                int NPER = 10;
                int ITMUNI = 32;
                int LENUNI = 42;

                fnDisPackage1(filename, out NLAY, out NROW, out NCOL, out NPER, out ITMUNI, out LENUNI);
            }
            catch (DllNotFoundException)
            {
            }
            catch (EntryPointNotFoundException)
            {
            }

            // end ModflowLink.dll test code



        }
        #endregion

        #region Overriden Class Properties
        /// <summary>
        /// A string that describes the command's functionality. The string typically is used
        /// as a tooltip, or a status bar message.
        /// 
        /// @note THIS PROPERTY IS NECESSARY. THE ARCGIS TOOLBAR SOFTWARE WILL CRASH IF IT DOESN'T GET RETURNED
        /// A STRING.  IT WILL NOT CRASH IN THE VISIAL STUDIO DEBUGGER
        /// </summary>
        public string Message
        {
            get { return "This is a dummy command to test stuff out with."; }
        }

        /// <summary>
        /// The command's bitmap, expressed as an OLE_HANDLE.
        /// </summary>
        public int Bitmap
        {
            get { return 0; }
        }

        /// <summary>
        /// Called when the command is created.
        /// 
        /// If we can get the hook from here, we can get the appliction from the hook,
        /// and the IApplication interface has the command bar collection that we need
        /// to access to add the menu options
        /// </summary>
        /// <param name="hook">The hook.</param>
        public void OnCreate(object hook)
        {
            // Only ArcMap and ArcScene hooks enable the command; any other hook, or null, leaves
            // it disabled.
            if (hook != null)
            {
                // hook can be either a UID of a type or an application or document
                if (hook is ESRI.ArcGIS.ArcMapUI.IMxApplication)  // this is an application hook, it may be a UID type

                {
                    // we need to keep a local copy of the cast of this object
                    // in order to access the command bars collection later

                    m_application = hook as IApplication;
                    m_enabled = true;
                }
                else if (hook is ESRI.ArcGIS.ArcScene.ISxApplication)
                {
                    m_application = hook as IApplication;
                    m_enabled = true;
                }
            }
        }


        /// <summary>
        /// The caption (e.g. menu text) for the command.
        /// </summary>
        public string Caption
        {
            get { return "Dummy Command"; }
        }

        /// <summary>
        /// The tooltip text for the command.
        /// </summary>
        public string Tooltip
        {
            get { return "This is a dummy command to test stuff out with."; }
        }

        /// <summary>
        /// The help context identifier for the command.
        /// </summary>
        public int HelpContextID
        {
            get { return 0; }
        }


        /// <summary>
        /// The optional internal Windows help file name with path.
        /// </summary>
        public string HelpFile
        {
            get { return null; }
        }

        /// <summary>
        /// Category name (if any) for this command. If null, all commands go in the 'Misc commands' category
        /// </summary>
        public string Category
        {
            get { return "Arc Hydro GW Tools"; }
        }

        /// <summary>
        /// The internal name string for this command
        /// </summary>
        public string Name
        {
            get { return "Arc Hydro GW Tools_Dummy Command"; }
        }

        /// <summary>
        /// True if the command is checked.
        /// </summary>
        public bool Checked
        {
            get { return false; }
        }

        /// <summary>
        /// True if the command is enabled.  The application enables and disables
        /// commands from their toolbar buttons or menu items as applicable.
        /// </summary>
        public bool Enabled
        {
            get { return m_enabled; }
        }
        #endregion
    }
}
