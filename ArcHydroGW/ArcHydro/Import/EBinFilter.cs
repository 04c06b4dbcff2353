/*
 * Reduces scattered points onto a regular grid of Rows by Cols bins described by the filter
 * options. For each bin it keeps either the largest Z, the smallest Z or a running sum of Z, plus
 * summed scalar and vector values. The constructor seeds every bin for the chosen method, and
 * BuildGrid then gives each bin zeroed scalar and vector slots. AddPointToBin is called once per
 * point, AverageDataValues divides the sums by each bin's count, and FillinVectors writes out only
 * the non-empty bins in row-major order.
 */
using System;
using System.Collections;
using System.Diagnostics;
using ArcHydroGW.DataClasses;
using System.Runtime.CompilerServices;

namespace ArcHydroGW.ArcHydro.Import
{
    internal class EBinFilter : Object
    {
        /// <summary>
        /// One EBin per grid cell, Rows*Cols in all, stored row-major: the cell at row k, column j
        /// sits at index k*Cols + j.
        /// </summary>
        public ArrayList m_ctrpts;
        private EFilterOptions m_filter;

        #region Methods
        public EBinFilter(EFilterOptions a_filter)
        {
            m_filter = a_filter;
            EBin temp = new EBin();
            int num = m_filter.Rows * m_filter.Cols;
            int i;
            // temp only carries the starting Z: MinValue for MAX so that any real Z is larger,
            // MaxValue for MIN so that any is smaller, and the EBin default of 0 for AVG and any
            // other method.
            switch (m_filter.BinCompMethod)
            {
                case EFilterOptions.eBinCompMethod.IMP_FILTER_BM_MAX:
                    temp.Z = Double.MinValue; // Get ready for the greater
                    break;
                case EFilterOptions.eBinCompMethod.IMP_FILTER_BM_MIN:
                    temp.Z = Double.MaxValue; // Get ready for the smaller
                    break;
                case EFilterOptions.eBinCompMethod.IMP_FILTER_BM_AVG:
                    break;

            }


            this.m_ctrpts = new ArrayList(num);

            // Each bin gets its own EBin, so no two bins share Z or scalar and vector lists.
            for (i = 0; i < num; i++)
            {
                EBin bin = new EBin();
                bin.Z = temp.Z;
                m_ctrpts.Add(bin);
            }
        }

        public void AddPointToBin(double a_x, double a_y, EBinPoint a_binpt)
        {
            Pt3d origin = new Pt3d(m_filter.MinX, m_filter.MinY, 0.0);
            int index = 0;

            #region Inline Calc of Index
            int num;
            // The column is the truncated offset in cells, clamped to 0..Cols-1. With MinX 0, Dx
            // 10 and Cols 5, x 37 gives 3, x 120 gives 12 and then 4, and x -15 gives -1 and then
            // 0, so points outside the extent fall into the edge cells.
            num = Math.Min(m_filter.Cols - 1, (int)((a_x - origin.X) / m_filter.Dx));
            int j = Math.Max(0, num);
            num = Math.Min(m_filter.Rows - 1, (int)((a_y - origin.Y) / m_filter.Dy));
            int k = Math.Max(0, num);
            // With Rows 4, Dy 10 and MinY 0, y 25 gives k 2, so the point (37, 25) lands at index
            // 2*5+3 = 13.
            index = (k * m_filter.Cols) + j;
            #endregion

            EBin temp = new EBin();

            // MAX and MIN replace Z only when the new point beats the seed or the earlier winner.
            // AVG and any other method add Z to a sum that AverageDataValues later divides by
            // Counter.
            switch (m_filter.BinCompMethod)
            {
                case EFilterOptions.eBinCompMethod.IMP_FILTER_BM_MAX:
                    temp = (EBin)m_ctrpts[index];
                    if (a_binpt.Z > temp.Z) //new point is greater
                    {
                        temp.Z = a_binpt.Z;
                        m_ctrpts[index] = temp;
                    }
                    break;

                case EFilterOptions.eBinCompMethod.IMP_FILTER_BM_MIN:
                    temp = (EBin)m_ctrpts[index];
                    if (a_binpt.Z < temp.Z) //new point is smaller
                    {
                        temp.Z = a_binpt.Z;
                        m_ctrpts[index] = temp;
                    }
                    break;

                case EFilterOptions.eBinCompMethod.IMP_FILTER_BM_AVG:
                    temp = (EBin)m_ctrpts[index];
                    temp.Z += a_binpt.Z;
                    m_ctrpts[index] = temp;
                    break;
                default:
                    temp = (EBin)m_ctrpts[index];
                    temp.Z += a_binpt.Z; // Accumulate
                    m_ctrpts[index] = temp;
                    break;
            }
            #region This for all of the data
            //Now deal with scalar and vector values
            temp = (EBin)m_ctrpts[index];
            // Scalars and vectors are summed whatever the Z method. The loops run over the slot
            // counts set by BuildGrid, so without BuildGrid they run zero times. a_binpt must
            // carry at least as many boxed float values, or the indexing or unboxing throws.
            for (int i = 0; i < temp.m_scalar.Count; i++)
            {
                float newdata = (float)a_binpt.m_scalar[i];
                float olddata = (float)temp.m_scalar[i];
                temp.m_scalar[i] = newdata + olddata;

            }

            for (int i = 0; i < temp.m_vecX.Count; i++)
            {
                float newdata = (float)a_binpt.m_vecX[i];
                float olddata = (float)temp.m_vecX[i];
                temp.m_vecX[i] = newdata + olddata;
                newdata = (float)a_binpt.m_vecY[i];
                olddata = (float)temp.m_vecY[i];
                temp.m_vecY[i] = newdata + olddata;
            }
            #endregion
            // Counter rises for every point under every method; this marks the bin as non-empty
            // for AverageDataValues and FillinVectors.
            temp.Counter = temp.Counter + 1;
            m_ctrpts[index] = temp;
        }
        public int AverageDataValues()
        {
            EBin temp = new EBin();
            int counter = 0;
            temp = new EBin();

            // Process each of the BinPoints to Average the data
            for (int i = 0; i < m_ctrpts.Count; i++)
            {
                temp = (EBin)m_ctrpts[i];

                int thiscounter = temp.Counter; // use this to figure out the average
                // Empty bins are left untouched, which avoids dividing by zero. For example, a bin
                // with a Z sum of 30 and Counter 3 ends with Z 10, and a scalar sum of 4.5 ends at
                // 1.5.
                if (thiscounter != 0)
                {
                    counter++;
                    temp.Z = temp.Z / thiscounter;
                    #region This is all of the other cases
                    for (int j = 0; j < temp.m_scalar.Count; j++)
                    {
                        float a = (float)temp.m_scalar[j];
                        float b = a / thiscounter;
                        temp.m_scalar[j] = b;
                    }
                    for (int j = 0; j < temp.m_vecX.Count; j++)
                    {
                        float a = (float)temp.m_vecX[j];
                        float b = a / thiscounter;
                        temp.m_vecX[j] = b;
                        a = (float)temp.m_vecY[j];
                        b = a / thiscounter;
                        temp.m_vecY[j] = b;

                    }
                    #endregion
                    m_ctrpts[i] = temp;

                }
            }
            // Returns the number of non-empty bins, which is how many points FillinVectors emits
            // for the full grid.
            return counter;
        }

        
        public void BuildGrid(int a_nScalar, int a_nVector)
        {

            EBin temp = new EBin();
            Pt3d origin = new Pt3d(m_filter.MinX,m_filter.MinY,0.0);

            //Process each of the nodes
            int index = 0;
            // Visits every bin once. The col and row nesting only counts iterations, since index
            // simply runs from 0 to Rows*Cols-1.
            for (int col = 0; col < m_filter.Cols; col++)
            {
                for (int row = 0; row < m_filter.Rows; row++)
                {

                    // pass in the number of scalar and vector values that we want in this grid
                    temp = (EBin)m_ctrpts[index];
                    // Resets Z to 0 for accumulating methods; MAX and MIN keep the MinValue or
                    // MaxValue seed set by the constructor.
                    if (m_filter.BinCompMethod != EFilterOptions.eBinCompMethod.IMP_FILTER_BM_MAX &&
                        m_filter.BinCompMethod != EFilterOptions.eBinCompMethod.IMP_FILTER_BM_MIN)
                        temp.Z = 0.0;
                    // Setting Capacity works here because each list is still empty on the first
                    // call; it may not drop below a list's Count. The zero slots are boxed floats,
                    // which the (float) unboxing in AddPointToBin and AverageDataValues requires.
                    temp.m_scalar.Capacity = a_nScalar;
                    temp.m_vecX.Capacity = a_nVector;
                    temp.m_vecY.Capacity = a_nVector;

                    // Initialize all of these arrays with zero
                    for (int i = 0; i < a_nScalar; i++)
                        temp.m_scalar.Add(0.0f);
                    for (int i = 0; i < a_nVector; i++)
                    {
                        temp.m_vecX.Add(0.0f);
                        temp.m_vecY.Add(0.0f);
                    }
                    m_ctrpts[index] = temp;
                    index++;
                }
            }
        }

        public void GetMinandMaxZ(ref double a_minZ,ref double a_maxZ, ArrayList a_Z)
        {
            // Each element of a_Z must be a boxed float, as FillinVectors adds them, or the
            // foreach cast throws. On an empty list, min stays Double.MaxValue and max stays
            // Double.MinValue.
            a_minZ = Double.MaxValue;
            a_maxZ = Double.MinValue;
            foreach(float z in a_Z)
            {
                a_minZ = Math.Min(z, a_minZ);
                a_maxZ = Math.Max(z, a_maxZ);
            }

        }
        public void FillinVectors(double a_minx, double a_miny,
                            double a_dx, double a_dy,
                            int a_ncols, int a_nrows,
                            ref ArrayList a_points, 
                            ref ArrayList a_Z,
                            ref ArrayList a_scalar,
                            ref ArrayList a_vector)        {

            Pt3d origin = new Pt3d();
            Pt2f p2f = new Pt2f();
            
            EBin temp = new EBin();
            int i,j;
            origin.X = 0.0;
            origin.Y = 0.0;
            origin.Z = 0.0;

            int index = 0;

            origin.Y = a_miny;
            // Walks rows in the outer loop and columns in the inner loop, so index matches the
            // row-major k*Cols + j used by AddPointToBin; a_nrows*a_ncols must not exceed the bin
            // count. Each output point is placed at a_minx + i*a_dx, a_miny + j*a_dy. For example,
            // column 2, row 1 with minx 0, dx 10, miny 0 and dy 10 gives (20, 10).
            for (j = 0; j < a_nrows; j++)
            {
                origin.X = a_minx;
                for (i = 0; i < a_ncols; i++)
                {
                    temp = (EBin)m_ctrpts[index];
                    // Only bins that received a point are emitted, so the n-th entry of a_points,
                    // a_Z and each scalar and vector list all describe the same bin.
                    if (temp.Counter != 0)
                    {
                        origin.Z = temp.Z;
                        a_points.Add(origin);
                        a_Z.Add((float)temp.Z);
                        for (int k = 0; k < temp.m_scalar.Count; k++)
                        {
                            float data = (float)temp.m_scalar[k];
                            // a_scalar and a_vector must already hold one ArrayList per scalar and
                            // per vector, indexed by k, and values are appended to them.
                            ArrayList p = (ArrayList)a_scalar[k];
                            p.Add(data);
                            a_scalar[k] = p;

                        }

                        for (int k = 0; k < temp.m_vecX.Count; k++)
                        {

                            p2f.X = (float)temp.m_vecX[k];
                            p2f.Y = (float)temp.m_vecY[k];
                            ArrayList p = (ArrayList)a_vector[k];
                            p.Add(p2f);
                            a_vector[k] = p;
                        }
                    }
                    m_ctrpts[index] = temp;
                    origin.X += a_dx;
                    index++;
                }
                origin.Y += a_dy;
            }
        }

        #endregion
    }

}
