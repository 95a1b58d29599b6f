/*
 * Plain settings holder for a question's options: scoring, countdown, result display, chart
 * format, per-answer correctness, keywords and numeric scoring. It has no behavior of its own.
 */
using System.Collections.Generic;
using ValvoTia;

namespace QualeNo.Utilities.Conversion.TWBeta
{
    class BetaQuestionOptions
    {
        public bool scoreQuestion;
        public bool useCountdownTimer;
        public int countdownTime;
        public double correctPoints;
        public ShowResults showResults;
        public ChartValueFormat chartValueFormat;
        public bool useCorrectAnswerIndicators;
        public bool useBulletsOnChart;
        public List<AnswerOptions> answerOptions;
        public bool caseSensitive;
        public List<string> keywords;
        public NumericScoringMethod numericScoringMethod;
        /// <summary>
        /// Nullable, so an unset value stays distinct from 0. The same applies to minValue and
        /// maxValue.
        /// </summary>
        public double? correctValue;
        public double? minValue;
        public double? maxValue;

        /// <summary>
        /// The explicit numbers fix each member's integer value; for example, HIDE is 2.
        /// </summary>
        public enum ShowResults
        {
            AFTER_POLLING = 0,
            DURING_POLLING = 1,
            HIDE = 2
        }

        public class AnswerOptions
        {
            public bool isCorrect;
        }

        public enum NumericScoringMethod
        {
            VALUE = 0,
            RANGE = 1,
        }
    }
}
