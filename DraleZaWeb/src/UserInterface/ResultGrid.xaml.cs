/*
 * Shows a results table ten rows per page, each row holding a rank, a name and either a count or a
 * percentage. ShowResults rebuilds the grid each time from the stored result set and page index,
 * which the Previous and Next handlers change before calling it again. AddTextBlock places each
 * cell, and PageCount derives the page total from the stored results. The count or percent mode
 * comes from ChartModule.chartValueFormat.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using NorlaLio;
using ValvoTia.TWQuestion.Models;
using DraleZaWeb.Utilities;
using BelriDex;


namespace DraleZaWeb.UserInterface
{
    /// <summary>
    /// Interaction logic for ResultGrid.xaml
    /// </summary>
    public partial class ResultGrid : UserControl
    {
        #region constants
        static int PAGE_SIZE = 10;
        #endregion constants
        #region variables
        TWResults currentResults;
        /// <summary>
        /// Zero-based page index, kept across ShowResults calls and reset to 0 when a new result
        /// set has fewer pages.
        /// </summary>
        int currentPage = 0;
        #endregion variables
        public ResultGrid()
        {
            InitializeComponent();
        }
        public void ShowResults(TWResults results)
        {
            tblResults.RowDefinitions.Clear();
            tblResults.Children.Clear();
            txtRate.Text = ChartModule.chartValueFormat == ValvoTia.ChartValueFormat.COUNT ? Translations.Count : Translations.Value_0Percent;
            if (results != null && results.results != null)
            {
                // calulate font size based on pages and size of result grid
                int rows = Math.Max(5, results.results.Count);
                // With rows at least 5 and PAGE_SIZE at 10, scale lies between 50 and 100, so
                // Math.Min(50, scale) is 50 and fontsize comes out as 34 for any count.
                int scale = 500 / Math.Min(PAGE_SIZE, rows);
                int fontsize = Math.Min(50, scale) - 16;
                currentResults = results;
                // Resets to the first page when the kept index is past the end, e.g. index 2 with
                // a new set of 15 results (2 pages).
                if(currentPage >= PageCount)
                {
                    currentPage = 0;
                }
                // add all results for current page
                foreach (TWResults.TWResult result in results.Offset(currentPage * PAGE_SIZE,PAGE_SIZE).results)
                {
                    tblResults.RowDefinitions.Add(new RowDefinition());
                    // Rank is the 1-based row number plus the page offset: the second row on page
                    // index 1 shows 12.
                    AddTextBlock((tblResults.RowDefinitions.Count + currentPage * PAGE_SIZE).ToString(), tblResults.RowDefinitions.Count - 1, 0, fontsize, HorizontalAlignment.Center);
                    AddTextBlock(result.name, tblResults.RowDefinitions.Count - 1, 1, fontsize, HorizontalAlignment.Left);
                    if (ChartModule.chartValueFormat == ValvoTia.ChartValueFormat.COUNT)
                    {
                        AddTextBlock(result.count.ToString(), tblResults.RowDefinitions.Count - 1, 2, fontsize, HorizontalAlignment.Center);
                    }
                    else
                    {
                        // Percent of responders, truncated by the int cast: 7 of 9 gives 77.78 and
                        // shows 77; a responderCount of 0 divides by 1 instead.
                        double rate = ((double)result.count / (double)Math.Max(1, results.responderCount)) * 100.0F;
                        AddTextBlock(string.Format(Translations.XPercent, string.Empty, (int)rate), tblResults.RowDefinitions.Count - 1, 2, fontsize, HorizontalAlignment.Center);
                    }
                    tblResults.RowDefinitions.Last().Height = GridLength.Auto;
                }
                // A trailing star-sized row takes the leftover height so the Auto-height result
                // rows stay packed at the top.
                tblResults.RowDefinitions.Add(new RowDefinition());
                tblResults.RowDefinitions.Last().Height = new GridLength(1, GridUnitType.Star);

                // Both buttons are enabled together whenever there is more than one page, even on
                // the first or last page; the click handlers clamp the index.
                if (PageCount > 1)
                {
                    btnNext.IsEnabled = true;
                    btnPrevious.IsEnabled = true;
                }
                else
                {
                    btnNext.IsEnabled = false;
                    btnPrevious.IsEnabled = false;
                }
            }
            else
            {
                btnNext.IsEnabled = false;
                btnPrevious.IsEnabled = false;
            }

        }
        public void AddTextBlock(string text, int row, int column, int fontSize, HorizontalAlignment alignment)
        {
            Border border = new Border();
            border.HorizontalAlignment = HorizontalAlignment.Stretch;
            border.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
            // Row is the zero-based grid row, so the first, third and every other row after them
            // get the EggShell background as stripes.
            if (row % 2 == 0)
            {
                border.Background = (Brush)this.Resources["EggShell"];
            }
            border.Margin = new Thickness(2);
            TextBlock block = new TextBlock();
            block.Text = text;
            block.HorizontalAlignment = alignment;
            block.FontSize = fontSize;
            block.FontFamily = this.FontFamily;
            block.TextTrimming = TextTrimming.CharacterEllipsis;
            block.TextWrapping = TextWrapping.NoWrap;
            border.Child = block;
            Grid.SetRow(border, row);
            Grid.SetColumn(border, column);
            tblResults.Children.Add(border);
        }

        public int PageCount
        {
            get
            {
                // Needs currentResults already stored by ShowResults; 25 results give Ceiling(2.5)
                // = 3 pages.
                return (int) Math.Ceiling((double)currentResults.results.Count / (double)PAGE_SIZE);
            }
        }

        private void btnPrevious_Click(object sender, RoutedEventArgs e)
        {
            currentPage--;
            if(currentPage < 0)
            {
                currentPage = 0;
            }
            TWAnalytics.UsedPaging();
            ShowResults(currentResults);
        }

        private void btnNext_Click(object sender, RoutedEventArgs e)
        {
            currentPage++;
            if(currentPage >= PageCount)
            {
                currentPage = PageCount - 1;
            }
            TWAnalytics.UsedPaging();
            ShowResults(currentResults);
        }
    }
}
