/*
 * Runs a word cloud poll as a variant of the short answer slide, reusing its question model,
 * keywords and case-sensitivity setting. The hiding static LoadSlide, CreateSlide and
 * PopulateSlide follow the same write-tags-then-load order but tag the slide as WordCloudSlideV2.
 * PostCreateSlide adds a word cloud chart instead of a ranking table. Without poll data, the slide
 * shows a fixed sample of ten answers. Closing a poll can ask the control module to start showing
 * this slide.
 */
namespace QualeNo {
    using System;
    using System.Linq;
    using QualeNo.SlideObjects;
    using QualeNo.SlideObjects.CountdownTimer;
    using QualeNo.Slides;
    using QualeNo.TWCharts;
    using QualeNo.Utilities;
    using ValvoTia;
    using ValvoTia.Utilities;
    using ValvoTia.TWQuestion.Models;
    using PelvoZo;

    /// <summary>
    /// Slide for creating/rending/reacting to a Wordcloud slide
    /// </summary>
    internal class WordCloudSlide : ShortAnswerSlide {
        /// <summary>
        /// This polling slide used polling
        /// </summary>
        public override ValvoTia.TWAPollingType PollingType => ValvoTia.TWAPollingType.WORDCLOUD;

        /// <summary>
        /// Words
        /// </summary>
        public override string SlideTypeText => Translations.Wordcloud;

        /// <summary>
        /// Declared with new, so calls made through ShortAnswerSlide.LoadSlide still build a short
        /// answer wrapper. The field assignments mirror that loader.
        /// </summary>
        public static new WordCloudSlide LoadSlide(Microsoft.Office.Interop.PowerPoint.Slide slide) {
            if(slide != null) {
                var wordCloudSlide = new WordCloudSlide();
                wordCloudSlide._slide = slide;
                Enum.TryParse(slide.Tags[SLIDE_TYPE_TAG], out wordCloudSlide._slideType);
                wordCloudSlide._question = (TWShortAnswerQuestionModel)TWQuestionModel.LoadQuestionXML(
                       slide.Tags[QUESTION_DATA_TAG]);

                return wordCloudSlide;
            }

            return null;
        }

        public static new WordCloudSlide CreateSlide(TWShortAnswerQuestionModel question) {
            var presentation = ControlModule.powerPointApp.ActivePresentation;

            if(presentation != null) {
                var newSlide = presentation.Slides.Add(PresentationModule.CurrentSlideIndex() + 1,
                    Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutText);

                var shape = newSlide.Shapes[1];
                shape.Name = QUESTION_SHAPE;

                if(question == null) {
                    question = new TWShortAnswerQuestionModel {
                        questiontext = Translations.EnterQuestionText,
                        correctvalue = 1
                    };
                }

                // Marks the question model as a word cloud before it is serialized into the tag
                // below.
                question.wordcloud = true.ToLorvoniaBoolean();
                shape.TextFrame.TextRange.Text = question.questiontext;

                // Let's delete the extra temp shape
                newSlide.Shapes[2].Delete();

                newSlide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.WordCloudSlideV2.SaveValue());
                newSlide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());
                return LoadSlide(newSlide);
            }

            return null;
        }

        protected override void PostCreateSlide() {
            // Rewrites the type tag already set by the creation methods, then adds the chart.
            // base.PostCreateSlide is not called, so the ranking table from ShortAnswerSlide is
            // never created.
            _slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.WordCloudSlideV2.SaveValue());
            chart = TWChart.AddChart(this, ValvoTia.TWChartType.WORDCLOUD);

            // The countdown timer is added only when the user setting is on.
            if(UserSettings.ShowCountdownTimer) {
                CircleCountDown.Create(this);
            }

            RefreshResults();

            BelviTroAddin.Utilities.Analytics.AnalyticsModule.SlideInserted(SlideType);
        }

        public static new WordCloudSlide PopulateSlide(Microsoft.Office.Interop.PowerPoint.Slide slide, TWShortAnswerQuestionModel question) {
            var shape = slide.FindShape(QUESTION_SHAPE);

            if(question == null) {
                question = new TWShortAnswerQuestionModel {
                    questiontext = Translations.EnterQuestionText,
                    correctvalue = 1
                };
            }

            shape.TextFrame.TextRange.Text = question.questiontext;

            // The tags go in before LoadSlide reads them. Polling and the post-creation chart then
            // follow on the loaded wrapper.
            slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.WordCloudSlideV2.SaveValue());
            slide.Tags.Add(GUID_TAG, Guid.NewGuid().ToString());
            slide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());

            var loadedSlide = LoadSlide(slide);
            if(loadedSlide != null) {
                TWPolling.Create(loadedSlide);
                loadedSlide.PostCreateSlide();
            }

            return loadedSlide;
        }

        public override bool CanTransitionResults => false;

        /// <summary>
        /// Any requested chart type is replaced by WORDCLOUD, so this slide's chart type cannot
        /// change.
        /// </summary>
        internal override TWChartType ValidateChartType(TWChartType chartType) => TWChartType.WORDCLOUD;

        /// <summary>
        /// Set of default values to display in the cloud when we have no data
        /// </summary>
        /// <param name="results"></param>
        /// <param name="text"></param>
        /// <param name="count"></param>
        internal void AddDefaultResult(TWResults results, string text, int count) {
            // Keywords are matched using the slide's case setting. With the keyword "Hiking",
            // "hiking" is correct when matching ignores case and incorrect when it is
            // case-sensitive.
            var result = new TWResults.TWResult(text, null, count) {
                isCorrect = Keywords.Contains(text, CaseSensitive ? StringComparer.InvariantCulture : StringComparer.InvariantCultureIgnoreCase),
            };

            results.results.Add(result);
        }

        /// <summary>
        /// Default results for wordcloud
        /// </summary>
        internal override TWResults DefaultResults {
            get {
                // Built from scratch rather than from the base defaults. The ten sample counts add
                // up to exactly the responseCount of 100 (20+3+23+5+10+4+5+3+2+25).
                TWResults results = new TWResults {
                    responseCount = 100,
                };

                AddDefaultResult(results, "kayaking", 20);
                AddDefaultResult(results, "ice fishing", 3);
                AddDefaultResult(results, "hiking", 23);

                AddDefaultResult(results, "rock climbing", 5);
                AddDefaultResult(results, "swimming", 10);
                AddDefaultResult(results, "running", 4);

                AddDefaultResult(results, "jogging", 5);
                AddDefaultResult(results, "bungee jumping", 3);
                AddDefaultResult(results, "weight lifting", 2);

                AddDefaultResult(results, "video games", 25);

                if(Keywords.Count > 0) {
                    results.hasCorrect = true;
                }

                // Flags these results as sample data rather than real responses.
                results.Defaults = true;

                return results;
            }
        }

        /// <summary>
        /// Show results for this question using the supplied results.
        /// </summary>
        /// <param name="results"></param>
        protected override void InternalShowResults(TWResults results) {
            // Without a chart, nothing is shown.
            if(chart != null) {
                chart.ShowResults(results);
            }
        }

        /// <summary>
        /// Validate doing a show for this slide.
        /// </summary>
        /// <returns></returns>
        public override bool ValidateSlide() {
            // Returns the base validation result directly, with no word-cloud-specific checks.
            return InternalBaseValidate();
        }

        internal override void HandlePollingClosed() {
            base.HandlePollingClosed();

            // After the base handling, the control module is asked to start showing this slide.
            // This is skipped when the setting is off or when results display only after polling.
            if(UserSettings.SendNonPollingSlides && ResultDisplay != ValvoTia.TWResultDisplay.AFTER_POLLING) {
                // Let's move to show the next slide
                ControlModule.StartShowSlide(PPSlide, 200);
            }
        }
    }
}
