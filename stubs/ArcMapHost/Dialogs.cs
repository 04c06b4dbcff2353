// The host program's handling of the windows a command opens when it runs unattended: each
// dialog is written down (title and the text of its controls) and closed after a delay, so that
// scripted runs and tests go on.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace ArcMapHost
{
    public static class Dialogs
    {
        /// <summary>Seconds a dialog stays open before it is closed; below 0 dialogs stay open.</summary>
        public static double CloseAfter = -1;
        /// <summary>The button pressed to close a dialog that has it (else the dialog is closed).</summary>
        public static string Answer = "";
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
            s_timer = new Timer { Interval = 200 };
            s_timer.Tick += (s, e) => Check();
            s_timer.Start();
        }

        static void Check()
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                if (!f.Visible || f.InvokeRequired) continue;
                if (!s_opened.ContainsKey(f)) s_opened[f] = DateTime.Now;
                if ((DateTime.Now - s_opened[f]).TotalSeconds < CloseAfter) continue;
                s_opened.Remove(f);
                string text = Describe(f);
                lock (Seen) Seen.Add(text);
                Console.WriteLine("dialog: " + text);
                Button answer = AllControls(f).OfType<Button>()
                    .FirstOrDefault(b => b.Visible && Answer != "" && b.Text.Replace("&", "") == Answer);
                if (answer != null) answer.PerformClick();
                else f.Close();
            }
        }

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
