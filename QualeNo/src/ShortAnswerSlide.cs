/*
 * Wraps a slide that polls for a free-text answer, using the same tag-based lifecycle as the
 * numeric slide. Creation writes the slide-type and question XML tags, and LoadSlide rebuilds the
 * wrapper from them. PopulateSlide also adds a GUID tag, polling and a ranking table. The
 * protected model field is also filled directly by the word cloud loader. CaseSensitive and
 * Keywords edit that model, refresh the shown results when correctness can change, and save.
 */
namespace QualeNo {
    using Microsoft.Office.Interop.PowerPoint;
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Xml.Serialization;
    using QualeNo.SlideObjects;
    using QualeNo.SlideObjects.RankingTables;
    using QualeNo.Slides;
    using QualeNo.TWCharts;
    using QualeNo.Utilities;
    using ValvoTia.TWQuestion.Models;
    using ValvoTia.Utilities;
    using PelvoZo;

    internal class ShortAnswerSlide : PagedResultSlide {
        protected TWShortAnswerQuestionModel _question;

        /// <summary>
        /// Short Answer
        /// </summary>
        public override ValvoTia.TWAPollingType PollingType => ValvoTia.TWAPollingType.SHORT_ANSWER;

        /// <summary>
        /// Short Answer
        /// </summary>
        public override string SlideTypeText {
            get {
                return Translations.ShortAnswer;
            }
        }

        public static new ShortAnswerSlide LoadSlide(Slide slide) {
            if(slide != null) {
                var shortAnswerSlide = new ShortAnswerSlide();
                shortAnswerSlide._slide = slide;
                // An unparsable type tag is ignored and leaves the default slide type.
                Enum.TryParse(slide.Tags[SLIDE_TYPE_TAG], out shortAnswerSlide._slideType);
                // The cast throws if the tag holds XML for a different question model type.
                shortAnswerSlide._question = (TWShortAnswerQuestionModel)TWQuestionModel.LoadQuestionXML(
                       slide.Tags[QUESTION_DATA_TAG]);
                return shortAnswerSlide;
            }

            return null;
        }

        public static ShortAnswerSlide CreateSlide(TWShortAnswerQuestionModel question) {
            var presentation = ControlModule.powerPointApp.ActivePresentation;

            if(presentation != null) {
                // The new slide follows the current one. Its first shape becomes the question and
                // its second shape is removed.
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

                shape.TextFrame.TextRange.Text = question.questiontext;

                // Let's delete the extra temp shape
                newSlide.Shapes[2].Delete();

                // LoadSlide reads these tags back, so they are written first. This path adds no
                // GUID, polling or ranking table.
                newSlide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.ShortAnswerSlide.SaveValue());
                newSlide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());

                return LoadSlide(newSlide);
            }

            return null;
        }

        protected override void PostCreateSlide() {
            // Adds the ranking table, then lets the base class finish post-creation.
            RankingTable.Create(this);

            base.PostCreateSlide();
        }

        public static ShortAnswerSlide PopulateSlide(Slide slide, TWShortAnswerQuestionModel question) {
            var shape = slide.FindShape(QUESTION_SHAPE);

            if(question == null) {
                question = new TWShortAnswerQuestionModel {
                    questiontext = Translations.EnterQuestionText,
                    correctvalue = 1
                };
            }

            shape.TextFrame.TextRange.Text = question.questiontext;

            // Writes the type, a fresh GUID and the question XML before loading. Polling is then
            // created and the post-creation step runs on the loaded wrapper.
            slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.ShortAnswerSlide.SaveValue());
            slide.Tags.Add(GUID_TAG, Guid.NewGuid().ToString());
            slide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());

            var loadedSlide = LoadSlide(slide);
            if(loadedSlide != null) {
                TWPolling.Create(loadedSlide);
                loadedSlide.PostCreateSlide();
            }

            return loadedSlide;
        }

        internal void SetQuestion(TWShortAnswerQuestionModel newQuestion) {
            _question = newQuestion;

            // Only persists the tag; results are not refreshed and Save is not called.
            _slide.Tags.Add(PollingSlide.QUESTION_DATA_TAG, _question.SaveQuestionXML());
        }

        public bool CaseSensitive {
            get {
                return _question.casesensitive.ToBoolean();
            }
            set {
                // Case sensitivity only changes the shown results when the chart colours by
                // correct and incorrect. Other colour types skip the refresh but still save.
                _question.casesensitive = value.ToLorvoniaBoolean();

                if(ChartColorType == ValvoTia.TWColorType.CORRECTINCORRECT) {
                    RefreshResults();
                }

                Save();
            }
        }

        public List<string> Keywords {
            get {
                return _question.keywords.keyword;
            }
            set {
                // The list is wrapped in a new keywords block. Results are always refreshed, since
                // keywords decide which answers are marked correct.
                _question.keywords = new TWShortAnswerQuestionModel.TPKeywordsBlock(value);

                RefreshResults();

                Save();
            }
        }

        internal override TWQuestionModel Question {
            get {
                return _question;
            }
        }

        /// <summary>
        /// Default results for SA
        /// </summary>
        internal override TWResults DefaultResults {
            get {
                var results = base.DefaultResults;
                // A correct answer exists only when at least one keyword is set.
                if(Keywords.Count > 0) {
                    results.hasCorrect = true;
                }

                return results;
            }
        }
    }
}
