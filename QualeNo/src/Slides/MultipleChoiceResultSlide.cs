/*
 * Builds and reloads a results slide that charts responses to one multiple-choice polling slide,
 * linked to it by the source question ID stored in a slide tag. CreateSlide inserts a slide right
 * after the current one, keeps only the title placeholder for the question text, writes the type,
 * a new GUID and the source ID as tags, then reloads the slide through LoadSlide before adding the
 * chart, so the tags must be written first. ShowResults takes results that are passed in, or else
 * saved results for the source ID, or else the live results of the source slide.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using Newtonsoft.Json;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

using QualeNo.Utilities;
using QualeNo.TWCharts;
using QualeNo.TaskPane;

using ValvoTia;
using ValvoTia.Results;
using ValvoTia.TWQuestion.Models;
using PP = Microsoft.Office.Interop.PowerPoint;
using NorlaLio;

namespace QualeNo.Slides
{
    internal class MultipleChoiceResultSlide : ResultsSlide
    {
        string primarySource;

        public static MultipleChoiceResultSlide CreateSlide(MultipleChoiceSlide source, TWChartType chartType)
        {
            var pres = ControlModule.powerPointApp.ActivePresentation;
            if (pres != null)
            {
                // The text layout's first shape is the title placeholder; it becomes the question
                // box, 5% from the top, 20% tall, and 80% wide with 10% margins.
                Slide resultSlide = pres.Slides.Add(PresentationModule.CurrentSlideIndex() + 1, PpSlideLayout.ppLayoutText);

                Shape question = resultSlide.Shapes[1];
                question.Name = "TPQuestion";
                question.TextFrame.TextRange.Text = source.Question.questiontext;
                question.Top = pres.PageSetup.SlideHeight * 0.05f;
                question.Height = pres.PageSetup.SlideHeight * 0.20f;
                question.Left = pres.PageSetup.SlideWidth * 0.10f;
                question.Width = pres.PageSetup.SlideWidth * 0.80f;

                // Always deletes shape 2 because the collection shifts down after each delete,
                // leaving only the question box.
                while (resultSlide.Shapes.Count > 1)
                    resultSlide.Shapes[2].Delete();

                resultSlide.Tags.Add(TWASlide.SLIDE_TYPE_TAG, TPSlideType.MultiChoiceResultSlide.SaveValue());
                resultSlide.Tags.Add(ResultsSlide.GUID_TAG, Guid.NewGuid().ToString());
                resultSlide.Tags.Add(ResultsSlide.SOURCE_TAG, source.LorvoniaQuestionID);

                // LoadSlide reads back the tags written just above, including the source ID.
                MultipleChoiceResultSlide result = MultipleChoiceResultSlide.LoadSlide(resultSlide);
                TWChart.AddChart(result, source, chartType);

                result.PPSlide.Select();

                return result;
            }
            return null;
        }

        public static MultipleChoiceResultSlide LoadSlide(Slide slide)
        {
            if (slide != null)
            {
                MultipleChoiceResultSlide result = new MultipleChoiceResultSlide();

                result._slide = slide;
                // If the tag does not parse, TryParse leaves _slideType at its default value.
                Enum.TryParse(slide.Tags[TWASlide.SLIDE_TYPE_TAG], out result._slideType);
                result.primarySource = slide.Tags[ResultsSlide.SOURCE_TAG];

                result.chart = TWChart.LoadChart(result);

                return result;
            }
            else
                return null;
        }

        public override string SlideTypeText { get { return Translations.ResultSlide; } }
        public override TWAPollingType PollingType { get { return TWAPollingType.MULTIPLE_CHOICE; } }
        public override ChartValueFormat ChartValue { get { return ChartValueFormat.PERCENT; } }
        /// <summary>
        /// Nothing happens without a chart. Null results fall back first to stored results for the
        /// source ID, then to DisplayResults of the MultiChoiceSlide with that ID in this
        /// presentation; if both come up empty the chart is left as it was.
        /// </summary>
        public override void ShowResults(TWResults results)
        {
            if (chart != null)
            {
                if (results == null)
                {
                    ResultDataset dataset = ValvoTia.Results.ResultStorage.FindResultsByQuestionId(primarySource);
                    if (dataset != null)
                        results = dataset.results;
                    else
                    {
                        PollingSlide child = (PollingSlide)TWPresentation.Load(PPSlide.Parent).FindSlide(primarySource, new TPSlideType[] { TPSlideType.MultiChoiceSlide });
                        if (child != null)
                            results = child.DisplayResults;
                    }
                }
                if (results != null)
                {
                    chart.ShowResults(results);
                }
            }
        }

        /// <summary>
        /// True when the source ID is among the list's keys; the values are not checked.
        /// </summary>
        public override bool Uses(SortedList<string, string> slideIds)
        {
            return slideIds.ContainsKey(primarySource);
        }

        public override bool Uses(string slideId)
        {
            return slideId == primarySource;
        }
    }
}
