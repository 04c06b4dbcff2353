// The start of the project: the stand-in desktop host program's command line.
using System;
using System.Linq;

namespace ArcMapHost
{
    static class Program
    {
        const string Usage =
@"usage: ArcMapHost.exe [--close-dialogs <seconds>] [--answer <button>] <verb> [arguments]
  --close-dialogs <s>      write down and close each dialog a command opens after s seconds
  --answer <button>        close such a dialog by pressing the button with this text
  bars                     list the registered toolbars and menus, every item resolved
  run <ProgID> [x y]       create a command (OnCreate with the application) and click it;
                           a tool then gets a mouse click at map coordinates x y
  categories <category>    list the classes registered in a component category
  tools                    list the geoprocessing tools of the registered factories
  params <tool>            list the parameters of a geoprocessing tool";

        [STAThread]
        static int Main(string[] args)
        {
            var rest = new System.Collections.Generic.List<string>(args);
            while (rest.Count > 1 && rest[0].StartsWith("--"))
            {
                if (rest[0] == "--close-dialogs") Dialogs.CloseAfter = double.Parse(rest[1], System.Globalization.CultureInfo.InvariantCulture);
                else if (rest[0] == "--answer") Dialogs.Answer = rest[1];
                else { Console.WriteLine(Usage); return 2; }
                rest.RemoveRange(0, 2);
            }
            args = rest.ToArray();
            if (args.Length == 0) { Console.WriteLine(Usage); return 2; }
            try
            {
                var host = new Host();
                switch (args[0])
                {
                    case "bars":
                        foreach (string line in host.Bars("MxCommandBars")) Console.WriteLine(line);
                        return 0;
                    case "run":
                        double[] click = args.Length >= 4 ? new[] { double.Parse(args[2]), double.Parse(args[3]) } : null;
                        var cmd = host.Run(args[1], click);
                        Host.WaitForWindows();
                        Console.WriteLine("ran {0} \"{1}\"", args[1], cmd.Caption);
                        return 0;
                    case "tools":
                        foreach (string line in host.Tools()) Console.WriteLine(line);
                        return 0;
                    case "params":
                        foreach (string line in host.Parameters(args[1])) Console.WriteLine(line);
                        return 0;
                    case "categories":
                        foreach (Type t in Host.Registered(args[1])) Console.WriteLine(t == null ? "(unresolved)" : t.FullName);
                        return 0;
                    default:
                        Console.WriteLine(Usage);
                        return 2;
                }
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                return 1;
            }
        }
    }
}
