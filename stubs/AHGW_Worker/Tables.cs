// Stand-in for the native worker library AHGW_Worker.dll: the functions that fill MODFLOW tables
// from the grid and from features (MODFLOW Analyst Tables tools). IJ = (I-1)*NCOL + J numbers the
// cells of a layer, IJK = (K-1)*NROW*NCOL + IJ the cells of the grid. The objects of the
// overlay functions arrive untyped (as the callers pass them); their field index arguments are
// positions found by the callers in the tables they pass.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Create Cell Index Table: inserts one row per cell, NLAY*NROW*NCOL rows, with I, J, K,
        /// IJ and IJK.
        /// </summary>
        /// <param name="pCellIndexT">The CellIndex table written.</param>
        /// <param name="pTrackCancel">Cancel tracker of the run.</param>
        /// <param name="nlayers">NLAY from DISVars.</param>
        /// <param name="nrows">NROW.</param>
        /// <param name="ncols">NCOL.</param>
        /// <param name="message">Messages of the run.</param>
        public static bool fnBuildCellIndex(ITable pCellIndexT, ITrackCancel pTrackCancel, int nlayers, int nrows, int ncols, IGPMessages message)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Lines to MODFLOW: intersects the selected lines with the Cell2D polygons and writes
        /// one row per line and cell crossed: the cell's number (IJ, or IJK in layer lLayerNum),
        /// the line's unique id in the SourceID field and the length of the line within the cell
        /// in the target field. With lActiveCells only cells whose Basic IBOUND is not 0 are
        /// written.
        /// </summary>
        /// <param name="a_InputFC">The line feature class (IFeatureClass).</param>
        /// <param name="szUniqueIDFld">Field of the lines holding their unique id.</param>
        /// <param name="a_TargetTable">The MODFLOW table written (ITable); it has either IJ or IJK.</param>
        /// <param name="szTargetField">Field of the target table receiving the length (double).</param>
        /// <param name="lLayerNum">Layer K of the rows (1 for an IJ table).</param>
        /// <param name="lActiveCells">1: active cells only; 0: all cells.</param>
        /// <param name="lAppend">1 when the tool overwrites (the caller has already cleared the table), else 0.</param>
        /// <param name="a_BasicTable">Basic table (ITable).</param>
        /// <param name="a_CellIndexTable">CellIndex table (ITable).</param>
        /// <param name="a_TrackCancel">Cancel tracker (ITrackCancel).</param>
        /// <param name="a_Message">Messages (IGPMessages).</param>
        /// <param name="basic_idx_ijk">Basic.IJK.</param>
        /// <param name="basic_idx_ibound">Basic.IBOUND.</param>
        /// <param name="cellindex_idx_ij">CellIndex.IJ.</param>
        /// <param name="cellindex_idx_ijk">CellIndex.IJK.</param>
        /// <param name="a_Cell2DFC">Cell2D feature class (IFeatureClass).</param>
        /// <param name="cell2d_idx_ij">Cell2D.IJ.</param>
        /// <param name="target_sourceid">Target table's SourceID field.</param>
        /// <param name="a_InputQF">The line layer's query filter (IQueryFilter): which lines take part.</param>
        public static bool fnLinesToMODFLOW(object a_InputFC, string szUniqueIDFld, object a_TargetTable, string szTargetField, int lLayerNum, int lActiveCells, int lAppend, object a_BasicTable, object a_CellIndexTable, object a_TrackCancel, object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk, object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, object a_InputQF)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Points to MODFLOW: writes one row per selected point: the number of the Cell2D cell
        /// holding it (IJ, or IJK in layer lLayerNum) and the point's unique id in the SourceID
        /// field. The arguments are those of fnLinesToMODFLOW without a target field.
        /// </summary>
        public static bool fnPointsToMODFLOW(object a_InputFC, string szUniqueIDFld, object a_TargetTable, int lLayerNum, int lActiveCells, int lAppend, object a_BasicTable, object a_CellIndexTable, object a_TrackCancel, object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk, object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, object a_InputQF)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Polygons to MODFLOW: overlays the selected polygons with the Cell2D polygons and writes
        /// one row per polygon and cell it covers: the cell's number (IJ or IJK), the polygon's
        /// unique id in the SourceID field and the area of the overlap in the target field. The
        /// arguments are those of fnLinesToMODFLOW.
        /// </summary>
        public static bool fnPolygonsToMODFLOW(object a_InputFC, string szUniqueIDFld, object a_TargetTable, string szTargetField, int lLayerNum, int lActiveCells, int lAppend, object a_BasicTable, object a_CellIndexTable, object a_TrackCancel, object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk, object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, object a_InputQF)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// MODFLOW Array from Polygons: for each Node2D point inside a polygon of the cursor,
        /// copies the polygon's source value into the target field of the MODFLOW table's rows of
        /// that cell (by IJ, or by IJK of layer nLayerID through the CellIndex table), in stress
        /// period nSPID when given.
        /// </summary>
        /// <param name="ipPolygonCursor">Cursor over the polygons of the layer's filter (IFeatureCursor).</param>
        /// <param name="ipPolygonFC">The polygon feature class (IFeatureClass).</param>
        /// <param name="szSourceField">Numeric field of the polygons holding the value.</param>
        /// <param name="ipMODFLOWTable">The MODFLOW table updated (ITable).</param>
        /// <param name="szTargetField">Numeric field of the MODFLOW table receiving the value.</param>
        /// <param name="ipNode2D">Node2D feature class (IFeatureClass, with IJ).</param>
        /// <param name="ipCellIndexTable">CellIndex table (ITable), or null when not given.</param>
        /// <param name="nLayerID">Layer K of the rows updated; 0: no layer given.</param>
        /// <param name="nSPID">Stress period (the table's SPID field) of the rows updated; 0: none given.</param>
        /// <param name="ipTrackCancel">Cancel tracker (ITrackCancel).</param>
        /// <param name="ipMessage">Messages (IGPMessages).</param>
        public static Boolean fnMODFLOWArrayFromPolygons(object ipPolygonCursor, object ipPolygonFC, string szSourceField, object ipMODFLOWTable, string szTargetField, object ipNode2D, object ipCellIndexTable, int nLayerID, int nSPID, object ipTrackCancel, object ipMessage)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// MODFLOW Array from Raster: samples the raster at each Node2D point and writes the value
        /// into the target field of the MODFLOW table's rows of that cell, chosen as in
        /// fnMODFLOWArrayFromPolygons.
        /// </summary>
        /// <param name="ipRaster">The raster (IRaster).</param>
        /// <param name="ipTargetTable">The MODFLOW table updated (ITable).</param>
        /// <param name="szTargetField">Numeric field receiving the value.</param>
        /// <param name="ipNode2D">Node2D feature class (IFeatureClass, with IJ).</param>
        /// <param name="ipCellIndexTable">CellIndex table (ITable), or null.</param>
        /// <param name="nLayerID">Layer K; 0: none given.</param>
        /// <param name="nSPID">Stress period; 0: none given.</param>
        /// <param name="ipTrackCancel">Cancel tracker (ITrackCancel).</param>
        /// <param name="ipMessage">Messages (IGPMessages).</param>
        public static bool fnMODFLOWArrayFromRaster(object ipRaster, object ipTargetTable, String szTargetField, object ipNode2D, object ipCellIndexTable, int nLayerID, int nSPID, object ipTrackCancel, object ipMessage)
        {
            throw new NotImplementedException();
        }
    }
}
