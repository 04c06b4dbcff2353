/*
 * Holds a mutable two-dimensional point as two single-precision floats, read and written directly
 * through the X and Y properties; the parameterless constructor starts both coordinates at zero.
 */
namespace ArcHydroGW.DataClasses
{
    class Pt2f
    {
        private float m_x;
        private float m_y;

        #region "Constructors"
        public Pt2f()
        {
            m_x = 0.0f;
            m_y = 0.0f;
        }

        public Pt2f(float x, float y)
        {
            m_x = x;
            m_y = y;
        }
        #endregion

        #region "Access Methods"
        public float X
        {
            set
            {
                m_x = value;
            }
            get
            {
                return m_x;
            }
        }

        public float Y
        {
            set
            {
                m_y = value;
            }
            get
            {
                return m_y;
            }
        }

        #endregion
    }
}
