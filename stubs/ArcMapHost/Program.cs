// The start of the project: the stand-in desktop host program's command line.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ESRI.ArcGIS.ArcMapUI;

namespace ArcMapHost
{
    static class Program
    {
        const string Usage =
@"usage: ArcMapHost.exe [options] <verb> [arguments] [<verb> [arguments] ...]
  verbs run one after another in one session (same application, document and dialog options);
  the first that fails ends the run
options:
  --doc <file.mxd>         open the document: its layers and tables make the focus map
  --select <layer> <where> select the layer's features the where clause finds (repeatable)
  --edit <layer>           start the editor's edit session on the layer's workspace
  --close-dialogs <s>      write down and close each dialog a command opens after s seconds
  --answer <button>        close the next such dialog by pressing this button (repeatable)
  --fill <control>=<value> fill the control of that name in the next dialog that has it (repeatable)
  --popup <item caption>   the item chosen in the next popup menu a tool shows (repeatable)
  --overwrite-output       the geoprocessing option: tools may overwrite their outputs
verbs:
  bars                     list the registered toolbars and menus, every item resolved
  run <ProgID> [x y] [--click x y] [--right-click x y] ...
                           create a command (OnCreate with the application) and click it;
                           a tool then gets the mouse clicks at map coordinates x y
  categories <category>    list the classes registered in a component category
  tools                    list the geoprocessing tools of the registered factories
  params <tool>            list the parameters of a geoprocessing tool
  gp <tool> <value> ...    run a geoprocessing tool (values in parameter order, # for none)
  create <layer> <WKT> [<field>=<value> ...]
                           create a feature as the editor's sketch does, in the edit session";

        static double Number(string s) => double.Parse(s, CultureInfo.InvariantCulture);

        [STAThread]
        static int Main(string[] args)
        {
            var rest = new List<string>(args);
            string doc = null, edit = null;
            var selects = new List<string[]>();
            while (rest.Count > 1 && rest[0].StartsWith("--"))
            {
                int used = 2;
                switch (rest[0])
                {
                    case "--doc": doc = rest[1]; break;
                    case "--edit": edit = rest[1]; break;
                    case "--select":
                        if (rest.Count < 3) { Console.WriteLine(Usage); return 2; }
                        selects.Add(new[] { rest[1], rest[2] }); used = 3; break;
                    case "--close-dialogs": Dialogs.CloseAfter = Number(rest[1]); break;
                    case "--answer": Dialogs.Answers.Enqueue(rest[1]); break;
                    case "--fill":
                        int eq = rest[1].IndexOf('=');
                        if (eq <= 0) { Console.WriteLine(Usage); return 2; }
                        Dialogs.Fills.Add(new KeyValuePair<string, string>(rest[1].Substring(0, eq), rest[1].Substring(eq + 1)));
                        break;
                    case "--popup": CommandBarClass.PopupChoices.Enqueue(rest[1]); break;
                    case "--overwrite-output": ESRI.ArcGIS.Geoprocessing.GPToolRunner.OverwriteOutput = true; used = 1; break;
                    default: Console.WriteLine(Usage); return 2;
                }
                rest.RemoveRange(0, used);
            }
            args = rest.ToArray();
            if (args.Length == 0) { Console.WriteLine(Usage); return 2; }
            Host host = null;
            try
            {
                host = new Host();
                if (doc != null) host.OpenDocument(doc);
                foreach (string[] s in selects)
                    Console.WriteLine("selected {0} feature(s) of {1}", host.Select(s[0], s[1]), s[0]);
                if (edit != null) host.StartEditing(edit);
                int code = 0;
                foreach (string[] verb in Verbs(args))
                    if ((code = Verb(host, verb)) != 0) break;
                host.StopEditing();
                ESRI.ArcGIS.StandIn.StandInData.SaveAll();
                return code;
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                return 1;
            }
        }

        static readonly string[] VerbNames = { "bars", "run", "tools", "params", "categories", "gp", "create" };

        /// <summary>The verbs of the command line, each with its arguments: a verb name starts the
        /// next verb.</summary>
        static List<string[]> Verbs(string[] args)
        {
            var verbs = new List<List<string>>();
            foreach (string a in args)
            {
                if (verbs.Count == 0 || VerbNames.Contains(a)) verbs.Add(new List<string>());
                verbs[verbs.Count - 1].Add(a);
            }
            return verbs.Select(v => v.ToArray()).ToList();
        }

        static int Verb(Host host, string[] args)
        {
            switch (args[0])
            {
                case "bars":
                    foreach (string line in host.Bars("MxCommandBars")) Console.WriteLine(line);
                    return 0;
                case "run":
                    {
                        if (args.Length < 2) break;
                        int i = 2;
                        double[] click = null;
                        if (args.Length >= 4 && !args[2].StartsWith("--")) { click = new[] { Number(args[2]), Number(args[3]) }; i = 4; }
                        var clicks = new List<double[]>();
                        for (; i + 2 < args.Length && (args[i] == "--click" || args[i] == "--right-click"); i += 3)
                            clicks.Add(new[] { Number(args[i + 1]), Number(args[i + 2]), args[i] == "--click" ? 1 : 2 });
                        if (i != args.Length) break;
                        var cmd = host.Run(args[1], click, clicks);
                        Host.WaitForWindows();
                        Console.WriteLine("ran {0} \"{1}\"", args[1], cmd.Caption);
                        foreach (string line in host.Graphics()) Console.WriteLine(line);
                        foreach (string line in host.MapState()) Console.WriteLine(line);
                        return 0;
                    }
                case "tools":
                    foreach (string line in host.Tools()) Console.WriteLine(line);
                    return 0;
                case "params":
                    if (args.Length != 2) break;
                    foreach (string line in host.Parameters(args[1])) Console.WriteLine(line);
                    return 0;
                case "categories":
                    if (args.Length != 2) break;
                    foreach (Type t in Host.Registered(args[1])) Console.WriteLine(t == null ? "(unresolved)" : t.FullName);
                    return 0;
                case "gp":
                    if (args.Length < 2) break;
                    Dialogs.Watch();
                    return Host.RunTool(args[1], args.Skip(2).ToList()) ? 0 : 1;
                case "create":
                    {
                        if (args.Length < 3) break;
                        var feature = host.CreateFeature(args[1], args[2], args.Skip(3).ToArray());
                        Console.WriteLine("created {0}: {1}", args[1], Host.Describe(feature));
                        return 0;
                    }
            }
            // A word that names no verb lands here with the usage text and exit code 2, so a bare
            // document path, which ArcMap itself would open from its command line, is refused; a
            // document reaches this host only through --doc.
            Console.WriteLine(Usage);
            return 2;
        }
    }
}
