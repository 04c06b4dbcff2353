/*
 * Provides a button that paints a colour swatch with a drop-down style arrow, and carries an
 * integer code alongside the colour. The constructor hooks Paint to draw three things: a rectangle
 * filled with CenterColor and outlined in black, a small arrow, and a two-tone divider near the
 * right edge. Mouse enter, leave and release each invalidate the button, so the custom drawing is
 * redone after those interactions.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ArcHydroGW.Controls
{
   public class HGUColorButton : Button
   {
      private System.Drawing.Color centerColor;
      private int m_code;

      public HGUColorButton() 
      {
         // -1 marks a button with no code assigned until the Code property is set.
         m_code = -1;
        this.MouseEnter += new EventHandler(OnMouseEnter);
        this.MouseLeave += new EventHandler(OnMouseLeave);
        this.MouseUp    += new MouseEventHandler(OnMouseUp);
        this.Paint      += new PaintEventHandler(ButtonPaint);
      }

      public Color CenterColor
      {
         get
         {
            return this.centerColor;
         }
         set
         {
            this.centerColor = value;
         }
      }

      public int Code
      {
         get
         {
            return m_code;
         }
         set
         {
            m_code = value;
         }
      }

      private void OnMouseEnter(object sender, EventArgs e)
      {
        this.Invalidate();
      }

      private void OnMouseLeave(object sender, EventArgs e)
      {
        this.Invalidate();
      }

      private void OnMouseUp(object sender, MouseEventArgs e)
      {
        this.Invalidate();
      }

      private void ButtonPaint(object sender, PaintEventArgs e) 
      {
        Graphics g = e.Graphics;

        // For an 80x24 client area the swatch spans x=4..64 and y=4..19 (width 80-4-15-1=60,
        // height 24-8-1=15). That leaves the strip on the right free for the arrow and divider.
        Rectangle ccrect = this.ClientRectangle;        
        byte smallMargin  = 4;
        byte cbMargin     = 15;

        Rectangle rect1 =  new Rectangle(ccrect.Left + smallMargin ,
                                         ccrect.Top  + smallMargin,
                                         ccrect.Width - smallMargin - cbMargin - 1,
                                         ccrect.Height - smallMargin*2 - 1);
    

        SolidBrush centerBrush = new SolidBrush(this.centerColor);
        g.FillRectangle(centerBrush, rect1);

        Pen pen      = new Pen(Color.FromKnownColor(KnownColor.Black));
        g.DrawRectangle(pen, rect1);

        // Draw Triangle:       
        Point pt1    = new Point(ccrect.Width - 9 , ccrect.Height/2 - 1);
        Point pt2    = new Point(ccrect.Width - 5 , ccrect.Height/2 - 1);
        // This line and the next two stack into a downward arrow centred at x=Width-7. The rows
        // are five pixels wide just above mid-height, then three pixels, then a single column
        // reaching one row lower. For a height of 24 these fall on rows 11, 12 and 13.
        g.DrawLine(pen, pt1, pt2);

        pt1          = new Point(ccrect.Width - 8 , ccrect.Height/2   );
        pt2          = new Point(ccrect.Width - 6 , ccrect.Height/2   );
        g.DrawLine(pen, pt1, pt2);
        pt1          = new Point(ccrect.Width - 7 , ccrect.Height/2    );
        pt2          = new Point(ccrect.Width - 7 , ccrect.Height/2 + 1);
        g.DrawLine(pen, pt1, pt2);


        // highlights on the CB:
        pen = new Pen(Color.FromKnownColor(KnownColor.ControlDark));
        // A dark line at Width-12 and a light line at Width-11, inset four pixels at top and
        // bottom, form an etched divider between the swatch and the arrow.
        pt1 = new Point(ccrect.Width - 12 , 4);
        pt2 = new Point(ccrect.Width - 12 , ccrect.Height - 5);
        g.DrawLine(pen, pt1, pt2);

        pen = new Pen(Color.FromKnownColor(KnownColor.ControlLightLight));
        pt1 = new Point(ccrect.Width - 11 , 4);
        pt2 = new Point(ccrect.Width - 11 , ccrect.Height - 5);
        g.DrawLine(pen, pt1, pt2);
      }
   }
}
