/*
 * Exposes NODATA as a static, writable int field shared process-wide.
 */
namespace ArcHydroGW.DataClasses
{
	class Constants
	{
		public Constants()
		{
		}
		public static int NODATA = -9999999;
	}
}
