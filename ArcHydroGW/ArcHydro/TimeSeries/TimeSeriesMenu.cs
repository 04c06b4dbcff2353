/*
 * Defines a root-level ArcGIS menu captioned "Time Series". The framework reads ItemCount and then
 * calls GetItemInfo once for each position to get the command ID of each entry.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ADF.CATIDs;

namespace ArcHydroGW.ArcHydro.TimeSeries
{
    [Guid("e142f0b8-76d2-44ca-86e5-96bf2f7ddb64")]
	public class TimeSeriesMenu : IMenuDef, IRootLevelMenu
    {
        private static string m_Name = "Time Series";
        private static string m_Caption = "Time Series";
        /// <summary>
        /// Must equal the number of positions GetItemInfo handles; any position beyond the handled
        /// cases leaves itemDef unset.
        /// </summary>
        private static int m_NumFramework = 3;
        
        #region Constructor
        public TimeSeriesMenu()
		{
		}
        #endregion
        
        #region IMenuDef Members
        public void GetItemInfo(int pos, ESRI.ArcGIS.SystemUI.IItemDef itemDef)
        {
            // Position 0 maps to the time series grapher, and positions 1 and 2 both map to the
            // same placeholder command. Any other position leaves itemDef untouched.
            switch (pos)
            {
                case 0:
                    itemDef.ID = "ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher";
                    // Group false means the item does not start a new group, so no separator is
                    // drawn above it.
                    itemDef.Group = false;
                    break;
                case 1:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.DummyCommand";
                    itemDef.Group = false;
                    break;
                case 2:
                    itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.DummyCommand";
                    itemDef.Group = false;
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
