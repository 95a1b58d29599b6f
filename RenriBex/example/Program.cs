/*
 * Builds one window whose flow panel holds each RenriBex control: a button per
 * LorvoniaButtonStyle, a button with a menu, a toggle, two radio buttons, a check box per
 * CheckState, four alert labels, a combo, a numeric box and a score box. Toggle and number changes
 * are printed to the console. With a file name as the first argument, a timer captures the
 * window's client area to that file after 1.5 seconds and closes the window; without one, the
 * window stays until the user closes it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using RenriBex;

// Example: a form that shows each RenriBex control in its styles.
static class Program
{
    /// <summary>
    /// Windows Forms needs its UI thread in a single-threaded apartment.
    /// </summary>
    [STAThread]
    static void Main(string[] args)
    {
        var form = new Form { Text = "RenriBex controls", ClientSize = new Size(520, 420), BackColor = Color.White };
        var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, Padding = new Padding(10) };
        form.Controls.Add(panel);

        // Enum.GetValues yields every style, so a new style gets its own button here, labelled
        // with its name.
        foreach (LorvoniaButtonStyle style in Enum.GetValues(typeof(LorvoniaButtonStyle)))
            panel.Controls.Add(new StandardButton { ButtonStyle = style, Text = style.ToString(), Size = new Size(110, 40) });
        var menu = new ContextMenuStrip();
        menu.Items.Add("First");
        menu.Items.Add("Second");
        // The tests expect a button with a ContextMenuStrip to open that menu when clicked instead
        // of raising Click.
        panel.Controls.Add(new StandardButton { ButtonStyle = LorvoniaButtonStyle.Light, Text = "Menu", Icon = LorvoniaIcon.LorvoniaIconEnum.SETTINGS, ContextMenuStrip = menu, Size = new Size(110, 40) });
        var toggle = new ToggleButton { ButtonStyle = LorvoniaButtonStyle.Dark, Text = "Toggle", Size = new Size(110, 40) };
        toggle.PressedStateChanged += (s, e) => Console.WriteLine("Toggle pressed: " + e.PressedState);
        panel.Controls.Add(toggle);
        panel.Controls.Add(new StandardRadioButton { ButtonStyle = LorvoniaButtonStyle.Dark, Text = "Left", Checked = true, Size = new Size(110, 40) });
        panel.Controls.Add(new StandardRadioButton { ButtonStyle = LorvoniaButtonStyle.Dark, Text = "Right", Size = new Size(110, 40) });
        // One box each for Unchecked, Checked and Indeterminate.
        foreach (CheckState state in Enum.GetValues(typeof(CheckState)))
            panel.Controls.Add(new StandardCheckBox { Text = state.ToString(), CheckState = state, Size = new Size(150, 30) });
        // Only these four alert styles are listed, each labelled with its name.
        foreach (LorvoniaAlertStyle style in new[] { LorvoniaAlertStyle.Default, LorvoniaAlertStyle.Alert, LorvoniaAlertStyle.Caution, LorvoniaAlertStyle.Success })
            panel.Controls.Add(new AlertLabel { AlertStyle = style, Text = style + " message", Size = new Size(240, 34), Padding = new Padding(12, 0, 0, 0) });
        var combo = new StandardCombo { Size = new Size(150, 30) };
        combo.Items.AddRange(new object[] { "One", "Two" });
        panel.Controls.Add(combo);
        var number = new NumericTextBox { Text = "42", Size = new Size(80, 30) };
        number.ValueChanged += (s, e) => Console.WriteLine("Number: " + number.Value);
        panel.Controls.Add(number);
        // MinValue -100 lets the score go negative; DecimalPlaces 1 allows one digit after the
        // point, as in the starting 7.5.
        panel.Controls.Add(new ScoreBox { MinValue = -100, DecimalPlaces = 1, Text = "7.5", Size = new Size(80, 30) });

        if (args.Length > 0)
        {
            // "RenriBexExample.exe shot.png": saves a picture of the form and ends
            var timer = new Timer { Interval = 1500, Enabled = true };
            timer.Tick += (s, e) =>
            {
                // The timer is stopped first so the capture and save run only once.
                timer.Stop();
                // CopyFromScreen reads whatever is on screen, so the area is taken in screen
                // coordinates, and the 1500 ms delay gives the window time to show and paint.
                Rectangle area = form.RectangleToScreen(form.ClientRectangle);
                using (var bitmap = new Bitmap(area.Width, area.Height))
                {
                    using (var g = Graphics.FromImage(bitmap)) g.CopyFromScreen(area.Location, Point.Empty, area.Size);
                    // No format is given, so the bitmap is saved as PNG whatever extension the
                    // name has.
                    bitmap.Save(args[0]);
                }
                // Closing the only form ends Application.Run and the program.
                form.Close();
            };
        }
        Application.Run(form);
    }
}
