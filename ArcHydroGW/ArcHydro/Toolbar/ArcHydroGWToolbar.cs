/*
 * Toolbar definition that lists seven toolkit items by ProgID and registers itself as a command
 * bar in both ArcMap and ArcScene. The framework reads ItemCount for the number of slots. It then
 * calls GetItemInfo for each position below that count to get each item's ID and grouping.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ADF.CATIDs;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    [Guid("C3B9070D-5657-4a53-AE66-D70BEF1824E5")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ArcHydroGWToolbar : IToolBarDef
    {
        static string m_Name = "Arc Hydro Groundwater Toolbar";
        static string m_Caption = "Arc Hydro Groundwater Toolbar";
        /// <summary>
        /// This value must equal the number of cases in GetItemInfo, because a larger count would
        /// request positions that leave itemDef unset.
        /// </summary>
        static int m_ItemCount = 7;

        #region Component Category Registration

        /// <summary>
        /// On COM registration, the toolbar is added to the ArcMap (Mx) and ArcScene (Sx) command
        /// bar categories under the registry key passed in; UnregisterFunction removes it from
        /// both.
        /// </summary>
        [ComRegisterFunction]
        [ComVisible(false)]
        static void RegisterFunction(string sKey)
        {
            MxCommandBars.Register(sKey);
            SxCommandBars.Register(sKey);
        }

        [ComUnregisterFunction]
        [ComVisible(false)]
        static void UnregisterFunction(string sKey)
        {
           MxCommandBars.Unregister(sKey);
           SxCommandBars.Unregister(sKey);
        }

        #endregion

        #region IToolbarDef Members
    
        /// <summary>
        /// Setting Group to true makes an item start a new group, so separators come before
        /// positions 3, 5 and 6. The IDs are the ProgIDs of commands and menus, and any pos outside
        /// 0 to 6 leaves itemDef untouched.
        /// </summary>
        public void GetItemInfo(int pos, IItemDef itemDef)
        {
            switch (pos)
            {
                case 0:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.AHGWMenu";
                    itemDef.Group = false;
                    break;
                case 1:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.SubsurfaceMenu";
                    itemDef.Group = false;
                    break;
                case 2:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.ApUtilitiesMenu";
                    itemDef.Group = false;
                    break;
                case 3:
                    itemDef.ID = "ArcHydroGW.ArcHydro.General.AssignRelatedId";
                    itemDef.Group = true;
                    break;
                case 4:
                    itemDef.ID = "ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher";
                    itemDef.Group = false;
                    break;
                case 5:
                    itemDef.ID = "ArcHydroGw.ArcHydro.Toolbar.DefinitionQueryCB";
                    itemDef.Group = true;
                    break;
                case 6:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.AHGWHelpMenu";
                    itemDef.Group = true;
                    break;
                    
            }
        }
        public string Caption { get { return m_Caption; } }
        public string Name { get { return m_Name; } }
        public int ItemCount { get { return m_ItemCount; } }
        #endregion
}
}
