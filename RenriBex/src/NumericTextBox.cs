/*
 * A TextBox that accepts only numbers between MinValue and MaxValue and keeps a nullable double
 * Value in step with its text. Keystrokes and paste messages are screened before they reach the
 * box: each builds the text that would result and checks it with IsValid, which also limits digits
 * after the decimal separator to DecimalPlaces. When the text changes, OnTextChanged parses it,
 * clamps an out-of-range number to the nearest bound, stores the result and raises ValueChanged.
 * Emptied text sets Value to null. Losing focus rewrites parsable text in the form double.ToString
 * produces.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;

namespace RenriBex
{
    public class NumericTextBox : TextBox
    {
        // shared (see msdn)
        private static readonly object EVENT_VALUECHANGED = new object();

        // private states
        private double? _value;
        private bool altered;

        private const string DEFAULT_FORMATSTRING = "G";
        private const string DEFAULT_NULLTEXT = "";

        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual string NullText { get; set; }

        [System.ComponentModel.DefaultValue(DEFAULT_FORMATSTRING)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual string FormatString { get; set; }

        /// <summary>
        /// Defaults to 0, so negative numbers are rejected unless MinValue is set below zero;
        /// OnKeyPress lets a lone minus sign through only in that case.
        /// </summary>
        [System.ComponentModel.DefaultValue(0)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual double MinValue { get; set; }

        /// <summary>
        /// The initializer matches the DefaultValue attribute, so the designer treats 10000 as the
        /// unchanged value.
        /// </summary>
        [System.ComponentModel.DefaultValue(10000)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual double MaxValue { get; set; } = 10000;

        // instance variables
        public bool IsAltered
        {
            get { return altered; }
            set { altered = value; Invalidate(); }
        }

        /// <summary>
        /// At 0, IsValid rejects any text that contains the decimal separator, so only whole
        /// numbers can be entered.
        /// </summary>
        [System.ComponentModel.DefaultValue(0)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        public virtual int DecimalPlaces { get; set; }

        /// <summary>
        /// Holds only the first character of the current culture's decimal separator and negative
        /// sign. Digits and control keys are allowed separately in OnKeyPress.
        /// </summary>
        private List<char> allowedCharacters = new List<char>(new char[] {
                CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToCharArray()[0],
                CultureInfo.CurrentCulture.NumberFormat.NegativeSign.ToCharArray()[0]
            });

        public NumericTextBox()
        {
            NullText = DEFAULT_NULLTEXT;
            FormatString = DEFAULT_FORMATSTRING;
        }

        [System.ComponentModel.DefaultValue(null)]
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Bindable(true)]
        public double? Value
        {
            get
            {
                return _value;
            }
            set
            {
                _value = value;
                // Writing Text runs OnTextChanged, which parses the new text and may raise
                // ValueChanged before the explicit call below.
                Text = value.HasValue ? ToText(value.Value) : NullText;
                OnValueChanged(EventArgs.Empty);
            }
        }

        // event
        public event EventHandler ValueChanged
        {
            add { Events.AddHandler(EVENT_VALUECHANGED, value); }
            remove { Events.RemoveHandler(EVENT_VALUECHANGED, value); }
        }

        protected string ToText(double value)
        {
            // Uses the current culture's default double formatting.
            return value.ToString();
        }

        public void OnValueChanged(EventArgs e)
        {
            // Looks up the combined delegate stored under EVENT_VALUECHANGED; with no subscribers
            // the lookup yields null and nothing is raised.
            EventHandler eh = Events[EVENT_VALUECHANGED] as EventHandler;
            if (eh != null)
            {
                eh(this, e);
            }
        }

        // other events

        [System.ComponentModel.Browsable(false)]
        public override string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
                base.Text = value;
            }
        }

        /// <summary>
        /// On leaving the box, parsable text is reformatted, for example "007.50" becomes "7.5" in
        /// a culture using a period. Empty text shows NullText if one is set. Unparsable text falls
        /// back to the current Value, or stays as it is when Value is null.
        /// </summary>
        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);

            double outValue;
            if (Double.TryParse(Text, out outValue))
            {
                Text = outValue.ToString();
            }
            else if (String.IsNullOrEmpty(Text) && !String.IsNullOrEmpty(NullText))
            {
                Text = NullText;
            }
            else if (Value.HasValue)
            {
                Text = Value.ToString();
            }
        }

        /// <summary>
        /// Runs on every text change, including the ones made by the Value setter, OnLostFocus and
        /// the clamping below.
        /// </summary>
        protected override void OnTextChanged(EventArgs e)
        {
            double outValue;
            if (Double.TryParse(Text, out outValue))
            {
                // check outValue agains MaxValue and MinValue values
                if (outValue > MaxValue)
                {
                    // Assigning Text re-enters this method with the bound, which parses in range
                    // and raises ValueChanged before this call returns. SelectAll lets the next
                    // keystroke replace the clamped value. Example: with MaxValue 100, text 250
                    // becomes 100.
                    Text = MaxValue.ToString();
                    SelectAll();
                    _value = MaxValue;
                }
                else if (outValue < MinValue)
                {
                    Text = MinValue.ToString();
                    SelectAll();
                    _value = MinValue;
                }
                else
                {
                    _value = outValue;
                }
                OnValueChanged(e);
            }
            else if (String.IsNullOrEmpty(Text) && _value.HasValue)
            {
                _value = null;
                OnValueChanged(e);
            }
            // The base call raises TextChanged after Value has been updated, so TextChanged
            // handlers see the new Value.
            base.OnTextChanged(e);
        }

        /// <summary>
        /// The text must parse, lie within MinValue and MaxValue inclusive, and have at most
        /// DecimalPlaces digits after the first decimal separator. Example with DecimalPlaces 2:
        /// "3.14" and "3." pass, "3.141" fails. Empty text fails, which is why deleting relies on
        /// control keys passing unchecked.
        /// </summary>
        public bool IsValid(string text)
        {
            double outValue;
            var isValid = false;
            if (Double.TryParse(text, out outValue) &&
                !(outValue < MinValue) &&
                !(outValue > MaxValue))
            {
                if (text.Contains(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator))
                {
                    if (DecimalPlaces > 0 &&
                        (text.Substring(text.IndexOf(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) + 1).Length <= DecimalPlaces))
                    {
                        isValid = true;
                    }
                }
                else
                {
                    isValid = true;
                }
            }
            return isValid;
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            // Rejects by default, and each branch below decides whether to let the character
            // through. Letters, spaces and other symbols stay rejected.
            e.Handled = true;

            if (allowedCharacters.Contains(e.KeyChar))
            {
                // A negative number begins with its sign alone
                string future = FutureText(e.KeyChar.ToString());
                // A lone sign fails IsValid, so it is allowed separately, and only when MinValue
                // permits negatives. Typing "-" before an existing "5" gives "-5", which IsValid
                // checks in the normal way.
                e.Handled = !IsValid(future) && !(MinValue < 0 && future == CultureInfo.CurrentCulture.NumberFormat.NegativeSign);
            }
            else
            {
                var uc = char.GetUnicodeCategory(e.KeyChar);
                if (uc == System.Globalization.UnicodeCategory.Control)
                {
                    // Control characters such as Backspace and Ctrl+V pass unchecked; a paste is
                    // screened later in WndProc.
                    e.Handled = false;
                }
                else if (uc == System.Globalization.UnicodeCategory.DecimalDigitNumber)
                {
                    e.Handled = !IsValid(FutureText(e.KeyChar.ToString()));

                }
            }

            base.OnKeyPress(e);

        }

        /// <summary>
        /// Builds the text as it would read after addedText replaces the current selection.
        /// Example: text "125" with the "2" selected (start 1, length 1) and "9" typed gives "195".
        /// </summary>
        protected string FutureText(string addedText)
        {
            return Text.Substring(0, SelectionStart) + addedText + Text.Substring(SelectionStart + SelectionLength);
        }

        ToolTip tipper = new ToolTip();

        protected override void WndProc(ref Message m)
        {
            const int WM_PASTE = 0x0302;
            // WM_PASTE is checked here because pasting does not pass through OnKeyPress.
            if (m.Msg == WM_PASTE)
            {
                if (Clipboard.ContainsText())
                {
                    String clipboard = FutureText(Clipboard.GetText());

                    if (!IsValid(clipboard))
                    {
                        // Changing the message to WM_NULL makes the base ignore it, so the text
                        // stays unchanged.
                        m.Msg = 0;
                    }
                }
            }
            base.WndProc(ref m);
        }
    }
}
