/*
 * A simple mutable point that holds x, y and an elevation z, all read and written through
 * properties.
 */
namespace ArcHydroGW.DataClasses
{
	/// <summary>
	/// Summary description for Pt3d.
	/// </summary>
	class Pt3d
	{
		double m_x;
		double m_y;
		double m_z;	// elevation

		/// <summary>
		/// The default point is the origin at elevation 0.
		/// </summary>
		public Pt3d()
		{
			m_x =0.0;
			m_y =0.0;
			m_z =0.0;
		}

		public Pt3d(double x, double y, double z)
		{
			m_x =x;
			m_y =y;
			m_z =z;
		}

		public double X {
			get {
				return m_x;
			}
			set {
				m_x =value;
			}
		}

		public double Y {
			get {
				return m_y;
			}
			set {
				m_y =value;
			}
		}

		public double Z {
			get {
				return m_z;
			}
			set {
				m_z =value;
			}
		}
	}
}
