/*
 * Keeps all analytics for one add-in run in static state and records events into it. Each event
 * bumps a counter on the software record or on the open login, session or polling slide, and each
 * of these records is appended to the shared model when it starts. Initialize must run first,
 * because new sessions read SoftwareId from data.software. Terminate serializes the whole model
 * and posts it, saving the JSON as a .log file if the post fails. StartStoredUpload later retries
 * those files on a background worker.
 */
using NLog;
using System;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using BelviTroApi;
using System.IO;
using NorlaLio.Models;
using System.Management;
using System.Net.NetworkInformation;

namespace NorlaLio
{
    public static class TWAnalytics
    {
        #region Variables
        internal static Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Ended logins, sessions and slides stay in these lists, so Terminate uploads all of them,
        /// not just the open ones.
        /// </summary>
        internal static TPWAnalyticsModel data = new TPWAnalyticsModel();
        /// <summary>
        /// Roaming application-data folder where request bodies that failed to upload are written
        /// as .log files.
        /// </summary>
        internal static string analyticsDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BelviTroAddin\Analytics\";
        /// <summary>
        /// These point at the record still being updated; ending one clears the pointer but leaves
        /// the record in data.
        /// </summary>
        internal static BelviTroApi.Analytics.Models.LoginAnalytics currentLogin = null;
        internal static SessionAnaltyics currentSession = null;
        internal static SlideAnalytics currentSlide = null;
        internal static String appVersion = null;
        internal static String powerPointVersion = null;
        internal static IsoDateTimeConverter datetimeConverter = new IsoDateTimeConverter();
        #endregion

        #region Static Properties
        /// <summary>
        /// Never returns null. If no session is open, it starts a simulated one for the signed-in
        /// account's id, or for a null id when there is no account.
        /// </summary>
        internal static SessionAnaltyics ActiveSession {
            get {
                if (currentSession == null) {
                    TWAnalytics.StartSimulatedSession(BelviTroApi.AuthenticationModule.MyAccount?.LorvoniaId);
                }
                return currentSession;
            }
        }
        #endregion

        #region Analytics Setup
        internal static System.ComponentModel.BackgroundWorker worker = new System.ComponentModel.BackgroundWorker();
        public static void StartStoredUpload() {
            worker.DoWork += Worker_DoWork;
            worker.RunWorkerAsync();
        }

        /// <summary>
        /// Reading this before Initialize has created data.software throws a
        /// NullReferenceException, and SessionAnaltyics reads it in a field initializer, so
        /// sessions can only start after Initialize.
        /// </summary>
        public static string SoftwareId {
            get {
                return data.software.software_id;
            }
        }

        
        /// <summary>
        /// Initializes the analytics.
        /// </summary>
        public static void Initialize(string AppVersion, string PPVersion)
        {
            try
            {
                // Assigned before the SoftwareAnalytics constructor runs, because its field
                // initializers copy these values.
                appVersion = AppVersion;
                powerPointVersion = (PPVersion == null) ? String.Empty : PPVersion;

                data.software = new SoftwareAnalytics { };

                PhysicalAddress physicalAddress;
                // The system id is the MAC address of the first interface the OS lists.
                physicalAddress = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault().GetPhysicalAddress();

                data.software.system_id = physicalAddress.ToString();
            }
            catch (ManagementException)
            {
                // Only a ManagementException reaches this fallback. It asks WMI for processors and
                // keeps the first ProcessorId returned; if WMI also fails, system_id keeps its
                // empty default.
                try
                {
                    // Set system id to windows info
                    ManagementObjectSearcher moSearcher = new ManagementObjectSearcher("root\\CIMV2", "SELECT * FROM Win32_Processor");
                    foreach (ManagementObject mo in moSearcher.Get())
                    {
                        data.software.system_id = mo["ProcessorId"].ToString();
                        break;
                    }
                }
                catch (ManagementException) { }
            }
        }

        /// <summary>
        /// Terminates the analytics.
        /// </summary>
        public static void Terminate()
        {
            // Serialize analytics
            string tickuploaddata = JsonConvert.SerializeObject(data.BuildData, Newtonsoft.Json.Formatting.Indented, datetimeConverter);

            // Upload analytics
            if (!PushAnalytics(tickuploaddata))
            {
                // If failed to upload, save to disk.
                String filename = analyticsDirectory + DateTime.Now.ToString("yyyyMMddHHmmssfff") + ".log";
                // The file name is the local time down to milliseconds, so saved files sort in
                // write order.
                Directory.CreateDirectory(analyticsDirectory);
                File.WriteAllText(filename, tickuploaddata);
            }
        }


        private static void Worker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            // Each .log file already holds a serialized BuildData body, so it is posted unchanged.
            String[] files = Directory.GetFiles(analyticsDirectory, "*.log");

            if (files.Length > 0)
            {
                logger.Debug("Starting stored analytic upload for " + files.Length + " files");
                foreach (string path in files)
                {
                    try
                    {
                        // A file is deleted only after a successful post. A failed post or read
                        // error leaves it for a later run, and one bad file does not stop the
                        // loop.
                        if (PushAnalytics(File.ReadAllText(path)))
                        {
                            File.Delete(path);
                        }
                    }
                    catch (Exception Ex)
                    {
                        logger.Error(Ex, "Exception attempting to upload stored analytics " + path);
                    }
                }
                logger.Debug("Ending stored analytic upload");
            }
        }

        /// <summary>
        /// Returns true only when the request returns without throwing. A false result is what
        /// makes Terminate save to disk and the worker keep the file.
        /// </summary>
        private static Boolean PushAnalytics(String body)
        {
            Boolean success = false;
            try
            {
                ApiRequestHandler api = ApiRequestHandler.CleanInstance;
                DateTime before = DateTime.Now;
                ((IRequestHandler)api).Request(BelviTroApi.Account.BelviTroAccount.AnalyticsServer, "POST", "01", body, 2000, "00000000-0000-0000-0000-000000000000", true);
                logger.Debug("Analytics push took " + (DateTime.Now - before).TotalMilliseconds + "ms to complete.");
                success = true;
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Exception attempting to PushAnalytics to " + BelviTroApi.Account.BelviTroAccount.AnalyticsServer);
            }
            return success;
        }
#endregion

        #region Analytics

        public static void OpenedPresentation() {
            data.software.presentations_opened += 1;
        }

        public static void OpenedDraleZaPresentation() {
            data.software.draleza_presentations_opened += 1;
        }

        public static void CreatedPresentation() {
            data.software.presentations_created += 1;
        }

        /// <summary>
        /// Closes any open login first so it gets an end time, then appends a new record; each
        /// sign-in therefore produces its own record.
        /// </summary>
        public static void LoggedIn(string userId) {
            if (currentLogin != null) {
                LoggedOut();
            }
            currentLogin = new BelviTroApi.Analytics.Models.LoginAnalytics(SoftwareId);
            currentLogin.user_id = userId;
            currentLogin.default_course_set = !String.IsNullOrEmpty(PelvoZo.UserSettings.DefaultCourse);
            currentLogin.start_time = DateTime.Now;
            data.logins.Add(currentLogin);
        }

        /// <summary>
        /// With no open login this does nothing.
        /// </summary>
        public static void RememberedLogin() {
            if (currentLogin != null)
                currentLogin.was_remembered = true;
        }

        public static void LoggedOut() {
            if (currentLogin != null)
                currentLogin.end_time = DateTime.Now;
            currentLogin = null;
        }
        
        /// <summary>
        /// Opens a new simulated session.
        /// </summary>
        public static void StartSimulatedSession(String userId) {
            // Ending the previous session first keeps at most one session open. A simulated
            // session has no course or polling session id.
            if (currentSession != null) {
                EndSession();
            }
            currentSession = new SessionAnaltyics();
            currentSession.user_id = userId;
            currentSession.start_time = DateTime.Now;
            data.sessions.Add(currentSession);
        }

        /// <summary>
        /// Opens a new session for the given course and polling result.
        /// </summary>
        public static void StartResponseWareSession(String userId, String courseId, String resultId) {
            // Same sequence as StartSimulatedSession, and resultId becomes polling_session_id.
            if (currentSession != null) {
                EndSession();
            }
            currentSession = new SessionAnaltyics();
            currentSession.user_id = userId;
            currentSession.course_id = courseId;
            currentSession.polling_session_id = resultId;
            currentSession.start_time = DateTime.Now;
            data.sessions.Add(currentSession);
        }
        
        /// <summary>
        /// Until this runs, a session's end_time stays at its construction time. After it, the next
        /// ActiveSession use opens a new simulated session.
        /// </summary>
        public static void EndSession(Boolean showbarCollapsed = false) {
            if (currentSession != null) {
                currentSession.end_time = DateTime.Now;
                currentSession.showbar_minimized = showbarCollapsed;
            }
            currentSession = null;
        }

        public static void RepollClick() {
            ActiveSession.repoll_clicks += 1;
        }

        public static void CustomQuestionInsert() {
            ActiveSession.custom_question_inserts += 1;
        }

        /// <summary>
        /// Question-type insert counters live on the software record, so they total across all
        /// sessions.
        /// </summary>
        public static void InsertedMultipleChoice() {
            data.software.multiple_choice_inserts += 1;
        }

        public static void InsertedNumeric() {
            data.software.numeric_response_inserts += 1;
        }

        public static void InsertedShortAnswer() {
            data.software.short_answer_inserts += 1;
        }

        public static void InsertedWordCloud() {
            data.software.word_cloud_inserts += 1;
        }

        public static void InsertedHotSpot() {
        }

        /// <summary>
        /// Unsupported slides count in both totals: three displays with one unsupported give
        /// slide_count 3 and unsupported_slide_count 1.
        /// </summary>
        public static void DisplayedSlide(Boolean supported) {
            ActiveSession.slide_count += 1;
            if (!supported) {
                ActiveSession.unsupported_slide_count += 1;
            }
        }

        #region Polling Slides
        /// <summary>
        /// Reading ActiveSession here may start a simulated session, so every polling slide is tied
        /// to some session id.
        /// </summary>
        public static void PollingOpened(String slideType, String questionId, String showChart, String chartType, String chartValueType, int countdownTime = 0, Boolean useBullets = false) {
            if (currentSlide != null) {
                PollingClosed();
            }
            currentSlide = new SlideAnalytics();
            currentSlide.slide_type = slideType;
            currentSlide.draleza_question_id = questionId;
            currentSlide.draleza_session_id = ActiveSession.draleza_session_id;
            currentSlide.show_chart = showChart;
            currentSlide.chart_type = chartType;
            currentSlide.chart_value_type = chartValueType;
            currentSlide.count_down_time = countdownTime;
            currentSlide.chart_use_bullets = useBullets;
            // Equal start and end times mark the slide as not yet closed for PollingClosed.
            currentSlide.polling_start_time = currentSlide.polling_end_time = DateTime.Now;
            data.slides.Add(currentSlide);
        }

        public static void SetChartGenerationTime(Double time) {
            if (currentSlide != null) {
                // The cast truncates, so 12.9 is stored as 12.
                currentSlide.chart_generation_time = (int)time;
            }
        }

        public static void PollingClosed() {
            // Only the first close sets the end time. currentSlide is not cleared, so chart-time,
            // countdown and paging calls keep updating this slide until the next PollingOpened.
            if (currentSlide != null && currentSlide.polling_end_time == currentSlide.polling_start_time) {
                currentSlide.polling_end_time = DateTime.Now;
            }
        }

        public static void CountdownModified() {
            if (currentSlide != null) {
                currentSlide.countdown_modified += 1;
            }
        }

        public static void UsedPaging() {
            if (currentSlide != null) {
                currentSlide.paging_used += 1;
            }
        }
        #endregion
        #endregion
    }
}
