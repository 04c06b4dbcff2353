/*
 * Shows one message in a fixed dialog. The constructor calls Show itself, so creating the form
 * displays it modelessly without blocking the caller. OK closes it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ArcHydroGW.ArcHydro.Forms
{
    /// <summary>
    /// Shows one error message with an OK button, as soon as it is created.
    /// </summary>
    public class FormError : Form
    {
        private System.Windows.Forms.Label txtMessage;
        private System.Windows.Forms.Button btnOK;

        public FormError(string a_message)
        {
            InitializeComponent();
            this.txtMessage.Text = a_message;
            Show();
        }

        private void InitializeComponent()
        {
            this.txtMessage = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.txtMessage.Location = new System.Drawing.Point(12, 12);
            this.txtMessage.Name = "txtMessage";
            this.txtMessage.Size = new System.Drawing.Size(300, 60);
            this.txtMessage.TabIndex = 0;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(125, 80);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "OK";
            this.btnOK.Click += (s, e) => Close();
            this.AcceptButton = this.btnOK;
            this.ClientSize = new System.Drawing.Size(324, 112);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.txtMessage);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormError";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Error";
            this.ResumeLayout(false);
        }
    }
}
