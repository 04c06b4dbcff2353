// Stand-in for the desktop host's toolbox extension and its tool dialog: a tool of the registered
// function factories found by name, and a plain form listing the tool's parameters (a text box
// each, named after the parameter) whose OK runs the tool through the geoprocessing runner.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.GeoprocessingUI;

namespace ArcMapHost
{
    /// <summary>The toolbox extension of the application: tools by name from the registered
    /// function factories.</summary>
    [ProgId("esriGeoprocessingUI.ArcToolboxExtension")]
    public class ArcToolboxExtension : IExtension, IArcToolboxExtension, IArcToolbox
    {
        public string Name => "ArcToolbox";
        public void Startup(ref object initializationData) { }
        public void Shutdown() { }
        public IArcToolbox ArcToolbox => this;

        /// <summary>The tool of that name; a name no factory knows fails as the host's does, with a
        /// COMException.</summary>
        public IGPTool GetToolbyNameString(string name)
        {
            IGPFunction function = GPToolRunner.Find(name);
            if (function == null) throw new COMException("no tool named " + name);
            return new FactoryTool(name, function);
        }
    }

    /// <summary>A tool of a function factory: its parameters (the same array on every read, so
    /// that values set on them reach the dialog), validated and executed by the function.</summary>
    public class FactoryTool : IGPTool
    {
        public readonly string ToolName;
        readonly IGPFunction m_function;
        IArray m_parameters;

        public FactoryTool(string name, IGPFunction function)
        {
            ToolName = name;
            m_function = function;
        }

        public IArray ParameterInfo => m_parameters ?? (m_parameters = m_function.ParameterInfo);

        public IGPMessages Validate(IArray paramvalues, bool updateValues, object envMgr)
            => m_function.Validate(paramvalues, updateValues, envMgr as IGPEnvironmentManager);

        public void Execute(IArray paramvalues, ITrackCancel trackcancel, object envMgr, IGPMessages messages)
            => m_function.Execute(paramvalues, trackcancel, envMgr as IGPEnvironmentManager, messages);
    }

    public partial class Host
    {
        /// <summary>Runs a tool through the geoprocessing runner with its values as text in
        /// parameter order ("#" for an empty one); prints the messages and returns false when the
        /// runner fails or gives an error.</summary>
        public static bool RunTool(string toolName, IList<string> values)
        {
            IGPMessages messages = new GPMessagesClass();
            bool ok = GPToolRunner.Run(toolName, values, messages);
            for (int i = 0; i < messages.Count; i++)
            {
                IGPMessage m = messages.GetMessage(i);
                if (m.IsError()) ok = false;
                Console.WriteLine((m.IsError() ? "error: " : m.IsWarning() ? "warning: " : "") + m.Description);
            }
            return ok;
        }

        /// <summary>The host's tool dialog: a text box per parameter (named after it, holding the
        /// value set on it); OK runs the tool with the texts.</summary>
        public static void ShowToolDialog(IGPTool tool)
        {
            string name = tool is FactoryTool ft ? ft.ToolName : "";
            IArray parameters = tool.ParameterInfo;
            using (var form = new Form { Text = name, FormBorderStyle = FormBorderStyle.FixedDialog, Width = 460 })
            {
                var boxes = new List<TextBox>();
                int y = 8;
                for (int i = 0; i < parameters.Count; i++)
                {
                    var p = (IGPParameter)parameters.get_Element(i);
                    form.Controls.Add(new Label { Text = p.DisplayName, Left = 8, Top = y + 3, Width = 180 });
                    var box = new TextBox { Name = p.Name, Left = 192, Top = y, Width = 240 };
                    if (p.Value != null && !p.Value.IsEmpty()) box.Text = p.Value.GetAsText();
                    if (p.Direction == esriGPParameterDirection.esriGPParameterDirectionOutput && p.ParameterType == esriGPParameterType.esriGPParameterTypeDerived)
                        box.Enabled = false;
                    form.Controls.Add(box);
                    boxes.Add(box);
                    y += 28;
                }
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Left = 276, Top = y + 8, Width = 75 };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Left = 357, Top = y + 8, Width = 75 };
                form.Controls.Add(ok);
                form.Controls.Add(cancel);
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                form.ClientSize = new System.Drawing.Size(440, y + 40);
                Dialogs.Watch();
                if (form.ShowDialog() != DialogResult.OK) return;
                var values = new List<string>();
                foreach (TextBox box in boxes) values.Add(box.Text.Trim() == "" ? "#" : box.Text);
                Console.WriteLine("running {0}", name);
                Console.WriteLine(RunTool(name, values) ? "{0} succeeded" : "{0} failed", name);
            }
        }
    }
}
