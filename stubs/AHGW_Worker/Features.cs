// Stand-in for the native worker library AHGW_Worker.dll: the functions that build the MODFLOW
// grid tables and features (MODFLOW Analyst Features tools). Grid conventions of the callers:
// rows I = 1..NROW counted from the top, columns J = 1..NCOL, layers K = 1..NLAY;
// IJ = (I-1)*NCOL + J, IJK = (K-1)*NROW*NCOL + IJ. The origin is the lower-left corner of the
// grid (of cell NROW,1), the rows run along the x' axis turned counter-clockwise by the angle in
// degrees. DELR holds the NCOL column widths (along the rows), DELC the NROW row heights.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// DIS to Boundary: inserts into the boundary feature class the rectangle of the grid,
        /// sum of DELR by sum of DELC, at the origin and turned by the angle, and fills its
        /// ORIGINX, ORIGINY and ANGLE fields.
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Build Boundary Rectangle: inserts one rectangle polygon into the boundary feature
        /// class, lower-left corner at the origin, turned counter-clockwise by the angle, and
        /// fills its ORIGINX, ORIGINY, ANGLE, WIDTH and HEIGHT fields.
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Create MODFLOW Cell2D: inserts one polygon per cell of a layer (NROW*NCOL) into the
        /// Cell2D feature class and sets its IJ.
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Create MODFLOW Cell3D: one 3-D cell (the Cell2D footprint from top to bottom) per
        /// active cell of every layer, with its IJK. The top of layer 1 is TopElev; the top of a
        /// lower layer is the bottom of the one above (BotmElevCBD when that layer has a
        /// confining bed, LAYCBD not 0); the bottom is BotmElev. Each elevation is multiplied by
        /// its layer's multiplier in DISLayers; a cell is active where IBOUND times the layer's
        /// AM_IBOUND is not 0. The idx_ arguments are the field indexes in the tables passed.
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// Create MODFLOW Node3D: one 3-D point per active cell of every layer at the cell's
        /// centre, Z halfway between the cell's top and bottom (worked out as for
        /// fnCreateCell3D), with its IJK. The arguments are those of fnCreateCell3D, with the
        /// Node3D feature class (Z-aware points) first.
        /// </summary>
        public static bool fnCreateNode3D(ESRI.ArcGIS.Geodatabase.IFeatureClass ipNode3D, ESRI.ArcGIS.Geodatabase.ITable ipTopElevTable, ESRI.ArcGIS.Geodatabase.ITable ipBotmElevTable, ESRI.ArcGIS.Geodatabase.ITable ipDISLayersTable, ESRI.ArcGIS.Geodatabase.ITable ipBasicTable, ESRI.ArcGIS.Geodatabase.ITable ipBasicArrayMultTable, ESRI.ArcGIS.esriSystem.ITrackCancel ipTrackCancel, ESRI.ArcGIS.Geodatabase.IGPMessages ipMessage, double XOrigin, double YOrigin, double Angle, int nlayers, int nrows, int ncols, double[] row_width, double[] col_width, int idx_top_ijk, int idx_top_topelev, int idx_botm_ijk, int idx_botm_botmelev, int idx_botm_botmelevcbd, int idx_disl_layer, int idx_disl_laycbd, int idx_disl_amtopelev, int idx_disl_ambotmelev, int idx_disl_ambotmelevcbd, int idx_bas_ijk, int idx_bas_ibound, int idx_bam_layer, int idx_bam_amibound)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Create MODFLOW Node2D: one point per Cell2D polygon, at its centre, copying the
        /// cell's IJ.
        /// </summary>
        /// <param name="ipCell2D">The Cell2D feature class read.</param>
        /// <param name="ipNode">The Node2D feature class written.</param>
        /// <param name="ipTrackCancel">Cancel tracker of the run.</param>
        /// <param name="messages">Messages of the run.</param>
        public static bool fnCreateNodesFromCell2D(IFeatureClass ipCell2D, IFeatureClass ipNode, ITrackCancel ipTrackCancel, IGPMessages messages)
        {
            throw new NotImplementedException();
        }
    }
}
