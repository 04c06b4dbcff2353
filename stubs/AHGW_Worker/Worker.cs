// Stand-in for the native worker library AHGW_Worker.dll: each function its callers import is a
// static method of the same name and signature here. Its licence functions always refuse.
namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>The library's licence check: no licence is held here, so it always refuses (0).</summary>
        public static int CheckLicense()
        {
            return 0;
        }

        /// <summary>The library's copy-protection check for a product level: always refuses.</summary>
        public static bool fnCopyProtectionCheck(int nEnumValue)
        {
            return false;
        }
    }
}
