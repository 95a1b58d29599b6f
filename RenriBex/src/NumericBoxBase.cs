using System;
using System.Globalization;
using System.Windows.Forms;

namespace RenriBex
{
    // A text box that takes only what the derived box can parse as a T
    public abstract class NumericBoxBase<T> : TextBox where T : struct
    {
        private T? _value;

        public event EventHandler ValueChanged;

        // Whether text is a valid value; where it is not but can be mended, valid holds the mended text
        protected abstract bool CanParse(string text, out string valid);
        protected abstract T? DoParse(string text);
        protected abstract string ToText(T value);

        public T? Value
        {
            get { return _value; }
            set { Text = value.HasValue ? ToText(value.Value) : ""; }
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            if (e.Handled || char.GetUnicodeCategory(e.KeyChar) == UnicodeCategory.Control)
            {
                return;
            }

            string future = Text.Substring(0, SelectionStart) + e.KeyChar + Text.Substring(SelectionStart + SelectionLength);
            string valid;
            if (!CanParse(future, out valid))
            {
                e.Handled = true;
                if (valid != null)
                {
                    Text = valid;
                    SelectionStart = valid.Length;
                }
            }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            string valid;
            _value = CanParse(Text, out valid) ? DoParse(Text) : (T?)null;
            base.OnTextChanged(e);
            ValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
