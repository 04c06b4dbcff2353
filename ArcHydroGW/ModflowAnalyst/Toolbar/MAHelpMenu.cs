/*
 * Defines a root-level Help menu of three entries, giving the framework its name, caption and item
 * count, and the command ID for each position.
 */
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;

namespace ArcHydroGW.ModflowAnalyst.Toolbar
{
    public class MAHelpMenu: IMenuDef, IRootLevelMenu
    {
        static string m_Name = "Help";
        static string m_Caption = "Help";
        /// <summary>
        /// Must equal the number of cases in GetItemInfo, which covers positions 0 to 2.
        /// </summary>
        static int m_NumFramework = 3;

        public MAHelpMenu()
        {
        }

        #region IMenuDef Members

        public void GetItemInfo(int pos, IItemDef itemDef)
        {
            switch (pos)
            {
                case 0:
                    itemDef.ID = "ArcHydroGW.ModflowAnalyst.Toolbar.OpenWikiCommand";
                    itemDef.Group = false;
                    break;
                case 1:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.AboutCommand";
                    // Group set to true starts a new group, so About and Register each begin a
                    // group of their own after the first entry.
                    itemDef.Group = true;
                    break;
                case 2:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.RegisterCommand";
                    itemDef.Group = true;
                    break;
                // Any other position leaves itemDef unchanged.
                default:
                    break;
            }
        }

        public string Caption
        {
            get { return m_Caption; }
        }

        public string Name
        {
            get { return m_Name; }
        }

        public int ItemCount
        {
            get { return m_NumFramework; }
        }

        #endregion
    }
}
