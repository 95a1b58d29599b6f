/*
 * Runs a short answer or word cloud question whose responses are free text. Responses are tallied
 * by identical text and flagged correct when they match a keyword. GenerateResults builds the
 * tally under the shared response lock, and BuildResponseWareResults cuts the sorted tally down to
 * one page. The ResponseWare question and the correct answer info carry the keywords and the case
 * setting.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using ValvoTia.Utilities;
using ValvoTia.TWQuestion.Models;
using ValvoTia;

namespace ValvoTia.TWQuestion {
    public class TWShortAnswerQuestion : TWBaseQuestion{
        protected TWShortAnswerQuestionModel data;

        public TWShortAnswerQuestion(TWShortAnswerQuestionModel questionData) {
            data = questionData;
        }

        /// <summary>
        /// Without case sensitivity, each response is upper-cased before counting, so "cat" and
        /// "Cat" both count under "CAT", and keyword matches ignore case. correctCount counts
        /// responses, not distinct texts: three devices sending "cat" for the keyword cat give 3.
        /// </summary>
        protected override ValvoTia.TWQuestion.Models.TWResults GenerateResults(bool isFinal) {
            TWResults results = new TWResults();

            results.responseCount = responses.Count;
            results.responderCount = responses.Count;
            SortedList<string, int> counts = new SortedList<string, int>();

            // Held while reading responses, so AddResponse and ClearResponse cannot change the
            // list in the middle of the tally.
            TWBaseQuestion.responseLock.WaitOne();
            foreach (string key in responses.Keys) {
                string response = responses[key];

                string currentResponse;
                bool hasKeyword = false;
                if (!(this.data.casesensitive.ToBoolean())) {
                    currentResponse = response.ToUpper();
                    hasKeyword = this.Keywords.Contains(currentResponse, StringComparer.CurrentCultureIgnoreCase);
                }
                else {
                    currentResponse = response;
                    hasKeyword = this.Keywords.Contains(currentResponse);
                }

                if (hasKeyword) {
                    results.correctCount++;
                }

                if (counts.ContainsKey(currentResponse)) {
                    counts[currentResponse] += 1;
                }
                else {
                    counts.Add(currentResponse, 1);
                }
            }
            results.correctLabel = Translations.KeywordsX;
            results.correctCountLabel = Translations.CorrectCount;
            results.correctText = String.Join("; ", Keywords.ToArray());
            results.correctCountText = results.correctCount.ToString();
            TWBaseQuestion.responseLock.Release();

            // Having any keyword at all means there is a correct answer to show, even if nobody
            // gave it.
            if (Keywords.Count > 0) {
                results.hasCorrect = true;
            }
            // Each distinct text becomes one option, marked correct when it matches a keyword
            // under the question's case setting. Sort then orders the options by count.
            foreach (string key in counts.Keys) {
                if (this.Keywords.Contains(key, (data.casesensitive.ToBoolean() ? StringComparer.CurrentCulture : StringComparer.CurrentCultureIgnoreCase))) {
                    TWResults.TWResult currentResponse = new TWResults.TWResult(key, null, counts[key]);
                    results.results.Add(currentResponse);
                    currentResponse.isCorrect = true;
                }
                else {
                    results.results.Add(new TWResults.TWResult(key, null, counts[key]));
                }
            }
            results.Sort();

            return results;
        }

        public override TWQuestionModel baseModel {
            get { return data; }
        }

        public override TWQuestionType QuestionType {
            get { return TWQuestionType.ShortAnswer;}
        }

        /// <summary>
        /// Reports the word cloud type only when the wordcloud flag parses as true.
        /// </summary>
        public override string AnalyticType {
            get { if (IsWordcloud) { return "WordCloudSlideV2"; } return "ShortAnswerSlide"; }
        }

        /// <summary>
        /// Boolean.TryParse accepts only "true" or "false" in any letter case. Anything else counts
        /// as false.
        /// </summary>
        public Boolean IsWordcloud {
            get {
                Boolean result = false;
                Boolean.TryParse(data.wordcloud, out result);
                return result;
            }
        }

        /// <summary>
        /// Only non-anonymous questions with at least one keyword can earn points.
        /// </summary>
        public override bool CanScore {
            get {
                return !Anonymous && Keywords.Count > 0;
            }
        }

        public bool CaseSensitive {
            get { return data.casesensitive.ToBoolean(); }
            set { data.casesensitive = value.ToLorvoniaBoolean(); }
        }

        public List<string> Keywords
        {
            get { return data.keywords.keyword; }
            set { data.keywords.keyword = value; }
        }

        /// <summary>
        /// Builds a new question object on each read. Points drop to 0 when the question cannot
        /// score, and keywords are copied only when there are any.
        /// </summary>
        public override ResponseWare.RWBaseQuestion ResponseWareQuestion {
            get {
                ResponseWare.RWTextQuestion question = new ResponseWare.RWTextQuestion();
                question.text = Text;
                question.anonymous = Anonymous;
                question.points = CanScore ? Points : 0;
                question.html = GenerateQuestionHTML(false);
                question.responseType = "ALPHA_NUMERIC";
                question.autoCapitalization = "SENTENCES";
                question.scoringType = "SHORT_ANSWER";
                question.caseSensitive = CaseSensitive;
                if(Keywords.Count > 0) {
                    question.keywords = new List<string>();
                    foreach(string keyword in Keywords) {
                        question.keywords.Add(keyword);
                    }
                }
                return question;
            }
        }

        /// <summary>
        /// Final results are sorted by count, so removing entries past PageSize keeps the most
        /// frequent. With PageSize 5 and 8 options, the first 5 remain.
        /// </summary>
        public override RWResults BuildResponseWareResults(IResultSource source, bool useBullets) {
            RWResults result = base.BuildResponseWareResults(source, useBullets);
            while( result.Values.Count > source.PageSize) {
                result.Values.RemoveAt(source.PageSize);
            }
            return result;
        }

        /// <summary>
        /// Returns null when there are no keywords to report.
        /// </summary>
        public override RWCorrectAnswerInfo BuildResponseWareCorrectAnswerInfo() {
            RWCorrectAnswerInfo result = null;
            if(Keywords != null && Keywords.Count > 0) {
                result = new RWCorrectAnswerInfo(Keywords);
            }
            return result;
        }
    }
}
