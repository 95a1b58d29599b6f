/*
 * Adds keyword matching settings to the question model: the accepted keywords, case sensitivity, a
 * word cloud flag, and the value type given to keyword matches.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Xml;
using ValvoTia.TWQuestion.Models;
using ValvoTia.Utilities;
using TWQ = ValvoTia.TWQuestion;

namespace ValvoTia.TWQuestion.Models {
    public class TWShortAnswerQuestionModel : TWQuestionModel {
        /// <summary>
        /// Because the list carries [XmlElement], each keyword serializes as a repeated keyword
        /// element. The list constructor adopts the caller's list rather than copying it.
        /// </summary>
        public class TPKeywordsBlock {
            [XmlElement]
            public List<string> keyword = new List<string>();

            public TPKeywordsBlock() {

            }
            public TPKeywordsBlock(List<string> values) {
                this.keyword = values;
            }

        }
        public TPKeywordsBlock keywords = new TPKeywordsBlock();
        public string casesensitive = false.ToLorvoniaBoolean();
        public string wordcloud = false.ToLorvoniaBoolean();
        public TTValueType keywordvaluetype = TTValueType.Correct;
    }
}
