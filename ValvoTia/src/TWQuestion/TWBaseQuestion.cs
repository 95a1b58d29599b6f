/*
 * Base for runtime questions. It wraps a question model, collects one response per device, and
 * turns those responses into results for charts and into a ResponseWare question. CreateQuestion
 * picks the subclass from the model's type. Subclasses supply the model, GenerateResults and the
 * ResponseWare question, while this class caches final results and builds chart values and
 * question HTML from them. Writes to responses go through one semaphore shared by every question.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoTia.Utilities;
using ValvoTia.TWQuestion.Models;
using System.Threading;
using ValvoTia.Results.Models;
using ResponseWare;
using System.Drawing;
using System.Text;
using ValvoTia;
using System.Net;

namespace ValvoTia.TWQuestion {
	public abstract class TWBaseQuestion{
		/// <summary>
		/// Keyed by device id, so each device holds only its latest response.
		/// </summary>
		protected SortedList<string, string> responses;
        /// <summary>
        /// Static with a single slot, so all questions share it. Only one thread at a time writes
        /// responses or, in TWShortAnswerQuestion, tallies them.
        /// </summary>
        internal static Semaphore responseLock = new Semaphore(1, 1);
		/// <summary>
		/// Cache behind FinalResults; RecalculateResults replaces it.
		/// </summary>
		private TWResults _results;

		public TWBaseQuestion() {
			responses = new SortedList<string, string>();
		}

		/// <summary>
		/// Returns null for a model type it does not recognize.
		/// </summary>
		public static TWBaseQuestion CreateQuestion(Models.TWQuestionModel questionData) {
			if(questionData is TWMultipleChoiceQuestionModel) { return new TWMultipleChoiceQuestion((TWMultipleChoiceQuestionModel)questionData); }
            if(questionData is TWShortAnswerQuestionModel) { return new TWShortAnswerQuestion((TWShortAnswerQuestionModel)questionData); }
            if(questionData is TWNumericResponseQuestionModel) { return new TWNumericResponseQuestion((TWNumericResponseQuestionModel)questionData); }
			if(questionData is TWHotSpotQuestionModel) { return new TWHotSpotQuestion((TWHotSpotQuestionModel)questionData); }
			return null;
		}

		public abstract TWQuestionModel baseModel { get; }

		public string Text {
			get { return baseModel.questiontext; }
			set { baseModel.questiontext = value; }
		}
		public double Points {
            get { return baseModel.correctvalue; }
            set { baseModel.correctvalue = value; }
		}
        public bool Anonymous {
            get { return baseModel.anonymous.ToBoolean(); }
            set { baseModel.anonymous = value.ToLorvoniaBoolean(); }
        }
        public virtual byte[] ImageData {
            get { return baseModel.imageData; }
        }
        public virtual string ImageFileId {
            set { baseModel.imageFileId = value; }
        }
        public virtual string ScreenShotUrl {
            set { baseModel.screenShotUrl = value; }
        }
        public virtual bool CanScore {
            get { return false; }
        }
		public static string QUESTION_FONT = "Tahoma";
		public static string QUESTION_FONT_SIZE = "30";

		public abstract TWQuestionType QuestionType { get; }
		public abstract string AnalyticType { get; }

		#region Responses
		public virtual int ResponderCount {
			get {
				return responses.Count;
			}
		}
		public virtual string GetResponse(string deviceId) {
			string result = null;
			if (responses.ContainsKey(deviceId)) { result = responses[deviceId]; }
			return result;
		}
		/// <summary>
		/// Invalid responses are dropped. A second response from the same device replaces the
		/// first.
		/// </summary>
		public virtual void AddResponse(string deviceId, string response) {
			if (IsValid(response)) {
				responseLock.WaitOne();
				if (!responses.ContainsKey(deviceId)) {
					responses.Add(deviceId, response);
				}
				else {
					responses[deviceId] = response;
				}
				responseLock.Release();
			}
		}
        public virtual void ClearResponse(string deviceId) {
            responseLock.WaitOne();
            if (responses.ContainsKey(deviceId)) {
                responses.Remove(deviceId);
            }
            responseLock.Release();
        }
		#endregion

        #region Results
        /// <summary>
        /// Generated once and then reused until RecalculateResults runs. It is marked final on
        /// every read.
        /// </summary>
        public TWResults FinalResults {
			get {
				if(_results == null) {
					_results = GenerateResults(true);
				}
                _results.FinalResults = true;
                return _results;
            }
        }
        public TWResults RecalculateResults() {
            _results = GenerateResults(true);
            return _results;
        }
        public abstract ResponseWare.RWBaseQuestion ResponseWareQuestion { get; }

        /// <summary>
        /// Regenerated on each read and never cached.
        /// </summary>
        public TWResults LiveResults {
            get {
                return GenerateResults(false);
            }
        }

		protected abstract TWResults GenerateResults(bool isFinal);

		/// <summary>
		/// Reads FinalResults, which also fills _results, so the percent branch divides by counts
		/// from the same result set. Colors cycle: with 3 colors, the fifth option (i = 4) takes
		/// color 1. A count of 3 out of 12 responses gives 0.25, and zero responses give 0.
		/// </summary>
		public virtual RWResults BuildResponseWareResults(IResultSource source, bool useBullets) {
			RWResults result = new RWResults();
			int i = 0;
			List<Color> colors = source.ChartColors(FinalResults);
			foreach (TWResults.TWResult option in FinalResults.results) {
				Color color = colors[i % colors.Count];
				string val = option.name;
				if(useBullets) { val = option.bullet; }

				if (source.ChartValue == ChartValueFormat.COUNT) {
					result.Values.Add(RWChartDataValue.MakeCount(option.count, color.R, color.G, color.B, val));
				}
				else {
					result.Values.Add(RWChartDataValue.MakePercent(_results.responseCount == 0 ? 0 : option.count / (double)_results.responseCount, color.R, color.G, color.B, val));
				}
				i++;
			}
			return result;
		}

        public virtual RWCorrectAnswerInfo BuildResponseWareCorrectAnswerInfo() { return null; }
		#endregion

        #region HTML Generation
        /// <summary>
        /// The default accepts every response. Subclasses can override it to reject some responses
        /// before AddResponse stores them.
        /// </summary>
        protected virtual bool IsValid(string response) {
            return true;
        }

        protected void BuildHTMLStart(StringBuilder htmlText) {
            htmlText.AppendLine("<div style=\"word-wrap: break-word;\">");
        }

        /// <summary>
        /// The question text is HTML-encoded, so any markup in it shows as text.
        /// </summary>
        protected void BuildHTMLQuestion(StringBuilder htmlText) {
            htmlText.Append("<div>");
            if (Text != string.Empty) {
                htmlText.Append(WebUtility.HtmlEncode(Text));
            }
            else {
                htmlText.Append("");
            }
            htmlText.AppendLine("</div>");
        }

        protected void BuildHTMLImage(StringBuilder htmlText) {
            htmlText.Append(string.Format("<img src='{0}' />", baseModel.screenShotUrl));
        }

        protected void BuildHTMLEnd(StringBuilder htmlText) {
            htmlText.AppendLine("</div>");
        }

        /// <summary>
        /// Shows the text for hot spot questions or when no screenshot URL is set. Otherwise it
        /// shows only the screenshot image. Either way, the content sits inside one wrapping div.
        /// </summary>
        internal string GenerateQuestionHTML(bool showCorrectAnswer) {
            StringBuilder htmlText = new StringBuilder();

            BuildHTMLStart(htmlText);
            //Add question
            if (baseModel.screenShotUrl == null || this.QuestionType == TWQuestionType.HotSpot) {
                BuildHTMLQuestion(htmlText);
            }
            else {
                BuildHTMLImage(htmlText);
            }
            BuildHTMLEnd(htmlText);

            return htmlText.ToString();
        }
        #endregion
    }
}
