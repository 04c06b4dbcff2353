/*
 * Finds a layer or standalone table by name, either in the focus map of a map document or in the
 * scene of a scene document. The IApplication overloads test which kind of application they were
 * given and cast its Document. They then call the matching document overload and release the
 * document's COM wrapper before returning the result. Each search scans in index order and returns
 * the first exact match, or null when nothing matches.
 */
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using System.Windows.Forms;

namespace ArcHydroGW.DataClasses
{
  public class LayersAndTables
  {
    public LayersAndTables()
    {
    }

    public ILayer GetLayerFromName(string sName, IMxDocument pMxDoc)
    {
      // The loop reads FocusMap on every pass. When two layers share a name, the one with the
      // lower index is returned.
      for (int i = 0; i < pMxDoc.FocusMap.LayerCount; i++)
      {
        ILayer layer = pMxDoc.FocusMap.get_Layer(i);
        // The == operator on strings is ordinal and case-sensitive, so "Wells" does not match
        // "wells".
        if (layer.Name == sName)
          return layer;
      }

      return null;
    }

    public ILayer GetLayerFromName(string sName, IApplication pApp)
    {
      if (pApp is IMxApplication)
      {
        IMxDocument pMxDoc = (IMxDocument)pApp.Document;
        ILayer layer = GetLayerFromName(sName, pMxDoc);
        // The document wrapper is released only after the search has finished. The layer it found
        // is still returned to the caller.
        Marshal.ReleaseComObject(pMxDoc);
        return layer;
      }
      else if (pApp is ISxApplication)
      {
        ISxDocument pSxDoc = (ISxDocument)pApp.Document;
        ILayer layer = GetLayerFromName(sName, pSxDoc);
        Marshal.ReleaseComObject(pSxDoc);
        return layer;
      }
      // An application that is neither a map nor a scene application yields null, which looks the
      // same to the caller as a name that was not found.
      return null;
    }

    public ILayer GetLayerFromName(string sName, ISxDocument pSxDoc)
    {
      for (int i = 0; i < pSxDoc.Scene.LayerCount; i++)
      {
        ILayer layer = pSxDoc.Scene.get_Layer(i);
        if (layer.Name == sName)
          return layer;
      }
      return null;
    }

    public ITable GetTableFromName(string sTableName, IMxDocument pMxDoc)
    {
      // This is a direct cast, so it throws InvalidCastException if the focus map does not
      // implement the table collection interface.
      IStandaloneTableCollection pTableCollection= (IStandaloneTableCollection)pMxDoc.FocusMap;
      for (int i = 0; i < pTableCollection.StandaloneTableCount; i++)
      {
        IStandaloneTable pStandaloneTable = pTableCollection.get_StandaloneTable(i);
        // The 'as' conversion gives null if a matching standalone table does not implement ITable,
        // so a name match can still return null.
        if (pStandaloneTable.Name == sTableName)
          return pStandaloneTable as ITable;
      }
      return null;
    }

    public ITable GetTableFromName(string sTableName, ISxDocument pSxDoc)
    {
      IStandaloneTableCollection pTableCollection = (IStandaloneTableCollection)pSxDoc.Scene;
      for (int i = 0; i < pTableCollection.StandaloneTableCount; i++)
      {
        IStandaloneTable pStandaloneTable = pTableCollection.get_StandaloneTable(i);
        if (pStandaloneTable.Name == sTableName)
          return pStandaloneTable as ITable;
      }
      return null;
    }

    public ITable GetTableFromName(string sTableName, IApplication pApp)
    {
      if (pApp is IMxApplication)
      {
        IMxDocument pMxDoc = (IMxDocument)pApp.Document;
        ITable ptable = GetTableFromName(sTableName, pMxDoc);
        Marshal.ReleaseComObject(pMxDoc);
        return ptable;
      }
      else if (pApp is ISxApplication)
      {
        ISxDocument pSxDoc = (ISxDocument)pApp.Document;
        ITable ptable = GetTableFromName(sTableName, pSxDoc);
        Marshal.ReleaseComObject(pSxDoc);
        return ptable;
      }
      return null;
    }
  }
}
