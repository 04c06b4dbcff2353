// Stand-in for the native worker library AHGW_Worker.dll: the functions that build the MODFLOW
// grid tables and features (MODFLOW Analyst Features tools). Grid conventions of the callers:
// rows I = 1..NROW counted from the top, columns J = 1..NCOL, layers K = 1..NLAY;
// IJ = (I-1)*NCOL + J, IJK = (K-1)*NROW*NCOL + IJ. The origin is the lower-left corner of the
// grid (of cell NROW,1), the rows run along the x' axis turned counter-clockwise by the angle in
// degrees. DELR holds the NCOL column widths (along the rows), DELC the NROW row heights.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using NetTopologySuite.Geometries;
using IPoint = ESRI.ArcGIS.Geometry.IPoint;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Boundary to DIS: a uniform grid over the boundary polygon. Writes one DISVars row
        /// (NLAY, NROW, NCOL, ITMUNI, LENUNI) and the DELRC rows: NCOL rows "R" with Num 1..NCOL
        /// and the column width, NROW rows "C" with Num 1..NROW and the row height; the widths
        /// divide the boundary's extent in its own frame (origin and angle read from the
        /// boundary feature) evenly.
        /// </summary>
        /// <param name="pFC">The boundary feature class (one polygon).</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="szXField">Field of the boundary holding the origin x (the caller passes "ORIGINX").</param>
        /// <param name="szYField">Field holding the origin y ("ORIGINY").</param>
        /// <param name="szAngleField">Field holding the grid angle in degrees ("ANGLE").</param>
        /// <param name="nRows">Number of rows (NROW, at least 1).</param>
        /// <param name="nCols">Number of columns (NCOL, at least 1).</param>
        /// <param name="ipDISVarsTable">The DISVars table written.</param>
        /// <param name="ipDELRCTable">The DELRC table written.</param>
        /// <param name="nLayers">Number of layers (NLAY; 1 when the tool's parameter is empty).</param>
        /// <param name="nTimeUnit">MODFLOW time unit code ITMUNI (0-5).</param>
        /// <param name="nLengthUnit">MODFLOW length unit code LENUNI (0-3).</param>
        /// <param name="message">Messages of the run.</param>
        /// <returns>False on failure (the caller adds no error of its own).</returns>
        public static bool fnBoundaryToDIS(IFeatureClass pFC, ITrackCancel ipTrackCancel, string szXField, string szYField, string szAngleField, int nRows, int nCols, ITable ipDISVarsTable, ITable ipDELRCTable, int nLayers, int nTimeUnit, int nLengthUnit, IGPMessages message)
        {
            double x0, y0, angle, umin, umax, vmin, vmax;
            if (!BoundaryFrame(pFC, szXField, szYField, szAngleField, out x0, out y0, out angle, out umin, out umax, out vmin, out vmax, message))
                return false;
            if (nRows < 1 || nCols < 1) return Data.Fail(message, "The numbers of rows and columns must be at least 1.");
            var delr = new double[nCols];
            var delc = new double[nRows];
            // The sizes are rounded to a nanometre: the extent in the turned frame carries the
            // rounding of the turn.
            for (int j = 0; j < nCols; j++) delr[j] = Math.Round((umax - umin) / nCols, 9);
            for (int i = 0; i < nRows; i++) delc[i] = Math.Round((vmax - vmin) / nRows, 9);
            WriteDIS(ipDISVarsTable, ipDELRCTable, nLayers, delr, delc, nTimeUnit, nLengthUnit);
            Data.Message(message, string.Format("Grid of {0} rows, {1} columns, {2} layers written.", nRows, nCols, nLayers));
            return true;
        }

        /// <summary>
        /// Boundary to DIS Refine Points: like fnBoundaryToDIS, but the column widths and row
        /// heights vary: near each refine point the cell size is the point's base size, growing
        /// away from it by the point's bias factor up to the point's limit.
        /// </summary>
        /// <param name="pFC">The boundary feature class (one polygon).</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="szXField">Field of the boundary holding the origin x ("ORIGINX").</param>
        /// <param name="szYField">Field holding the origin y ("ORIGINY").</param>
        /// <param name="szAngleField">Field holding the grid angle in degrees ("ANGLE").</param>
        /// <param name="pRefineFC">The refine points (simple point feature class).</param>
        /// <param name="szBaseField">Field of the refine points: cell size at the point.</param>
        /// <param name="szBiasField">Field: growth factor of the cell size away from the point.</param>
        /// <param name="szLimitField">Field: largest cell size the growth reaches.</param>
        /// <param name="ipDISVarsTable">The DISVars table written.</param>
        /// <param name="ipDELRCTable">The DELRC table written.</param>
        /// <param name="nLayers">Number of layers (NLAY).</param>
        /// <param name="nTimeUnit">ITMUNI code.</param>
        /// <param name="nLengthUnit">LENUNI code.</param>
        /// <param name="message">Messages of the run.</param>
        public static bool fnBoundaryToDISRefine(IFeatureClass pFC, ITrackCancel ipTrackCancel, string szXField, string szYField, string szAngleField, IFeatureClass pRefineFC, string szBaseField, string szBiasField, string szLimitField, ITable ipDISVarsTable, ITable ipDELRCTable, Int32 nLayers, Int32 nTimeUnit, Int32 nLengthUnit, IGPMessages message)
        {
            double x0, y0, angle, umin, umax, vmin, vmax;
            if (!BoundaryFrame(pFC, szXField, szYField, szAngleField, out x0, out y0, out angle, out umin, out umax, out vmin, out vmax, message))
                return false;
            int iBase = Data.Field(pRefineFC, szBaseField), iBias = Data.Field(pRefineFC, szBiasField), iLimit = Data.Field(pRefineFC, szLimitField);
            if (iBase < 0 || iBias < 0 || iLimit < 0) return Data.Fail(message, "Could not find the fields of the refine points.");
            var grid = new MfGrid(x0, y0, angle, new double[0], new double[0]);
            var points = new List<double[]>();
            foreach (IFeature f in Data.Features(pRefineFC))
            {
                var pt = f.Shape as IPoint;
                if (pt == null || pt.IsEmpty) continue;
                double u, v, size = Data.Dbl(f.get_Value(iBase));
                grid.Local(pt.X, pt.Y, out u, out v);
                if (size <= 0) continue;
                double bias = Math.Max(1.0, Data.Dbl(f.get_Value(iBias), 1.0));
                double limit = Math.Max(size, Data.Dbl(f.get_Value(iLimit), size));
                points.Add(new[] { u, v, size, bias, limit });
            }
            if (points.Count == 0) return Data.Fail(message, "No refine point with a base size above 0.");
            double[] delr = Refine(umin, umax, points, 0);
            double[] delc = Refine(vmin, vmax, points, 1);
            System.Array.Reverse(delc);
            WriteDIS(ipDISVarsTable, ipDELRCTable, nLayers, delr, delc, nTimeUnit, nLengthUnit);
            Data.Message(message, string.Format("Grid of {0} rows, {1} columns, {2} layers written.", delc.Length, delr.Length, nLayers));
            return true;
        }

        /// <summary>
        /// DIS to Boundary: the boundary feature class gets the rectangle of the grid (in place of
        /// the features it held), sum of DELR by sum of DELC, at the origin and turned by the
        /// angle, with its ORIGINX, ORIGINY and ANGLE fields (and WIDTH, HEIGHT where it has them).
        /// </summary>
        /// <param name="ipDISVarsTable">DISVars table (NLAY, NROW, NCOL).</param>
        /// <param name="ipDELRCTable">DELRC table (Direction, Num, Width).</param>
        /// <param name="ipBoundaryFC">The boundary feature class written.</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="xorigin">Origin x (lower-left corner of the grid).</param>
        /// <param name="yorigin">Origin y.</param>
        /// <param name="angle">Grid angle in degrees, counter-clockwise (0-360).</param>
        /// <param name="message">Messages of the run.</param>
        public static bool fnDISToBoundary(ITable ipDISVarsTable, ITable ipDELRCTable, IFeatureClass ipBoundaryFC, ITrackCancel ipTrackCancel, double xorigin, double yorigin, double angle, IGPMessages message)
        {
            int iLay = Data.Field(ipDISVarsTable, "NLAY"), iRow = Data.Field(ipDISVarsTable, "NROW"), iCol = Data.Field(ipDISVarsTable, "NCOL");
            int nrow = -1, ncol = -1;
            foreach (IRow row in Data.Rows(ipDISVarsTable))
            {
                nrow = Data.Int(Data.Get(row, iRow), -1);
                ncol = Data.Int(Data.Get(row, iCol), -1);
            }
            if (nrow < 1 || ncol < 1) return Data.Fail(message, "Could not read the numbers of rows and columns from DISVars.");
            double[] delr, delc;
            ReadDELRC(ipDELRCTable, nrow, ncol, out delr, out delc);
            double width = 0, height = 0;
            foreach (double w in delr) width += w;
            foreach (double h in delc) height += h;
            if (width <= 0 || height <= 0) return Data.Fail(message, "The DELRC table gives no width or height.");
            Data.Clear((ITable)ipBoundaryFC);
            InsertRectangle(ipBoundaryFC, xorigin, yorigin, angle, width, height);
            Data.Message(message, string.Format("Boundary of {0} by {1} written.", width, height));
            return true;
        }

        /// <summary>
        /// Build Boundary Rectangle: the boundary feature class gets one rectangle polygon (in
        /// place of the features it held: a model has one boundary), lower-left corner at the
        /// origin, turned counter-clockwise by the angle, with its ORIGINX, ORIGINY, ANGLE, WIDTH
        /// and HEIGHT fields.
        /// </summary>
        /// <param name="ipBoundaryFC">The boundary feature class written.</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="xorigin">Origin x.</param>
        /// <param name="yorigin">Origin y.</param>
        /// <param name="angle">Angle in degrees (0-360).</param>
        /// <param name="width">Width along the rows (x' axis), above 0.</param>
        /// <param name="height">Height along the columns (y' axis), above 0.</param>
        /// <param name="message">Messages of the run.</param>
        public static bool fnBuildBoundaryRectangle(IFeatureClass ipBoundaryFC, ITrackCancel ipTrackCancel, double xorigin, double yorigin, double angle, double width, double height, IGPMessages message)
        {
            if (width <= 0 || height <= 0) return Data.Fail(message, "The width and height must be above 0.");
            Data.Clear((ITable)ipBoundaryFC);
            InsertRectangle(ipBoundaryFC, xorigin, yorigin, angle, width, height);
            return true;
        }

        /// <summary>
        /// Create MODFLOW Cell2D: the Cell2D feature class gets one polygon per cell of a layer
        /// (NROW*NCOL, in place of the cells it held) with its IJ (and I, J where it has them).
        /// </summary>
        /// <param name="pCell2D">The Cell2D feature class written.</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="XOrigin">Origin x, from the boundary.</param>
        /// <param name="YOrigin">Origin y.</param>
        /// <param name="Angle">Grid angle in degrees.</param>
        /// <param name="nlayers">NLAY from DISVars.</param>
        /// <param name="nrows">NROW.</param>
        /// <param name="ncols">NCOL.</param>
        /// <param name="row_width">DELR: the NCOL column widths (DELRC rows "R").</param>
        /// <param name="col_width">DELC: the NROW row heights (DELRC rows "C").</param>
        /// <param name="message">Messages of the run.</param>
        public static bool fnBuildCell2DFeatures(IFeatureClass pCell2D, ITrackCancel ipTrackCancel, double XOrigin, double YOrigin, double Angle, int nlayers, int nrows, int ncols, double[] row_width, double[] col_width, IGPMessages message)
        {
            if (nrows < 1 || ncols < 1 || row_width == null || col_width == null || row_width.Length < ncols || col_width.Length < nrows)
                return Data.Fail(message, "The grid sizes do not match the numbers of rows and columns.");
            var grid = new MfGrid(XOrigin, YOrigin, Angle, Take(row_width, ncols), Take(col_width, nrows));
            int iIJ = Data.Field(pCell2D, "IJ"), iI = Data.Field(pCell2D, "I"), iJ = Data.Field(pCell2D, "J");
            Data.Clear((ITable)pCell2D);
            for (int i = 1; i <= nrows; i++)
            {
                for (int j = 1; j <= ncols; j++)
                {
                    if (ipTrackCancel != null && !ipTrackCancel.Continue()) return false;
                    IFeature f = pCell2D.CreateFeature();
                    f.Shape = Data.Shape(Data.Polygon(grid.CellRing(i, j)), pCell2D);
                    Data.Set(f, iIJ, MfGrid.IJ(i, j, ncols));
                    Data.Set(f, iI, i);
                    Data.Set(f, iJ, j);
                    f.Store();
                }
            }
            Data.Message(message, string.Format("{0} cells written.", nrows * ncols));
            return true;
        }

        /// <summary>
        /// Create MODFLOW Cell3D: one 3-D cell (the Cell2D footprint from top to bottom) per
        /// active cell of every layer, with its IJK. The top of layer 1 is TopElev; the top of a
        /// lower layer is the bottom of the one above (BotmElevCBD when that layer has a
        /// confining bed, LAYCBD not 0); the bottom is BotmElev. Each elevation is multiplied by
        /// its layer's multiplier in DISLayers; a cell is active where IBOUND times the layer's
        /// AM_IBOUND is not 0. The idx_ arguments are the field indexes in the tables passed. The
        /// cells replace the features the class held.
        /// </summary>
        /// <param name="ipCell3D">The Cell3D feature class written (Z-aware).</param>
        /// <param name="ipTopElevTable">TopElev table (IJK, TopElev).</param>
        /// <param name="ipBotmElevTable">BotmElev table (IJK, BotmElev, BotmElevCBD).</param>
        /// <param name="ipDISLayersTable">DISLayers table (Layer, LAYCBD, AM_TopElev, AM_BotmElev, AM_BotmElevCBD).</param>
        /// <param name="ipBasicTable">Basic table (IJK, IBOUND).</param>
        /// <param name="ipBasicArrayMultTable">BasicArrayMult table (Layer, AM_IBOUND).</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="ipMessage">Messages of the run.</param>
        /// <param name="XOrigin">Origin x, from the boundary.</param>
        /// <param name="YOrigin">Origin y.</param>
        /// <param name="Angle">Grid angle in degrees.</param>
        /// <param name="nlayers">NLAY.</param>
        /// <param name="nrows">NROW.</param>
        /// <param name="ncols">NCOL.</param>
        /// <param name="row_width">DELR (NCOL widths).</param>
        /// <param name="col_width">DELC (NROW heights).</param>
        /// <param name="idx_top_ijk">TopElev.IJK.</param>
        /// <param name="idx_top_topelev">TopElev.TopElev.</param>
        /// <param name="idx_botm_ijk">BotmElev.IJK.</param>
        /// <param name="idx_botm_botmelev">BotmElev.BotmElev.</param>
        /// <param name="idx_botm_botmelevcbd">BotmElev.BotmElevCBD.</param>
        /// <param name="idx_disl_layer">DISLayers.Layer.</param>
        /// <param name="idx_disl_laycbd">DISLayers.LAYCBD.</param>
        /// <param name="idx_disl_amtopelev">DISLayers.AM_TopElev.</param>
        /// <param name="idx_disl_ambotmelev">DISLayers.AM_BotmElev.</param>
        /// <param name="idx_disl_ambotmelevcbd">DISLayers.AM_BotmElevCBD.</param>
        /// <param name="idx_bas_ijk">Basic.IJK.</param>
        /// <param name="idx_bas_ibound">Basic.IBOUND.</param>
        /// <param name="idx_bam_layer">BasicArrayMult.Layer.</param>
        /// <param name="idx_bam_amibound">BasicArrayMult.AM_IBOUND.</param>
        public static bool fnCreateCell3D(IFeatureClass ipCell3D, ITable ipTopElevTable, ITable ipBotmElevTable, ITable ipDISLayersTable, ITable ipBasicTable, ITable ipBasicArrayMultTable, ITrackCancel ipTrackCancel, IGPMessages ipMessage, double XOrigin, double YOrigin, double Angle, int nlayers, int nrows, int ncols, double[] row_width, double[] col_width, int idx_top_ijk, int idx_top_topelev, int idx_botm_ijk, int idx_botm_botmelev, int idx_botm_botmelevcbd, int idx_disl_layer, int idx_disl_laycbd, int idx_disl_amtopelev, int idx_disl_ambotmelev, int idx_disl_ambotmelevcbd, int idx_bas_ijk, int idx_bas_ibound, int idx_bam_layer, int idx_bam_amibound)
        {
            var grid = new MfGrid(XOrigin, YOrigin, Angle, Take(row_width, ncols), Take(col_width, nrows));
            List<double[]> cells;
            if (!ActiveCells(ipTopElevTable, ipBotmElevTable, ipDISLayersTable, ipBasicTable, ipBasicArrayMultTable, nlayers, nrows, ncols,
                idx_top_ijk, idx_top_topelev, idx_botm_ijk, idx_botm_botmelev, idx_botm_botmelevcbd, idx_disl_layer, idx_disl_laycbd,
                idx_disl_amtopelev, idx_disl_ambotmelev, idx_disl_ambotmelevcbd, idx_bas_ijk, idx_bas_ibound, idx_bam_layer, idx_bam_amibound,
                ipMessage, out cells))
                return false;
            int iIJK = Data.Field(ipCell3D, "IJK");
            Data.Clear((ITable)ipCell3D);
            foreach (double[] c in cells)
            {
                if (ipTrackCancel != null && !ipTrackCancel.Continue()) return false;
                IFeature f = ipCell3D.CreateFeature();
                f.Shape = Data.Shape(Solid(grid.CellRing((int)c[0], (int)c[1]), c[3], c[4]), ipCell3D);
                Data.Set(f, iIJK, MfGrid.IJK((int)c[0], (int)c[1], (int)c[2], nrows, ncols));
                f.Store();
            }
            Data.Message(ipMessage, string.Format("{0} active cells written.", cells.Count));
            return true;
        }

        /// <summary>
        /// Create MODFLOW Node3D: one 3-D point per active cell of every layer at the cell's
        /// centre, Z halfway between the cell's top and bottom (worked out as for
        /// fnCreateCell3D), with its IJK. The arguments are those of fnCreateCell3D, with the
        /// Node3D feature class (Z-aware points) first.
        /// </summary>
        public static bool fnCreateNode3D(ESRI.ArcGIS.Geodatabase.IFeatureClass ipNode3D, ESRI.ArcGIS.Geodatabase.ITable ipTopElevTable, ESRI.ArcGIS.Geodatabase.ITable ipBotmElevTable, ESRI.ArcGIS.Geodatabase.ITable ipDISLayersTable, ESRI.ArcGIS.Geodatabase.ITable ipBasicTable, ESRI.ArcGIS.Geodatabase.ITable ipBasicArrayMultTable, ESRI.ArcGIS.esriSystem.ITrackCancel ipTrackCancel, ESRI.ArcGIS.Geodatabase.IGPMessages ipMessage, double XOrigin, double YOrigin, double Angle, int nlayers, int nrows, int ncols, double[] row_width, double[] col_width, int idx_top_ijk, int idx_top_topelev, int idx_botm_ijk, int idx_botm_botmelev, int idx_botm_botmelevcbd, int idx_disl_layer, int idx_disl_laycbd, int idx_disl_amtopelev, int idx_disl_ambotmelev, int idx_disl_ambotmelevcbd, int idx_bas_ijk, int idx_bas_ibound, int idx_bam_layer, int idx_bam_amibound)
        {
            var grid = new MfGrid(XOrigin, YOrigin, Angle, Take(row_width, ncols), Take(col_width, nrows));
            List<double[]> cells;
            if (!ActiveCells(ipTopElevTable, ipBotmElevTable, ipDISLayersTable, ipBasicTable, ipBasicArrayMultTable, nlayers, nrows, ncols,
                idx_top_ijk, idx_top_topelev, idx_botm_ijk, idx_botm_botmelev, idx_botm_botmelevcbd, idx_disl_layer, idx_disl_laycbd,
                idx_disl_amtopelev, idx_disl_ambotmelev, idx_disl_ambotmelevcbd, idx_bas_ijk, idx_bas_ibound, idx_bam_layer, idx_bam_amibound,
                ipMessage, out cells))
                return false;
            int iIJK = Data.Field(ipNode3D, "IJK");
            Data.Clear((ITable)ipNode3D);
            foreach (double[] c in cells)
            {
                if (ipTrackCancel != null && !ipTrackCancel.Continue()) return false;
                Coordinate centre = grid.CellCentre((int)c[0], (int)c[1]);
                centre.Z = (c[3] + c[4]) / 2;
                IFeature f = ipNode3D.CreateFeature();
                f.Shape = Data.Shape(Data.Point(centre), ipNode3D);
                Data.Set(f, iIJK, MfGrid.IJK((int)c[0], (int)c[1], (int)c[2], nrows, ncols));
                f.Store();
            }
            Data.Message(ipMessage, string.Format("{0} active nodes written.", cells.Count));
            return true;
        }

        /// <summary>
        /// Create MODFLOW Node2D: one point per Cell2D polygon, at its centre, copying the
        /// cell's IJ (in place of the nodes the class held).
        /// </summary>
        /// <param name="ipCell2D">The Cell2D feature class read.</param>
        /// <param name="ipNode">The Node2D feature class written.</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="messages">Messages of the run.</param>
        public static bool fnCreateNodesFromCell2D(IFeatureClass ipCell2D, IFeatureClass ipNode, ITrackCancel ipTrackCancel, IGPMessages messages)
        {
            int iCellIJ = Data.Field(ipCell2D, "IJ"), iNodeIJ = Data.Field(ipNode, "IJ");
            if (iCellIJ < 0) return Data.Fail(messages, "Cell2D has no IJ field.");
            var centres = new List<KeyValuePair<object, Coordinate>>();
            foreach (IFeature cell in Data.Features(ipCell2D))
            {
                Geometry g = Data.Nts(cell.Shape);
                if (g == null) continue;
                Point c = g.Centroid;
                centres.Add(new KeyValuePair<object, Coordinate>(cell.get_Value(iCellIJ), new CoordinateZ(c.X, c.Y, 0)));
            }
            Data.Clear((ITable)ipNode);
            foreach (var centre in centres)
            {
                if (ipTrackCancel != null && !ipTrackCancel.Continue()) return false;
                IFeature f = ipNode.CreateFeature();
                f.Shape = Data.Shape(Data.Point(centre.Value), ipNode);
                Data.Set(f, iNodeIJ, centre.Key);
                f.Store();
            }
            Data.Message(messages, string.Format("{0} nodes written.", centres.Count));
            return true;
        }

        /// <summary>The boundary's origin and angle (fields of its last feature) and the extent
        /// of its polygon in the grid frame of that origin and angle.</summary>
        static bool BoundaryFrame(IFeatureClass pFC, string xField, string yField, string angleField, out double x0, out double y0, out double angle,
            out double umin, out double umax, out double vmin, out double vmax, IGPMessages message)
        {
            x0 = y0 = angle = umin = umax = vmin = vmax = 0;
            int ix = Data.Field(pFC, xField), iy = Data.Field(pFC, yField), ia = Data.Field(pFC, angleField);
            if (ix < 0 || iy < 0 || ia < 0) return Data.Fail(message, "Could not find the origin and angle fields of the boundary.");
            Geometry shape = null;
            foreach (IFeature f in Data.Features(pFC))
            {
                x0 = Data.Dbl(f.get_Value(ix));
                y0 = Data.Dbl(f.get_Value(iy));
                angle = Data.Dbl(f.get_Value(ia));
                shape = Data.Nts(f.Shape);
            }
            if (shape == null) return Data.Fail(message, "The boundary holds no polygon.");
            var grid = new MfGrid(x0, y0, angle, new double[0], new double[0]);
            umin = vmin = double.MaxValue;
            umax = vmax = double.MinValue;
            foreach (Coordinate c in shape.Coordinates)
            {
                double u, v;
                grid.Local(c.X, c.Y, out u, out v);
                umin = Math.Min(umin, u); umax = Math.Max(umax, u);
                vmin = Math.Min(vmin, v); vmax = Math.Max(vmax, v);
            }
            if (umax - umin <= 0 || vmax - vmin <= 0) return Data.Fail(message, "The boundary polygon has no area.");
            return true;
        }

        /// <summary>Writes the one row of DISVars (its first row, keeping the fields not written
        /// here such as the reference time, the others deleted) and replaces the rows of DELRC
        /// (NCOL rows "R", NROW rows "C").</summary>
        static void WriteDIS(ITable dis, ITable delrc, int nlay, double[] delr, double[] delc, int itmuni, int lenuni)
        {
            IRow row = null;
            foreach (IRow existing in Data.Rows(dis))
            {
                if (row == null) row = existing;
                else existing.Delete();
            }
            if (row == null) row = dis.CreateRow();
            Data.Set(row, Data.Field(dis, "NLAY"), nlay);
            Data.Set(row, Data.Field(dis, "NROW"), delc.Length);
            Data.Set(row, Data.Field(dis, "NCOL"), delr.Length);
            Data.Set(row, Data.Field(dis, "ITMUNI"), itmuni);
            Data.Set(row, Data.Field(dis, "LENUNI"), lenuni);
            row.Store();
            Data.Clear(delrc);
            int iDir = Data.Field(delrc, "Direction"), iNum = Data.Field(delrc, "Num"), iWid = Data.Field(delrc, "Width");
            for (int n = 0; n < delr.Length + delc.Length; n++)
            {
                bool r = n < delr.Length;
                IRow d = delrc.CreateRow();
                Data.Set(d, iDir, r ? "R" : "C");
                Data.Set(d, iNum, r ? n + 1 : n - delr.Length + 1);
                Data.Set(d, iWid, r ? delr[n] : delc[n - delr.Length]);
                d.Store();
            }
        }

        /// <summary>DELR (NCOL) and DELC (NROW) from the DELRC rows.</summary>
        static void ReadDELRC(ITable delrc, int nrow, int ncol, out double[] delr, out double[] delc)
        {
            delr = new double[ncol];
            delc = new double[nrow];
            int iDir = Data.Field(delrc, "Direction"), iNum = Data.Field(delrc, "Num"), iWid = Data.Field(delrc, "Width");
            foreach (IRow row in Data.Rows(delrc))
            {
                string dir = Convert.ToString(Data.Get(row, iDir)).Trim().ToUpperInvariant();
                int num = Data.Int(Data.Get(row, iNum));
                double width = Data.Dbl(Data.Get(row, iWid));
                if (dir == "R" && num >= 1 && num <= ncol) delr[num - 1] = width;
                else if (dir == "C" && num >= 1 && num <= nrow) delc[num - 1] = width;
            }
        }

        /// <summary>Inserts the rectangle with its lower-left corner at the origin, turned by the
        /// angle, and fills the origin, angle and size fields the class has.</summary>
        static void InsertRectangle(IFeatureClass fc, double x0, double y0, double angle, double width, double height)
        {
            var grid = new MfGrid(x0, y0, angle, new double[0], new double[0]);
            IFeature f = fc.CreateFeature();
            f.Shape = Data.Shape(Data.Polygon(grid.Ring(0, width, 0, height)), fc);
            Data.Set(f, Data.Field(fc, "ORIGINX"), x0);
            Data.Set(f, Data.Field(fc, "ORIGINY"), y0);
            Data.Set(f, Data.Field(fc, "ANGLE"), angle);
            Data.Set(f, Data.Field(fc, "WIDTH"), width);
            Data.Set(f, Data.Field(fc, "HEIGHT"), height);
            f.Store();
        }

        static double[] Take(double[] values, int n)
        {
            var r = new double[Math.Max(n, 0)];
            if (values != null) System.Array.Copy(values, r, Math.Min(r.Length, values.Length));
            return r;
        }

        /// <summary>The cell sizes from a to b along one axis of the grid frame (0: u, 1: v):
        /// at each refine point {u, v, base, bias, limit} the base size, growing away from it by
        /// the bias factor, capped at the limit; the smallest size any point asks wins.</summary>
        static double[] Refine(double a, double b, List<double[]> points, int axis)
        {
            var sizes = new List<double>();
            double x = a, cap = double.MaxValue;
            foreach (double[] p in points) cap = Math.Min(cap, p[4]);
            while (b - x > 1e-9 * (b - a))
            {
                double s = double.MaxValue;
                foreach (double[] p in points)
                {
                    double pos = p[axis], size = p[2], bias = p[3], limit = p[4];
                    double h = x >= pos ? size + (bias - 1) * (x - pos) : Math.Max(size, (size + (bias - 1) * (pos - x)) / bias);
                    s = Math.Min(s, Math.Min(limit, h));
                }
                if (x + s > b)
                {
                    // The last cell takes what is left; a sliver joins the cell before it where
                    // that stays within the limit.
                    double rest = b - x;
                    if (sizes.Count > 0 && rest < 0.5 * sizes[sizes.Count - 1] && sizes[sizes.Count - 1] + rest <= cap) sizes[sizes.Count - 1] += rest;
                    else sizes.Add(rest);
                    break;
                }
                sizes.Add(s);
                x += s;
            }
            return sizes.ToArray();
        }

        /// <summary>The closed solid of a cell: its bottom, top and side faces.</summary>
        static Geometry Solid(Coordinate[] ring, double top, double bottom)
        {
            var faces = new List<Polygon>();
            Func<Coordinate, double, Coordinate> at = (c, z) => new CoordinateZ(c.X, c.Y, z);
            var low = new Coordinate[ring.Length];
            var high = new Coordinate[ring.Length];
            for (int n = 0; n < ring.Length; n++) { low[n] = at(ring[n], bottom); high[n] = at(ring[ring.Length - 1 - n], top); }
            faces.Add(Data.Polygon(low));
            faces.Add(Data.Polygon(high));
            for (int n = 0; n < ring.Length - 1; n++)
                faces.Add(Data.Polygon(new[] { at(ring[n], bottom), at(ring[n], top), at(ring[n + 1], top), at(ring[n + 1], bottom), at(ring[n], bottom) }));
            return Data.Geometries.CreateMultiPolygon(faces.ToArray());
        }

        /// <summary>The active cells {i, j, k, top, bottom} of the grid: the top of layer 1 is
        /// TopElev, of a lower layer the bottom of the one above (of its confining bed where it
        /// has one); each elevation times its layer's multiplier; active where IBOUND times the
        /// layer's AM_IBOUND is not 0.</summary>
        static bool ActiveCells(ITable top, ITable botm, ITable layers, ITable basic, ITable basicMult, int nlay, int nrow, int ncol,
            int top_ijk, int top_topelev, int botm_ijk, int botm_botmelev, int botm_botmelevcbd, int disl_layer, int disl_laycbd,
            int disl_amtop, int disl_ambotm, int disl_ambotmcbd, int bas_ijk, int bas_ibound, int bam_layer, int bam_amibound,
            IGPMessages message, out List<double[]> cells)
        {
            cells = new List<double[]>();
            if (nlay < 1 || nrow < 1 || ncol < 1) return Data.Fail(message, "The grid has no cells.");
            Dictionary<int, IRow> tops = Data.ByKey(top, top_ijk), botms = Data.ByKey(botm, botm_ijk), lays = Data.ByKey(layers, disl_layer),
                bas = Data.ByKey(basic, bas_ijk), mults = Data.ByKey(basicMult, bam_layer);
            Func<Dictionary<int, IRow>, int, int, double, double> value = (map, key, idx, otherwise) =>
            {
                IRow row;
                return map.TryGetValue(key, out row) ? Data.Dbl(Data.Get(row, idx), otherwise) : otherwise;
            };
            for (int i = 1; i <= nrow; i++)
            {
                for (int j = 1; j <= ncol; j++)
                {
                    int ij = MfGrid.IJ(i, j, ncol);
                    if (!tops.ContainsKey(ij)) return Data.Fail(message, "TopElev has no row for IJK " + ij + ".");
                    double cellTop = value(tops, ij, top_topelev, 0) * value(lays, 1, disl_amtop, 1);
                    for (int k = 1; k <= nlay; k++)
                    {
                        int ijk = MfGrid.IJK(i, j, k, nrow, ncol);
                        if (!botms.ContainsKey(ijk)) return Data.Fail(message, "BotmElev has no row for IJK " + ijk + ".");
                        double cellBottom = value(botms, ijk, botm_botmelev, 0) * value(lays, k, disl_ambotm, 1);
                        double ibound = value(bas, ijk, bas_ibound, 1) * value(mults, k, bam_amibound, 1);
                        if (ibound != 0) cells.Add(new double[] { i, j, k, cellTop, cellBottom });
                        cellTop = value(lays, k, disl_laycbd, 0) != 0
                            ? value(botms, ijk, botm_botmelevcbd, 0) * value(lays, k, disl_ambotmcbd, 1)
                            : cellBottom;
                    }
                }
            }
            return true;
        }
    }
}
