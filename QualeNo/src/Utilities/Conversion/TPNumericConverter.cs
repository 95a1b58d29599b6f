/*
 * Converter for numeric-response slides; the factory creates it for RangeSlide tags. It
 * deserializes the TPQUESTIONXML tag into a numeric-response model and exposes it through the
 * question override.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using QualeNo.SlideObjects;
using ValvoTia.TWQuestion.Models;

namespace QualeNo.Utilities.Conversion
{
    class TPNumericConverter : TPPollingConverter
    {
        TWNumericResponseQuestionModel _question;
        
        public TPNumericConverter(Slide source)
        {
            slide = source;
            currentType = Slides.TPSlideType.NumericSlide;
            
        }

        internal override TWQuestionModel question {
            get {
                return _question;
            }
        }

        internal override void LoadQuestionXML()
        {
            _question = (TWNumericResponseQuestionModel)TWNumericResponseQuestionModel.LoadQuestionXML(slide.Tags["TPQUESTIONXML"]);
        }

        public override List<TPConverter.ConversionIssue> Analyze()
        {
            // No numeric-specific checks; every issue comes from the inherited analysis.
            return base.Analyze();
        }
    }
}
