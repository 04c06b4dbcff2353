using System;
using System.Windows.Forms;
using System.Collections;

using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Display;

namespace ArcHydroGW.ArcHydro.FlowDirection
{
    /// <summary>
    /// Defines a class for displaying flow direction arrows
    /// </summary>
    class FlowDirectionEngine
    {
        /// <summary>
        /// The layer name is the key used to find and delete arrows from the previous run.
        /// </summary>
        private const string GRAPHICS_LAYER = "AHGW_FlowDirection";
        private IApplication m_application;
        private IGraphicsLayer m_glay;
        private IRasterLayer m_rlay;
        private IPnt m_cellSize;
        private IPnt m_min;
        private IPnt m_max;
        private double m_aveCellSize;
        private double m_size;
        private System.Collections.Hashtable m_NODATA; //values to omit (NODATA)
        private int m_spacing;
        private double m_length;
        private bool m_bSpecifiedLength;
        private ISpatialReference m_pRasterSpatialRef;

        /// <summary>
        /// Constructor for FlowDirectionEngine class
        /// </summary>
        /// <param name="a_app">IApplication object</param>
        public FlowDirectionEngine(IApplication a_app)
        {
            m_application = a_app;
            m_pRasterSpatialRef = null;
        }

        /// <summary>
        /// Destructor for FlowDirectionEngine class
        /// </summary>
        ~FlowDirectionEngine()
        {
            // The application object is shared with the form and the command that passed it in,
            // so only this reference is dropped.
            if (m_application != null)
                m_application = null;
        }

        /// <summary>
        /// Property for spacing of flow direction arrows
        /// </summary>
        public int Spacing
        {
            get { return m_spacing; }
            set { m_spacing = value; }
        }

        /// <summary>
        /// Property for length of arrows
        /// </summary>
        public double Length
        {
            get { return m_length; }
            set { m_length = value; }
        }

        /// <summary>
        /// Property for whether arrow length is user-specified
        /// </summary>
        public bool SpecifiedLength
        {
            get { return m_bSpecifiedLength; }
            set { m_bSpecifiedLength = value; }
        }

        /// <summary>
        /// Property for size of arrow symbology
        /// </summary>
        public double SymbolSize
        {
            get { return m_size; }
            set { m_size = value; }
        }

        /// <summary>
        /// Public method to run Flow Direction
        /// </summary>
        public void Execute()
        {
            //delete current flow direction arrows and create new arrows
            DeleteCurrentAndCreateNewGraphicsLayer();
            //see if we were successful
            if (m_glay == null)
                return;

            //get raster for analysis
            GetRasterLayer();

            //see if we were successful
            if (m_rlay == null)
                return;

            // Cursor 2 is shown while the raster loop runs and is reset to 0 afterwards; an
            // exception in between leaves it unchanged.
            IMouseCursor pMouseCursor = new MouseCursorClass();
            pMouseCursor.SetCursor(2);

            //get raster information
            GetRasterProps();

            LoopThroughRaster();
            
            //make sure to refresh the view   
            RedrawMap();
            pMouseCursor.SetCursor(0);

        }

        /// <summary>
        /// Public method to redraw the map
        /// </summary>
        public void RedrawMap()
        {
            IMxDocument md = m_application.Document as IMxDocument;
            IActiveView pActiveView = md.ActiveView;
			if (pActiveView == null) {
				return;
			}
            pActiveView.Refresh();
			Marshal.ReleaseComObject(md);
        }
        
        /// <summary>
        /// Private method to get parameters of raster
        /// </summary>
        private void GetRasterProps()
        {
            IRasterProps pRasterProps = m_rlay.Raster as IRasterProps;

            if (m_min == null)
                m_min = new PntClass();

            if (m_max == null)
                m_max = new PntClass();

            m_min.X = pRasterProps.Extent.XMin;
            m_min.Y = pRasterProps.Extent.YMin;
            m_max.X = pRasterProps.Extent.XMax;
            m_max.Y = pRasterProps.Extent.YMax;

            m_cellSize = pRasterProps.MeanCellSize();

            //get "null" values
            if (m_NODATA == null)
                m_NODATA = new System.Collections.Hashtable();

            // Clearing is required because the same table is reused across runs and Add throws on
            // a key already present.
            m_NODATA.Clear();

            object oNoDataValues = pRasterProps.NoDataValue;
            System.Array oArray = oNoDataValues as System.Array;
            // Every NODATA value becomes a hashtable key so that ComputeDir can test cells with
            // ContainsKey; a duplicate value in the array would throw on Add.
            foreach (object oValue in oArray)
                m_NODATA.Add(System.Convert.ToDouble(oValue), 0);

            //get spatial reference of raster dataset
            IGeoDataset pGeoDataset = (IGeoDataset)m_rlay;

            m_pRasterSpatialRef = pGeoDataset.SpatialReference;

            //determine if the cell size is the same
            FixCellSize();

            //get average cell size
            m_aveCellSize = GetAveCellSize();
        }

        /// <summary>
        /// Private method to make the cell width and height equal
        /// </summary>
        private void FixCellSize()
        {
            // Both dimensions are forced to the larger size, so a 10 by 20 cell is treated as 20
            // by 20 for gradients, placement and length.
            if (m_cellSize.X > m_cellSize.Y)
                m_cellSize.Y = m_cellSize.X; //cell height may not be the same as width
            else
            {
                if (m_cellSize.Y > m_cellSize.X)
                    m_cellSize.X = m_cellSize.Y; //cell width may not be the same as height
            }
        }

        /// <summary>
        /// Private method for getting average cell size
        /// </summary>
        /// <returns></returns>
        private double GetAveCellSize()
        {
            // For an already squared cell this is just the cell width, since FixCellSize made X
            // and Y equal.
            double dAveCellSize = (m_cellSize.X + m_cellSize.Y) / 2;

            IMxDocument md = (IMxDocument)m_application.Document;
            IMap pMap = md.FocusMap;
			if (pMap == null) {
				return dAveCellSize;
			}
            ISpatialReference pMapSpatialRef = pMap.SpatialReference;
            // This is a reference comparison of COM objects, so two equal but distinct spatial
            // references still go through the projection below.
            if (pMapSpatialRef == m_pRasterSpatialRef)
            {
                return dAveCellSize;
            }

            // The on-map cell size is measured as the projected distance across one cell along the
            // top edge; for example start (0,100) and end (30,100) projecting to a 30 unit
            // separation gives 30.
            IPoint pStartPoint = new PointClass();
            IPoint pEndPoint = new PointClass();
            pStartPoint.X = m_min.X;
            pStartPoint.Y = m_max.Y;
            pStartPoint.SpatialReference = m_pRasterSpatialRef;
            pEndPoint.X = m_min.X + m_cellSize.X;
            pEndPoint.Y = m_max.Y;
            pEndPoint.SpatialReference = m_pRasterSpatialRef;

            pStartPoint.Project(pMapSpatialRef);
            pEndPoint.Project(pMapSpatialRef);

            dAveCellSize = Math.Sqrt(
                Math.Pow(pEndPoint.X - pStartPoint.X, 2) + 
                Math.Pow(pEndPoint.Y - pStartPoint.Y, 2));

			Marshal.ReleaseComObject(md);

            return dAveCellSize;
        }

        /// <summary>
        /// Private method to loop through raster and get values
        /// </summary>
        private void LoopThroughRaster()
        {
            IRaster pRaster = m_rlay.Raster;
            IRasterCursor pCursor = pRaster.CreateCursor();

            IPoint pLocation = new PointClass();

            int row;
            int col;

            //for ArcGIS 9.x, all Command's Execute function calls other 
            //Execute functions.  Keep track of post-processing separately.
            bool dPost_DrawArrow = true;

            //get row count (vertical axis)
            int rows = m_rlay.RowCount;

            //get column count (horizontal axis)
            int cols = m_rlay.ColumnCount;

            //length of arrow -- arrowspacing != length
            double dLength;
            // An automatic length spans the arrow spacing, so a 30 unit cell with a spacing of 4
            // gives arrows 120 units long.
            if (m_bSpecifiedLength)
                dLength = m_length;
            else
                dLength = m_aveCellSize * m_spacing;

            //raster values and row status
            double[,] dRasterValues = new double[3, pCursor.PixelBlock.Width];

            // Rows are stepped by the spacing, so with a spacing of 3 only rows 0, 3, 6 and so on
            // get an arrow; GetPixels must be called for each visited row in ascending order
            // because it advances the forward-only cursor.
            for (row = 0; row < rows; row += m_spacing)
            {
                GetPixels(row, dRasterValues, pCursor);

                for (col = 0; col < cols; col += m_spacing)
                {
                    // ComputeDir sets the flag to false for NODATA centres and flat cells, which
                    // suppresses the arrow there.
                    double dDirection = ComputeDir(row, col, dRasterValues, ref dPost_DrawArrow);

                    if (dPost_DrawArrow)
                    {
                        GetMapCoordFromRasterIndices(row, col, pLocation);

                        // The tail call replaces pLocation with the tail's end point, so the head
                        // is drawn at the tip; the point object is then reused for the next cell.
                        AddArrowTailToLayer(dDirection,           //(angle) 
                                            m_size,                   //size
                                            ref pLocation,           //location
                                            dLength);                //arrow length
                        AddArrowHeadToLayer(dDirection, m_size, pLocation); //arrow head
                    }
                }
            }
        }

        /// <summary>
        /// Private method to update pixel values
        /// </summary>
        /// <param name="a_row"></param>
        /// <param name="a_dRasterValues"></param>
        /// <param name="a_pRasterCursor"></param>
        private void GetPixels(int a_row, double[,] a_dRasterValues, IRasterCursor a_pRasterCursor)
        {
            object oCellGridValue;
            int row, col;

            // The row index is made local to the current pixel block by subtracting the block's
            // top row, so a value at or past the block height means the cursor has to move to the
            // next block.
            int iLocRow = a_row - Convert.ToInt32(a_pRasterCursor.TopLeft.Y);
            // The shift path is only valid when the previous call loaded the row directly above,
            // which holds only for a spacing of one; any larger spacing reloads all three rows.
            if (m_spacing == 1 && a_row > 0)
            {
                //the raster is already loaded from the previous row
                //so two cell blocks can be "moved" from their previous
                //position (row) to one row above.

                for (row = 0; row < 2; row++)
                {
                    for (col = 0; col < a_pRasterCursor.PixelBlock.Width; col++)
                    {
                        a_dRasterValues[row, col] = a_dRasterValues[row + 1, col];
                    }
                }

                //get new row: the one below the centre
                if (++iLocRow >= a_pRasterCursor.PixelBlock.Height)
                {
                    a_pRasterCursor.Next();
                    iLocRow = 0;
                }

                //this is the new row of values in the raster
                for (row = 0; row < a_pRasterCursor.PixelBlock.Width; row++)
                {
                    // The band 0 value is read at column "row", in the row below the centre; the
                    // loop variable named row walks across columns here.
                    oCellGridValue = a_pRasterCursor.PixelBlock.GetVal(0, row, iLocRow);
                    // A missing pixel value is replaced with a NODATA key so that ComputeDir skips
                    // it through the hashtable lookup.
                    if (oCellGridValue == null)
                        oCellGridValue = GetNODATAObject();
                    a_dRasterValues[2, row] = System.Convert.ToDouble(oCellGridValue);
                }
                return;
            }
            else
            {
                //get new "center"
                //       N
                //start | O
                //       S

                int iStartRaster = iLocRow - 1; //north cell

                //go to the north cell
                for (row = 0; row < 3; row++)
                {
                    if (iStartRaster >= 0)
                    {
                        // When the north, centre or south row falls past the current block, the
                        // cursor is advanced and the index rebased; only one Next per row is done,
                        // so a block must be taller than the row step.
                        if (iStartRaster >= a_pRasterCursor.PixelBlock.Height)
                        {
                            iStartRaster -= a_pRasterCursor.PixelBlock.Height;
                            a_pRasterCursor.Next();
                        }

                        for (col = 0; col < a_pRasterCursor.PixelBlock.Width; col++)
                        {
                            oCellGridValue = a_pRasterCursor.PixelBlock.GetVal(0, col, iStartRaster);
                            if (oCellGridValue == null)
                                oCellGridValue = GetNODATAObject();
                            a_dRasterValues[row, col] = System.Convert.ToDouble(oCellGridValue);
                        }
                    }

                    iStartRaster += 1;
                }
                return;
            }
        }
        
        /// <summary>
        /// Private method to get generic NODATA object
        /// </summary>
        /// <returns></returns>
        private object GetNODATAObject()
        {
            //return the first (key) value from hashtable
            object oReturn = null;

            foreach (System.Collections.DictionaryEntry obj in m_NODATA)
                oReturn = obj.Key;

            return oReturn;
        }

        /// <summary>
        /// Private method to compute flow direction
        /// </summary>
        /// <param name="a_row">Current row of raster</param>
        /// <param name="a_col">Current column of raster</param>
        /// <param name="a_dRasterValues">Array of raster values</param>
        /// <param name="a_bDrawArrow">Output of whether to draw arrow or not</param>
        /// <returns></returns>
        private double ComputeDir(int a_row, int a_col, double[,] a_dRasterValues, ref bool a_bDrawArrow)
        {
            //NOTE: Indexes in a_dRasterValues are in a matrix-like system
            //        (0, 0)   +-------> J
            //                 |
            //                 |
            //                 |
            //                 V
            //                 I

            a_bDrawArrow = false;

            //ignore locations that have "null" values in the center of a neighborhood
            if (m_NODATA.ContainsKey(a_dRasterValues[1, a_col]))
                return 0.0;

            // A neighbour that is off the grid or NODATA leaves its term at zero, so edge cells
            // use a one-sided difference.
            double[] dGrad = new double[4] { 0, 0, 0, 0 };

            //use a_col rather than row index because a_dRasterValues is a subset of the raster values
            //the subset return ALL columns in a row

            //compute in east/west (dDirX) direction
            if (a_col > 0 && !m_NODATA.ContainsKey(a_dRasterValues[1, a_col - 1]))
                dGrad[0] = -(a_dRasterValues[1, a_col] - a_dRasterValues[1, a_col - 1]); //west cell

            //check upper bounds and neighbors for nodata
            if (a_col < (m_rlay.ColumnCount - 1) && !m_NODATA.ContainsKey(a_dRasterValues[1, a_col + 1]))
                dGrad[1] = a_dRasterValues[1, a_col] - a_dRasterValues[1, a_col + 1]; //east cell

            double dDirX = (dGrad[0] + dGrad[1]) / m_cellSize.X;

            //compute in north-south (dDirY) direction
            if (a_row > 0 && !m_NODATA.ContainsKey(a_dRasterValues[0, a_col]))
                dGrad[2] = a_dRasterValues[1, a_col] - a_dRasterValues[0, a_col]; //north cell

            //check upper bounds and neighbors for nodata
            if (a_row < (m_rlay.RowCount - 1) && !m_NODATA.ContainsKey(a_dRasterValues[2, a_col]))
                dGrad[3] = -(a_dRasterValues[1, a_col] - a_dRasterValues[2, a_col]); //south cell

            double dDirY = (dGrad[2] + dGrad[3]) / m_cellSize.Y;

            double hyp = Math.Sqrt(dDirX * dDirX + dDirY * dDirY);

            //normalize
            if (hyp != 0)
            {
                dDirX = dDirX / hyp;
                dDirY = dDirY / hyp;
                a_bDrawArrow = true;
            }

            //compute the angle for the arrow(s)
            double dAngle = Math.Acos(dDirY) * (180.0 / System.Math.PI);

            //dAngle is between [0, pi].  We need between [0, 2*pi] 
            //so check the sign of dDirX.

            if (dDirX < 0.0)
                dAngle *= -1;
            
            return dAngle;
        }

        /// <summary>
        /// Private method to get map coordinates from raster indices
        /// </summary>
        /// <param name="a_row"></param>
        /// <param name="a_col"></param>
        /// <param name="a_pt"></param>
        private void GetMapCoordFromRasterIndices(int a_row, int a_col, IPoint a_pt)
        {
            // Points are placed at cell centres counted from the top-left corner, so row 0 and
            // column 0 are at (XMin + w/2, YMax - h/2).
            double dX = m_min.X + m_cellSize.X / 2; //min x + 1/2 cell width
            a_pt.X = dX + a_col * m_cellSize.X;

            double dY = m_max.Y - m_cellSize.Y / 2; //max y - 1/2 cell height
            a_pt.Y = dY - a_row * m_cellSize.Y; //downwards so negative

            a_pt.SpatialReference = m_pRasterSpatialRef;

            //project pt (in raster's spatial ref) into the map's spatial ref
            //if they are the same, this will return ourself
            a_pt = ProjectPointToMapSpatialRef(a_pt);
        }

        /// <summary>
        /// Private method to project location point for drawing
        /// </summary>
        /// <param name="a_pt"></param>
        /// <returns></returns>
        private IPoint ProjectPointToMapSpatialRef(IPoint a_pt)
        {
            IPoint pPt = a_pt;
			IMxDocument md = (IMxDocument)m_application.Document;
			IMap pMap = md.FocusMap;
			if (pMap == null) {
				return a_pt;
			}

            ISpatialReference pMapSpatialRef = pMap.SpatialReference;

            if (pMapSpatialRef != null)
                pPt.Project(pMapSpatialRef);

			Marshal.ReleaseComObject(md);
            return pPt;
        }

        /// <summary>
        /// Private method to add a graphic element to the map
        /// </summary>
        private void AddArrowTailToLayer(double a_dAngle, double a_dSize, ref IPoint a_pLocation, double a_dLength)
        {
            IMxDocument md = m_application.Document as IMxDocument;
            IDocumentDefaultSymbols pSym = md as IDocumentDefaultSymbols;
            if (pSym == null)
                return;

            IMarkerSymbol pMarkerSymbol = (IMarkerSymbol)pSym.MarkerSymbol;

            ISimpleLineSymbol pSimpleLine = new SimpleLineSymbolClass();
            pSimpleLine.Style = esriSimpleLineStyle.esriSLSSolid;
            pSimpleLine.Color = pMarkerSymbol.Color;
            // The line width is tied to the symbol size, so a size of 10 gives a 2 point line.
            pSimpleLine.Width = a_dSize / 5;

            ILineElement pLineEle = new LineElementClass();
            pLineEle.Symbol = pSimpleLine;

            double dAngleRads = a_dAngle * System.Math.PI / 180.0;
            // Sin goes to X and Cos to Y because the angle is clockwise from north; an angle of 90
            // puts the tip at (x + L, y).
            double x2 = a_pLocation.X + a_dLength * Math.Sin(dAngleRads);
            double y2 = a_pLocation.Y + a_dLength * Math.Cos(dAngleRads);
            IPoint ptOut = new PointClass();
            ptOut.PutCoords(x2, y2);

            IPointCollection pColl = new PolylineClass();
            object oMissing = Type.Missing;
            pColl.AddPoint(a_pLocation, ref oMissing, ref oMissing);
            pColl.AddPoint(ptOut, ref oMissing, ref oMissing);

            IElement pEle = pLineEle as IElement;
            pEle.Geometry = pColl as IGeometry;

            //add to graphics layer
            IGraphicsContainer pGrap = m_glay as IGraphicsContainer;
            pGrap.AddElement(pEle, 0);

            a_pLocation = ptOut;
			Marshal.ReleaseComObject(md);

        }

        /// <summary>
        /// Private method to add a graphic element to the map
        /// </summary>
        private void AddArrowHeadToLayer(double a_dAngle, double a_dSize, IPoint a_pLocation)
        {
            IMxDocument md = m_application.Document as IMxDocument;
            IDocumentDefaultSymbols pSym = md as IDocumentDefaultSymbols;
            if (pSym == null)
                return;

            IMarkerSymbol pMarkerSymbol = (IMarkerSymbol)pSym.MarkerSymbol;

            IArrowMarkerSymbol pArrowMarkerSymbol = new ArrowMarkerSymbolClass();
            pArrowMarkerSymbol.Style = esriArrowMarkerStyle.esriAMSPlain;
            // The marker angle is counter-clockwise from east, so a compass angle is converted
            // with 90 - angle; 0 (north) becomes 90.
            pArrowMarkerSymbol.Angle = 90 - a_dAngle;
            pArrowMarkerSymbol.Size = a_dSize;
            pArrowMarkerSymbol.Color = pMarkerSymbol.Color;

            IMarkerElement pMarkerEle = new MarkerElementClass();
            pMarkerEle.Symbol = (IMarkerSymbol)pArrowMarkerSymbol;

            //set the geometry of the IElement to be the center of the box
            IElement pElement = pMarkerEle as IElement;
            pElement.Geometry = (IGeometry)a_pLocation;

            //add to graphics layer
            IGraphicsContainer pGrap = m_glay as IGraphicsContainer;
            pGrap.AddElement(pElement, 0);

			Marshal.ReleaseComObject(md);
        }

        /// <summary>
        /// Private method to get the user-specified raster layer
        /// </summary>
        private void GetRasterLayer()
        {
            IMxDocument md = m_application.Document as IMxDocument;
			if (m_application == null) {
				return;
			}
			if (!(m_application is IMxApplication)) {
				return;
			}
			ILayer pLayer = md.SelectedLayer;
			if (!(pLayer is IRasterLayer)) {
				return;
			}
			m_rlay = pLayer as IRasterLayer;
			Marshal.ReleaseComObject(md);
        }

        /// <summary>
        /// Public method to delete graphics for previous run and create new layer
        /// </summary>
        public void DeleteCurrentAndCreateNewGraphicsLayer()
        {
            IMxDocument md = m_application.Document as IMxDocument;
            IMap pMap = md.FocusMap;
            if (pMap == null)
                return;

            //look for lines
            ICompositeGraphicsLayer pCompGraphLay = md.FocusMap.BasicGraphicsLayer as ICompositeGraphicsLayer;
            if (pCompGraphLay == null)
                return;

            //try to find the layer
            try
            {
                // FindLayer can throw when the named layer is absent; that case is treated the
                // same as not found.
                if (m_glay == null)
                    m_glay = pCompGraphLay.FindLayer(GRAPHICS_LAYER);
            }
            catch (Exception) {/* member does not exist */}

            // Any earlier arrow layer is deleted so each run replaces the previous arrows instead
            // of stacking them.
            if (m_glay != null)
                pCompGraphLay.DeleteLayer(GRAPHICS_LAYER);

            m_glay = null;

            if (m_glay == null)
                m_glay = pCompGraphLay.AddLayer(GRAPHICS_LAYER, null);

            IGraphicsLayerScale pGraphScale = m_glay as IGraphicsLayerScale;
            if (pGraphScale == null)
                return;

            // Fixing the reference scale to the current map scale makes symbols resize with zoom
            // relative to the scale at which they were drawn.
            pGraphScale.ReferenceScale = pMap.MapScale;

			Marshal.ReleaseComObject(md);
        }
    }
}
