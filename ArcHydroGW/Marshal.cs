namespace ArcHydroGW
{
    /// <summary>
    /// Takes the place of System.Runtime.InteropServices.Marshal for the calls in this namespace:
    /// a real COM object is released as before; any other object (a managed stand-in) has no COM
    /// reference to release, and 0 is returned.
    /// </summary>
    internal static class Marshal
    {
        public static int ReleaseComObject(object o)
        {
            if (o != null && System.Runtime.InteropServices.Marshal.IsComObject(o))
                return System.Runtime.InteropServices.Marshal.ReleaseComObject(o);
            return 0;
        }

        public static int FinalReleaseComObject(object o)
        {
            if (o != null && System.Runtime.InteropServices.Marshal.IsComObject(o))
                return System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o);
            return 0;
        }
    }
}

namespace GWConfig
{
    /// <summary>
    /// The same release for the GWConfig namespace.
    /// </summary>
    internal static class Marshal
    {
        public static int ReleaseComObject(object o)
        {
            return ArcHydroGW.Marshal.ReleaseComObject(o);
        }
    }
}
