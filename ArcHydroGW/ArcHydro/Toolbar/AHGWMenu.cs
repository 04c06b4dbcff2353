using System;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

namespace ArcHydroGW.ArcHydro.Toolbar
{
	/// <summary>
	/// Custom root level menu.
	/// </summary>
	/// 
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("4dc36ba7-af52-4f0a-a45d-eb0f398bab92")]
	public class AHGWMenu : IMenuDef, IRootLevelMenu
	{
		private static string m_Name = "Arc Hydro GW";
		private static string m_Caption = "Arc Hydro GW";
		/// <summary>
		/// This must equal the number of cases handled in GetItemInfo (0 to 4). A larger count
		/// would ask for positions that are never filled in.
		/// </summary>
		private static int m_NumFramework = 5;
		
		#region IMenuDef Members

		public AHGWMenu():base() {}

		public void GetItemInfo(int pos, IItemDef itemDef)
		{
			// The position sets the order of items on the menu. Each ID must match the ProgID of a
			// registered command.
			switch (pos)
			{

				case 0:
					itemDef.ID = "ArcHydroGW.ArcHydro.Import.TextImportCommand";
					itemDef.Group = false;
					break;
				case 1:
					itemDef.ID = "ArcHydroGW.ArcHydro.FlowDirection.FlowDirection";
					itemDef.Group = false;
					break;
				case 2:
					itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_RasterSeries"; 
					itemDef.Group = false;
					break;
				case 3:
					itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_TsStats";
					// Group = true starts a new group at this item, so a separator appears above
					// the time-series statistics command.
					itemDef.Group = true;
					break;
				case 4:
					itemDef.ID = "ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetupCommand"; 
					itemDef.Group = false;
					break;
			}
		}//GetItemInfo

		//get the caption of our customized menu
		public string Caption
		{
			get
			{
				return m_Caption;
			}
		}
		//get the name of our customized menu
		public string Name
		{
			get
			{
				return m_Name;
			}
		}
		//get the number of items on the customized menu
		public int ItemCount
		{
			get
			{
				return m_NumFramework;
			}
		}
		#endregion //end of Imp of IMenuDef
	}//end of class
}//end of namespace
