/*
 * Holds the running state of one grid cell during filtering. It keeps a Z value that is either
 * replaced or summed as points arrive, a count of those points, and parallel lists of scalar
 * values and vector X and Y components that are summed and later divided by the count.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using ArcHydroGW.DataClasses;



namespace ArcHydroGW.ArcHydro.Import
{
    internal class EBin : Object
    {
        #region Class Data

        /// <summary>
        /// Zero means no point fell in this cell, and such cells are skipped when averaging and on
        /// output.
        /// </summary>
        private int m_counter;// data used to determine the average
        private double m_z;// the average z value

        public ArrayList m_vecX; //Vector x direction
        public ArrayList m_vecY; //Vector y direction
        public ArrayList m_scalar; //Scalar value for this data


        #endregion
        #region Constructors and Destructors
        public EBin()
        {
            m_z = 0.0;
            m_counter = 0;
            m_vecX = new ArrayList();
            m_vecY = new ArrayList();
            m_scalar = new ArrayList();
        }
        public int Counter
        {
            get
            {
                return m_counter;
            }
            set
            {
                m_counter = value;
            }
        }

        public double Z
        {
            get
            {
                return m_z;
            }
            set
            {
                m_z = value;
            }
        }

        #endregion
    }
}
