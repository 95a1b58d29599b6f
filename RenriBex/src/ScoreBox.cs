/*
 * A numeric entry box for doubles built on NumericBoxBase, which supplies the CanParse, DoParse
 * and ToText overrides. CanParse reports whether a candidate text is an in-range number with no
 * more than DecimalPlaces fractional digits, and in some cases returns a corrected text through
 * valid. The minus key is handled here instead of being typed: it toggles the culture's negative
 * sign at the front of the text and keeps the caret on the same digit.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace RenriBex
{
    public class ScoreBox : NumericBoxBase<double>
    {
        [System.ComponentModel.DefaultValue(0)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual double MinValue { get; set; }

        [System.ComponentModel.DefaultValue(10000)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual double MaxValue { get; set; } = 10000;

        [System.ComponentModel.DefaultValue(0)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual int DecimalPlaces { get; set; }

        /// <summary>
        /// Returns false for text that is out of range, or that has a decimal separator while
        /// DecimalPlaces is 0. Extra fractional digits are cut to DecimalPlaces and returned
        /// through valid. Example with DecimalPlaces 2: "1.2345" gives false, with valid set to
        /// "1.23".
        /// </summary>
        protected override bool CanParse(string text, out string valid)
        {
            double tempValue = 0.0;
            valid = null;
            bool valueValid = false;
            if (DecimalPlaces == 0 && text.Contains(Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator))
            {
                //Don't allow decimal place
            }
            else
            {
                // A lone separator is offered back as "0" followed by the separator, with the
                // caret after it. That text does not parse, so the method still returns false.
                if(text == Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                {
                    valueValid = false;
                    valid = "0" + Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                    SelectionStart = 2;
                }
                valueValid = double.TryParse(text, out tempValue);
                if (valueValid)
                {
                    string phrase = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;

                    // The bounds are inclusive, so a value equal to MinValue or MaxValue passes.
                    if (tempValue > MaxValue || tempValue < MinValue)
                    {
                        valueValid = false;
                    }
                    else if (text.Contains(phrase))
                    {
                        //validate decimals
                        if(DecimalPlaces == 0 || text.Substring(text.IndexOf(phrase) + phrase.Length).Length > DecimalPlaces)
                        {
                            string adjusted = text.Substring(0, text.IndexOf(phrase)) + phrase + text.Substring(text.IndexOf(phrase) + phrase.Length, DecimalPlaces);
                            valid = adjusted;
                            valueValid = false;
                        }
                    }
                }
            }
            
            return valueValid;
        }

        protected override double? DoParse(string text)
        {
            // double.Parse uses the current culture and throws FormatException on text that does
            // not parse.
            return double.Parse(text);
        }

        protected override string ToText(double value)
        {
            return value.ToString();
        }

        /// <summary>
        /// The '-' key never reaches the base, because it is always marked handled. When MinValue
        /// is below zero, it flips the sign instead of inserting a character.
        /// </summary>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (e.KeyChar == '-')
            {
                if (MinValue < 0)
                {
                    // Any selected text is deleted first, so the toggle applies to what remains.
                    SelectedText = "";
                    int selectStart = SelectionStart;
                    if (Text.StartsWith(Thread.CurrentThread.CurrentCulture.NumberFormat.NegativeSign))
                    {
                        // Example: "-12" with the caret after "1" (position 2) becomes "12" with
                        // the caret at 1, still after "1".
                        Text = Text.Substring(Thread.CurrentThread.CurrentCulture.NumberFormat.NegativeSign.Length);
                        if (selectStart > 0)
                        {
                            SelectionStart = selectStart - Thread.CurrentThread.CurrentCulture.NumberFormat.NegativeSign.Length;      //SelectionStart doesn't detect the missing negative sign when handled
                        }
                    }
                    else
                    {
                        // Example: "12" with the caret at 1 becomes "-12" with the caret at 2, so
                        // it stays just after the same digit.
                        Text = Thread.CurrentThread.CurrentCulture.NumberFormat.NegativeSign + Text;

                        SelectionStart = selectStart + Thread.CurrentThread.CurrentCulture.NumberFormat.NegativeSign.Length;        //SelectionStart doesn't detect the missing negative sign when handled
                    }
                }
                e.Handled = true;
            }
            else
            {
                base.OnKeyPress(e);
            }
        }
    }
}
