/*
 * An ArcGIS command that exposes fixed caption, category, message and tooltip text to the host
 * through ICommand. Clicking it performs no attribute work; it only sets a flag that the Clicked
 * property reports, and each call writes a trace line.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.SystemUI;

namespace ArcHydroGW.ArcHydro.General
{
	/// <summary>
	/// ClassInterfaceType.None exposes only the implemented interfaces, here ICommand, to COM
	/// clients.
	/// </summary>
	[Guid("7c992398-61e4-4f28-be0d-950e50e12330")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ArcHydro.General.AssignAttribute")]
	public class AssignAttribute : ESRI.ArcGIS.SystemUI.ICommand
	{
		#region Constructor
		/// <summary>
		/// Starts false and is only ever set to true, so once clicked it is never reset.
		/// </summary>
		bool m_bClicked;
		public AssignAttribute()
		{
			m_bClicked = false;
			System.Diagnostics.Trace.WriteLine("AssignAttribute Constructor");
		}
		#endregion
	
		#region Properties
		public int Bitmap
		{
			get{return 0;}
		}
		public string Caption
		{
			get{return "Assign Attribute";}
		}
		public string Category
		{
			get{return "Arc Hydro GW Tools";}
		}
		public bool Checked
		{
			get{return false;}
		}
		public bool Enabled
		{
			get{return true;}
		}
		public int HelpContextID
		{
			get{return 0;}
		}
		public string HelpFile
		{
			get{return null;}
		}
		public string Message
		{
			get{return "Assign attributes from the selected Target feature";}
		}
		public string Name
		{
			get{return "Assign Attribute";}
		}
		public void OnClick()
		{
			m_bClicked = true;
            System.Diagnostics.Trace.WriteLine("AssignAttribute OnClick");
		}

		/// <summary>
		/// The hook object is ignored.
		/// </summary>
		public void OnCreate(object hook)
		{
            System.Diagnostics.Trace.WriteLine("AssignAttribute OnHook");
		}
		public string Tooltip
		{
			get{return "Assigns attributes from one feature to another.";}
		}
		#endregion

		#region methods
		/// <summary>
		/// Reads the flag set by OnClick.
		/// </summary>
		public bool Clicked
		{
			get{return m_bClicked;}
		}
		#endregion
	}
}
