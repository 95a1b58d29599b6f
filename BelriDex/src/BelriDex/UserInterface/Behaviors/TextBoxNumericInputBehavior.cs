/*
 * Attached behavior that filters typed input to digits, the culture's decimal separator and its
 * minus sign, and announces every parsable text as a bubbling OnValueChanged event. Setting
 * IsEnabled hooks or unhooks the two TextBox handlers; elements that are not a TextBox are
 * ignored.
 */
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelriDex.UserInterface.Behaviors
{
    /// <summary>
    /// Lets a text box take numbers only; each change that reads as a number raises OnValueChangedEvent with the
    /// number (a double) as its original source. Set IsEnabled="True" on the text box to attach it.
    /// </summary>
    public static class TextBoxNumericInputBehavior
    {
        public static readonly RoutedEvent OnValueChangedEvent = EventManager.RegisterRoutedEvent("OnValueChanged",
            RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TextBoxNumericInputBehavior));

        public static readonly DependencyProperty IsEnabledProperty = DependencyProperty.RegisterAttached("IsEnabled",
            typeof(bool), typeof(TextBoxNumericInputBehavior), new PropertyMetadata(false, OnIsEnabledChanged));

        public static bool GetIsEnabled(DependencyObject element)
        {
            return (bool)element.GetValue(IsEnabledProperty);
        }

        public static void SetIsEnabled(DependencyObject element, bool value)
        {
            element.SetValue(IsEnabledProperty, value);
        }

        private static void OnIsEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            TextBox textBox = d as TextBox;
            if (textBox == null)
            {
                return;
            }
            // Removing the handlers first keeps them from being attached twice when IsEnabled is
            // set to true again, and leaves none attached when it turns false.
            textBox.PreviewTextInput -= TextBox_PreviewTextInput;
            textBox.TextChanged -= TextBox_TextChanged;
            if ((bool)e.NewValue)
            {
                textBox.PreviewTextInput += TextBox_PreviewTextInput;
                textBox.TextChanged += TextBox_TextChanged;
            }
        }

        private static void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            NumberFormatInfo format = CultureInfo.CurrentCulture.NumberFormat;
            foreach (char c in e.Text)
            {
                // One disallowed character rejects the whole input chunk, such as "1a" under
                // en-US. The group separator is rejected as well, so "1,000" cannot be typed
                // there.
                if (!char.IsDigit(c) && format.NumberDecimalSeparator.IndexOf(c) < 0 && format.NegativeSign.IndexOf(c) < 0)
                {
                    e.Handled = true;
                }
            }
        }

        private static void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            double value;
            TextBox textBox = (TextBox)sender;
            // Partial text such as "-" or an empty box fails to parse and raises nothing, so
            // listeners keep the last valid number.
            if (double.TryParse(textBox.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out value))
            {
                // The number is carried as both Source and OriginalSource of the event args.
                textBox.RaiseEvent(new RoutedEventArgs(OnValueChangedEvent, value));
            }
        }
    }
}
