// Stand-in for the native worker library AHGW_Worker.dll: the functions that fill MODFLOW tables
// from the grid and from features (MODFLOW Analyst Tables tools). IJ = (I-1)*NCOL + J numbers the
// cells of a layer, IJK = (K-1)*NROW*NCOL + IJ the cells of the grid. The objects of the
// overlay functions arrive untyped (as the callers pass them); their field index arguments are
// positions found by the callers in the tables they pass.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using NetTopologySuite.Geometries;
using IEnvelope = ESRI.ArcGIS.Geometry.IEnvelope;
using IPnt = ESRI.ArcGIS.Geometry.IPnt;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Create Cell Index Table: one row per cell, NLAY*NROW*NCOL rows (in place of the rows
        /// the table held), with I, J, K, IJ and IJK.
        /// </summary>
        /// <param name="pCellIndexT">The CellIndex table written.</param>
        /// <param name="pTrackCancel">Cancel tracker of the run.</param>
        /// <param name="nlayers">NLAY from DISVars.</param>
        /// <param name="nrows">NROW.</param>
        /// <param name="ncols">NCOL.</param>
        /// <param name="message">Messages of the run.</param>
        public static bool fnBuildCellIndex(ITable pCellIndexT, ITrackCancel pTrackCancel, int nlayers, int nrows, int ncols, IGPMessages message)
        {
            if (nlayers < 1 || nrows < 1 || ncols < 1) return Data.Fail(message, "The grid has no cells.");
            int iI = Data.Field(pCellIndexT, "I"), iJ = Data.Field(pCellIndexT, "J"), iK = Data.Field(pCellIndexT, "K"),
                iIJ = Data.Field(pCellIndexT, "IJ"), iIJK = Data.Field(pCellIndexT, "IJK");
            if (iIJ < 0 || iIJK < 0) return Data.Fail(message, "The CellIndex table has no IJ or IJK field.");
            Data.Clear(pCellIndexT);
            for (int k = 1; k <= nlayers; k++)
                for (int i = 1; i <= nrows; i++)
                    for (int j = 1; j <= ncols; j++)
                    {
                        if (pTrackCancel != null && !pTrackCancel.Continue()) return false;
                        IRow row = pCellIndexT.CreateRow();
                        Data.Set(row, iI, i);
                        Data.Set(row, iJ, j);
                        Data.Set(row, iK, k);
                        Data.Set(row, iIJ, MfGrid.IJ(i, j, ncols));
                        Data.Set(row, iIJK, MfGrid.IJK(i, j, k, nrows, ncols));
                        row.Store();
                    }
            Data.Message(message, string.Format("{0} cells written.", nlayers * nrows * ncols));
            return true;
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
            return Overlay(Dimension.Curve, a_InputFC, szUniqueIDFld, a_TargetTable, szTargetField, lLayerNum, lActiveCells, a_BasicTable, a_CellIndexTable,
                a_TrackCancel, a_Message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk, a_Cell2DFC, cell2d_idx_ij, target_sourceid, a_InputQF);
        }

        /// <summary>
        /// Points to MODFLOW: writes one row per selected point: the number of the Cell2D cell
        /// holding it (IJ, or IJK in layer lLayerNum) and the point's unique id in the SourceID
        /// field. The arguments are those of fnLinesToMODFLOW without a target field.
        /// </summary>
        public static bool fnPointsToMODFLOW(object a_InputFC, string szUniqueIDFld, object a_TargetTable, int lLayerNum, int lActiveCells, int lAppend, object a_BasicTable, object a_CellIndexTable, object a_TrackCancel, object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk, object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, object a_InputQF)
        {
            return Overlay(Dimension.Point, a_InputFC, szUniqueIDFld, a_TargetTable, null, lLayerNum, lActiveCells, a_BasicTable, a_CellIndexTable,
                a_TrackCancel, a_Message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk, a_Cell2DFC, cell2d_idx_ij, target_sourceid, a_InputQF);
        }

        /// <summary>
        /// Polygons to MODFLOW: overlays the selected polygons with the Cell2D polygons and writes
        /// one row per polygon and cell it covers: the cell's number (IJ or IJK), the polygon's
        /// unique id in the SourceID field and the area of the overlap in the target field. The
        /// arguments are those of fnLinesToMODFLOW.
        /// </summary>
        public static bool fnPolygonsToMODFLOW(object a_InputFC, string szUniqueIDFld, object a_TargetTable, string szTargetField, int lLayerNum, int lActiveCells, int lAppend, object a_BasicTable, object a_CellIndexTable, object a_TrackCancel, object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk, object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, object a_InputQF)
        {
            return Overlay(Dimension.Surface, a_InputFC, szUniqueIDFld, a_TargetTable, szTargetField, lLayerNum, lActiveCells, a_BasicTable, a_CellIndexTable,
                a_TrackCancel, a_Message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk, a_Cell2DFC, cell2d_idx_ij, target_sourceid, a_InputQF);
        }

        /// <summary>
        /// MODFLOW Array from Polygons: for each Node2D point inside a polygon of the cursor,
        /// copies the polygon's source value into the target field of the MODFLOW table's rows of
        /// that cell (by IJ, or by IJK of layer nLayerID through the CellIndex table, of every
        /// layer when 0), in stress period nSPID when given; a cell the table has no row for gets
        /// one.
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
            var polygonFC = (IFeatureClass)ipPolygonFC;
            var messages = ipMessage as IGPMessages;
            int iSource = Data.Field(polygonFC, szSourceField);
            if (iSource < 0) return Data.Fail(messages, "The polygons have no field " + szSourceField + ".");
            var polygons = new List<KeyValuePair<Geometry, object>>();
            var cursor = (IFeatureCursor)ipPolygonCursor;
            for (IFeature f = cursor.NextFeature(); f != null; f = cursor.NextFeature())
            {
                Geometry g = Data.Nts(f.Shape);
                if (g != null) polygons.Add(new KeyValuePair<Geometry, object>(g, f.get_Value(iSource)));
            }
            return UpdateArray((ITable)ipMODFLOWTable, szTargetField, (IFeatureClass)ipNode2D, (ITable)ipCellIndexTable, nLayerID, nSPID,
                ipTrackCancel as ITrackCancel, messages, node =>
                {
                    Point p = Data.Point(node);
                    foreach (var polygon in polygons)
                        if (polygon.Key.Covers(p)) return polygon.Value;
                    return null;
                });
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
            var raster = (IRaster)ipRaster;
            var props = (IRasterProps)ipRaster;
            var messages = ipMessage as IGPMessages;
            IEnvelope extent = props.Extent;
            int width = props.Width, height = props.Height;
            double cw = extent.Width / width, ch = extent.Height / height;
            var values = new object[height, width];
            IRasterCursor cursor = raster.CreateCursor();
            do
            {
                IPixelBlock block = cursor.PixelBlock;
                IPnt topLeft = cursor.TopLeft;
                if (block == null) break;
                for (int r = 0; r < block.Height; r++)
                    for (int c = 0; c < block.Width; c++)
                    {
                        int row = (int)topLeft.Y + r, col = (int)topLeft.X + c;
                        if (row < height && col < width) values[row, col] = block.GetVal(0, c, r);
                    }
            } while (cursor.Next());
            return UpdateArray((ITable)ipTargetTable, szTargetField, (IFeatureClass)ipNode2D, (ITable)ipCellIndexTable, nLayerID, nSPID,
                ipTrackCancel as ITrackCancel, messages, node =>
                {
                    int col = (int)Math.Floor((node.X - extent.XMin) / cw), row = (int)Math.Floor((extent.YMax - node.Y) / ch);
                    if (col < 0 || row < 0 || col >= width || row >= height) return null;
                    object v = values[row, col];
                    if (Data.IsNull(v)) return null;
                    return v;
                });
        }

        /// <summary>The value as the field's type takes it: a number for a numeric field.</summary>
        static object AsFieldType(ITable table, int idx, object value)
        {
            switch (table.Fields.get_Field(idx).Type)
            {
                case esriFieldType.esriFieldTypeInteger:
                case esriFieldType.esriFieldTypeSmallInteger:
                    return Data.Int(value);
                case esriFieldType.esriFieldTypeDouble:
                case esriFieldType.esriFieldTypeSingle:
                    return Data.Dbl(value);
                default:
                    return value;
            }
        }

        /// <summary>The CellIndex rows as IJ to {K, IJK} pairs.</summary>
        static Dictionary<int, List<int[]>> LayersOfCells(ITable cellIndex, int idxIJ, int idxIJK)
        {
            var map = new Dictionary<int, List<int[]>>();
            if (cellIndex == null) return map;
            if (idxIJ < 0) idxIJ = cellIndex.FindField("IJ");
            if (idxIJK < 0) idxIJK = cellIndex.FindField("IJK");
            int idxK = cellIndex.FindField("K");
            if (idxIJ < 0 || idxIJK < 0 || idxK < 0) return map;
            foreach (IRow row in Data.Rows(cellIndex))
            {
                int ij = Data.Int(row.get_Value(idxIJ));
                List<int[]> list;
                if (!map.TryGetValue(ij, out list)) map[ij] = list = new List<int[]>();
                list.Add(new[] { Data.Int(row.get_Value(idxK)), Data.Int(row.get_Value(idxIJK)) });
            }
            return map;
        }

        /// <summary>The IJK of a cell in a layer: from CellIndex, else by the numbering with the
        /// number of cells of a layer.</summary>
        static int CellIJK(Dictionary<int, List<int[]>> layersOfCells, int ij, int layer, int cellsPerLayer)
        {
            List<int[]> list;
            if (layersOfCells.TryGetValue(ij, out list))
                foreach (int[] kk in list)
                    if (kk[0] == layer) return kk[1];
            return (layer - 1) * cellsPerLayer + ij;
        }

        /// <summary>Lines, points or polygons to MODFLOW: one target row per feature and Cell2D
        /// cell it meets (a point: the first cell holding it), with the cell number, the
        /// feature's id and the length or area within the cell.</summary>
        static bool Overlay(Dimension kind, object a_InputFC, string szUniqueIDFld, object a_TargetTable, string szTargetField, int lLayerNum, int lActiveCells,
            object a_BasicTable, object a_CellIndexTable, object a_TrackCancel, object a_Message, int basic_idx_ijk, int basic_idx_ibound,
            int cellindex_idx_ij, int cellindex_idx_ijk, object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, object a_InputQF)
        {
            var input = (IFeatureClass)a_InputFC;
            var target = (ITable)a_TargetTable;
            var messages = a_Message as IGPMessages;
            var trackCancel = a_TrackCancel as ITrackCancel;
            int iId = Data.Field(input, szUniqueIDFld);
            if (iId < 0) return Data.Fail(messages, "The input features have no field " + szUniqueIDFld + ".");
            int iIJK = target.FindField("IJK"), iIJ = target.FindField("IJ");
            int iValue = kind == Dimension.Point ? -1 : Data.Field(target, szTargetField);
            if (kind != Dimension.Point && iValue < 0) return Data.Fail(messages, "The target table has no field " + szTargetField + ".");

            var cells = new List<KeyValuePair<int, Geometry>>();
            foreach (IFeature cell in Data.Features((IFeatureClass)a_Cell2DFC))
            {
                Geometry g = Data.Nts(cell.Shape);
                if (g != null) cells.Add(new KeyValuePair<int, Geometry>(Data.Int(cell.get_Value(cell2d_idx_ij)), g));
            }
            Dictionary<int, List<int[]>> layers = LayersOfCells(a_CellIndexTable as ITable, cellindex_idx_ij, cellindex_idx_ijk);
            Dictionary<int, IRow> basic = Data.ByKey(a_BasicTable as ITable, basic_idx_ijk);

            int written = 0;
            foreach (IFeature feature in Data.Features(input, a_InputQF as IQueryFilter))
            {
                if (trackCancel != null && !trackCancel.Continue()) return false;
                Geometry g = Data.Nts(feature.Shape);
                if (g == null) continue;
                object id = feature.get_Value(iId);
                foreach (var cell in cells)
                {
                    double measure = 0;
                    if (kind == Dimension.Point)
                    {
                        if (!cell.Value.Covers(g)) continue;
                    }
                    else
                    {
                        if (!cell.Value.Intersects(g)) continue;
                        Geometry part = cell.Value.Intersection(g);
                        measure = kind == Dimension.Curve ? part.Length : part.Area;
                        if (measure <= 0) continue;
                    }
                    int ijk = CellIJK(layers, cell.Key, lLayerNum, cells.Count);
                    IRow b;
                    if (lActiveCells == 1 && basic.TryGetValue(ijk, out b) && Data.Int(b.get_Value(basic_idx_ibound), 1) == 0) continue;
                    IRow row = target.CreateRow();
                    Data.Set(row, iIJK >= 0 ? iIJK : iIJ, iIJK >= 0 ? ijk : cell.Key);
                    Data.Set(row, target_sourceid, AsFieldType(target, target_sourceid, id));
                    if (iValue >= 0) row.set_Value(iValue, measure);
                    row.Store();
                    written++;
                    if (kind == Dimension.Point) break;
                }
            }
            Data.Message(messages, string.Format("{0} rows written.", written));
            return true;
        }

        /// <summary>MODFLOW array from polygons or a raster: the value at each Node2D point
        /// (null: none) into the target field of the table's rows of that cell (by IJ, or by the
        /// IJK of the layer, of every layer when 0), of the stress period when given; a cell
        /// without a row gets one.</summary>
        static bool UpdateArray(ITable table, string targetField, IFeatureClass node2D, ITable cellIndex, int layer, int spid,
            ITrackCancel trackCancel, IGPMessages messages, Func<Coordinate, object> valueAt)
        {
            int iTarget = Data.Field(table, targetField);
            if (iTarget < 0) return Data.Fail(messages, "The MODFLOW table has no field " + targetField + ".");
            int iIJ = table.FindField("IJ"), iIJK = table.FindField("IJK"), iSP = table.FindField("SPID");
            if (iIJ < 0 && iIJK < 0) return Data.Fail(messages, "The MODFLOW table has no IJ or IJK field.");
            if (spid > 0 && iSP < 0) return Data.Fail(messages, "The MODFLOW table has no SPID field.");
            int iKey = iIJK >= 0 ? iIJK : iIJ;
            int iNodeIJ = Data.Field(node2D, "IJ");
            if (iNodeIJ < 0) return Data.Fail(messages, "Node2D has no IJ field.");

            var nodes = new List<KeyValuePair<int, Coordinate>>();
            foreach (IFeature node in Data.Features(node2D))
            {
                Geometry g = Data.Nts(node.Shape);
                if (g != null) nodes.Add(new KeyValuePair<int, Coordinate>(Data.Int(node.get_Value(iNodeIJ)), g.Coordinate));
            }
            Dictionary<int, List<int[]>> layers = LayersOfCells(cellIndex, -1, -1);
            var rows = new Dictionary<int, List<IRow>>();
            foreach (IRow row in Data.Rows(table))
            {
                if (spid > 0 && Data.Int(row.get_Value(iSP)) != spid) continue;
                int key = Data.Int(row.get_Value(iKey));
                List<IRow> list;
                if (!rows.TryGetValue(key, out list)) rows[key] = list = new List<IRow>();
                list.Add(row);
            }

            int written = 0;
            foreach (var node in nodes)
            {
                if (trackCancel != null && !trackCancel.Continue()) return false;
                object value = valueAt(node.Value);
                if (value == null) continue;
                var keys = new List<int>();
                List<int[]> cellLayers;
                if (iIJK < 0) keys.Add(node.Key);
                else if (layer == 0 && layers.TryGetValue(node.Key, out cellLayers)) foreach (int[] kk in cellLayers) keys.Add(kk[1]);
                else keys.Add(CellIJK(layers, node.Key, Math.Max(layer, 1), nodes.Count));
                foreach (int key in keys)
                {
                    List<IRow> list;
                    if (!rows.TryGetValue(key, out list))
                    {
                        IRow row = table.CreateRow();
                        row.set_Value(iKey, key);
                        if (spid > 0) row.set_Value(iSP, spid);
                        list = new List<IRow> { row };
                    }
                    foreach (IRow row in list)
                    {
                        row.set_Value(iTarget, AsFieldType(table, iTarget, value));
                        row.Store();
                        written++;
                    }
                }
            }
            Data.Message(messages, string.Format("{0} rows written.", written));
            return true;
        }
    }
}
