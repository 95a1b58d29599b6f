/*
 * Reads and edits question results for a session on a results server. Initialize sets up one
 * shared instance from a base URL and an IRequestHandler, and Terminate clears it. The two read
 * methods GET a response list, deserialize it with QuestionModelConverter into BaseQuestion
 * objects and return the last one. The four edit methods serialize a typed question and PUT it to
 * a route built from the session id and the question's own id. Every method logs a failure and
 * rethrows it.
 */
using System;
using System.Linq;
using NLog;
using Newtonsoft.Json;
using BelviTroApi;
using BelviTroApi.Models;
using BelviTroApi.Models.QuestionModels;

namespace BelviTroApi.Servers
{
    public class ResultsServer
    {
        public const string AUTHENTICATION_EXCEPTION = "AUTHENTICATION_EXCEPTION";
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        static private ResultsServer _instance;
        /// <summary>
        /// Each template is passed to ConstructUri with the session id first and the question id
        /// second, matching {0} and {1}.
        /// </summary>
        private const string EDIT_MULTIPLE_CHOICE = "/results/sessions/{0}/questions/multipleChoice/{1}";
        private const string EDIT_NUMERIC_RESPONSE = "/results/sessions/{0}/questions/numeric/{1}";
        private const string EDIT_SHORT_ANSWER = "/results/sessions/{0}/questions/shortAnswer/{1}";
        private const string EDIT_HOT_SPOT= "/results/sessions/{0}/questions/hotspot/{1}";
        private const string GET_SESSION_QUESTIONS = "/results/sessions/{0}/reports/responses";
        /// <summary>
        /// Unlike the edit routes, this one puts the question id in a query string rather than in
        /// the path.
        /// </summary>
        private const string GET_SESSION_QUESTION = "/results/sessions/{0}/questions?questionId={1}";
        private string _url;
        private IRequestHandler requestHandler;

        public static ResultsServer Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// Replaces any earlier instance; a null or empty url throws before anything changes.
        /// </summary>
        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the ResultsServer");
            }

            _instance = new ResultsServer(url, requestHandler);
        }

        public static void Terminate()
        {
            _instance = null;
        }

        private ResultsServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }

        /// <summary>
        /// Only the last element of the returned questions list is kept. An empty list makes Last
        /// throw, and that is logged and rethrown like a request error.
        /// </summary>
        public BaseQuestion GetSessionQuestion(string sessionId, string questionId)
        {
            try
            {
                return JsonConvert.DeserializeObject<GetResultQuestionResponse>(requestHandler.Request(
                    ApiRequestHandler.ConstructUri(_url, GET_SESSION_QUESTION, sessionId, questionId), "GET", "17", null),
                     QuestionModelConverter.Instance).questions.Last();
            }
            catch (Exception e)
            {
                logger.Error( e, "Error retrieving last polled question");
                throw (e);
            }
        }

        /// <summary>
        /// Same shape as GetSessionQuestion but against the session-wide responses report, so the
        /// result is whichever question the server lists last.
        /// </summary>
        public BaseQuestion GetSessionLastQuestion(string sessionId)
        {
            try
            {
                return JsonConvert.DeserializeObject<GetResultQuestionResponse>(requestHandler.Request(
                    ApiRequestHandler.ConstructUri(_url, GET_SESSION_QUESTIONS, sessionId), "GET", "10", null),
                     QuestionModelConverter.Instance).questions.Last();
            }
            catch (Exception e)
            {
                logger.Error( e, "Error retrieving last polled question");
                throw (e);
            }
        }

        /// <summary>
        /// The question is serialized whole as the PUT body, and its id picks the route. The reply
        /// is ignored, so success means only that no exception was thrown.
        /// </summary>
        public void EditMultipleChoiceQuestion(string sessionId, MultipleChoiceQuestion question)
        {
            try
            {
                string bodyString = JsonConvert.SerializeObject(question);

                requestHandler.Request(ApiRequestHandler.ConstructUri(_url, EDIT_MULTIPLE_CHOICE, sessionId, question.id),
                    "PUT", "16", bodyString);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error editing multiplechoice question");
                throw (e);
            }
        }

        /// <summary>
        /// Same pattern as the multiple choice edit, differing only in route and log text.
        /// </summary>
        public void EditNumericResponseQuestion(string sessionId, NumericQuestion question)
        {
            try
            {
                string bodyString = JsonConvert.SerializeObject(question);

                requestHandler.Request(ApiRequestHandler.ConstructUri(_url, EDIT_NUMERIC_RESPONSE, sessionId, question.id),
                    "PUT", "16", bodyString);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error editing numeric response question");
                throw (e);
            }
        }

        /// <summary>
        /// Same pattern, against the short answer route.
        /// </summary>
        public void EditShortAnswerQuestion(string sessionId, ShortAnswerQuestion question)
        {
            try
            {
                string bodyString = JsonConvert.SerializeObject(question);

                requestHandler.Request(ApiRequestHandler.ConstructUri(_url, EDIT_SHORT_ANSWER, sessionId, question.id),
                    "PUT", "16", bodyString);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error editing short answer question");
                throw (e);
            }
        }

        /// <summary>
        /// Same pattern, against the hotspot route.
        /// </summary>
        public void EditHotSpotQuestion(string sessionId, HotSpotQuestion question)
        {
            try
            {
                string bodyString = JsonConvert.SerializeObject(question);

                requestHandler.Request(ApiRequestHandler.ConstructUri(_url, EDIT_HOT_SPOT, sessionId, question.id),
                    "PUT", "16", bodyString);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error editing hotspot question");
                throw (e);
            }
        }



    }
}
