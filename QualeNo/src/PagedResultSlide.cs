/*
 * Adds paging to polling slides whose results are shown PAGE_SIZE entries at a time. The start
 * index of the page is persisted in a slide tag. NextPage and PreviousPage move it and redraw, and
 * InternalShowResults draws only the entries of that page on the chart and the ranking table.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;
using ValvoTia;
using QualeNo;
using ValvoTia.Results;
using NLog;
using QualeNo.Slides;

using System.Windows.Threading;
using ValvoTia.TWQuestion.Models;
using ValvoTia.TWQuestion;
using ResponseWare;
using QualeNo.Utilities;
using QualeNo.SlideObjects.RankingTables;


namespace QualeNo
{
    abstract class PagedResultSlide : PollingSlide
    {
        protected bool showOthers;

        public override int ResultsIndex
        {
            get
            {
                int index = 0;
                // A missing or unparsable tag reads as 0, the first page.
                int.TryParse(_slide.Tags[RESULTS_INDEX_TAG], out index);
                return index;
            }
            set
            {
                int index = value;
                // Stepping past the end, or having no results, wraps to the first page.
                if (lastResults == null || index >= lastResults.results.Count)
                {
                    index = 0;
                }
                else if (index < 0)
                {   // start on the last page
                    index = lastResults.results.Count - 1;
                    // A negative index jumps to the start of the last page. With 14 results and
                    // PAGE_SIZE 6, index 13 minus 13 % 6 gives 12, and CurrentPage is then 12 / 6
                    // + 1 = 3.
                    index -= (index % PAGE_SIZE);
                }
                _slide.Tags.Add(RESULTS_INDEX_TAG, index.ToString());
            }
        }

        public int PageCount
        {
            get
            {
                // Rounds up, so 14 results make 3 pages.
                return (int)Math.Ceiling((float)LastResults.results.Count / PAGE_SIZE);
            }
        }

        public int CurrentPage
        {
            get
            {
                return ResultsIndex / PAGE_SIZE + 1;
            }
        }

        public void NextPage()
        {
            // With 14 results, going forward from 12 gives 18, which wraps to 0.
            ResultsIndex = ResultsIndex + PAGE_SIZE;
            RefreshResults();
        }

        public void PreviousPage()
        {
            ResultsIndex = ResultsIndex - PAGE_SIZE;
            RefreshResults();
        }

        public override bool ValidateSlide()
        {
            if (base.ValidateSlide())
            {
                // Both the results and keywords shapes are required; if either is missing the
                // slide is demoted.
                if (FindShape("TPResults") == null || FindShape("TPKeywords") == null)
                {
                    DemoteSlide();
                    return false;
                }
                return true;
            }
            return false;
        }

        public override bool CanTransitionResults
        {
            get
            {
                var lastResults = LastResults;
                if (ResultDisplay == TWResultDisplay.HIDE)
                {
                    return false;
                }
                // Paging transitions exist only when results are visible and fill more than one
                // page.
                if (lastResults == null || lastResults.results.Count <= PAGE_SIZE)
                {
                    return false;
                }
                return true;
            }
        }

        override protected void InternalShowResults(TWResults results)
        {
            if(chart != null)
            {
                // Only the current page's slice of results reaches the chart and the ranking
                // table, and only when a chart exists.
                var resultsToShow = results.Offset(ResultsIndex, PAGE_SIZE);
                chart.ShowResults(resultsToShow);

                var rankingtable = QualeNo.SlideObjects.RankingTables.RankingTable.Load(this);
                if (rankingtable != null)
                    rankingtable.ShowResults(resultsToShow);
            }
        }

        internal override void HandlePollingOpened()
        {
            base.HandlePollingOpened();
            // Each new poll starts on the first page.
            this.ResultsIndex = 0;
        }

        // For word clouds, this is number of words to display, for all other pollings this is the number of answer choices on a page
        static internal int PAGE_SIZE = 6; // default

        public override int PageSize {
            get {
                return PAGE_SIZE;
            }
        }
    }
}
