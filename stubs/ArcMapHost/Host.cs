// Stand-in for the desktop host program: it loads the project's assemblies, registers their
// classes as the real registration would, and calls the classes the real host would call.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

namespace ArcMapHost
{
    public partial class Host
    {
        /// <summary>The project's assemblies, loaded from the host's own folder.</summary>
        public static readonly string[] Parts = { "ArcHydroFramework", "ApUtilsNet9", "ApUniqueIDMgrExt", "LANVANEX", "MiviBex", "ArcHydroNet", "ArcHydroGW" };

        static bool s_registered;
        public readonly MxApplicationClass Application = new MxApplicationClass();

        public Host()
        {
            lock (typeof(Host))
            {
                if (!s_registered) { Register(); s_registered = true; }
            }
            ESRI.ArcGIS.StandIn.StandInData.Application = Application;
            ESRI.ArcGIS.StandIn.StandInData.FocusMap = Application.Document is IMxDocument doc ? doc.FocusMap : null;
            ESRI.ArcGIS.Geoprocessing.GPToolCommandHelperClass.ShowDialog = ShowToolDialog;
        }

        /// <summary>Loads each part, adds its classes to the class registry and calls each
        /// class's COM registration function with its CLSID key.</summary>
        static void Register()
        {
            // The host's own extensions: the editor and the toolbox.
            ComClasses.Add(typeof(ESRI.ArcGIS.Editor.EditorClass));
            ComClasses.Add(typeof(ArcToolboxExtension));
            foreach (string part in Parts)
            {
                Assembly asm = Assembly.Load(part);
                Type[] types;
                try { types = asm.GetTypes(); }
                catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
                foreach (Type t in types.Where(t => t.IsClass && !t.IsAbstract))
                    ComClasses.Add(t);
                foreach (Type t in types)
                {
                    foreach (MethodInfo m in t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
                    {
                        if (!m.IsDefined(typeof(ComRegisterFunctionAttribute), false)) continue;
                        string key = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", t.GUID.ToString().ToUpperInvariant());
                        object arg = m.GetParameters()[0].ParameterType == typeof(Type) ? (object)t : key;
                        m.Invoke(null, new[] { arg });
                    }
                }
            }
        }

        class ItemDef : IItemDef
        {
            public string ID { get; set; }
            public bool Group { get; set; }
            public int SubType { get; set; }
        }

        /// <summary>Lists the registered toolbars and menus of a command bar category, each item
        /// resolved to its class or shown missing.</summary>
        public List<string> Bars(string category = "MxCommandBars")
        {
            var lines = new List<string>();
            Dialogs.Watch();
            // Toolbars first, then the menus that are command bars of their own.
            var bars = ComponentCategories.Members(category).Select(ComClasses.Resolve)
                .OrderBy(t => typeof(IToolBarDef).IsAssignableFrom(t) ? 0 : 1);
            foreach (Type t in bars)
            {
                object bar = Activator.CreateInstance(t);
                if (bar is IToolBarDef tb)
                {
                    lines.Add(string.Format("toolbar \"{0}\" ({1})", tb.Caption, t.FullName));
                    ListItems(lines, 1, tb.ItemCount, tb.GetItemInfo);
                }
                else if (bar is IMenuDef menu)
                {
                    lines.Add(string.Format("menu \"{0}\" ({1})", menu.Caption, t.FullName));
                    ListItems(lines, 1, menu.ItemCount, menu.GetItemInfo);
                }
            }
            return lines;
        }

        void ListItems(List<string> lines, int depth, int count, Action<int, IItemDef> getItem)
        {
            string indent = new string(' ', 2 * depth);
            for (int pos = 0; pos < count; pos++)
            {
                var def = new ItemDef();
                getItem(pos, def);
                string sep = def.Group ? "| " : "";
                Type t = ComClasses.Resolve(def.ID);
                if (t == null)
                {
                    lines.Add(string.Format("{0}{1}{2}: MISSING", indent, sep, def.ID));
                    continue;
                }
                object item = Activator.CreateInstance(t);
                string failed = "";
                if (item is ICommand)
                {
                    // As the real host does, a command on a bar is created once and OnCreate is
                    // called with the application before its caption shows.
                    try { item = ((CommandItemClass)Application.Document.CommandBars.Find(def.ID)).Command; }
                    catch (Exception e) { failed = " (OnCreate failed: " + (e.InnerException ?? e).Message + ")"; }
                }
                if (item is IMenuDef menu)
                {
                    lines.Add(string.Format("{0}{1}menu \"{2}\" ({3})", indent, sep, menu.Caption, t.FullName));
                    ListItems(lines, depth + 1, menu.ItemCount, menu.GetItemInfo);
                }
                else
                {
                    string caption = item is ICommand cmd ? cmd.Caption : "";
                    string kind = item is ITool ? "tool" : item is IToolControl ? "control" : "command";
                    lines.Add(string.Format("{0}{1}{2} \"{3}\" ({4}){5}", indent, sep, kind, caption, t.FullName, failed));
                }
            }
        }

        /// <summary>Creates the command of a ProgID through the host's command bars (OnCreate with
        /// the application) and clicks it; a tool becomes the current tool and then gets the mouse
        /// clicks at the given map coordinates (x, y, and 1 for the left button or 2 for the right
        /// one, which also opens the tool's context menu).</summary>
        public ICommand Run(string progId, double[] click = null, IList<double[]> clicks = null)
        {
            ICommandItem item = Application.Document.CommandBars.Find(progId);
            if (item == null) throw new ArgumentException("no command for ProgID " + progId);
            ICommand cmd = ((CommandItemClass)item).Command;
            Dialogs.Watch();
            // A tool's button makes it the current tool; its click may choose another one.
            if (cmd is ITool) Application.CurrentTool = item;
            item.Execute();
            ShowToolControl(cmd);
            var all = new List<double[]>();
            if (click != null) all.Add(new[] { click[0], click[1], 1 });
            if (clicks != null) all.AddRange(clicks);
            if (all.Count > 0 && (Application.CurrentTool as CommandItemClass)?.Command is ITool tool)
            {
                Dialogs.FillOpen();
                foreach (double[] c in all) Click(tool, c[0], c[1], c.Length > 2 ? (int)c[2] : 1);
            }
            return cmd;
        }

        /// <summary>A mouse click of a tool at map coordinates, through the display transformation.</summary>
        void Click(ITool tool, double mapX, double mapY, int button)
        {
            var view = (IActiveView)((IMxDocument)Application.Document).FocusMap;
            var t = (ESRI.ArcGIS.Display.DisplayTransformationClass)view.ScreenDisplay.DisplayTransformation;
            int x = (int)Math.Round((mapX - t.OriginX) / t.Resolution), y = (int)Math.Round((mapY - t.OriginY) / t.Resolution);
            tool.OnMouseDown(button, 0, x, y);
            tool.OnMouseUp(button, 0, x, y);
            if (button == 2) tool.OnContextMenu(x, y);
        }

        /// <summary>The classes registered in a component category.</summary>
        public static List<Type> Registered(string category)
        {
            return ComponentCategories.Members(category).Select(ComClasses.Resolve).ToList();
        }
    }
}
