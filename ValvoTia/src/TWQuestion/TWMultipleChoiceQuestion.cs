/*
 * Runs a multiple-choice question in one of two modes, picked by ResponseLimit. With a limit of 1,
 * storing, clearing, reading and counting responses go to the base class's single-response table.
 * Otherwise each device keeps a list of chosen answer digits. Both modes map digit "1" through "9"
 * to the first nine answers and "0" to the tenth, then tally per answer and label the results with
 * the letters in BULLETS. The same numbering is used for the transmit values sent to ResponseWare,
 * so incoming digits line up with the answers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ResponseWare;

namespace ValvoTia.TWQuestion
{
    public class TWMultipleChoiceQuestion : TWBaseQuestion
    {
        internal Models.TWMultipleChoiceQuestionModel data;

        public TWMultipleChoiceQuestion(Models.TWMultipleChoiceQuestionModel questionData)
        {
            data = questionData;
        }

        public static string ANSWER_FONT = "Tahoma";
        public static string ANSWER_FONT_SIZE = "22";
        /// <summary>
        /// Index 0 is empty, so letter i names answer i counted from 1. The ten letters cover at
        /// most ten answers.
        /// </summary>
        public static string[] BULLETS = new string[]{"", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J"
            };
        public override bool CanScore
        {
            get 
            {
                // Anonymous questions never score. Otherwise scoring needs at least one answer
                // marked Correct.
                if( this.Anonymous )
                {
                    return (false);
                }
                foreach (var answer in this.answers)
                {
                    if (answer.valuetype == Models.TWQuestionModel.TTValueType.Correct)
                    {
                        return (true);
                    }
                }
                return (false);
            }
        }

        /// <summary>
        /// Maps a device id to that device's distinct answer digits, in the order they were first
        /// typed. It is used only when ResponseLimit is above 1.
        /// </summary>
        public SortedList<string, List<string>> multipleResponses = new SortedList<string, List<string>>();

        public override void AddResponse(string deviceId, string response)
        {
            if (ResponseLimit == 1)
            {
                base.AddResponse(deviceId, response);
                return;
            }
            // An empty response clears the device's current selection rather than adding nothing.
            if (String.IsNullOrEmpty(response))
            {
                responseLock.WaitOne();
                if (multipleResponses.ContainsKey(deviceId))
                {
                    multipleResponses.Remove(deviceId);
                }
                responseLock.Release();
                return;
            }
            responseLock.WaitOne();
            if (!multipleResponses.ContainsKey(deviceId))
            {
                multipleResponses.Add(deviceId, new List<string>());
            }
            // Every response replaces the device's earlier selection instead of adding to it.
            multipleResponses[deviceId].Clear();
            // Each character is one answer. For four answers, "2242" keeps ["2", "4"]: repeated
            // digits are dropped, and digits IsValid rejects are skipped.
            foreach (char answer in response.ToCharArray())
            {
                string theResponse = answer.ToString();
                if (IsValid(theResponse) && !multipleResponses[deviceId].Contains(theResponse))
                {
                    multipleResponses[deviceId].Add(theResponse);
                }
            }
            // When more answers are kept than the limit allows, the earliest ones are removed
            // first.
            while (multipleResponses[deviceId].Count > ResponseLimit)
            {
                multipleResponses[deviceId].RemoveAt(0);
            }
            responseLock.Release();
        }

        public override int ResponderCount
        {
            get 
            {
                if (ResponseLimit == 1)
                {
                    return (responses.Count);
                }
                return (multipleResponses.Count);
            }
        }

        public override void ClearResponse(string deviceId)
        {
            if (ResponseLimit == 1)
            {
                base.ClearResponse(deviceId);
                return;
            }
            responseLock.WaitOne();
            if (multipleResponses.ContainsKey(deviceId))
            {
                multipleResponses.Remove(deviceId);
            }
            responseLock.Release();
        }

        public override string GetResponse(string deviceId)
        {
            string output = null;
            if (ResponseLimit == 1)
            {
                output = base.GetResponse(deviceId);
            }
            else if (multipleResponses.ContainsKey(deviceId))
            {
                // Joins the device's selection with ", ", for example "2, 4". An unknown device
                // gives null.
                output = String.Join(", ", multipleResponses[deviceId]);
            }
            return(output);
        }

        protected override Models.TWResults GenerateResults(bool isFinal)
        {
            Models.TWResults output;
            if (ResponseLimit == 1)
            {
                output = GenerateResults_SingleResponse(isFinal);
                // The responder count is the number of devices. responseCount, set by
                // GenerateResults_FromCounts, adds up the answer tallies instead.
                output.responderCount = responses.Count;
            }
            else
            {
                output = GenerateResults_MultipleResponse(isFinal);
                output.responderCount = multipleResponses.Count;
            }
            return (output);
        }

        /// <summary>
        /// Builds one result per answer, in model order, labelled with its letter and its tally.
        /// Any Correct answer marks both the result and the whole output as having a correct
        /// answer. counts must have one slot per answer.
        /// </summary>
        private Models.TWResults GenerateResults_FromCounts(int[] counts)
        {
            Models.TWResults output = new Models.TWResults();
            int index = 0;
            output.responseCount = 0;
            foreach (var answer in this.data.answers.answer)
            {
                Models.TWResults.TWResult theResult = new Models.TWResults.TWResult(answer.answertext, BULLETS[index+1], counts[index]);
                output.results.Add(theResult);
                theResult.guid = answer.guid;
                if (answer.valuetype == Models.TWQuestionModel.TTValueType.Correct)
                {
                    theResult.isCorrect = true;
                    output.hasCorrect = true;
                }

                output.responseCount += counts[index];
                index++;
            }
            return (output);
        }

        private Models.TWResults GenerateResults_MultipleResponse(bool isFinal)
        {
            int[] counts = new int[this.data.answers.answer.Count];
            responseLock.WaitOne();
            foreach (var device in multipleResponses.Keys)
            {
                foreach (var response in multipleResponses[device])
                {
                    // Digit "0" stands for the tenth answer (index 9), and digits 1 to 9 map to
                    // indexes 0 to 8. Indexes past the last answer are not counted.
                    int responseIndex = (Convert.ToInt32(response) == 0) ? 9 : (Convert.ToInt32(response) - 1);
                    if (responseIndex < counts.Length)
                    {
                        counts[responseIndex]++;
                    }
                }
            }
            responseLock.Release();
            return (GenerateResults_FromCounts(counts));
        }

        private Models.TWResults GenerateResults_SingleResponse(bool isFinal)
        {
            int[] counts = new int[this.data.answers.answer.Count];
            responseLock.WaitOne();
            foreach (var device in responses.Keys)
            {
                string response = responses[device];
                int responseIndex = (Convert.ToInt32(response) == 0) ? 9 : (Convert.ToInt32(response) - 1);
                if (responseIndex < counts.Length)
                {
                    counts[responseIndex]++;
                }
            }
            responseLock.Release();
            return (GenerateResults_FromCounts(counts));

        }

        /// <summary>
        /// Accepts whole numbers from 1 up to the answer count. 0 is accepted only when there are
        /// exactly ten answers, because it then means the tenth.
        /// </summary>
        protected override bool IsValid(string response)
        {
            int value;
            bool valid = Int32.TryParse(response, out value);
            if (valid)
            {
                if (value > this.data.answers.answer.Count)
                {
                    valid = false;
                }
                else if ((this.data.answers.answer.Count != 10) && (value == 0))
                {
                    valid = false;
                }
                else if (value < 0)
                {
                    valid = false;
                }
            }
            return (valid);
        }

        public override Models.TWQuestionModel baseModel
        {
            get { return data; }
        }

        public override TWQuestionType QuestionType
        {
            get { return TWQuestionType.MultipleChoice; }
        }

        public override string AnalyticType
        {
            get 
            { 
                return "MultipleChoiceSlide";
            }
        }

        public List<Models.TWMultipleChoiceQuestionModel.TPAnswer> answers
        {
            get { return (this.data.answers.answer); }
        }

        /// <summary>
        /// Linear search by guid. Returns the first match, or null when no answer has that guid.
        /// </summary>
        public Models.TWMultipleChoiceQuestionModel.TPAnswer FindAnswer(string guid)
        {
            foreach (var answer in this.data.answers.answer)
            {
                if (guid == answer.guid)
                {
                    return (answer);
                }
            }
            return (null);
        }

        /// <summary>
        /// Any stored limit above 1 allows as many answers as the question has. A limit of 1 or
        /// less means a single response.
        /// </summary>
        public int ResponseLimit
        {
            get
            {
                return this.data.responselimit <= 1 ? 1 : this.data.answers.answer.Count;
            }
        }

        #region ResponseWare

        public override RWBaseQuestion ResponseWareQuestion
        {
            get
            {
                RWMultipleChoiceQuestion question = new RWMultipleChoiceQuestion();                
                question.text = Text;
                question.anonymous = Anonymous;
                question.points = (CanScore) ? Points : 0;
                question.responseLimit = ResponseLimit;
                int index = 1;
                foreach (var answer in answers)
                {
                    RWAnswer theAnswer = new RWAnswer();
                    theAnswer.text = answer.answertext;
                    theAnswer.html = answer.answertext;
                    if( answer.valuetype == Models.TWQuestionModel.TTValueType.Correct )
                    {
                        // Each correct answer carries the full question Points. Incorrect answers
                        // carry none.
                        theAnswer.points = Points;
                        theAnswer.correctAnswer = true;
                    }
                    // Transmit values are "1" to "9", and then "0" for the tenth answer, matching
                    // how the digits are decoded in GenerateResults.
                    theAnswer.transmitValue = (index % 10).ToString();
                    theAnswer.displayValue = TWMultipleChoiceQuestion.BULLETS[index];
                    index++;
                    question.answers.Add(theAnswer);
                }
                question.html = GenerateQuestionHTML(false);
                if( question.responseLimit > 1 )
                {
                    question.scoringType = "MULTIPLE_RESPONSE";
                }
                else
                {
                    question.scoringType = "SINGLE_RESPONSE";
                }
                return (question);
            }
        }

        /// <summary>
        /// Lists the letters of all answers marked Correct, for example ["B", "D"]. Returns null
        /// when no answer is marked Correct.
        /// </summary>
        public override RWCorrectAnswerInfo BuildResponseWareCorrectAnswerInfo()
        {
            RWCorrectAnswerInfo output = null;
            List<string> correctBullets = new List<string>();
            int index = 0;
            foreach (var answer in answers)
            {
                if (answer.valuetype == Models.TWQuestionModel.TTValueType.Correct)
                {
                    correctBullets.Add(TWMultipleChoiceQuestion.BULLETS[index + 1]);
                }
                index++;
            }            
            if (correctBullets.Count > 0)
            {
                output = new RWCorrectAnswerInfo(correctBullets);
            }
            return (output);
        }

        #endregion
    }
}
