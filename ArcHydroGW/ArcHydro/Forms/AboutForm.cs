/*
 * Builds a fixed-size About dialog showing a logo, the toolkit name, a description and an OK
 * button that closes it. The constructor lays out the controls and then writes the version label.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace ArcHydroGW.ArcHydro.Forms
{
    /// <summary>
    /// About box of the groundwater toolkit: its icon, name, version and an OK button.
    /// </summary>
    public class AboutForm : Form
    {
        private System.Windows.Forms.PictureBox picLogo;
        private System.Windows.Forms.Label txtProduct;
        private System.Windows.Forms.Label txtVersion;
        private System.Windows.Forms.Label txtDescription;
        private System.Windows.Forms.Button btnOK;

        public AboutForm()
        {
            InitializeComponent();
            // Reads the version of the assembly that holds this form. Version.ToString() gives all
            // four parts: major.minor.build.revision.
            this.txtVersion.Text = "Version " + Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        private void InitializeComponent()
        {
            this.picLogo = new System.Windows.Forms.PictureBox();
            this.txtProduct = new System.Windows.Forms.Label();
            this.txtVersion = new System.Windows.Forms.Label();
            this.txtDescription = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.picLogo.Image = ArcHydroGW.Properties.Resources.Quavatro_faded;
            this.picLogo.Location = new System.Drawing.Point(12, 12);
            this.picLogo.Name = "picLogo";
            this.picLogo.Size = new System.Drawing.Size(64, 64);
            this.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.txtProduct.Font = new System.Drawing.Font(this.Font, System.Drawing.FontStyle.Bold);
            this.txtProduct.Location = new System.Drawing.Point(88, 12);
            this.txtProduct.Name = "txtProduct";
            this.txtProduct.Size = new System.Drawing.Size(250, 20);
            this.txtProduct.Text = "Arc Hydro Groundwater Toolkit";
            this.txtVersion.Location = new System.Drawing.Point(88, 36);
            this.txtVersion.Name = "txtVersion";
            this.txtVersion.Size = new System.Drawing.Size(250, 20);
            this.txtDescription.Location = new System.Drawing.Point(88, 60);
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.Size = new System.Drawing.Size(250, 40);
            this.txtDescription.Text = "Arc Hydro Groundwater, Subsurface Analyst and MODFLOW Analyst tools.";
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(263, 108);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.Text = "OK";
            this.btnOK.Click += new System.EventHandler(this.OnOK);
            this.AcceptButton = this.btnOK;
            this.ClientSize = new System.Drawing.Size(350, 143);
            this.Controls.Add(this.picLogo);
            this.Controls.Add(this.txtProduct);
            this.Controls.Add(this.txtVersion);
            this.Controls.Add(this.txtDescription);
            this.Controls.Add(this.btnOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ArcHydroGW.Properties.Resources.AHGWIcon;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AboutForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "About Arc Hydro Groundwater";
            this.ResumeLayout(false);
        }

        private void OnOK(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
