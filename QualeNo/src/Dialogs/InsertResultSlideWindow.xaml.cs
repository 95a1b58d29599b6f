using System.Windows;
using QualeNo.Slides;
using ValvoTia;

namespace QualeNo.Dialogs
{
    /// <summary>
    /// Interaction logic for InsertResultSlideWindow.xaml: adds a slide that charts a multiple-choice question's results.
    /// </summary>
    public partial class InsertResultSlideWindow : Window
    {
        /// <summary> Asks for the chart and inserts the result slide; true when one was inserted. </summary>
        internal static bool Prompt(MultipleChoiceSlide source)
        {
            InsertResultSlideWindow window = new InsertResultSlideWindow();
            if (window.ShowDialog() != true)
            {
                return false;
            }
            return MultipleChoiceResultSlide.CreateSlide(source, window.ChartType) != null;
        }

        private InsertResultSlideWindow()
        {
            InitializeComponent();
        }

        private TWChartType ChartType
        {
            get
            {
                if (optHorizontal.IsChecked == true) return TWChartType.HORIZONTAL;
                if (optPie.IsChecked == true) return TWChartType.PIE;
                if (optDoughnut.IsChecked == true) return TWChartType.DOUGHNUT;
                return TWChartType.VERTICAL;
            }
        }

        private void btnInsert_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
