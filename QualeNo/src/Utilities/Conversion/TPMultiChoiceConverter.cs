/*
 * Converter for choice-style slides; the factory uses it for number, demographic and
 * priority-ranking slide types. It deserializes the TPQUESTIONXML slide tag into a multiple-choice
 * model, exposes that model through the question override, and extends the inherited analysis with
 * checks on the model's settings.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using QualeNo.SlideObjects;
using ValvoTia.TWQuestion.Models;

namespace QualeNo.Utilities.Conversion
{
    class TPMultichoiceConverter : TPPollingConverter
    {
        public TWMultipleChoiceQuestionModel _question;

        public TPMultichoiceConverter(Slide source)
        {
            slide = source;
            // Set to MultiChoiceSlide whichever of the factory's slide types this converter was
            // created for.
            currentType = Slides.TPSlideType.MultiChoiceSlide;
        }

        internal override TWQuestionModel question {
            get {
                return _question;
            }
        }

        internal override void LoadQuestionXML()
        {
            _question = (TWMultipleChoiceQuestionModel)TWMultipleChoiceQuestionModel.LoadQuestionXML(slide.Tags["TPQUESTIONXML"]);
        }

        /// <summary>
        /// Reads _question directly, so it throws if LoadQuestionXML has not filled it before this
        /// runs.
        /// </summary>
        public override List<TPConverter.ConversionIssue> Analyze()
        {
            List<TPConverter.ConversionIssue> issueList = base.Analyze();
            // A response limit above 1, for example 3, adds a HIGH issue.
            if (_question.responselimit > 1)
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.MultipleResponseMultiChoice));
            }
            if (_question.bulletstyle != 2)
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.Bullets));
            }
            // demographic and team are strings: null skips the check, and otherwise bool.Parse
            // accepts "true" or "false" in any case and throws on other text.
            if (_question.demographic != null && bool.Parse(_question.demographic))
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.DemographicQuestions));
            }
            if (_question.type == "priorityranking")
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.PriorityRanking));
            }
            if (_question.team != null && bool.Parse(_question.team))
            {
                issueList.Add(new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.TeamQuestions));
            }

            return issueList;
        }
    }
}
