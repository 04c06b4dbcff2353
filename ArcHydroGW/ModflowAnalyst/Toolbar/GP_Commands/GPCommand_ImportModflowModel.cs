/*
 * Adds a toolbar command that runs the ImportMODFLOWModel geoprocessing tool. OnCreate stores the
 * host application when the hook is a map or scene application. OnClick hands that application and
 * the tool name to ExecuteGPCommand, which runs the tool with no preset parameters. The finalizer
 * releases the stored COM reference.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;

namespace ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands
{
	[ProgId("ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands.GPCommand_ImportModflowModel"), Guid("22983B35-542C-4cae-8C87-26B69AF75F97")]
	[ClassInterface(ClassInterfaceType.None)]
	public class GPCommand_ImportModflowModel : ICommand
	{
		#region Class Constructor
		/// <summary>
		/// Stays null unless OnCreate receives a map or scene application hook.
		/// </summary>
		private IApplication m_application;
		private bool m_enabled;
		public GPCommand_ImportModflowModel()
		{
			m_enabled = true;
		}
        ~GPCommand_ImportModflowModel()
        {
            // Releases the application reference held since OnCreate. It runs only when a hook was
            // stored.
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }
		#endregion

		#region Overriden Class Methods

		public int Bitmap
		{
            get { return 0; }
		}

		public string Caption
		{
            get { return "Import MODFLOW Model"; }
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
			get { return "Runs the Import MODFLOW Model Command"; }
		}

		public string Name
		{
			get { return "Arc Hydro GW Tools_Import MODFLOW Model"; }
		}

		public void OnClick()
		{
			ExecuteGPFunction();
		}

		public void OnCreate(Object hook)
		{
			// Other hook types leave m_application null. The command stays enabled because
			// m_enabled starts as true.
			if (hook != null)
			{
				if (hook is IMxApplication)
				{
					//hook is the map management framework
					m_application = (IApplication)hook;
					m_enabled = true; //default to enabled since commands are added/removed in commandpool based on application
				}
				else if (hook is ISxApplication) //Check to see if SceneApplication
				{
					//hook is the scene management framework
					m_application = (IApplication)hook;
					m_enabled = true; //default to enabled since commands are added/removed in commandpool based on application
				}
			}
		}

		public string Tooltip
		{
			get { return "Runs the Import MODFLOW Model geoprocessing tool."; }
		}
		#endregion

		public void ExecuteGPFunction()
        {
			// If OnCreate got no map or scene hook, m_application is still null here.
			ExecuteGPCommand gpCmd = new ExecuteGPCommand(m_application, "ImportMODFLOWModel");

			gpCmd.ExecuteNoParams();
        }
    }
} //namespace ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands
