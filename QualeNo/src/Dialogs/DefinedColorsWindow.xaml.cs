/*
 * Edits a copy of a list of nullable colours. Each entry gets a swatch button whose Tag holds its
 * index. Clicking a swatch opens the Windows Forms colour dialog, stores the pick at that index
 * and repaints the swatch. A caller reads Colors once ShowDialog returns true.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DrawingColor = System.Drawing.Color;

namespace QualeNo.Dialogs
{
    /// <summary>
    /// Interaction logic for DefinedColorsWindow.xaml: the chart's defined colours, each picked with the colour dialog.
    /// A colour the selected slides disagree on is empty until one is picked.
    /// </summary>
    public partial class DefinedColorsWindow : Window
    {
        public List<DrawingColor?> Colors { get; private set; }

        public DefinedColorsWindow(List<DrawingColor?> colors)
        {
            InitializeComponent();
            // Copying the list leaves the caller's list untouched when the window is cancelled.
            Colors = new List<DrawingColor?>(colors);
            for (int i = 0; i < Colors.Count; i++)
            {
                // The Tag index is how ShowColor and Swatch_Click find the swatch's entry in
                // Colors.
                Button swatch = new Button { Width = 26, Height = 26, Margin = new Thickness(2), Tag = i };
                swatch.Click += Swatch_Click;
                pnlColors.Children.Add(swatch);
                ShowColor(swatch);
            }
        }

        private void ShowColor(Button swatch)
        {
            DrawingColor? color = Colors[(int)swatch.Tag];
            // The System.Drawing colour is rebuilt as a WPF colour, alpha included. A null entry
            // paints the swatch transparent.
            swatch.Background = color.HasValue ? new SolidColorBrush(Color.FromArgb(color.Value.A, color.Value.R, color.Value.G, color.Value.B)) : Brushes.Transparent;
        }

        private void Swatch_Click(object sender, RoutedEventArgs e)
        {
            Button swatch = (Button)sender;
            using (System.Windows.Forms.ColorDialog dialog = new System.Windows.Forms.ColorDialog { FullOpen = true })
            {
                // An empty entry opens the dialog on white.
                dialog.Color = Colors[(int)swatch.Tag] ?? DrawingColor.White;
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    // Only OK writes back, so cancelling leaves the entry as it was, null
                    // included.
                    Colors[(int)swatch.Tag] = dialog.Color;
                    ShowColor(swatch);
                }
            }
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the window and makes ShowDialog return true.
            DialogResult = true;
        }
    }
}
