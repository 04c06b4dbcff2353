/*
 * Describes a two-item root-level menu: the ArcGIS framework reads ItemCount, then calls
 * GetItemInfo for each position to learn which command ID to place there.
 */
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;


namespace ArcHydroGW.ArcHydro.Toolbar
{
  public class ApUtilitiesMenu : IMenuDef, IRootLevelMenu
	{
  
    #region Private Members

    private static string m_Name = "ApUtilities";  //name of menu
    private static string m_Caption = "ApUtilities";  
    /// <summary>
    /// Returned by ItemCount, so it must equal the number of cases in GetItemInfo's switch.
    /// </summary>
    private static int m_NumFramework = 2;      

    #endregion

    #region Constructor
    public ApUtilitiesMenu()
    {
		
		}
    #endregion
    #region IMenuDef Members
    public void GetItemInfo(int pos, IItemDef itemDef)
    {
      // A position outside 0 or 1 leaves itemDef unchanged.
      switch (pos)
			{
        case 0:
          itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_CreateGWConfig";
          itemDef.Group = false;
          break;
        case 1:
          itemDef.ID = "ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_OpenGWConfig";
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
