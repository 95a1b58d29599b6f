/*
 * Plain data holder for a question: an id, its text, and answers that carry only text.
 */
using System.Collections.Generic;

namespace QualeNo.Utilities.Conversion.TWBeta
{
    class BetaQuestionData
    {
        public string id;
        public string questionText;
        public List<BetaAnswerData> answers;

        public class BetaAnswerData
        {
            public string text;
        }
    }
}
