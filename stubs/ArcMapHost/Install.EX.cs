// The host as the installed product is found: the registry values the groundwater part reads
// point at the host's own folder, where its configuration GroundwaterTools.xml is installed, and
// the desktop's own key gives its version and install folder.
using System;
using Microsoft.Win32;

namespace ArcMapHost
{
    public partial class Host
    {
        static Host()
        {
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            if (!folder.EndsWith("/") && !folder.EndsWith("\\")) folder += System.IO.Path.DirectorySeparatorChar;
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Quavatro\ArcHydroGW"))
                key.SetValue("Install_Path", folder);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ESRI\ArcInfo\Desktop\8.0"))
            {
                key.SetValue("RealVersion", "9.3");
                key.SetValue("InstallDir", folder);
            }
        }
    }
}
