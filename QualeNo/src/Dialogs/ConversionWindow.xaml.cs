/*
 * Shows, as a modal window, what a TPConverter found in an older presentation. A summary line
 * gives three slide counts, and two lists name the major and minor issues. Each issue in the lists
 * is followed in parentheses by the converter's Issues entry for it.
 */
using System.Linq;
using System.Windows;
using QualeNo.Utilities.Conversion;

namespace QualeNo.Dialogs
{
    /// <summary>
    /// Interaction logic for ConversionWindow.xaml: what converting an older presentation found, slide by slide.
    /// </summary>
    public partial class ConversionWindow : Window
    {
        internal static void DisplayPrompt(TPConverter converter)
        {
            new ConversionWindow(converter).ShowDialog();
        }

        private ConversionWindow(TPConverter converter)
        {
            InitializeComponent();
            // The format's argument 0 is null, so only placeholders 1 to 3 carry counts. Slides
            // convertible with minor issues and those convertible with major issues are added into
            // one middle figure.
            lblSummary.Text = string.Format(Translations.PresentationAnalysisMessage, null, converter.FullyConvertibleSlides.Count,
                converter.ConvertableWithMinor.Count + converter.ConvertableWithMajor.Count, converter.NonconvertableSlides.Count);
            // ToList builds the display strings once, rather than leaving a deferred query as the
            // list's item source.
            lstMajor.ItemsSource = converter.MajorIssues.Select(issue => issue + " (" + converter.Issues[issue] + ")").ToList();
            lstMinor.ItemsSource = converter.MinorIssues.Select(issue => issue + " (" + converter.Issues[issue] + ")").ToList();
        }
    }
}
