/*
 * Shows a small tool window at a given screen point, with a grid of preset colour buttons and a
 * button that opens the system colour dialog. Either path stores the picked colour and sets
 * DialogResult to OK, which closes the form when it is shown modally.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ArcHydroGW.ArcHydro.Forms
{
    /// <summary>
    /// Pop-up colour palette shown at a screen position: a click on a swatch picks its colour, "More
    /// colors..." opens the standard colour dialog. DialogResult is OK once a colour is picked.
    /// </summary>
    public class HGUColorPaletteDialog : Form
    {
        /// <summary>
        /// The grid is filled row by row, eight colours per row, giving three full rows.
        /// </summary>
        private static readonly Color[] s_palette = new Color[] {
            Color.Black, Color.Gray, Color.Maroon, Color.Olive, Color.Green, Color.Teal, Color.Navy, Color.Purple,
            Color.White, Color.Silver, Color.Red, Color.Yellow, Color.Lime, Color.Aqua, Color.Blue, Color.Fuchsia,
            Color.SaddleBrown, Color.Tan, Color.Orange, Color.Gold, Color.YellowGreen, Color.SkyBlue, Color.SlateBlue, Color.Pink };
        private const int c_swatch = 18;
        private const int c_columns = 8;
        private Color m_color = Color.Black;
        private System.Windows.Forms.Button btnMore;

        public HGUColorPaletteDialog(int a_x, int a_y)
        {
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.Manual;
            this.Location = new Point(a_x, a_y);
            // Rounds up so that a partial last row still gets space: (24 + 7) / 8 = 3 rows.
            int rows = (s_palette.Length + c_columns - 1) / c_columns;
            for (int i = 0; i < s_palette.Length; i++)
            {
                Button swatch = new Button();
                swatch.BackColor = s_palette[i];
                swatch.FlatStyle = FlatStyle.Flat;
                // Each cell is the 18-pixel swatch plus a 2-pixel gap, so index 10 lands at column
                // 2, row 1, which is (44, 24).
                swatch.Bounds = new Rectangle(4 + (i % c_columns) * (c_swatch + 2), 4 + (i / c_columns) * (c_swatch + 2), c_swatch, c_swatch);
                swatch.Click += new EventHandler(OnSwatch);
                this.Controls.Add(swatch);
            }
            btnMore = new Button();
            btnMore.Text = "More colors...";
            // Placed below the last row at 8 + 3 × 20 = 68 and spanning the grid's width of 8 × 20
            // − 2 = 158.
            btnMore.Bounds = new Rectangle(4, 8 + rows * (c_swatch + 2), c_columns * (c_swatch + 2) - 2, 23);
            btnMore.Click += new EventHandler(OnMore);
            this.Controls.Add(btnMore);
            // For the present palette this gives a width of 168 and a height of 68 + 23 + 4 = 95.
            this.ClientSize = new Size(8 + c_columns * (c_swatch + 2), btnMore.Bottom + 4);
            this.Text = "Color";
        }

        /// <summary>
        /// The colour picked; black until one is.
        /// </summary>
        public Color Color
        {
            get { return m_color; }
        }

        private void OnSwatch(object sender, EventArgs e)
        {
            m_color = ((Button)sender).BackColor;
            this.DialogResult = DialogResult.OK;
        }

        private void OnMore(object sender, EventArgs e)
        {
            using (ColorDialog dlg = new ColorDialog())
            {
                // The dialog opens on the current colour; cancelling it changes nothing and leaves
                // the palette open.
                dlg.Color = m_color;
                if (dlg.ShowDialog(this) == DialogResult.OK)
                {
                    m_color = dlg.Color;
                    this.DialogResult = DialogResult.OK;
                }
            }
        }
    }
}
