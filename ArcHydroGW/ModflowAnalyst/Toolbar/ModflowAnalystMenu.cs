using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;

namespace ArcHydroGW.ModflowAnalyst.Toolbar
{
    /// <summary>
    /// Root-level MODFLOW Analyst menu, first on the MODFLOW Analyst toolbar; it holds the command
    /// that opens the Import MODFLOW Model tool.
    /// </summary>
    public class ModflowAnalystMenu : IMenuDef, IRootLevelMenu
    {
        static string m_Name = "MODFLOW Analyst";
        static string m_Caption = "MODFLOW Analyst";
        /// <summary>
        /// Must equal the number of cases in GetItemInfo.
        /// </summary>
        static int m_NumFramework = 1;

        public ModflowAnalystMenu()
        {
        }

        #region IMenuDef Members

        public void GetItemInfo(int pos, IItemDef itemDef)
        {
            switch (pos)
            {
                case 0:
                    itemDef.ID = "ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands.GPCommand_ImportModflowModel";
                    itemDef.Group = false;
                    break;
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
