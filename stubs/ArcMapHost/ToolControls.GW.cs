// The host's toolbar for a tool control (a command that puts its own window on a toolbar): the
// control's window is shown in a window of its own, titled with the command's caption, where the
// user (and --fill) reaches its boxes; closing it keeps the control for the next run.
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.SystemUI;

namespace ArcMapHost
{
    public partial class Host
    {
        static void ShowToolControl(ICommand cmd)
        {
            if (!(cmd is IToolControl control) || control.hWnd == 0) return;
            Control c = Control.FromHandle(new IntPtr(control.hWnd));
            if (c == null) return;
            while (c.Parent != null && !(c.Parent is Form)) c = c.Parent;
            var bar = new Form { Text = cmd.Caption, FormBorderStyle = FormBorderStyle.FixedToolWindow, ClientSize = c.Size, ShowInTaskbar = false };
            bar.Controls.Add(c);
            bar.FormClosing += (s, e) => bar.Controls.Remove(c);
            bar.Show();
        }
    }
}
