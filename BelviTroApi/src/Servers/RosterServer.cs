/*
 * Wraps the gateway's roster and results endpoints behind a single instance that Initialize
 * creates; Initialize must run before Instance is used. Courses are downloaded page by page
 * through the request handler. The merged list is kept in Courses and announced through
 * CourseChangedEvent. Results sessions are created, renamed and deleted by id. Every call except
 * CreateManualCourse catches and logs its errors instead of throwing.
 */
using System;
using System.Collections.Generic;
using NLog;
using Newtonsoft.Json;
using BelviTroApi.Models;

namespace BelviTroApi.Servers
{
    /// <summary> The user's courses and the results sessions that polling writes to. </summary>
    public class RosterServer
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        static private RosterServer _instance;
        private const string COURSES = "/roster/courses";
        private const string RESULTS_SESSIONS = "/results/sessions";
        private const string RESULTS_SESSION = "/results/sessions/{0}";
        private string _url;
        private IRequestHandler requestHandler;

        /// <summary>
        /// Null until a download succeeds. Each later download replaces the list rather than
        /// merging into it.
        /// </summary>
        public List<GetCourseListResponse.CourseInfoModel> Courses;

        /// <summary>
        /// Static, so handlers stay attached when Initialize creates a new instance, and they are
        /// raised by whichever instance downloads.
        /// </summary>
        public static event EventHandler CourseChangedEvent;

        public static RosterServer Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// An empty url throws; otherwise any earlier instance is replaced.
        /// </summary>
        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the RosterServer");
            }

            _instance = new RosterServer(url, requestHandler);
        }

        private RosterServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }

        /// <summary> Reads all the user's courses, page by page; on an error the list stays as it was. </summary>
        public List<GetCourseListResponse.CourseInfoModel> DownloadCourses()
        {
            try
            {
                string uri = ApiRequestHandler.ConstructUri(_url, COURSES);
                GetCourseListResponse response = new GetCourseListResponse();
                // The first page is loaded here. The remaining pages are then fetched with the
                // same uri, method, version and body.
                response.Load(requestHandler.Request(uri, "GET", "01", null));
                response.FetchRemainingData(requestHandler, uri, "GET", "01", null);
                Courses = response.courses;
                // Raised only after the whole download succeeds, on the calling thread.
                CourseChangedEvent?.Invoke(this, EventArgs.Empty);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error downloading courses");
            }

            // Gives an empty list instead of null when no download has succeeded yet.
            return Courses ?? new List<GetCourseListResponse.CourseInfoModel>();
        }

        public string CreateManualCourse(string name)
        {
            var course = JsonConvert.DeserializeObject<GetCourseListResponse.CourseInfoModel>(requestHandler.Request(
                ApiRequestHandler.ConstructUri(_url, COURSES), "POST", "01", JsonConvert.SerializeObject(new NameModel { name = name })));
            // Refreshes Courses so the new course appears. The returned id comes from the reply to
            // the POST.
            DownloadCourses();
            return course.id;
        }

        /// <summary> Opens a new results session, named after its start, for the polling to write to. </summary>
        public string GetResultsSession(out string sessionName)
        {
            sessionName = null;
            try
            {
                // The name sent is the local time as month-day-year and 12-hour clock. sessionName
                // receives the name from the service's reply, not the name that was sent.
                var session = JsonConvert.DeserializeObject<SessionModel>(requestHandler.Request(ApiRequestHandler.ConstructUri(_url, RESULTS_SESSIONS), "POST", "01",
                    JsonConvert.SerializeObject(new NameModel { name = DateTime.Now.ToString("MM-dd-yyyy hh:mm tt") })));
                sessionName = session.name;
                return session.id;
            }
            catch (Exception e)
            {
                logger.Error(e, "Error creating a results session");
                // A null id tells the caller no results session exists, and sessionName also stays
                // null.
                return null;
            }
        }

        public void RenameResultsSession(string id, string name)
        {
            try
            {
                requestHandler.Request(ApiRequestHandler.ConstructUri(_url, RESULTS_SESSION, id), "PUT", "01", JsonConvert.SerializeObject(new NameModel { name = name }));
            }
            catch (Exception e)
            {
                logger.Error(e, "Error renaming results session");
            }
        }

        public void DeleteResultsSession(string id)
        {
            try
            {
                requestHandler.Request(ApiRequestHandler.ConstructUri(_url, RESULTS_SESSION, id), "DELETE", "01", null);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error deleting results session");
            }
        }

        private class NameModel
        {
            public string name;
        }

        private class SessionModel
        {
            public string id;
            public string name;
        }
    }
}
