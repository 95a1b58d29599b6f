/*
 * Scores numeric answers in one of two ways. When minvalue is unset, a response must equal
 * acceptablevalue exactly; otherwise it must lie between minvalue and maxvalue. Results count each
 * distinct parsed value once, mark whether it is correct and add labels describing the expected
 * value or range. The same rule is sent to ResponseWare as a minimum and maximum, and the
 * ResponseWare result list is cut to the source's page size.
 */
using System;
using System.Collections.Generic;
using ResponseWare;

namespace ValvoTia.TWQuestion
{
    public class TWNumericResponseQuestion : TWBaseQuestion
    {
        internal Models.TWNumericResponseQuestionModel data;

        public TWNumericResponseQuestion(Models.TWNumericResponseQuestionModel questionData)
        {
            data = questionData;
        }

        public override bool CanScore
        {
            get
            {
                // Scoring needs a non-anonymous question and either a minimum bound or an exact
                // accepted value.
                return (!this.Anonymous && (data.minvalue.HasValue || data.acceptablevalue.HasValue));
            }
        }

        public double? MinimumValue
        {
            get { return (this.data.minvalue); }
            set { this.data.minvalue = value; }
        }

        public double? MaximumValue
        {
            get { return (this.data.maxvalue); }
            set { this.data.maxvalue = value; }
        }
                
        protected override Models.TWResults GenerateResults(bool isFinal)
        {
            Models.TWResults output = new Models.TWResults();
            int index = 0;
            output.responseCount = responses.Count;
            output.responderCount = responses.Count;
            // counter tallies how many devices sent each distinct value. correctTable records
            // whether that value is correct, and it is filled once, on the value's first
            // appearance.
            SortedList<double, int> counter = new SortedList<double, int>();
            SortedList<double, bool> correctTable = new SortedList<double, bool>();
            output.hasCorrect = true;
            responseLock.WaitOne();
            foreach (var device in responses.Keys)
            {
                string response = responses[device];
                double value;
                bool isCorrect = false;
                // Responses that do not parse as doubles are not tallied, though they are included
                // in the response counts set above.
                if (double.TryParse(response, out value))
                {
                    // With no minimum, only an exact match counts. If acceptablevalue is also
                    // null, the lifted comparison is false and nothing is correct.
                    if (this.data.minvalue == null)
                    {
                        if (value == this.data.acceptablevalue)
                        {
                            isCorrect = true;
                        }
                    }
                    else if (value >= data.minvalue && value <= data.maxvalue)
                    {
                        isCorrect = true;
                    }
                    if (isCorrect)
                    {
                        output.correctCount++;
                    }
                    if (counter.ContainsKey(value))
                    {
                        counter[value]++;
                    }
                    else
                    {
                        counter.Add(value, 1);
                        correctTable.Add(value, isCorrect);
                    }
                }
            }
            if (this.data.minvalue == null)
            {
                output.correctLabel = Translations.ValueX;
                output.correctCountLabel = Translations.CorrectValueX;
                output.correctText = this.data.acceptablevalue.ToString();
            }
            else
            {
                output.correctLabel = Translations.RangeX;
                output.correctCountLabel = Translations.CorrectRangesX;
                output.correctText = String.Format(Translations.XtoY, "", this.data.minvalue.ToString(), this.data.maxvalue.ToString());
            }
            responseLock.Release();
            // Emits one result per distinct value in ascending order, flagged correct from
            // correctTable, before output.Sort reorders them.
            foreach (var value in counter.Keys)
            {
                Models.TWResults.TWResult theResult = new Models.TWResults.TWResult(value.ToString(), responseValue: counter[value]);
                output.results.Add(theResult);
                if (correctTable[value])
                {
                    theResult.isCorrect = true;
                }
                index++;
            }
            output.correctCountText = output.correctCount.ToString();
            output.Sort();
            return (output);
        }

        protected override bool IsValid(string response)
        {
            double value;
            return (double.TryParse(response, out value));
        }

        #region Base

        public override Models.TWQuestionModel baseModel
        {
            get { return data; }
        }

        public override TWQuestionType QuestionType
        {
            get { return TWQuestionType.NumericResponse; }
        }

        public override string AnalyticType
        {
            get
            {
                return "NumericSlide";
            }
        }

        #endregion

        #region ResponseWare

        public override RWBaseQuestion ResponseWareQuestion
        {
            get
            {
                RWTextQuestion question = new RWTextQuestion();

                question.text = Text;
                question.anonymous = Anonymous;
                question.points = CanScore ? Points : 0;
                question.html = GenerateQuestionHTML(false);
                question.responseType = "NUMERIC";                
                question.scoringType = "NUMERIC";
                if (MinimumValue.HasValue)
                {
                    // A missing maximum is sent as 0, since GetValueOrDefault turns it into 0.
                    question.correctValue = new CorrectValue { min = MinimumValue.GetValueOrDefault(), max = MaximumValue.GetValueOrDefault() };
                }
                else if (data.acceptablevalue.HasValue)
                {
                    // An exact value is sent as a range whose minimum and maximum are both that
                    // value.
                    question.correctValue = new CorrectValue { min = data.acceptablevalue.Value, max = data.acceptablevalue.Value };
                }
                return (question);
            }
        }

        public override RWResults BuildResponseWareResults(IResultSource source, bool useBullets)
        {
            RWResults results = base.BuildResponseWareResults(source, useBullets);
            // Keeps only the first PageSize values. For a page size of 5 and 8 values, index 5 is
            // removed three times.
            while (results.Values.Count > source.PageSize)
            {
                results.Values.RemoveAt(source.PageSize);
            }
            return (results);
        }

        public override RWCorrectAnswerInfo BuildResponseWareCorrectAnswerInfo()
        {
            RWCorrectAnswerInfo output = null;
            // Uses the range only when both bounds are set. A range of equal bounds is sent as a
            // single value. If only one bound is set, the code falls through to acceptablevalue.
            if (this.MinimumValue != null && this.MaximumValue != null)
            {
                if (this.MinimumValue == this.MaximumValue)
                {
                    output = new RWCorrectAnswerInfo(this.MinimumValue.ToString());
                }
                else
                {
                    output = new RWCorrectAnswerInfo(this.MinimumValue.ToString(), this.MinimumValue.ToString(), this.MaximumValue.ToString());
                }
            }
            else if (data.acceptablevalue.HasValue)
            {
                output = new RWCorrectAnswerInfo(data.acceptablevalue.Value.ToString());
            }
            return (output);
        }

        #endregion
    }
}
