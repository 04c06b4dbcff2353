// Stand-in for the native worker library AHGW_Worker.dll: the functions that join MODFLOW
// features to MODFLOW tables (MODFLOW Analyst Views tools).
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Make MODFLOW Feature Layer (output as a feature class): joins the MODFLOW features to
        /// the MODFLOW table on the cell number (IJ or IJK; through the CellIndex table when the
        /// two keys differ, through the IBOUND union table when given), keeps the rows of the SQL
        /// filter, of the grid layer and of active cells (IBOUND not 0) as asked, and writes the
        /// features with the chosen table fields to the output feature class.
        /// </summary>
        /// <param name="ipInputFC">The MODFLOW features (Cell2D, Node2D, Cell3D or Node3D).</param>
        /// <param name="ipMFTable">The MODFLOW table joined.</param>
        /// <param name="ipBasicTable">Basic table (IJK, IBOUND).</param>
        /// <param name="ipIndexTable">CellIndex table (I, J, K, IJ, IJK), or null.</param>
        /// <param name="ipEnvMgr">Environments of the run.</param>
        /// <param name="ipGPUtil">The tool's geoprocessing utilities.</param>
        /// <param name="pGPTrackCancel">Cancel tracker of the run.</param>
        /// <param name="ipOutputValue">The output feature class value (its catalog path).</param>
        /// <param name="ipGPMessages">Messages of the run.</param>
        /// <param name="szFields">The table fields copied, as the fields parameter's text ("F1;F2").</param>
        /// <param name="szSQLExpression">SQL where clause on the joined rows, or "".</param>
        /// <param name="szTableName">The MODFLOW table parameter's text.</param>
        /// <param name="szBasicTableName">The Basic table parameter's text.</param>
        /// <param name="szIndexTableName">The CellIndex table parameter's text.</param>
        /// <param name="szFCIndex">Key of the features: "IJ", "IJK" or "" (neither or both).</param>
        /// <param name="szTableIndex">Key of the table: "IJ", "IJK" or "".</param>
        /// <param name="UnionTable">The IBOUND union table (per IJ the lowest active IJK), or null.</param>
        /// <param name="szUnionTable">Name of the union table, or "".</param>
        /// <param name="lActive">1: active cells only.</param>
        /// <param name="nLayerNumer">Grid layer K kept; 0: all layers.</param>
        public static bool fnModflowQuery(ESRI.ArcGIS.Geodatabase.IFeatureClass ipInputFC, ESRI.ArcGIS.Geodatabase.ITable ipMFTable, ESRI.ArcGIS.Geodatabase.ITable ipBasicTable, ESRI.ArcGIS.Geodatabase.ITable ipIndexTable, IGPEnvironmentManager ipEnvMgr, IGPUtilities ipGPUtil, ESRI.ArcGIS.esriSystem.ITrackCancel pGPTrackCancel, ESRI.ArcGIS.Geodatabase.IGPValue ipOutputValue, ESRI.ArcGIS.Geodatabase.IGPMessages ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, ESRI.ArcGIS.Geodatabase.ITable UnionTable, string szUnionTable, int lActive, int nLayerNumer)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Create MODFLOW Features: the work of fnModflowQuery with the objects untyped and the
        /// host's version given.
        /// </summary>
        /// <param name="ipOutputValue">The output feature class value (IGPValue).</param>
        /// <param name="nVersion92">1 when the host is version 9.2 (its workspaces are handled the older way), else 0.</param>
        public static bool fnCreateMFFeatures(object ipInputFC, object ipMFTable, object ipBasicTable, object ipIndexTable, object ipEnvMgr, object ipGPUtil, object pGPTrackCancel, object ipOutputValue, object ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, object UnionTable, string szUnionTable, Int32 lActive, Int32 nLayerNum, Int32 nVersion92)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Make MODFLOW Feature Layer: the join of fnModflowQuery made into a feature layer of
        /// the given name (the joined tables are copied to a workspace in memory) instead of a
        /// feature class.
        /// </summary>
        /// <param name="szOutputLayer">Name of the layer made.</param>
        /// <param name="nVersion92">1 when the host is version 9.2, else 0.</param>
        public static bool fnMakeMFFeatureLayer(object ipInputFC, object ipMFTable, object ipBasicTable, object ipIndexTable, object ipEnvMgr, object ipGPUtil, object pGPTrackCancel, string szOutputLayer, object ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, object UnionTable, string szUnionTable, int lActive, int nLayerNum, int nVersion92)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// IBOUND to Polygon: adds to the (empty, polygon) feature class the fields of the query
        /// table that joins Cell2D, Basic and CellIndex.
        /// </summary>
        /// <param name="ipInputFC">The temporary polygon feature class written.</param>
        /// <param name="ipTable">The query table (Cell2D joined to the active Basic rows by IJ and IJK).</param>
        public static bool fnAddFldsToFC(IFeatureClass ipInputFC, ITable ipTable)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// IBOUND to Polygon: copies each row of the query table, with its Cell2D shape, into the
        /// feature class that fnAddFldsToFC prepared.
        /// </summary>
        /// <param name="ipInputFC">The temporary polygon feature class written.</param>
        /// <param name="ipTable">The query table.</param>
        public static bool fnAddDataToFC(IFeatureClass ipInputFC, ITable ipTable)
        {
            throw new NotImplementedException();
        }
    }
}
