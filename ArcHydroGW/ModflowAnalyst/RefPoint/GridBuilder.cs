/*
 * Turns a point feature class of refinement points into column and row widths for a rotated,
 * adaptively refined grid. Each point feature becomes a stored world point plus one refinement
 * record per grid axis; both records share the point's object ID and its size, bias and limit
 * values. The methods rely on a fixed order: load points, set rotation and grid info, rotate
 * points into grid coordinates, discard points outside the grid, then build. Rotation pairs the
 * stored points with the records by index, and discarding shrinks the record arrays, so discarding
 * must come after rotation.
 */
using System;
using ArcHydroGW.DataClasses;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using System.Runtime.InteropServices;

namespace ArcHydroGW.ModflowAnalyst.RefPoint
{
    class GridBuilder
    {

        /// <summary>
        /// Refinement records for the X axis; after rotation, Loc holds each point's grid X.
        /// </summary>
        private RefPoint[] m_refpointsX;
        /// <summary>
        /// Refinement records for the Y axis; after rotation, Loc holds each point's grid Y.
        /// </summary>
        private RefPoint[] m_refpointsY;
        /// <summary>
        /// World points, appended in the same order as the records so that index i refers to the
        /// same feature in all three arrays.
        /// </summary>
        private Pt3d[] m_fpoints;
        /// <summary>
        /// Set by SetRotationInfo; it must exist before RotateRefPointsToGridCoords runs.
        /// </summary>
        private GridXform m_xform;
        private Pt3d m_origin;
        private double m_xlength;
        private double m_ylength;
        private double[] m_XWidths;
        private double[] m_YWidths;
        private int m_NumX;
        private int m_NumY;

        /// <summary>
        /// Returns how many point features were added; features of other geometry types are
        /// skipped. A size, bias or limit field that is not found leaves that property at its
        /// default, and the arrays are appended to, so a second call adds to the first.
        /// </summary>
        public int PointFeatureClassToRefPoints(IFeatureClass a_FC, string a_size, string a_bias, string a_limit)
        {
            IFeatureCursor pCursor;
            IQueryFilter pFilter = null;
            IFeature pFeature;
            IPoint pPoint;
            double x;
            double y;
            int i;
            int numrefpoints = 0;
            int sizefield = a_FC.FindField(a_size);
            int biasfield = a_FC.FindField(a_bias);
            int limitfield = a_FC.FindField(a_limit);

            // A null filter returns every feature; the recycling cursor reuses the feature object
            // between NextFeature calls.
            pCursor = a_FC.Search(pFilter, true);
            if (!(pCursor == null))
            {
                pFeature = pCursor.NextFeature();
                while (!(pFeature == null))
                {
                    if (pFeature.Shape.GeometryType == esriGeometryType.esriGeometryPoint)
                    {
                        pPoint = (IPoint)pFeature.Shape;
                        x = pPoint.X;
                        y = pPoint.Y;
                        i = pFeature.OID;
                        double size;
                        double bias;
                        double limit;
                        object o;
                        Pt3d point = new Pt3d(x, y, i);
                        m_fpoints = PushBack(m_fpoints, point);
                        RefPoint refpointX = new RefPoint();
                        RefPoint refpointY = new RefPoint();
                        refpointX.OID = i;
                        refpointY.OID = i;

                        if (sizefield != -1)
                        {
                            o = pFeature.get_Value(sizefield);
                            // A null attribute becomes 0.0 instead of failing the conversion.
                            size = (o is DBNull) ? 0.0 : Convert.ToDouble(o);
                            refpointX.Size = size;
                            refpointY.Size = size;
                        }
                        if (biasfield != -1)
                        {
                            o = pFeature.get_Value(biasfield);
                            bias = (o is DBNull) ? 0.0 : Convert.ToDouble(o);
                            refpointX.Bias = bias;
                            refpointY.Bias = bias;
                        }
                        if (limitfield != -1)
                        {
                            o = pFeature.get_Value(limitfield);
                            limit = (o is DBNull) ? 0.0 : Convert.ToDouble(o);
                            refpointX.Limit = limit;
                            refpointY.Limit = limit;
                        }
                        m_refpointsX = PushBack(m_refpointsX, refpointX);
                        m_refpointsY = PushBack(m_refpointsY, refpointY);
                        numrefpoints++;
                    }
                    pFeature = pCursor.NextFeature();
                }
                Marshal.ReleaseComObject(pCursor);
            }
            return numrefpoints;
        }

        /// <summary>
        /// Builds the forward and inverse rotation for the angle about the grid origin.
        /// </summary>
        public void SetRotationInfo(Pt3d gridorigin, double a_angle)
        {
            m_xform = new GridXform();
            m_xform.Origin = gridorigin;
            m_xform.SetGridRotationXformMatrix(a_angle);
            m_xform.SetGridRotationInverseXformMatrix(a_angle);
        }

        /// <summary>
        /// Origin and axis lengths read later by DiscardRefinePointsOutsideRange and
        /// BuildAdaptiveGrid.
        /// </summary>
        public void SetGridInfo(Pt3d gridorigin, double xlength, double ylength)
        {
            m_origin = gridorigin;
            m_xlength = xlength;
            m_ylength = ylength;
        }

        public void RotateRefPointsToGridCoords()
        {
            Pt3d ptw;
            Pt3d ptg = new Pt3d();

            for (int i = 0; i < m_fpoints.Length; i++)
            {
                ptw = m_fpoints[i];
                // ptg is reused as the output of each conversion; its X and Y are copied out
                // before the next point overwrites them.
                m_xform.WorldToGridCoord(ptw, ref ptg);
                m_refpointsX[i].Loc = ptg.X;
                m_refpointsY[i].Loc = ptg.Y;
            }

        }

        /// <summary>
        /// Each axis is filtered on its own, so a point at grid (-5, 40) with a Y length of 100
        /// leaves the X list but stays in the Y list.
        /// </summary>
        public void DiscardRefinePointsOutsideRange()
        {
            
            CheckRefinePointsRange(m_xlength, ref m_refpointsX);
            CheckRefinePointsRange(m_ylength, ref m_refpointsY);

        }

        /// <summary>
        /// Define returns the cell count and the boundary coordinates for an axis; widths are the
        /// differences between consecutive boundaries. Coordinates 0, 10, 25, 45 give widths 10,
        /// 15, 20.
        /// </summary>
        public void BuildAdaptiveGrid(out double[] xwidths, out double[] ywidths)
        {
            int i;

            DefineStepsAndNumCells adgrid = new DefineStepsAndNumCells();
            double[] xcoords;
            m_NumX = adgrid.Define(m_origin.X, m_xlength, m_refpointsX, out xcoords);
            double[] ycoords;
            m_NumY = adgrid.Define(m_origin.Y, m_ylength, m_refpointsY, out ycoords);

            m_XWidths = new double[m_NumX];
            for (i = 0; i < m_NumX && i <= xcoords.Length; i++)
            {
                m_XWidths[i] = xcoords[i + 1] - xcoords[i];
            }
            m_YWidths = new double[m_NumY];
            for (i = 0; i < m_NumY && i <= ycoords.Length; i++)
            {
                m_YWidths[i] = ycoords[i + 1] - ycoords[i];
            }
            // Y widths are returned in reverse, so 10, 15, 20 comes out as 20, 15, 10 and starts
            // from the far end of the Y axis.
            double[] redoYWidths = new double[m_NumY];
            for (i = 0; i < m_NumY; i++)
            {
                redoYWidths[i] = m_YWidths[m_NumY - i - 1];
            }

            xwidths = m_XWidths;
            ywidths = redoYWidths;
        }

        /// <summary>
        /// Keeps records whose Loc lies within 0 to dimN, both ends included. Records outside that
        /// range are marked with Type -9999 and left out of the replacement array.
        /// </summary>
        private void CheckRefinePointsRange(double dimN, ref RefPoint[] points)
        {
            int i;
            RefPoint[] goodpoints = new RefPoint[0];
            for (i = 0; i < points.Length; i++)
            {
                if (points[i].Loc < 0 || points[i].Loc > dimN)
                {
                    points[i].Type = -9999;
                }
                else
                {
                    goodpoints = PushBack(goodpoints, points[i]);
                }
            }

            // The caller's array is replaced through ref with one that holds only the kept
            // records.
            points = new RefPoint[goodpoints.Length];
            for (i = 0; i < goodpoints.Length; i++)
            {
                points[i] = goodpoints[i];
            }

        }

        public Pt3d[] FPoints { get { return m_fpoints; } }
        public RefPoint[] RefPoints_X { get { return m_refpointsX; } }
        public RefPoint[] RefPoints_Y { get { return m_refpointsY; } }

        /// <summary>
        /// Returns a new array one slot longer with newPoint last; a null input gives a one-element
        /// array.
        /// </summary>
        private Pt3d[] PushBack(Pt3d[] pOldArray, Pt3d newPoint)
        {
            int i = 0;
            Pt3d[] returnArray = null;
            if (pOldArray != null)
            {
                returnArray = new Pt3d[pOldArray.Length + 1];

                foreach (Pt3d o in pOldArray)
                {
                    returnArray[i] = o;
                    i++;
                }
                returnArray[i] = newPoint;
            }
            else
            {
                returnArray = new Pt3d[1];
                returnArray[0] = newPoint;
            }
            return returnArray;

        }

        private RefPoint[] PushBack(RefPoint[] pOldArray, RefPoint newPoint)
        {
            int i = 0;
            RefPoint[] returnArray = null;
            if (pOldArray != null)
            {
                returnArray = new RefPoint[pOldArray.Length + 1];

                foreach (RefPoint o in pOldArray)
                {
                    returnArray[i] = o;
                    i++;
                }
                returnArray[i] = newPoint;
            }
            else
            {
                returnArray = new RefPoint[1];
                returnArray[0] = newPoint;
            }
            return returnArray;

        }



    }
}
