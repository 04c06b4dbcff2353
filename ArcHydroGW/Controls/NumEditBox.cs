using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;

namespace ArcHydroGW.Controls
{
   /// <summary>
   /// Text box for a number. ToValidate says whether it takes an integer or a float; typing is
   /// limited to the characters such a number can hold, and text that is no number, or lies outside
   /// MinVal..MaxVal, is put back to the last good Value when the box is left.
   /// </summary>
   public class NumEditBox : TextBox
   {
      private float m_value;
      private float m_maxVal = float.MaxValue;
      private float m_minVal = float.MinValue;
      private ValidateType m_toValidate = ValidateType.Float;

      public NumEditBox()
      {
         this.KeyPress  += new KeyPressEventHandler(OnNumKeyPress);
         this.Validating += new CancelEventHandler(OnNumValidating);
      }

      public ValidateType ToValidate
      {
         get { return m_toValidate; }
         set { m_toValidate = value; }
      }

      public float MaxVal
      {
         get { return m_maxVal; }
         set { m_maxVal = value; }
      }

      public float MinVal
      {
         get { return m_minVal; }
         set { m_minVal = value; }
      }

      /// <summary>
      /// The number in the box: the text when it reads as a number in range, else the last good
      /// value. Setting it writes the text.
      /// </summary>
      [DefaultValue(0F)]
      public float Value
      {
         get
         {
            float f;
            if (TryRead(this.Text, out f))
               m_value = f;
            return m_value;
         }
         set
         {
            m_value = value;
            this.Text = (m_toValidate == ValidateType.Integer) ? ((int)value).ToString() : value.ToString();
         }
      }

      private bool TryRead(string text, out float f)
      {
         f = 0F;
         if (m_toValidate == ValidateType.Integer)
         {
            int i;
            if (!int.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, out i))
               return false;
            f = i;
         }
         else if (!float.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out f))
            return false;
         return f >= m_minVal && f <= m_maxVal;
      }

      private void OnNumKeyPress(object sender, KeyPressEventArgs e)
      {
         if (char.IsControl(e.KeyChar) || char.IsDigit(e.KeyChar))
            return;
         string allowed = CultureInfo.CurrentCulture.NumberFormat.NegativeSign;
         if (m_toValidate == ValidateType.Float)
            allowed += CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator + "eE+";
         if (allowed.IndexOf(e.KeyChar) < 0)
            e.Handled = true;
      }

      private void OnNumValidating(object sender, CancelEventArgs e)
      {
         float f;
         if (TryRead(this.Text, out f))
            m_value = f;
         else
            this.Value = m_value;
      }
   }
}
