/*
 * Converts a legacy polling slide into a PollingSlide. Analyze turns the question's settings into
 * conversion issues. Repair replaces a non-autoshape chart, tags the slide with its type and loads
 * it as a PollingSlide, then sets up the polling, result, chart and countdown animations.
 * Subclasses supply the question through the question property and LoadQuestionXML; here these
 * return null and do nothing. Analyze and FixAnimations dereference question, so it must be
 * non-null before they run. Repair records each question ID in the shared TPConverter.UsedIds so
 * that later slides get a different ID.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using QualeNo.SlideObjects;
using ValvoTia;
using ValvoTia.Utilities;
using ValvoTia.TWQuestion.Models;

namespace QualeNo.Utilities.Conversion
{
    class TPPollingConverter : TPSlideConverter
    {
        protected PollingSlide newSlide;
        protected ChartValueFormat valueFormat;
        protected bool useBullets;
        // The current kind the converted slide loads as
        protected Slides.TPSlideType currentType;

        /// <summary>
        /// Stores the source in the inherited slide field, which Analyze, Repair and FixChart all
        /// work on.
        /// </summary>
        public TPPollingConverter(Slide source)
        {
            slide = source;
        }
        public TPPollingConverter() : base() { }

        internal virtual TWQuestionModel question {
            get {
                return null;
            }
        }

        internal virtual void LoadQuestionXML()
        {

        }


        public override List<TPConverter.ConversionIssue> Analyze()
        {
            List<TPConverter.ConversionIssue> issueList = base.Analyze();
            LoadQuestionXML();
            // The flags are strings where null means unset; bool.Parse throws on any text other
            // than true or false.
            if (question.@readonly != null && bool.Parse(question.@readonly))
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.ReadonlySlides));
            }
            if (question.firstresponseonly != null && bool.Parse(question.firstresponseonly))
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.FirstResponse));
            }
            if (question.speedscoring != null && bool.Parse(question.speedscoring))
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.SpeedScoring));
            }
            // Any nonzero incorrect value is reported as high severity, whatever its sign.
            if (question.incorrectvalue != 0)
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.IncorrectPoints));
            }
            // Only one of the two point issues can be added. For example, 1.23 rounds to 1.2 and
            // so reports SingleDigit, while 2.5 passes unchanged.
            if (question.correctvalue < 0)
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.NegativePoints));
            }
            else if (question.correctvalue != System.Math.Round(question.correctvalue, 1))
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.SingleDigit));

            }
            return issueList;
        }

        public override void Repair()
        {
            if (IsConvertable)
            {
                FixChart();
                // The type tag is written before LoadSlide so that the slide loads as currentType.
                slide.Tags.Add(TPConverter.TPTags.TypeTag, currentType.SaveValue());
                newSlide = PollingSlide.LoadSlide(slide);
                // UsedIds.Add throws on a duplicate key, so a repeated ID is first replaced with a
                // fresh GUID.
                if (TPConverter.UsedIds.ContainsKey(newSlide.LorvoniaQuestionID))
                {
                    newSlide.LorvoniaQuestionID = TWQuestionModel.ShowGuid(System.Guid.NewGuid()); // GUID conflict
                }
                TPConverter.UsedIds.Add(newSlide.LorvoniaQuestionID, newSlide.LorvoniaQuestionID);
                if (newSlide != null)
                {
                    newSlide.RefreshResults();
                    FixAnimations();
                }
            }



        }

        protected void FixAnimations()
        {
            Shape polling = newSlide.FindShape("TPPolling");
            if (polling == null)
            {
                // Creates the polling shape when none exists; otherwise it reloads the existing
                // one and resets its animations.
                TWPolling.Create(newSlide);
            }
            else
            {
                TWPolling.Load(newSlide).SetAnimations();
            }

            
            // Results are hidden when showresults is false. They show during polling when the
            // live-charting tag parses as true, and after polling otherwise.
            if (!question.showresults.ToBoolean())
            {
                newSlide.ResultDisplay = TWResultDisplay.HIDE;
            }
            else if (!string.IsNullOrEmpty(slide.Tags[TPConverter.TPTags.LiveChartingTag]) && bool.Parse(slide.Tags[TPConverter.TPTags.LiveChartingTag]))
            {
                newSlide.ResultDisplay = TWResultDisplay.DURING_POLLING;
            }
            else
            {
                newSlide.ResultDisplay = TWResultDisplay.AFTER_POLLING;
            }

            
            if (newSlide.chart != null)
            {
                newSlide.chart.SetAnimations();
            }

            // When a countdown trigger shape exists, the countdown is recreated and the trigger
            // shape is deleted.
            polling = newSlide.FindShape("TPCountdownTrigger");
            if (polling != null)
            {
                if (newSlide.Countdown != null)
                {
                    newSlide.Countdown.Recreate();
                }
                polling.Delete();
            }
            polling = newSlide.FindShape("TPCountdown");
            if (polling != null && newSlide.Countdown != null)
            {
                newSlide.Countdown.SetAnimations();
            }

        }

        protected void FixChart()
        {
            // A chart that is not an autoshape is swapped for a rectangle with the same bounds and
            // tags, sent to the back and given no outline.
            Shape chart = slide.FindShape("TPChart");
            if (chart != null && chart.Type != Microsoft.Office.Core.MsoShapeType.msoAutoShape)
            {
                SortedList<string, string> tags = new SortedList<string, string>();
                // Tags are copied out before the original shape is deleted. The loop counts from 1
                // because tag indexes here start at 1, and SortedList.Add throws if a name
                // repeats.
                for (int i = 1; i <= chart.Tags.Count; i++)
                {
                    string tag = chart.Tags.Name(i);
                    tags.Add(tag, chart.Tags[tag]);
                }
                // Picture chart - we will replace it with with an autoshape
                Shape replaceChart = chart;
                chart = slide.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle,
                    replaceChart.Left, replaceChart.Top, replaceChart.Width, replaceChart.Height);
                chart.Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
                chart.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoSendToBack);
                // The new shape is named only after the old one is deleted, so a later
                // FindShape("TPChart") returns the new shape.
                replaceChart.Delete();
                chart.Name = "TPChart";
                foreach (string tag in tags.Keys)
                {
                    chart.Tags.Add(tag, tags[tag]);
                }
            }
        }
    }
}
