// The host program's handling of the windows a command opens when it runs unattended: each
// dialog is filled as told, written down (title and the text of its controls) and answered or
// closed after a delay, so that scripted runs and tests go on.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace ArcMapHost
{
    public static class Dialogs
    {
        /// <summary>Seconds a dialog stays open before it is closed; below 0 dialogs stay open.</summary>
        public static double CloseAfter = -1;
        /// <summary>The buttons pressed to close the dialogs, one per dialog in order (a dialog
        /// without its button, or with none left, is closed).</summary>
        public static readonly Queue<string> Answers = new Queue<string>();
        /// <summary>Controls to fill (name, value), each in the next dialog that has a control of
        /// that name, before its button is pressed.</summary>
        public static readonly List<KeyValuePair<string, string>> Fills = new List<KeyValuePair<string, string>>();
        /// <summary>What each closed dialog showed.</summary>
        public static readonly List<string> Seen = new List<string>();

        [ThreadStatic] static Timer s_timer;
        [ThreadStatic] static Dictionary<Form, DateTime> s_opened;

        /// <summary>Starts watching the open forms of this thread (a form's timer ticks only on
        /// the thread that runs its message loop).</summary>
        public static void Watch()
        {
            if (CloseAfter < 0 || s_timer != null) return;
            s_opened = new Dictionary<Form, DateTime>();
            s_pressed = new HashSet<Form>();
            s_refused = new HashSet<Form>();
            s_timer = new Timer { Interval = 200 };
            s_timer.Tick += (s, e) => Check();
            s_timer.Start();
        }

        [ThreadStatic] static HashSet<Form> s_pressed;
        [ThreadStatic] static HashSet<Form> s_refused;
        /// <summary>The controls filled in each form: a later fill of the same control waits for the
        /// next dialog. It does not keep a form alive (a form left to its finalizer at exit may
        /// have lost its owner's controls already).</summary>
        static readonly ConditionalWeakTable<Form, HashSet<string>> s_filled = new ConditionalWeakTable<Form, HashSet<string>>();

        static void Check()
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                if (!f.Visible || f.InvokeRequired || s_pressed.Contains(f)) continue;
                if (!s_opened.ContainsKey(f)) { s_opened[f] = DateTime.Now; Later(f, () => Fill(f)); continue; }
                if ((DateTime.Now - s_opened[f]).TotalSeconds < CloseAfter) continue;
                s_opened.Remove(f);
                Later(f, () =>
                {
                    Fill(f);
                    string text = Describe(f);
                    lock (Seen) Seen.Add(text);
                    Console.WriteLine("dialog: " + text);
                    string wanted = Answers.Count > 0 ? Answers.Dequeue() : "";
                    Button answer = AllControls(f).OfType<Button>()
                        .FirstOrDefault(b => b.Visible && wanted != "" && b.Text.Replace("&", "") == wanted);
                    // A window that would not close is hidden the second time: its modal loop ends.
                    bool refused = answer == null && !s_refused.Add(f);
                    if (answer != null) answer.PerformClick(); else if (refused) f.Hide(); else f.Close();
                });
            }
        }

        /// <summary>Runs an action on a form after this tick returns, so that a dialog it opens is
        /// watched too (the timer does not tick inside its own handler); the form waits for it. An
        /// error that a handler throws is written down, as the desktop shows it, and the host goes on.</summary>
        static void Later(Form f, Action action)
        {
            s_pressed.Add(f);
            f.BeginInvoke((Action)(() =>
            {
                try { action(); }
                catch (Exception e) { Console.WriteLine("error: {0}: {1}", e.GetType().Name, e.Message); }
                finally { s_pressed.Remove(f); }
            }));
        }

        /// <summary>Fills the pending fills in the windows open now (a window a command left open
        /// before the tool gets its clicks).</summary>
        public static void FillOpen()
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                if (f.Visible && !f.InvokeRequired) Fill(f);
        }

        /// <summary>Fills the controls of the form that the pending fills name: a text box's
        /// text, a combo or list box item by its text, a check box with true/false.</summary>
        static void Fill(Form f)
        {
            foreach (var fill in Fills.ToList())
            {
                // A control by its Name, else by the form's field that holds it.
                Control c = AllControls(f).FirstOrDefault(x => x.Name == fill.Key)
                    ?? f.GetType().GetField(fill.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic)?.GetValue(f) as Control;
                // The file name box of a file dialog (whose controls have no names) as FileName: the
                // dialog goes to the file's folder first (it may start in a folder this machine lacks).
                if (c == null && fill.Key == "FileName" && AllControls(f).Any(x => x is Label && x.Text == "File name:"))
                {
                    var name = AllControls(f).OfType<ComboBox>().First(x => x.DropDownStyle == ComboBoxStyle.DropDown);
                    Fills.Remove(fill);
                    name.Text = System.IO.Path.GetDirectoryName(fill.Value);
                    AllControls(f).OfType<Button>().First(b => b.Text == "Open" || b.Text == "Save").PerformClick();
                    name.Text = System.IO.Path.GetFileName(fill.Value);
                    continue;
                }
                if (c == null) continue;
                if (!s_filled.GetOrCreateValue(f).Add(fill.Key)) continue;
                Fills.Remove(fill);
                // A check box is toggled as a click toggles it, so that its Click handlers run.
                if (c is CheckBox check && check.Checked != bool.Parse(fill.Value)) Raise(check, typeof(Control), "OnClick");
                if (c is CheckBox) continue;
                else if (c is NumericUpDown number) number.Value = decimal.Parse(fill.Value, System.Globalization.CultureInfo.InvariantCulture);
                else if (c is ListControl list)
                {
                    // A combo box's list is opened first, as a user opens it to choose.
                    if (c is ComboBox) Raise(c, typeof(ComboBox), "OnDropDown");
                    System.Collections.IList items = c is ComboBox cb ? (System.Collections.IList)cb.Items : ((ListBox)c).Items;
                    int index = -1;
                    for (int i = 0; i < items.Count && index < 0; i++)
                        if (list.GetItemText(items[i]) == fill.Value) index = i;
                    if (index < 0 && c is ComboBox combo && combo.DropDownStyle != ComboBoxStyle.DropDownList) combo.Text = fill.Value;
                    else if (index < 0) Console.Error.WriteLine("fill: {0} of dialog [{1}] has no item {2}", fill.Key, f.Text, fill.Value);
                    else
                    {
                        // Chosen as a user chooses it: the choice is also committed.
                        list.SelectedIndex = index;
                        if (c is ComboBox) Raise(c, typeof(ComboBox), "OnSelectionChangeCommitted");
                    }
                }
                else if (c is TreeView tree)
                {
                    // The node of that text is selected, as a user's click selects it.
                    TreeNode node = AllNodes(tree.Nodes).FirstOrDefault(n => n.Text == fill.Value);
                    if (node == null) Console.Error.WriteLine("fill: {0} of dialog [{1}] has no node {2}", fill.Key, f.Text, fill.Value);
                    else tree.SelectedNode = node;
                }
                else c.Text = fill.Value;
            }
        }

        static IEnumerable<TreeNode> AllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode n in nodes)
            {
                yield return n;
                foreach (TreeNode d in AllNodes(n.Nodes)) yield return d;
            }
        }

        static void Raise(Control c, Type type, string method) =>
            type.GetMethod(method, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(c, new object[] { EventArgs.Empty });

        static IEnumerable<Control> AllControls(Control c)
        {
            foreach (Control child in c.Controls)
            {
                yield return child;
                foreach (Control d in AllControls(child)) yield return d;
            }
        }

        /// <summary>The title of a form followed by the non-empty texts of its controls.</summary>
        public static string Describe(Form f)
        {
            // Mono's message box draws its text itself rather than in a control.
            var field = f.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
            var texts = new[] { field?.GetValue(f) as string }.Concat(AllControls(f).Where(c => c.Visible).Select(c => c.Text))
                .Where(t => !string.IsNullOrWhiteSpace(t)).Select(t => t.Replace("\r", " ").Replace("\n", " ").Trim());
            return "[" + f.Text + "] " + string.Join(" | ", texts);
        }
    }
}
