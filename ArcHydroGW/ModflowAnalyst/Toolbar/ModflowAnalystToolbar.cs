using System;
using ESRI.ArcGIS.SystemUI;
using System.Runtime.InteropServices;

namespace ArcHydroGW.ModflowAnalyst.Toolbar
{
	/// <summary>
	/// The COM GUID and ProgId are what ArcGIS uses to find this toolbar once registered, so
	/// changing them breaks existing registrations.
	/// </summary>
	[Guid("a04df62c-55f8-42f2-a935-e083889ebef8"), ClassInterface(ClassInterfaceType.None), ProgId("ArcHydroGW.ModflowAnalyst.Toolbar.ModflowAnalystToolbar")]
	public class ModflowAnalystToolbar : ESRI.ArcGIS.SystemUI.IToolBarDef
	{
		#region "Component Category Registration"
		[ComRegisterFunction(), ComVisible(false)]
		static void RegisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryRegistration(registerType);
		}

		[ComUnregisterFunction(), ComVisible(false)]
		static void UnregisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryUnregistration(registerType);
		}

		#region ArcGIS Component Category Registrar generated code
		/// <summary>
		/// Required method for ArcGIS Component Category registration -
		///   Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryRegistration(Type registerType)
		{
			// The doubled braces put literal braces round the GUID in the CLSID registry key.
			string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			// Registers the toolbar as a command bar in both the map and the scene applications.
			ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey);
			ESRI.ArcGIS.ADF.CATIDs.SxCommandBars.Register(regKey);
		}
		/// <summary>
		/// Required method for ArcGIS Component Category unregistration -
		///   Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryUnregistration(Type registerType)
		{
			string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey);
			ESRI.ArcGIS.ADF.CATIDs.SxCommandBars.Unregister(regKey);
		}

		#endregion
		#endregion


		private static string m_Name = "MODFLOW Analyst Toolbar";
		public string Name
		{
			get { return m_Name; }
		}
		private static string m_Caption = "MODFLOW Analyst Toolbar";
		public ModflowAnalystToolbar()
		{
		}
		public string Caption
		{
			get
			{
				return m_Caption;
			}
		}
		/// <summary>
		/// This must match the number of cases in GetItemInfo.
		/// </summary>
		private static int m_ItemCount = 3;
		public int ItemCount
		{
			get { return m_ItemCount; }
		}

		/// <summary>
		/// Items are matched by ProgId string. Group true draws a separator before the item.
		/// </summary>
		public void GetItemInfo(int pos, ESRI.ArcGIS.SystemUI.IItemDef itemDef)
		{
			switch (pos)
			{
				case 0:
					itemDef.ID = "ArcHydroGW.ModflowAnalyst.Toolbar.ModflowAnalystMenu";
					itemDef.Group = false;
					break;
                case 1:
                    itemDef.ID = "ArcHydroGW.ModflowAnalyst.Toolbar.ToolbarFilter";
                    itemDef.Group = true;
                    break;
                case 2:
                    itemDef.ID = "ArcHydroGW.ModflowAnalyst.Toolbar.MAHelpMenu";
                    itemDef.Group = true;
                    break;

			}
		}
	}
}
