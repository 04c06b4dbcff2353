// Stand-in for the registration program CopyProtD.exe that the Register command runs from the
// install folder: no registration can be made here, so it always refuses.
using System;

namespace CopyProtD
{
    static class Program
    {
        static int Main(string[] args)
        {
            Console.Error.WriteLine("CopyProtD: registration refused: no registration is available on this machine.");
            return 1;
        }
    }
}
