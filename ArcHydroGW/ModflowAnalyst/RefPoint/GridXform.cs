namespace ArcHydroGW
{
    namespace ModflowAnalyst.RefPoint
    {
        /// <summary>
        /// Holds a 2D rotation about the grid origin in 4x4 matrices, where only the upper-left 2x2
        /// block is ever set.
        /// </summary>
        class GridXform
        {
            private double[,] m_xformmatrix;
            private double[,] m_invxformmatrix;
            private DataClasses.Pt3d m_gridorigin;

            public GridXform()
            {
                m_xformmatrix = new double[4, 4];
                m_invxformmatrix = new double[4, 4];
                ClearMatrix(m_xformmatrix);
                ClearMatrix(m_invxformmatrix);
            }

            private void ClearMatrix(double[,] matrix)
            {
                for (int i = 0; i < 4; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        matrix[i, j] = 0.0;
                    }
                }
            }

            // if the coord system is going from 0-360 CCW starting in the East (think unit circle)
            public void SetGridRotationXformMatrix(double angle)
            {
                ClearMatrix(m_xformmatrix);

                // The angle is in degrees and is converted to radians here.
                double cosa = System.Math.Cos(angle * System.Math.PI / 180.0);
                double sina = System.Math.Sin(angle * System.Math.PI / 180.0);

                m_xformmatrix[0, 0] = cosa;
                m_xformmatrix[0, 1] = -sina;
                m_xformmatrix[1, 0] = sina;
                m_xformmatrix[1, 1] = cosa;
            }

            public void SetGridRotationInverseXformMatrix(double angle)
            {
                ClearMatrix(m_invxformmatrix);

                // Negating the angle gives the transpose of the forward matrix, which is its
                // inverse. For example, at 90 degrees the point (0,1) relative to the origin maps
                // to grid (1,0).
                double cosa = System.Math.Cos(-angle * System.Math.PI / 180.0);
                double sina = System.Math.Sin(-angle * System.Math.PI / 180.0);

                m_invxformmatrix[0, 0] = cosa;
                m_invxformmatrix[0, 1] = -sina;
                m_invxformmatrix[1, 0] = sina;
                m_invxformmatrix[1, 1] = cosa;
            }

            /// World coordinates are assumed to lie within ArcGIS dataframe coordinate
            /// system. Grid coordinates refer to the system in which the grid cell
            /// origins ((0,0) in terms of the grid) are equally spaced positions with
            /// (0,0) being the lower left corner.
            /// Grid coords are in Length Unit dimensions which for our purposes means
            /// whatever dimensions has been defined for the grid.
            /// @param inpt world coordinates of the incoming point you want to convert
            /// @param gridpt grid coordinate value of the incoming world point
            public void WorldToGridCoord(DataClasses.Pt3d inpt, ref DataClasses.Pt3d gridpt)
            {
                double[,] matrix1 = new double[4, 4];
                double[,] product = new double[4, 4];

                ClearMatrix(matrix1);
                ClearMatrix(product);

                // Origin must be set before this call. The point is translated to the grid origin
                // first and only then rotated, so the rotation pivots about the origin.
                matrix1[0, 0] = inpt.X - m_gridorigin.X;
                matrix1[1, 0] = inpt.Y - m_gridorigin.Y;

                // The offset point is packed as column 0 of a 4x4 matrix, so the product's column
                // 0 holds the rotated X and Y. Z is neither read nor written, so gridpt.Z keeps
                // whatever it held.
                Mult4x4(ref product, m_invxformmatrix, matrix1);

                gridpt.X = product[0, 0];
                gridpt.Y = product[1, 0];
            }

            private void Mult4x4(ref double[,] product, double[,] matrix1, double[,] matrix2)
            {
                int i, j, k;
                double[,] A = new double[4, 4];
                double[,] B = new double[4, 4];

                // Both inputs are copied first, so product may be the same array as either input
                // without corrupting the sum.
                Copy4x4(ref A, matrix1);
                Copy4x4(ref B, matrix2);

                for (i = 3; i >= 0; i--)
                {
                    for (j = 3; j >= 0; j--)
                    {
                        // Each cell is reset before accumulating, so a reused product array
                        // carries nothing over.
                        product[i, j] = 0.0;
                        for (k = 3; k >= 0; k--)
                        {
                            product[i, j] += A[i, k] * B[k, j];
                        }
                    }
                }
            }

            private void Copy4x4(ref double[,] copy, double[,] matrix)
            {
                for (int i = 0; i < 4; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        copy[i, j] = matrix[i, j];
                    }
                }
            }

            public DataClasses.Pt3d Origin
            {
                set { m_gridorigin = value; }
            }
        }
    }
}
