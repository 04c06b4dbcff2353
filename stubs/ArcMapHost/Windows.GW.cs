// The host program's message loop for windows a command leaves open (modeless forms): while
// dialogs are closed after a delay, the host keeps running until each such window is closed.
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace ArcMapHost
{
    public partial class Host
    {
        /// <summary>Runs the message loop while a window is shown, when dialogs are closed after a delay.</summary>
        public static void WaitForWindows()
        {
            if (Dialogs.CloseAfter < 0) return;
            Dialogs.Watch();
            while (System.Windows.Forms.Application.OpenForms.Cast<Form>().Any(f => f.Visible))
            {
                System.Windows.Forms.Application.DoEvents();
                Thread.Sleep(50);
            }
        }
    }
}
