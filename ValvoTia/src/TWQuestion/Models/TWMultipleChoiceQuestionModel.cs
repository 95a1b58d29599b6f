/*
 * Extends the question model with a multiple choice answer list and a set of settings, with each
 * yes/no setting stored as a string.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Xml;
using ValvoTia.TWQuestion.Models;
using ValvoTia.Utilities;

namespace ValvoTia.TWQuestion.Models {
    public class TWMultipleChoiceQuestionModel : TWQuestionModel{
        public int responselimit;
        public string team;
        public TPAnswerBlock answers = new TPAnswerBlock();
        public string allowduplicates = "False";
        public int bulletstyle = 2;
        public string allornothingscoring = "False";
        public string truefalse = "False";
        public string demographic = "False";
        public string correctanswerindicator = Settings.ShowCorrectAnswerIndicators.ToLorvoniaBoolean();

        /// <summary>
        /// Because the list carries [XmlElement], each answer is written as a repeated answer
        /// element inside the block.
        /// </summary>
        public class TPAnswerBlock {
            [XmlElement]
            public List<TPAnswer> answer { get; set; }

            public TPAnswerBlock() {
                answer = new List<TPAnswer>();
            }
        }
        public class TPAnswer {
            /// <summary>
            /// Every new answer gets a fresh id from ShowGuid: 32 upper-case hex digits with no
            /// hyphens.
            /// </summary>
            public string guid = ShowGuid(Guid.NewGuid());
            public string answertext;
            public TWQuestionModel.TTValueType valuetype = TWQuestionModel.TTValueType.Incorrect;

            /// <summary>
            /// Child elements the serializer does not map are kept here and written back out when
            /// the answer is saved.
            /// </summary>
            [XmlAnyElement]
            public List<XmlElement> unknownElements;

            public TPAnswer() {

            }
            public TPAnswer(string text) {
                // Surrounding whitespace is removed from the answer text.
                answertext = text.Trim();
            }
        }
    }
}
