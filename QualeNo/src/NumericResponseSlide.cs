/*
 * Wraps a PowerPoint slide that polls for a numeric answer, keeping the question model in memory
 * and a serialized copy in the slide's QUESTION_DATA_TAG. CreateSlide and PopulateSlide write the
 * slide-type and question tags first and then call LoadSlide, which rebuilds the wrapper from
 * those tags. PopulateSlide also adds a GUID tag, creates polling and runs PostCreateSlide, which
 * adds the ranking table. The scoring properties edit the shared model in place, keep the
 * single-value and range fields consistent with each other, then refresh results and save.
 */
namespace QualeNo {
    using Microsoft.Office.Interop.PowerPoint;
    using Newtonsoft.Json;
    using System;
    using QualeNo.SlideObjects;
    using QualeNo.SlideObjects.RankingTables;
    using QualeNo.Slides;
    using QualeNo.Utilities;
    using ValvoTia.TWQuestion.Models;

    /// <summary>
    /// Slide class to handle the creation/rendering/reacting for a numeric question slide
    /// </summary>
    internal class NumericResponseSlide : PagedResultSlide {
        /// <summary>
        /// used to store question object for fast indexing
        /// </summary>
        protected TWNumericResponseQuestionModel _question;

        /// <summary>
        /// Numeric Response polling
        /// </summary>
        public override ValvoTia.TWAPollingType PollingType => ValvoTia.TWAPollingType.NUMERIC_RESPONSE;

        /// <summary>
        /// Numeric Response
        /// </summary>
        public override string SlideTypeText => Translations.NumericResponse;

        public static new NumericResponseSlide LoadSlide(Slide slide) {
            if(slide != null) {
                var numericResponseSlide = new NumericResponseSlide();
                numericResponseSlide._slide = slide;
                // The TryParse result is ignored, so an unreadable type tag leaves _slideType at
                // its default value.
                Enum.TryParse(slide.Tags[SLIDE_TYPE_TAG], out numericResponseSlide._slideType);
                // The cast throws if the stored XML describes a different question model type.
                numericResponseSlide._question = (TWNumericResponseQuestionModel)TWQuestionModel.LoadQuestionXML(
                       slide.Tags[QUESTION_DATA_TAG]);

                return numericResponseSlide;
            }
            return null;
        }

        public static NumericResponseSlide CreateSlide(TWNumericResponseQuestionModel question) {
            var presentation = ControlModule.powerPointApp.ActivePresentation;
            if(presentation != null) {
                // The new slide is inserted directly after the current one. Its first shape
                // becomes the question shape, and its second shape is deleted below.
                var newSlide = presentation.Slides.Add(PresentationModule.CurrentSlideIndex() + 1,
                    Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutText);

                var shape = newSlide.Shapes[1];
                shape.Name = QUESTION_SHAPE;

                // A null question gets placeholder text and correctvalue 1.
                if(question == null) {
                    question = new TWNumericResponseQuestionModel {
                        questiontext = Translations.EnterQuestionText,
                        correctvalue = 1
                    };
                }

                shape.TextFrame.TextRange.Text = question.questiontext;

                // Let's delete the extra temp shape
                newSlide.Shapes[2].Delete();
                // The tags must be written before LoadSlide, because it reads them back. Unlike
                // PopulateSlide, this path adds no GUID tag, polling or PostCreateSlide step.
                newSlide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.NumericSlide.SaveValue());
                newSlide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());
                return LoadSlide(newSlide);
            }
            return null;
        }

        protected override void PostCreateSlide() {
            // Adds the ranking table before the base class finishes its post-creation work.
            RankingTable.Create(this);

            base.PostCreateSlide();
        }

        public static NumericResponseSlide PopulateSlide(Slide slide, TWNumericResponseQuestionModel question) {
            var shape = slide.FindShape(QUESTION_SHAPE);

            if(question == null) {
                question = new TWNumericResponseQuestionModel {
                    questiontext = Translations.EnterQuestionText,
                    correctvalue = 1 // default 1 as a first answer
                };
            }

            shape.TextFrame.TextRange.Text = question.questiontext;

            // Order matters here. The tags are written first, LoadSlide rebuilds the wrapper from
            // them, and only then are polling and the post-creation objects attached.
            slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.NumericSlide.SaveValue());
            slide.Tags.Add(GUID_TAG, Guid.NewGuid().ToString());
            slide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());
            var loadedSlide = LoadSlide(slide);
            if(loadedSlide != null) {
                TWPolling.Create(loadedSlide);
                loadedSlide.PostCreateSlide();
            }
            return loadedSlide;
        }

        internal void SetQuestion(TWNumericResponseQuestionModel newQuestion) {
            // Replaces the model and rewrites the tag, but neither refreshes results nor calls
            // Save.
            _question = newQuestion;

            _slide.Tags.Add(PollingSlide.QUESTION_DATA_TAG, _question.SaveQuestionXML());
        }

        public enum NumericScoringMethod {
            VALUE, RANGE
        }

        /// <summary>
        /// The scoring method is derived rather than stored: any minvalue means range scoring,
        /// otherwise a single value is scored.
        /// </summary>
        public NumericScoringMethod ScoringMethod {
            get {
                return _question.minvalue.HasValue ? NumericScoringMethod.RANGE : NumericScoringMethod.VALUE;
            }
            set {
                // Switching to VALUE moves minvalue into acceptablevalue and leaves maxvalue as it
                // is. Switching to RANGE goes through MinValue, so acceptable 5 with no max
                // becomes min 5, max 5 and acceptable null. A null acceptable value starts the
                // range at 0.
                if(ScoringMethod != value) {
                    if(value == NumericScoringMethod.VALUE) {
                        _question.acceptablevalue = _question.minvalue;
                        _question.minvalue = null;
                    } else {
                        MinValue = _question.acceptablevalue.GetValueOrDefault();
                    }

                    RefreshResults();

                    Save();
                }
            }
        }

        public double? AcceptableValue {
            get {
                return _question.acceptablevalue;
            }
            set {
                _question.acceptablevalue = value;
                // In value mode the range fields are cleared. In range mode acceptablevalue is set
                // alongside the existing min and max.
                if(ScoringMethod == NumericScoringMethod.VALUE) {
                    _question.minvalue = null;
                    _question.maxvalue = null;
                }

                RefreshResults();

                Save();
            }
        }

        public double? MinValue {
            get {
                return _question.minvalue;
            }
            set {
                // Setting a minimum always clears acceptablevalue, and a non-null minimum switches
                // scoring to RANGE. A missing max copies the new min, and a max below it is
                // raised, so min 10 with max 4 gives 10 to 10. Setting null keeps an existing max
                // and leaves scoring in VALUE mode with no acceptable value.
                _question.minvalue = value;
                _question.acceptablevalue = null;

                if(!_question.maxvalue.HasValue) {
                    _question.maxvalue = value;
                } else if(_question.maxvalue.HasValue && _question.minvalue.HasValue &&
                          _question.maxvalue.HasValue && _question.minvalue.HasValue &&
                          _question.maxvalue < _question.minvalue) {
                    _question.maxvalue = _question.minvalue;
                }

                RefreshResults();

                Save();
            }
        }

        public double? MaxValue {
            get {
                return _question.maxvalue;
            }
            set {
                // Mirrors MinValue: a max below the current min pulls the min down, so min 8 with
                // max 3 gives 3 to 3.
                _question.maxvalue = value;
                _question.acceptablevalue = null;

                // We check that we have a max and min value, and that our minimum value is greater than our max
                if(_question.minvalue.HasValue && _question.maxvalue.HasValue &&
                    _question.minvalue > _question.maxvalue) {
                    _question.minvalue = _question.maxvalue;
                }

                RefreshResults();
                Save();
            }
        }

        /// <summary>
        /// Default results for NR
        /// </summary>
        internal override TWResults DefaultResults {
            get {
                var results = base.DefaultResults;
                // Numeric questions always report that a correct answer exists, whatever the
                // scoring mode.
                results.hasCorrect = true;
                return results;
            }
        }

        internal override TWQuestionModel Question {
            get {
                return _question;
            }
        }
    }
}
