using System.Windows.Forms;

namespace ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands
{
    /// <summary>
    /// Shows an error message to the user.
    /// </summary>
    internal static class MessageBoxHelper
    {
        public static void ShowMessageBox(string a_message)
        {
            MessageBox.Show(a_message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
        }
    }
}
