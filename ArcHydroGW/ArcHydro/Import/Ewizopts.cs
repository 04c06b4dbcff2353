/*
 * Holds a set of mesh option values, four flags and two doubles, as plain get/set properties over
 * private fields, with no checks or links between them. The constructor starts every flag false
 * and both numbers at zero, so a caller must set each value it needs. Any code holding the same
 * instance sees the other's changes.
 */
using System;

namespace ArcHydroGW.ArcHydro.Import
{
    internal class Ewizopts
    {
        // Mesh Options
        private bool m_mesh2dexists;
        private bool  m_mergeflag;
        private bool m_triangulateflag;
        private bool m_deletelongflag;
        private Double m_maxedgelength;
        private Double m_tolerance;

        public Ewizopts()
        {
            m_mesh2dexists = false;
            m_mergeflag = false;
            m_triangulateflag = false;
            m_deletelongflag = false;
            m_maxedgelength = 0.0;
            m_tolerance = 0.0;
        }
        public bool Mesh2dExists
        {
            set { m_mesh2dexists = value; }
            get { return m_mesh2dexists; }
        }
        public bool MergeFlag
        {
            set { m_mergeflag = value; }
            get { return m_mergeflag; }
        }
        public bool TriangulateFlag
        {
            set { m_triangulateflag = value; }
            get { return m_triangulateflag; }
        }
        public bool DeleteLongFlag
        {
            set { m_deletelongflag = value; }
            get { return m_deletelongflag; }
        }
        /// <summary>
        /// The value is stored as given: nothing here checks its sign or NaN, or ties it to
        /// DeleteLongFlag.
        /// </summary>
        public Double MaxEdgeLength
        {
            set { m_maxedgelength = value; }
            get { return m_maxedgelength; }
        }

        public Double Tolerance
        {
            set { m_tolerance = value; }
            get { return m_tolerance; }
        }
    }
}
