/*
 * Builds a three-item top-level Help menu for the ArcGIS framework. The framework reads ItemCount,
 * then calls GetItemInfo once for each position to learn which command to place there.
 */
using ESRI.ArcGIS.ADF.BaseClasses;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;

namespace ArcHydroGW.ArcHydro.Toolbar
{
    public class AHGWHelpMenu : ESRI.ArcGIS.SystemUI.IMenuDef, ESRI.ArcGIS.Framework.IRootLevelMenu
    {
        private static string m_Name = "Help";
        private static string m_Caption = "Help";
        /// <summary>
        /// Must equal the number of cases in GetItemInfo, since the framework asks for every
        /// position below this count.
        /// </summary>
        private static int m_NumFramework = 3;

        public AHGWHelpMenu()
        {
        }

        /// <summary>
        /// Positions 0 to 2 map to command IDs. Group true starts a new group, so the last two
        /// items each open their own group. Any other position leaves itemDef untouched.
        /// </summary>
        public void GetItemInfo(int pos, ESRI.ArcGIS.SystemUI.IItemDef itemDef)
        {
            switch (pos)
            {
                case 0:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.OpenWikiCommand";
                    itemDef.Group = false;
                    break;
                case 1:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.AboutCommand"; 
                    itemDef.Group = true;
                    break;
                case 2:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.RegisterCommand";
                    itemDef.Group = true;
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
