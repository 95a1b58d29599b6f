/*
 * Converter for short-answer slides. It deserializes the TPQUESTIONXML tag into a short-answer
 * model and exposes that model through the question override.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using QualeNo.SlideObjects;
using ValvoTia.TWQuestion.Models;

namespace QualeNo.Utilities.Conversion
{
    class TPShortAnswerConverter : TPPollingConverter
    {
        internal TWShortAnswerQuestionModel _question;

        public TPShortAnswerConverter(Slide source)
        {
            slide = source;
            currentType = Slides.TPSlideType.ShortAnswerSlide;
        }

        internal override TWQuestionModel question {
            get {
                return _question;
            }
        }

        internal override void LoadQuestionXML()
        {
            _question = (TWShortAnswerQuestionModel)TWShortAnswerQuestionModel.LoadQuestionXML(slide.Tags["TPQUESTIONXML"]);
        }

        public override List<TPConverter.ConversionIssue> Analyze()
        {
            // No short-answer-specific checks; the issue list comes entirely from the inherited
            // analysis.
            return base.Analyze();
        }

        
    }
}
