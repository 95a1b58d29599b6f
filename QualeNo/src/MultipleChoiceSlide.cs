/*
 * Binds a PowerPoint slide to a multiple-choice question model that is kept as XML in the slide's
 * tags. LoadSlide rebuilds the wrapper from those tags, while CreateSlide and PopulateSlide write
 * the question and answer shapes and the tags and then load the slide back. User edits arrive
 * through ProcessLastSelectionData, which calls HaveAnswersChanged to copy the answer paragraphs
 * into the model, then updates the correct-answer-indicator shapes and calls Save. The _question
 * model drives the indicators, the default chart results and the multiple-response limit.
 */
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows;
using QualeNo.SlideObjects.CorrectAnswerIndicator;
using QualeNo.SlideObjects;
using QualeNo.Slides;
using QualeNo.Utilities;
using NorlaLio;
using ValvoTia;
using ValvoTia.Utilities;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using PelvoZo;
using PPP = Microsoft.Office.Interop.PowerPoint;

namespace QualeNo {
	internal class MultipleChoiceSlide : PollingSlide {

        /// <summary>
        /// Tag key read by LoadSlide; when its value parses as true, LoadSlide returns null instead
        /// of wrapping the slide.
        /// </summary>
        public static String IsPictureSlide = "IsPictureSlide";

        public override TWAPollingType PollingType => TWAPollingType.MULTIPLE_CHOICE;

        public override string SlideTypeText => Translations.MultipleChoice;

        /// <summary>
        /// Parsed from the question-data tag in LoadSlide, and read or changed by nearly every
        /// property below, so those members expect LoadSlide to have set it.
        /// </summary>
        TWMultipleChoiceQuestionModel _question;

        /// <summary>
        /// Returns null for a null slide or a tagged picture slide. If the slide-type tag does not
        /// parse, _slideType keeps its default. The explicit cast throws if the parsed question is
        /// not a multiple-choice model.
        /// </summary>
        public static MultipleChoiceSlide LoadSlide(PPP.Slide slide) {
            if (slide == null) { return null; }
            bool isMedia = false;
            // If set this is one of PicChoice, TextChoice, PicTextChoice converted to MultipleChoice
            bool.TryParse(slide.Tags[MultipleChoiceSlide.IsPictureSlide], out isMedia);
            if (isMedia) { return null; }
            MultipleChoiceSlide mcSlide = new MultipleChoiceSlide();
            mcSlide._slide = slide;
            Enum.TryParse(slide.Tags[SLIDE_TYPE_TAG], out mcSlide._slideType);
            mcSlide._question = (TWMultipleChoiceQuestionModel)TWQuestionModel.LoadQuestionXML(slide.Tags[QUESTION_DATA_TAG]);
            // Validate the use of CAIs
            if (CorrectAnswerIndicator.HasIndicators(mcSlide))
                mcSlide._question.correctanswerindicator = true.ToLorvoniaBoolean();
            return mcSlide;
        }

        /// <summary>
        /// Inserts a text-layout slide after the current one and relies on that layout putting the
        /// title at Shapes[1] and the body at Shapes[2]. Returns null when there is no active
        /// presentation.
        /// </summary>
        public static MultipleChoiceSlide CreateSlide(TWMultipleChoiceQuestionModel question) {
            PPP.Presentation presentation = ControlModule.powerPointApp.ActivePresentation;
            if (presentation == null) { return null; }

            // Add the slide
            PPP.Slide slide = presentation.Slides.Add(PresentationModule.CurrentSlideIndex() + 1, PpSlideLayout.ppLayoutText);

            // Set the question
            PPP.Shape questionShape = slide.Shapes[1];
            questionShape.Name = MultipleChoiceSlide.QUESTION_SHAPE;

            // If we are not given a question, create a default one
            if (question == null) {
                question = new TWMultipleChoiceQuestionModel();
                question.questiontext = Translations.EnterQuestionText;
                question.correctvalue = 1;
                // The default question gets four placeholder answers.
                for (int i = 0; i < 4; i++) {
                    question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer(Translations.EnterAnswerText));
                }
                // Only a generated default question takes its indicator flag from user settings; a
                // question that is passed in keeps its own flag.
                question.correctanswerindicator = UserSettings.ShowCorrectAnswerIndicators.ToLorvoniaBoolean();
            }
            questionShape.TextFrame.TextRange.Text = question.questiontext;

            // Set the answers
            PPP.Shape answersShape = slide.Shapes[2];
            answersShape.Name = MultipleChoiceSlide.ANSWERS_SHAPE;
            // Starting from null means the first answer gets no leading newline. For example,
            // answers "Red" and "Blue" become "Red" + NewLine + "Blue". That gives two paragraphs,
            // which the bullet style labels A. and B. An empty answer list leaves the text null.
            string answerString = null;
            foreach (TWMultipleChoiceQuestionModel.TPAnswer answer in question.answers.answer) {
                answerString += answerString == null ? answer.answertext : Environment.NewLine + answer.answertext;
            }
            answersShape.TextFrame.TextRange.Text = answerString;

            // Set the bullet to number (A, B, C, ...)
            answersShape.TextFrame.TextRange.ParagraphFormat.Bullet.Type = PPP.PpBulletType.ppBulletNumbered;
            answersShape.TextFrame.TextRange.ParagraphFormat.Bullet.Style = PPP.PpNumberedBulletStyle.ppBulletAlphaUCPeriod;

            // Add pertinent tags
            slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.MultiChoiceSlide.SaveValue());
            slide.Tags.Add(GUID_TAG, Guid.NewGuid().ToString());
            slide.Tags.Add(PollingSlide.QUESTION_DATA_TAG, question.SaveQuestionXML());

            // Unlike PopulateSlide, this path does not call TWPolling.Create or PostCreateSlide.
            return LoadSlide(slide);
        }

        /// <summary>
        /// Fills an existing slide whose shapes are found by name, not by position. Both FindShape
        /// results are used without null checks. A new GUID tag is written on each call, and
        /// polling is created only if loading succeeds.
        /// </summary>
        public static MultipleChoiceSlide PopulateSlide(PPP.Slide slide, TWMultipleChoiceQuestionModel question) {
            // Set the question
            PPP.Shape questionShape = slide.FindShape(QUESTION_SHAPE);
            PPP.Shape answershape = slide.FindShape(ANSWERS_SHAPE);

            // If we are not given a question, create a default one
            if (question == null) {
                question = new TWMultipleChoiceQuestionModel();
                question.questiontext = Translations.EnterQuestionText;
                question.correctvalue = 1;
                for (int i = 0; i < 4; i++) {
                    question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer(Translations.EnterAnswerText));
                }
            }
            questionShape.TextFrame.TextRange.Text = question.questiontext;

            // Set the answers
            string answerString = null;
            foreach (TWMultipleChoiceQuestionModel.TPAnswer answer in question.answers.answer) {
                answerString += answerString == null ? answer.answertext : Environment.NewLine + answer.answertext;
            }
            answershape.TextFrame.TextRange.Text = answerString;

            // Set the bullet to number (A, B, C, ...)
            answershape.TextFrame.TextRange.ParagraphFormat.Bullet.Type = PPP.PpBulletType.ppBulletNumbered;
            answershape.TextFrame.TextRange.ParagraphFormat.Bullet.Style = PPP.PpNumberedBulletStyle.ppBulletAlphaUCPeriod;

            // Add pertinent tags
            slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.MultiChoiceSlide.SaveValue());
            slide.Tags.Add(GUID_TAG, Guid.NewGuid().ToString());
            slide.Tags.Add(PollingSlide.QUESTION_DATA_TAG, question.SaveQuestionXML());

            // Load the slide
            MultipleChoiceSlide mcSlide = LoadSlide(slide);
            if (mcSlide != null) {
                TWPolling.Create(mcSlide);
                mcSlide.PostCreateSlide();
            }
            return mcSlide;
        }

        #region Slide Methods

        /// <summary>
        /// Indicators are synchronised before the base post-create step runs.
        /// </summary>
        protected override void PostCreateSlide() {
            SetCorrectAnswerIndicators();
            base.PostCreateSlide();
        }

        /// <summary>
        /// Replaces the model and rewrites its tag only; indicator shapes and text shapes are not
        /// refreshed here.
        /// </summary>
        internal void SetQuestion(TWMultipleChoiceQuestionModel newQuestion) {
            _question = newQuestion;
            _slide.Tags.Add(PollingSlide.QUESTION_DATA_TAG, _question.SaveQuestionXML());
        }

        /// <summary>
        /// MultipleChoice slides can set any chart type because bullets are always available
        /// </summary>
        internal override TWChartType ValidateChartType(TWChartType chartType) {
            return chartType;
        }

        #endregion

        #region Properties

        public override int LivePollingInterval => 1000;

        /// <summary>
        /// Gets or sets a value indicating whether the slide is using CAI (Correct Answer Indicators).
        /// </summary>
        public bool UseCorrectAnswerIndicators {
            get { return _question.correctanswerindicator.ToBoolean(); }
            set {
                // Acts only on a real change, so setting the current value neither rebuilds the
                // indicators nor calls Save.
                if (UseCorrectAnswerIndicators != value) {
                    this._question.correctanswerindicator = value.ToLorvoniaBoolean();
                    SetCorrectAnswerIndicators();
                    Save();
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this slide is multiple response.
        /// </summary>
        public bool IsMultipleResponse {
            // Multiple response has no flag of its own; it is derived from responselimit.
            get { return _question.responselimit > 1; }
            set {
                if (value && _question.responselimit < 2) {
                    // Turning it on sets the limit to the answer count, with a minimum of 2: four
                    // answers give 4, while zero or one answer gives 2. Turning it off resets the
                    // limit to 1. Only an actual change calls Save.
                    _question.responselimit = _question.answers.answer.Count > 1 ? _question.answers.answer.Count : 2;
                    Save();
                } else if (!value && _question.responselimit > 1) {
                    _question.responselimit = 1;
                    Save();
                }
            }
        }

        public override bool ShowCorrectAnswers => _question.correctanswerindicator.ToBoolean();

        public bool UseBulletsOnChart {
            get {
                // With no chart, the getter falls back to the user setting and the setter returns
                // without effect.
                return chart == null ? UserSettings.UseBulletsOnChart : chart.LabelFormat == TWLabelFormat.BULLETS;
            }
            set {
                if (chart == null) { return; }
                if ((chart.LabelFormat == TWLabelFormat.BULLETS) != value) {
                    if (value) {
                        chart.LabelFormat = TWLabelFormat.BULLETS;
                    } else {
                        chart.LabelFormat = TWLabelFormat.TEXT;
                    }
                }
                // Runs whenever a chart exists, even if the label format was unchanged.
                RefreshResults();
            }
        }

        public bool IsCorrect(int index) {
            // An index past the end counts as not correct rather than failing.
            if (_question.answers.answer.Count <= index) { return false; }
            return _question.answers.answer[index].valuetype == TWQuestionModel.TTValueType.Correct;
        }

        /// <summary>
        /// Pads the list with blank answers up to index. For example, index 5 with three answers
        /// adds entries 3, 4 and 5. Save is called even when nothing changed. Results are cleared
        /// and refreshed only under the CORRECTINCORRECT colour type.
        /// </summary>
        public void SetCorrect(int index, bool value) {
            for (int i = _question.answers.answer.Count; i < index + 1; i++) {
                _question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer());
            }
            var correctType = value ? TWQuestionModel.TTValueType.Correct : TWQuestionModel.TTValueType.NoValue;
            if (correctType != _question.answers.answer[index].valuetype) {
                _question.answers.answer[index].valuetype = correctType;
                SetCorrectAnswerIndicators();
                if (ChartColorType == TWColorType.CORRECTINCORRECT) {
                    ClearResults();
                    RefreshResults();
                }
            }
            Save();
        }

        internal override TWQuestionModel Question => _question;
        internal TWMultipleChoiceQuestionModel MCQuestion => _question;

        internal override TWResults DefaultResults {
            get {
                TWResults results = new TWResults();
                results.responseCount = _question.answers.answer.Count;
                int i = 0;
                foreach (TWMultipleChoiceQuestionModel.TPAnswer answer in _question.answers.answer) {
                    // Labels are offset by one, so answer 0 uses BULLETS[1]. Every default result
                    // gets a value of 1.
                    var result = new TWResults.TWResult(answer.answertext, TWMultipleChoiceQuestion.BULLETS[i + 1], 1);
                    results.results.Add(result);
                    if (answer.valuetype == TWQuestionModel.TTValueType.Correct) {
                        result.isCorrect = true;
                        // hasCorrect becomes true if any answer is marked correct.
                        results.hasCorrect = true;
                    }
                    i++;
                }
                results.Defaults = true;
                return results;
            }
        }

        /// <summary>
        /// A slide that passes the base check but has no answers shape is demoted and reported
        /// invalid.
        /// </summary>
        public override bool ValidateSlide() {
            // Make sure this is a multiple type question otherwise demote
            // it so the user can still interact with the slide.
            if (base.ValidateSlide()) {
                if (FindShape(ANSWERS_SHAPE) == null) {
                    DemoteSlide();
                    return false;
                }
                return true;
            }
            return false;
        }

        #endregion

        internal override void HandleColorSchemeChanged() {
            base.HandleColorSchemeChanged();
            // Indicator positions are recomputed after the base colour-scheme handling.
            RepositionCorrectAnswerIndicators();
        }

        /// <summary>
        /// Called by ControlModule to process any user modifications made to the slide.
        /// </summary>
        /// <param name="lastSelected">Data about a change to a slide made by the user</param>
        /// <param name="selectionChanged">True to indicate new shape selected (versus changes to currently selected shape)</param>
        public override void ProcessLastSelectionData(ControlModule.LastSelectionData lastSelected, bool selectionChanged) {
            // Make sure this is still an Multiple Choice question otherwise we should do nothing.
            if (!ValidateSlide()) { return; }

            // Perform base class functionality
            InternalProcessLastSelectionData(lastSelected, selectionChanged);

            // Work happens only when the changed shape is the answers shape. The stored size and
            // location are compared with the shape's current geometry to decide whether indicators
            // and chart bars need realigning.
            bool hasChanges = false;
            if (lastSelected != null) {
                if (lastSelected.ShapeNames[0] == ANSWERS_SHAPE) { // This will be the only name
                    var shape = FindShape(ANSWERS_SHAPE);
                    hasChanges = HaveAnswersChanged(selectionChanged);
                    if (hasChanges) {
                        SetCorrectAnswerIndicators();
                    }
                    // Realign CAIs and chart bars if shape size is changed.
                    if (lastSelected.ShapeSize != new PointF(shape.Width, shape.Height) ||
                        lastSelected.ShapeLocation != new PointF(shape.Left, shape.Top)) {
                        RepositionCorrectAnswerIndicators();
                    }
                    // Only needs updating if new location
                    if (lastSelected.ShapeLocation != new PointF(shape.Left, shape.Top)) {
                        // Only the location is written back, so the next call compares against the
                        // new position; the stored size is not updated here.
                        lastSelected.ShapeLocation = new PointF(shape.Left, shape.Top);
                        if (chart != null && chart.IsAnswerAligned) {
                            RefreshResults();
                        }
                    }
                }
                // Saves when answers changed or when _isDirty was set elsewhere, but only if
                // selection data was supplied.
                if (hasChanges || _isDirty)
                    Save();
            }
        }

        /// <summary>
        /// After the base conversion, reapplies animations to each shape returned by FindShapes for
        /// "CAI".
        /// </summary>
        public override void ConvertMacSlide() {
            base.ConvertMacSlide();
            foreach (PPP.Shape cai in FindShapes("CAI")) {
                if (cai != null) {
                    CorrectAnswerIndicator.Load(this, cai).SetAnimations();
                }
            }
        }

        #region Slide Manipulation Methods

        /// <summary>
        /// Paragraphs(-1, -1) yields every paragraph in the answers shape. Empty paragraphs are
        /// cleared only when the selection moved, so an edit in progress keeps its blank lines. The
        /// model is trimmed or padded to the paragraph count, and the texts are compared.
        /// </summary>
        public bool HaveAnswersChanged(bool selectionChanged) {
            bool hasChanges = false;
            PPP.Shape shape = FindShape(ANSWERS_SHAPE);
            if (shape != null) {
                PPP.TextRange paragraphs = shape.TextFrame.TextRange.Paragraphs(-1, -1);
                if (selectionChanged) {
                    ClearEmptyParagraphs(paragraphs);
                }
                // Caps answers at 10. For example, 12 paragraphs give i = 10, the model is cut to
                // 10, and the last two paragraphs are ignored.
                int i = paragraphs.Count > 10 ? 10 : paragraphs.Count;
                if (_question.answers.answer.Count > i) {
                    _question.answers.answer.RemoveRange(i, _question.answers.answer.Count - i);
                    hasChanges = true;
                }
                // Padding alone does not set hasChanges; the text comparison below flags new blank
                // entries when their paragraph text differs.
                if (_question.answers.answer.Count < i) {
                    while (_question.answers.answer.Count < i) {
                        _question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer());
                    }
                }
                // With no paragraphs, i is 0 and the model is already empty, so one placeholder
                // answer is added and also written into the shape.
                if (paragraphs.Count == 0) {
                    _question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer(Translations.EnterAnswerText));
                    paragraphs.Text = Translations.EnterAnswerText;
                }
                for (int j = 0; j < i; j++) {
                    // The comparison uses trimmed paragraph text. The stored value also swaps tabs
                    // for spaces and drops control characters, including the paragraph break. For
                    // example, "Paris\t(FR)\r" becomes "Paris (FR)".
                    if (_question.answers.answer[j].answertext != paragraphs.Paragraphs(j + 1, -1).Text.Trim()) {
                        hasChanges = true;
                        string text = paragraphs.Paragraphs(j + 1, -1).Text;
                        text = text.Replace("\t", " ");
                        text = new string(text.Where(c => !char.IsControl(c)).ToArray());
                        _question.answers.answer[j].answertext = text.Trim();
                    }
                }
            }
            if (hasChanges) {
                if (chart != null) {
                    ClearResults();
                    RefreshResults();
                }
                // Keeps the response limit equal to the new answer count, with a minimum of 2.
                if (IsMultipleResponse) {
                    _question.responselimit = _question.answers.answer.Count > 1 ? _question.answers.answer.Count : 2;
                }
                RepositionCorrectAnswerIndicators();
            }
            return hasChanges;
        }

        /// <summary>
        /// The first loop normalises each valuetype: any value other than Correct becomes NoValue.
        /// </summary>
        public void SetCorrectAnswerIndicators() {
            // Set the correct answer indicator for each answer choice
            for (int i = 0; i < 10; i++) {
                if (MCQuestion.answers.answer.Count > i) {
                    MCQuestion.answers.answer[i].valuetype = IsCorrect(i) ? TWQuestionModel.TTValueType.Correct : TWQuestionModel.TTValueType.NoValue;
                }
            }
            // When indicators are off, slots 0 to 9 are deleted regardless of the answer count.
            if (!UseCorrectAnswerIndicators) {
                for (int i = 0; i < 10; i++) {
                    CorrectAnswerIndicator.Delete(this, i);
                }
            } else {
                // Now add the correct answer indicators
                bool hasCorrect = false;
                for (int i = 0; i < MCQuestion.answers.answer.Count; i++) {
                    if (MCQuestion.answers.answer[i].valuetype == TWQuestionModel.TTValueType.Correct) {
                        // Shape names are one-based, so answer 0 maps to "CAI_1". An existing
                        // shape is kept rather than recreated.
                        if (FindShape("CAI_" + (i + 1)) == null)
                            CorrectAnswerIndicator.Create(this, i);
                        hasCorrect = true;
                    } else {
                        CorrectAnswerIndicator.Delete(this, i);
                    }
                }
                // Removes indicators for slots left over after answers were deleted, up to the
                // 10-answer cap.
                for (int i = MCQuestion.answers.answer.Count; i < 10; i++)
                    CorrectAnswerIndicator.Delete(this, i);
                if (hasCorrect) {
                    // The first effect returned is triggered on click and the rest run with the
                    // previous one, so all indicators appear on a single click.
                    List<PPP.Effect> caiEffects = FindEffects("CAI_");
                    // If we delete the Question CAI we need to make the first Answer CAI clicked to display
                    if (caiEffects.Count > 0)
                        caiEffects[0].Timing.TriggerType = PPP.MsoAnimTriggerType.msoAnimTriggerOnPageClick;
                    for (int i = 1; i < caiEffects.Count; i++)
                        caiEffects[i].Timing.TriggerType = PPP.MsoAnimTriggerType.msoAnimTriggerWithPrevious;
                }
            }
        }

        #endregion

        /// <summary>
        /// Scans from this slide's own index to the last slide, so earlier slides are never
        /// checked. Any exception is logged and stops the scan.
        /// </summary>
        internal override void UpdateLinkedSlides() {
            // Display Results
            try {
                for (int i = PPSlide.SlideIndex; i <= ControlModule.powerPointApp.ActivePresentation.Slides.Count; i++) {
                    var resultsSlide = ResultsSlide.LoadSlide(ControlModule.powerPointApp.ActivePresentation.Slides[i]);
                    if (resultsSlide != null && resultsSlide.Uses(LorvoniaQuestionID)) {
                        resultsSlide.ShowResults(DisplayResults);
                    }
                }
            } catch (Exception ex) {
                logger.Error(ex, "Attempting to show ResultsSlide results");
            }
        }

        /// <summary>
        /// Legacy indicators are removed first. Correct answers are then repositioned and the
        /// others deleted; slots beyond the answer count are left alone.
        /// </summary>
        private void RepositionCorrectAnswerIndicators() {
            CorrectAnswerIndicator.RemoveLegacy(this);
            for (int i = 0; i < MCQuestion.answers.answer.Count; i++) {
                if (MCQuestion.answers.answer[i].valuetype == TWQuestionModel.TTValueType.Correct) {
                    CorrectAnswerIndicator.RePosition(this, i);
                } else {
                    CorrectAnswerIndicator.Delete(this, i);
                }
            }
        }
    }
}
