/*
 * Shows a small fixed-size dialog for choosing one color. It draws a caption in the current color
 * and offers a color button that opens a palette just below itself. The chosen color lives in
 * m_color, which the paint handler, the button's center swatch and the Color property all read.
 * Pressing OK sets DialogResult to OK, and the caller then reads Color.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using ArcHydroGW.Controls;

namespace ArcHydroGW.ArcHydro.Forms
{
	/// <summary>
	/// Dialog for picking the display color of a hydrogeologic unit.
	/// </summary>
	public class HGUColorSelector : Form
	{
        /// <summary>
        /// Only OnPaint reads this. A value of -1 makes the caption show the color's RGB components
        /// instead of an id.
        /// </summary>
        private int m_id;
        private HGUColorButton m_colorButton = new HGUColorButton();
        private Button m_okButton = new Button();
        private Color m_color = Color.Black;

        public HGUColorSelector(int a_id, Color a_color)
        {
            m_id = a_id;
            m_color = a_color;

            Text = "HGU Color Selector";
            Size = new System.Drawing.Size(150, 110);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            CenterToParent();

            this.Paint += new System.Windows.Forms.PaintEventHandler(OnPaint);

            m_colorButton.Size = new Size(50, 23);
            m_colorButton.Location = new System.Drawing.Point(10, 50);
            m_colorButton.Click += new System.EventHandler(colorButton_Click);
            m_colorButton.BackColor = System.Drawing.SystemColors.Control;
            m_colorButton.CenterColor = m_color;
            this.Controls.Add(m_colorButton);

            m_okButton.Size = new Size(60, 23);
            m_okButton.Location = new System.Drawing.Point(80, 50);
            m_okButton.Click += new System.EventHandler(OnClickOK);
            m_okButton.BackColor = System.Drawing.SystemColors.Control;
            m_okButton.Text = "OK";
            this.Controls.Add(m_okButton);
        }


        private void colorButton_Click(object sender, System.EventArgs e)
        {           

            HGUColorButton p = (HGUColorButton)sender;
            // The palette is anchored at the button's lower-left corner. The point starts in the
            // form's client coordinates and is converted to screen coordinates before it is passed
            // to the palette dialog.
            Point loc = new Point(p.Left, p.Top + p.Height);

            loc = this.PointToScreen(loc);
            HGUColorPaletteDialog d = new HGUColorPaletteDialog(loc.X, loc.Y);
            d.ShowDialog();

            // Any result other than OK keeps the previous color. The swatch and caption are
            // refreshed either way, and Invalidate makes OnPaint redraw the text in the current
            // color.
            if (d.DialogResult == DialogResult.OK)
            {
                m_color = d.Color;
            }
            p.CenterColor = m_color;
            Invalidate();
            d.Dispose();
        }

        private void OnClickOK(object sender, System.EventArgs e)
        {
            // On a form shown with ShowDialog, setting DialogResult closes the form and makes
            // ShowDialog return OK.
            DialogResult = DialogResult.OK;
        }

        private void OnPaint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            // Get graphics from paint event.
            Graphics g = e.Graphics;

            // With id -1 and pure red, this draws "Color: 255, 0, 0". With id 5, it draws "HGUID:
            // 5", in the current color either way.
            if (m_id == -1)
                g.DrawString("Color: " + "" + m_color.R + ", " + m_color.G + ", " + m_color.B, new Font("Arial", 10, FontStyle.Bold),
                new SolidBrush(m_color), 10f, 10f);
            else
                g.DrawString("HGUID: " + "" + m_id, new Font("Arial", 10, FontStyle.Bold),
                    new SolidBrush(m_color), 10f, 10f);
        }

        public Color Color
        {
            get { return m_color; }
            // The setter changes only the field. It does not update the button swatch or repaint
            // the caption.
            set { m_color = value; }
        }
	}
}
