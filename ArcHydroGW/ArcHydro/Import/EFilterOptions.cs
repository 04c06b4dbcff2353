using System.Windows.Forms;

namespace ArcHydroGW.ArcHydro.Import
{
	/// <summary>
	/// Summary description for EFilterOptions.
	/// </summary>
	class EFilterOptions
	{
		private bool m_bNthPoint;
		private bool m_bArea;
		private bool m_bGrid;
		private int m_nPoint;

		public enum eBinCompMethod {
			IMP_FILTER_BM_MAX,
			IMP_FILTER_BM_MIN,
			IMP_FILTER_BM_AVG,
			IMP_FILTER_BM_STDDEV 
		};

		private double m_MaxX;
		private double m_MaxY;
		private double m_MinX;
		private double m_MinY;
		/// <summary>
		/// The Most* fields keep the outer extent from SetAreaBounds, while Min/Max hold the area
		/// the user may narrow inside it.
		/// </summary>
		private double m_MostMaxX;
		private double m_MostMaxY;
		private double m_MostMinX;
		private double m_MostMinY;
		private int m_nCols;
		private int m_nRows;
		private double m_dx;
		private double m_dy;	

		private bool m_bSetMinMaxBounds;
		private eBinCompMethod m_eBinCompMethod;
		/// <summary>
		/// Stays true until the first SetAreaBounds call, so only that call seeds Min/Max and the
		/// cell sizes.
		/// </summary>
		private bool m_firsttime;

		public EFilterOptions()
		{
			m_bNthPoint = false;
			m_bArea = false;
			m_bGrid = false;
			m_firsttime = true;

			m_dx = 0.0;
			m_dy = 0.0;

			m_nPoint = 1;	// the degree of subsampling

			// the user uses the tabular datagrid to change these 
			// settings based on the spatial area of the input shapefile.
			m_nCols = 10;
			m_nRows = 10;

			m_MaxX = 0.0;
			m_MaxY = 0.0;
			m_MinX = 0.0;
			m_MinY = 0.0;
			m_MostMaxX = 0.0;
			m_MostMaxY = 0.0;
			m_MostMinX = 0.0;
			m_MostMinY = 0.0;

			// this is automatically set to true after the area bound is set
			// and the wizard goes past that point.  Thus, the area boundary
			// is set so that the user can change it (similar to nrows, ncols)
			m_bSetMinMaxBounds = true;

			// this is to do with the fact that when multiple points are dumped in to a bin
			// we decide which point best represents that bin

			m_eBinCompMethod = eBinCompMethod.IMP_FILTER_BM_AVG;

		}

		public bool NthPoint {
			get {
				return m_bNthPoint;
			}
			set {
				m_bNthPoint = value;
			}
		}

		public bool Area {
			get {
				return m_bArea;
			}
			set {
				m_bArea = value;
			}
		}

		public bool Grid {
			get {
				return m_bGrid;
			}
			set {
				m_bGrid = value;
			}
		}

		public int Point {
			get {
				return m_nPoint;
			}
			set {
				m_nPoint = value;
			}
		}

		public double MaxX {
			get {
				return m_MaxX;
			}
			set {
				m_MaxX = value;
			}
		}

		public double MaxY {
			get {
				return m_MaxY;
			}
			set {
				m_MaxY = value;
			}
		}

		public double MinX {
			get {
				return m_MinX;
			}
			set {
				m_MinX = value;
			}
		}

		public double MinY {
			get {
				return m_MinY;
			}
			set {
				m_MinY = value;
			}
		}

		public double MostMaxX {
			get {
				return m_MostMaxX;
			}
			set {
				m_MostMaxX = value;
			}
		}

		public double MostMaxY {
			get {
				return m_MostMaxY;
			}
			set {
				m_MostMaxY = value;
			}
		}

		public double MostMinX {
			get {
				return m_MostMinX;
			}
			set {
				m_MostMinX = value;
			}
		}

		public double MostMinY {
			get {
				return m_MostMinY;
			}
			set {
				m_MostMinY = value;
			}
		}

		public int Cols {
			get {
				return m_nCols;
			}
			set {
				m_nCols = value;
			}
		}

		public int Rows {
			get {
				return m_nRows;
			}
			set {
				m_nRows = value;
			}
		}

		public double Dx {
			get {
				return m_dx;
			}
			set {
				m_dx = value;
			}
		}

		public double Dy {
			get {
				return m_dy;
			}
			set {
				m_dy = value;
			}
		}

		public bool SetMinMaxBounds {
			get {
				return m_bSetMinMaxBounds;
			}
			set {
				m_bSetMinMaxBounds = value;
			}
		}

		public eBinCompMethod BinCompMethod {
			get {
				return m_eBinCompMethod;
			}
			set {
				m_eBinCompMethod = value;
			}
		}


		/// <summary>
		/// Every call resets the outer extent, but only the first call also sets the working bounds
		/// and Dx/Dy. Later calls keep any bounds the user has edited.
		/// </summary>
		public void SetAreaBounds(double a_xmin, double a_xmax, double a_ymin, double a_ymax)
		{
			// this one sets the absolute limits so it re-sets the most extents (MinMaxBounds)
			// DO NOT use this to compare points forx extents

			// if for some reason (it should never happen) that we haven't called this function
			// yet, then force it to also set the max's and min's of X and Y

			m_MostMaxX = a_xmax;
			m_MostMinX = a_xmin;
			m_MostMaxY = a_ymax;
			m_MostMinY = a_ymin;

			if (m_firsttime) {
				m_firsttime = false;

				m_MaxX = a_xmax;
				m_MinX = a_xmin;
				m_MaxY = a_ymax;
				m_MinY = a_ymin;

				// The cell size is the span divided by the count. For example, 0 to 1000 with 10
				// columns gives dx = 100. Cols or Rows of zero gives an infinite size, not an
				// exception, because this is double division.
				m_dx = (m_MaxX - m_MinX) / m_nCols;
				m_dy = (m_MaxY - m_MinY) / m_nRows;
			}
		}


	}
}
