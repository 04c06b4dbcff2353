/*
 * Defines the root-level Subsurface menu: the framework reads ItemCount for the number of items
 * and then calls GetItemInfo once for each position to get that item's command ProgID.
 */
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

using ESRI.ArcGIS.Display;

using ESRI.ArcGIS.Controls;

using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

using Microsoft.Win32;

namespace ArcHydroGW.ArcHydro.Toolbar
{
	/// <summary>
	/// Summary description for SubsurfaceMenu.
	/// </summary>
	/// 
	public class SubsurfaceMenu: IMenuDef, IRootLevelMenu
	{
		private static string m_Name = "Subsurface";
		private static string m_Caption = "Subsurface";
		/// <summary>
		/// Must equal the number of cases in GetItemInfo; a larger count asks for positions that
		/// set nothing.
		/// </summary>
		private static int m_NumFramework = 5;

		public SubsurfaceMenu()
		{
		}

		public void GetItemInfo(int pos, IItemDef itemDef)
		{
			// Positions outside 0 to 4 leave itemDef unchanged.
			switch (pos)   // array index
			{
				case 0:
					itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_GeoSection";
					itemDef.Group = false;
					break;
				case 1:
					itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_GeoVolume";
					itemDef.Group = false;
					break;
				case 2:
					itemDef.ID = "ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand";
					// Group true makes this item begin a new group, so a separator appears before
					// the HGU manager command.
					itemDef.Group = true;
					break;
				case 3:
					itemDef.ID = "ArcHydroGW.SubsurfaceAnalyst.Wells.BoreholeEditorCommand";
					itemDef.Group = false;
					break;
				case 4:
					itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_Borelines";
					itemDef.Group = false;
					break;
			}
		}

		public string Caption
		{
			get
			{
				return m_Caption;
			}
		}

		public string Name
		{
			get
			{
				return m_Name;
			}
		}

		public int ItemCount
		{
			get
			{
				return m_NumFramework;
			}
		}
	}
}
