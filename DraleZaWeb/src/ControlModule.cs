/*
 * Runs the add-in's life cycle as static state. Initialize reads command-line switches and sets up
 * logging, CefSharp, temporary files, the ResponseWare window callbacks, clicker-server events and
 * JSON defaults. Logging in initializes the API request handler and the gateway servers; logging
 * out clears them. A ResponseWare session runs from StartResponseWareSession or
 * RecoverResponseWareSession, which subscribe the response handlers, until EndResponseWareSession
 * or the session-ended event unsubscribes them. Within a session, StartPolling creates
 * pollingQuestion, incoming responses are added to it, and EndPolling returns and clears it.
 */
using CefSharp;
using CefSharp.Wpf;
using Newtonsoft.Json;
using NLog;
using RemotePollLib;
using ResponseWare;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using NorlaLio;
using ValvoTia;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using PelvoZo;
using BelviTroApi;
using BelviTroApi.Account;
using BelviTroApi.Servers;
using BelriDex;
using BelriDex.Dialogs;

namespace DraleZaWeb
{
    /// <summary>
    /// Controls everything started with the addin.
    /// </summary>
    static class ControlModule
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Captured in PostInitialize from whichever thread runs startup.
        /// </summary>
        private static SynchronizationContext UIContext;
        /// <summary>
        /// Set when a ResponseWare session is started or recovered. EndResponseWareSession uses it
        /// to rename or delete the results session and then clears it.
        /// </summary>
        public static string resultsSessionId = null;
        public static string courseId = null;
        public static string sessionName = null;
        /// <summary>
        /// True once a question was polled or a session was recovered. EndResponseWare then asks
        /// for a session name instead of deleting the results silently.
        /// </summary>
        public static bool wasPolled = false;
        /// <summary>
        /// Copied onto each question that StartPolling creates.
        /// </summary>
        public static bool isAnonymous = false;

        // We have to cache the last session in case the user chooses to stop the session but not save so if they later try to save it, it needs the
        // last session info to complete it.
        public static string lastResultsSessionId = null;
        public static string lastCourseId = null;
        public static string lastSessionName = null;
        /// <summary>
        /// Non-null while a question is open. Response handlers drop input when it is null, and the
        /// clicker start/stop command uses it to choose between starting and ending.
        /// </summary>
        public static TWBaseQuestion pollingQuestion;

        /// <summary>
        /// StartPolling reads this window's countdown panel, and the clicker command calls its
        /// polling methods when it is set.
        /// </summary>
        public static DraleZaWeb.Dialogs.AnywhereWindow anywhereWindow = null;

        /// <summary>
        /// Set by the -v switch. AppVersion returns it in place of the assembly version.
        /// </summary>
        public static Version fakeVersion = null;

        /// <summary>
        /// The short name of the application
        /// </summary>
        public static string AppName
        {
            get { return "DraleZa"; }
        }

        public static string ApplicationId
        { get { return "DRALEZA_WEB_ADD_IN_PC"; } }

        /// <summary>
        /// The full name of the application
        /// </summary>
        public static string AppLongName
        {
            get { return "DraleZa web"; }
        }

        /// <summary>
        /// The directory where the application is installed to and running from
        /// </summary>
        public static string AppDirectory
        {
            get
            {
                // CodeBase is a file URI. Unescaping its path turns escaped characters such as %20
                // back into the characters of the real folder name.
                UriBuilder uriBuilder = new UriBuilder(Assembly.GetExecutingAssembly().CodeBase);
                return Path.GetDirectoryName(Uri.UnescapeDataString(uriBuilder.Path));
            }
        }

        /// <summary>
        /// The full current version of the application
        /// </summary>
        public static Version AppVersion
        {
            get
            {
                // An override from -v replaces the assembly version wherever AppVersion is read,
                // including update checks and analytics.
                if (fakeVersion != null)
                    return fakeVersion;
                return Assembly.GetExecutingAssembly().GetName().Version;
            }
        }

        public static void Initialize()
        {
            // some command line arguments have to be applied prior to initializing
            //  VSTO Addins don't have access to the arguments, so we get them manually here
            string[] args = Environment.GetCommandLineArgs();

            // Switches are compared ignoring case. A switch that takes a value advances i to
            // consume it.
            for (int i = 0; i < args.Length; ++i)
            {
                // -e and -v are ignored when they are the last argument, because no value follows
                // them.
                if (args[i].Equals("-e", StringComparison.CurrentCultureIgnoreCase) && args.Length > i + 1)
                {
                    PelvoZo.SystemSettings.SetRegion(args[i + 1]);
                    ++i;
                }

                // After -e consumes its value, args[i] holds that value and is tested by the
                // checks below in the same pass. The loop's increment then moves past it.
                if (args[i].Equals("-v", StringComparison.CurrentCultureIgnoreCase) && args.Length > i + 1)
                {
                    try
                    {
                        // Parsing malformed version text throws. The error is logged and the real
                        // assembly version stays in use.
                        fakeVersion = new Version(args[i + 1]);
                        logger.Debug("Fake version set to " + fakeVersion.ToString(3));
                    }
                    catch (Exception ex)
                    {
                        logger.Error(ex, "Setting fake version");
                        fakeVersion = null;
                    }
                    ++i;
                }

                // A language switch sets the UI culture of the current thread only. If several are
                // given, the last one wins.
                if (args[i].Equals("-french", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("fr");
                else if (args[i].Equals("-spanish", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("es");
                else if (args[i].Equals("-italian", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("it");
                else if (args[i].Equals("-german", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de");
                else if (args[i].Equals("-polish", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("pl");
                else if (args[i].Equals("-dutch", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("nl");
                else if (args[i].Equals("-russian", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("ru");
                else if (args[i].Equals("-ukranian", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("uk");
                else if (args[i].Equals("-arabic", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("ar");
                else if (args[i].Equals("-chinese", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("zh");
                else if (args[i].Equals("-viatnamese", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("vi");
                else if (args[i].Equals("-japanese", StringComparison.CurrentCultureIgnoreCase))
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("ja");

            }
            // Allows TLS 1.0, 1.1 and 1.2 for the web requests made from here on.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            Utilities.Logging.Initialize();

            // Initialize_CEFSharp also calls PostInitialize, so the update check, the clicker
            // check and the capture of the UI context happen at this point, before the steps
            // below.
            Initialize_CEFSharp();
            // Takes the folder from the assembly's Location, while AppDirectory uses CodeBase.
            SystemSettings.AppDirectory = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            // Deletes temporary files left from earlier runs; files still in use are skipped.
            Common.CleanUp();

            // Gives the ResponseWare window the start and recover routines below, so sessions
            // started from its dialogs go through this module.
            MobileResponseWindow.StartResponseWareSession = StartResponseWareSession;
            MobileResponseWindow.RecoverResponseWareSession = RecoverResponseWareSession;

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            // Analytics starts with the full version string, including any -v override.
            TWAnalytics.Initialize(AppVersion.ToString(), string.Empty);

            // Commands toggle polling, and status changes bring back the warning window or join
            // the session. Disconnection is handled by the warning window itself.
            RemotePollServer.CommandReceived += RemotePollServer_CommandReceived;
            RemotePollServer.ReceiversChanged += RemotePollServer_ReceiversChanged;
            RemotePollServer.StatusChanged += RemotePollServer_StatusChanged;
            RemotePollServer.Disconnected += RemotePollWarningWindow.RemotePollServer_Disconnected;

            // Sets the default for JsonConvert calls made without their own settings: enums are
            // written as their names and dates as ISO 8601 text.
            JsonConvert.DefaultSettings = () => { return new JsonSerializerSettings
            {
                Converters = new System.Collections.Generic.List<JsonConverter> {
                    new Newtonsoft.Json.Converters.StringEnumConverter(),
                    new Newtonsoft.Json.Converters.IsoDateTimeConverter()
                } }; };
        }

        public static void PostInitialize()
        {
            // Also runs during login: CheckRememberMe and Login repeat the update and clicker
            // checks once an account exists.
            CheckUpdates();
            CheckClickerSupport();
            // Takes the context of the thread that called in, which can be null on a thread that
            // has no synchronization context.
            UIContext = SynchronizationContext.Current;
        }

        /// <summary>
        /// Cleans up when control module shuts down.
        /// </summary>
        public static void Terminate()
        {
            logger.Debug("Started Termination");
            TWAnalytics.Terminate();

            // Logs out of ResponseWare only if its instance exists.
            if (ResponseWareServer.GetInstance() != null)
                ResponseWareServer.GetInstance().Logout();

            RemotePollServer.Stop();
            DateTime now = DateTime.Now;
            DateTime orWaitUntil = now.AddMilliseconds(200);
            // Blocks the calling thread for 200 ms after the clicker server is stopped, before
            // termination finishes.
            Task.Delay(200).Wait();
            logger.Debug("Finished Termination");
        }

        private static void Initialize_CEFSharp()
        {
            var settings = new CefSettings();
            // The CefSharp log goes to a BelviTroAddin folder under the roaming application data
            // folder.
            settings.LogFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\BelviTroAddin\\CefSharp.log";
            settings.LogSeverity = LogSeverity.Info;
            Cef.Initialize(settings);
            PostInitialize();
        }

        private static void RemotePollServer_StatusChanged(object sender, EventArgs e)
        {
            // A joined status means the clicker connection is back, so the warning window is told.
            // The join below runs only when both servers are connected and not yet joined.
            if (RemotePollServer.IsJoined)
                RemotePollWarningWindow.Reconnected();
            // join us to the RP2 server if needed
            if (RemotePollServer.IsConnected && !RemotePollServer.IsJoined &&
                ResponseWareServer.GetInstance().IsConnected && RemotePollServer.IsConnected)
                RemotePollServer.JoinSession(BelviTroAccount.RemotePollServer, ResponseWareServer.GetInstance().SessionId);
        }

        private static void RemotePollServer_ReceiversChanged(object sender, EventArgs e)
        {
        }

        private static void RemotePollServer_CommandReceived(object sender, RemotePollServer.CommandArgs e)
        {
            // Null arguments are ignored.
            if (e == null)
                return;

            switch (e.Command)
            {
                // The presenter's start/stop button toggles polling: it ends polling when a
                // question is open and otherwise starts polling with no question data. Nothing
                // happens while no polling window exists.
                case RemotePollServer.PresenterCardCommands.START_STOP:
                    if (anywhereWindow != null)
                    {
                        if (pollingQuestion != null)
                            anywhereWindow.EndPolling();
                        else
                            anywhereWindow.StartPolling(null);
                    }
                    break;
            }
        }

        /// <summary>
        /// Verifies that the region is setup properly.
        /// </summary>
        public static bool SetupRegion()
        {
            // Region Setup
            string oldRegionData = PelvoZo.SystemSettings.currentRegion;
            // The saved region is restored first, so startup can fall back on it if the region
            // list fails to load.
            bool success = true;
            if (!string.IsNullOrEmpty(oldRegionData))
                RegionsServer.SelectedRegion = JsonConvert.DeserializeObject<RegionsServer.RegionData>(oldRegionData);
            RegionsServer.Initialize("https://api.regions.example", ApiRequestHandler.CleanInstance);
            // If loading fails, startup continues only when a saved region exists; otherwise an
            // error dialog is shown and false is returned.
            if (!RegionsServer.Instance.LoadRegions())
            {
                logger.Error("Failed to load regions.");
                if (RegionsServer.SelectedRegion == null)
                {
                    MessageBoxWindow.PromptData data = MessageBoxWindow.PromptData.Create(BelriDex.Translations.LaunchFailedTitle, BelriDex.Translations.RegionServerErrorMessage);
                    data.TopMost = true;
                    data.ShowDialog();
                    success = false;
                }
            }
            else
            {
                // After a successful load, the saved region is replaced by the freshly loaded
                // entry with the same id, if one exists.
                if (RegionsServer.SelectedRegion != null && RegionsServer.Instance.GetRegion(RegionsServer.SelectedRegion.id) != null)
                    RegionsServer.SelectedRegion = RegionsServer.Instance.GetRegion(RegionsServer.SelectedRegion.id);
            }
            return success;
        }

        public static void CheckRememberMe()
        {
            if (logger != null)
                logger.Trace("CheckRememberMe");

            // A remembered login skips the login dialog: the stored value is affirmed and the same
            // post-login setup runs as after a normal login.
            if (!string.IsNullOrEmpty(PelvoZo.SystemSettings.rememberedUser))
            {
                AuthenticationModule.AffirmCredentials(PelvoZo.SystemSettings.rememberedUser);
                HandlePostLogin();
                TWAnalytics.RememberedLogin();
                CheckUpdates();
                CheckClickerSupport();
            }

            // User settings are reloaded whether or not a remembered login was used.
            PelvoZo.UserSettings.ReloadSettings();
        }

        public static bool Login()
        {
            if (logger != null)
                logger.Trace("Attempting Login");

            // Without a region, the user must pick one first. The result is serialized and saved
            // even when it is still null.
            if (RegionsServer.SelectedRegion == null)
            {
                RegionWindow regionWindow = new RegionWindow();
                regionWindow.ShowDialog();
                PelvoZo.SystemSettings.currentRegion = JsonConvert.SerializeObject(RegionsServer.SelectedRegion);
                PelvoZo.SystemSettings.Save();
            }

            // Closing the region window without a choice ends login with false.
            if (RegionsServer.SelectedRegion == null)
                return false;

            string token;
            // HandlePostLogin runs whatever AffirmCredentials returns, and it branches on whether
            // MyAccount is set.
            AuthenticationModule.DoLogin(null, out token);
            bool authenticated = AuthenticationModule.AffirmCredentials(token);
            HandlePostLogin();

            if (AuthenticationModule.MyAccount != null)
            {
                bool rememberMe = UserSettings.RememberMe;
                // The remember-me prompt appears unless the user suppressed it; in that case the
                // saved choice is reused.
                if (!UserSettings.SuppressRememberMe)
                {
                    MessageBoxWindow.PromptData data = MessageBoxWindow.PromptData.Create(BelriDex.Translations.RememberMe, string.Format(BelriDex.Translations.RememberMeMessage, string.Empty, AppName));
                    data.MakeYesNo();
                    data.ShowSuppress = true;
                    data.ShowDialog();
                    // Option 0 is Yes. The suppress checkbox state is stored as well.
                    rememberMe = data.Result == 0; /* Yes */
                    UserSettings.SuppressRememberMe = data.SuppressState;
                }
                UserSettings.RememberMe = rememberMe;
                // The login data is stored only when it is to be remembered, and cleared
                // otherwise.
                if (rememberMe)
                    PelvoZo.SystemSettings.rememberedUser = BelviTroAccount.LoginData;
                else
                    PelvoZo.SystemSettings.rememberedUser = null;

                PelvoZo.SystemSettings.Save();
                PelvoZo.UserSettings.SaveSettings();
                CheckUpdates();
                CheckClickerSupport();
            }

            // Returns the result of AffirmCredentials, not whether an account was loaded.
            return authenticated;
        }

        public static void CheckUpdates()
        {
            // Skipped until someone is logged in, and when automatic update checks are turned off.
            if (BelviTroApi.AuthenticationModule.MyAccount != null)
            {
                if (PelvoZo.UserSettings.AutoUpdateCheck)
                {
                    BelriDex.Dialogs.UpdateWindow.AutoCheckUpdate(AppVersion, AppDirectory, true);
                }
            }
        }

        /// <summary>
        /// launches and configures polling via clickers
        /// </summary>
        public static void CheckClickerSupport()
        {
            // enabled clickers?
            if (UserSettings.SupportsClickers && RemotePollServer.IsSupported)
            {
                // Runs only when clickers are enabled and the platform supports them. A launch
                // failure is logged, not raised; otherwise the clicker server is stopped.
                try
                {
                    RemotePollServer.Start(AppDirectory);
                }
                catch (Exception ex)
                {
                    logger.Error(ex, "Exception launching RemotePoll");
                }
            }
            else
                RemotePollServer.Stop();
        }

        public static bool Logout()
        {
            if (logger != null)
                logger.Trace("Attempting Logout");

            // A connected session must end first. If the user cancels the naming dialog, logout
            // stops and returns false.
            if (ResponseWareServer.GetInstance().IsConnected && !EndResponseWare(false))
                return false;

            // Only the last session id and course id are cleared; lastSessionName keeps its value.
            lastResultsSessionId = null;
            lastCourseId = null;

            bool loggedOut = AuthenticationModule.Logout();
            TWAnalytics.LoggedOut();
            // Clears the shared handler's authentication and drops the settings server. The other
            // servers keep their instances until the next login's Initialize calls replace them.
            ApiRequestHandler.Instance.ClearAuthentication();
            SettingsServer.Terminate();
            // With no remembered login stored, the next CheckRememberMe only reloads settings.
            PelvoZo.SystemSettings.rememberedUser = null;
            PelvoZo.SystemSettings.Save();
            return loggedOut;
        }

        private static void HandlePostLogin()
        {
            if (AuthenticationModule.MyAccount != null)
            {

                // ResponseWare receives the account's server urls and login cookies before the API
                // servers are created.
                ResponseWareServer.GetInstance().SetURL(BelviTroAccount.ResponseWareServer, BelviTroAccount.OldResponseWareServer);
                ResponseWareServer.GetInstance().Authenticate(BelviTroAccount.LoginCookies);

                // The request handler is initialized first, because every server below is given
                // ApiRequestHandler.Instance.
                ApiRequestHandler.Initialize(BelviTroAccount.AuthCookie, BelviTroAccount.IdentCookie, BelviTroAccount.GatewayServer);
                SettingsServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                RosterServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                ContentServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                ResultsServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                AccountServer.Initialize(BelviTroAccount.AccountServer, ApiRequestHandler.Instance);
                TicketServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);

                RosterServer.CourseChangedEvent += RosterServer_CourseChangedEvent;
                PelvoZo.UserSettings.ReloadSettings();

                // Here clickers start whenever the setting is on, without the platform-support
                // check that CheckClickerSupport makes.
                if (UserSettings.SupportsClickers)
                {
                    try
                    {
                        RemotePollServer.Start(AppDirectory);
                    }
                    catch (Exception ex)
                    {
                        logger.Error(ex, "Exception launching RemotePoll");
                    }
                }

                // Fills Courses and raises CourseChangedEvent. Download errors are logged inside
                // and do not stop the login.
                RosterServer.Instance.DownloadCourses();
                TWAnalytics.LoggedIn(AuthenticationModule.MyAccount.LorvoniaId);
                logger?.Trace("Logged in as " + AuthenticationModule.MyAccount.Email);
            }
            else
            {
                // With no account, the handler is still initialized from the current cookies, and
                // the clicker server is stopped.
                ApiRequestHandler.Initialize(BelviTroAccount.AuthCookie, BelviTroAccount.IdentCookie, BelviTroAccount.GatewayServer);
                RemotePollServer.Stop();
            }
        }

        /// <summary>
        /// Called when current active course has changed in roster server.
        /// </summary>
        private static void RosterServer_CourseChangedEvent(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Triggers the Responseware window to open.
        /// </summary>
        public static void ShowResponseWare()
        {
            MobileResponseWindow.ShowWindow(true);
        }

        public static bool EndResponseWare(bool forceEnd)
        {
            // Without a connection there is nothing to end.
            if (!ResponseWareServer.GetInstance().IsConnected)
                return true;

            // If nothing was polled, the session and its results are removed without a prompt.
            // Otherwise the dialog calls EndResponseWareSession with the user's choice, and
            // cancelling it returns false.
            if (!wasPolled)
                EndResponseWareSession(true, null);
            else
            {
                DisconnectWindow window = new DisconnectWindow(sessionName, EndResponseWareSession, forceEnd);
                if (!window.ShowDialog().GetValueOrDefault())
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Destroys the current ResponseWare session.
        /// </summary>
        public static void EndResponseWareSession(bool removeResults, string name)
        {
            // end session on end lorvonia server
            if (resultsSessionId != null)
            {
                // When results are kept, the results session is renamed and copied into the
                // last-session fields; otherwise it is deleted.
                if (removeResults == false)
                {
                    try
                    {
                        // RenameResultsSession logs its own errors, so sessionName is updated even
                        // when the service rejects the rename.
                        RosterServer.Instance.RenameResultsSession(resultsSessionId, name);
                        sessionName = name;
                    }
                    catch (Exception ex)
                    {
                        logger.Error(ex, "Exception while attempting to rename session");
                    }

                    // save this results session info in case we need to rename it later
                    lastResultsSessionId = resultsSessionId;
                    lastCourseId = courseId;
                    lastSessionName = name;
                }
                else
                {
                    RosterServer.Instance.DeleteResultsSession(resultsSessionId);
                }
            }
            // Cleared in every case, before the ResponseWare session is destroyed.
            resultsSessionId = null;
            courseId = null;


            // If destroying fails, only a message is shown and the handlers stay subscribed. The
            // analytics end and the clicker join check run either way.
            var res = ResponseWareServer.GetInstance().DestroySession(null);
            if (!res.Success)
            {
                Common.ShowMessage(BelriDex.Translations.EndSessionError_Failed);
            }
            else
            {
                ResponseWareServer.GetInstance().ResponseReceived -= ControlModule_ResponseReceived;
                ResponseWareServer.GetInstance().PointResponseReceived -= ControlModule_PointResponseReceived;
                ResponseWareServer.GetInstance().ClearResponseReceived -= ControlModule_ClearResponseReceived;
                ResponseWareServer.GetInstance().ParticipantConnected -= ControlModule_ParticipantConnected;
                ResponseWareServer.GetInstance().ConnectionLost -= ControlModule_ConnectionLost;
                ResponseWareServer.GetInstance().SessionEnded -= ControlModule_SessionEnded;
            }

            TWAnalytics.EndSession(false);
            // Runs after the session is gone, so the join happens only if ResponseWare still
            // reports a connection.
            ResponseWareSessionHasChanged();
        }

        /// <summary>
        /// Starts the ResponseWare session from the current active Lorvonia Server course.
        /// </summary>
        public static void StartResponseWareSession(string courseId, string courseName, string sessionId, bool enforceRoster, bool requireLogin)
        {
            ResponseWareResult res;

            // create results session on end lorvonia server
            string resultsSessionId = null;
            // The results session is created before the ResponseWare session so its id can be
            // passed along; the id is null if creation failed. sessionName is set through the out
            // parameter even when the ResponseWare session then fails.
            resultsSessionId = RosterServer.Instance.GetResultsSession(out sessionName);

            res = ResponseWareServer.GetInstance().GenerateSession(sessionId, resultsSessionId, courseId, enforceRoster, requireLogin);
            if (res.Success)
            {
                ResponseWareServer.GetInstance().ResponseReceived += ControlModule_ResponseReceived;
                ResponseWareServer.GetInstance().PointResponseReceived += ControlModule_PointResponseReceived;
                ResponseWareServer.GetInstance().ClearResponseReceived += ControlModule_ClearResponseReceived;
                ResponseWareServer.GetInstance().ParticipantConnected += ControlModule_ParticipantConnected;
                ResponseWareServer.GetInstance().ConnectionLost += ControlModule_ConnectionLost;
                ResponseWareServer.GetInstance().SessionEnded += ControlModule_SessionEnded;

                // The local variable and the courseId parameter hide the static fields, so the
                // fields are reached by class name.
                ControlModule.resultsSessionId = resultsSessionId;
                ControlModule.courseId = courseId;
                PelvoZo.AppData.CourseName = courseName;
                // A new session starts as not polled, so ending it before any poll deletes its
                // results session.
                wasPolled = false;
                TWAnalytics.StartResponseWareSession(AuthenticationModule.MyAccount.LorvoniaId, courseId, ControlModule.resultsSessionId);
            }
            else
            {
                switch (res.Failure)
                {
                    // A missing course and an inactive course share one message; every other
                    // failure gets the general one.
                    case ErrorCodes.COURSE_NOT_FOUND:
                    case ErrorCodes.COURSE_NOT_ACTIVE:
                        Common.ShowMessage(BelriDex.Translations.StartSessionError_NotAvailable);
                        break;
                    default:
                        Common.ShowMessage(BelriDex.Translations.StartSessionError_Failed);
                        break;
                }
            }

            // Runs after success and after failure.
            ResponseWareSessionHasChanged();
        }

        public static void RecoverResponseWareSession(ActiveSessionInfo session)
        {
            logger?.Trace("Recovering Session " + session.Id);
            // The handlers are attached again only when ResponseWare reconnects; if reconnecting
            // fails, nothing changes.
            if (ResponseWareServer.GetInstance().ReconnectSession(session.id).Success)
            {
                ResponseWareServer.GetInstance().ResponseReceived += ControlModule_ResponseReceived;
                ResponseWareServer.GetInstance().PointResponseReceived += ControlModule_PointResponseReceived;
                ResponseWareServer.GetInstance().ClearResponseReceived += ControlModule_ClearResponseReceived;
                ResponseWareServer.GetInstance().ParticipantConnected += ControlModule_ParticipantConnected;
                ResponseWareServer.GetInstance().ConnectionLost += ControlModule_ConnectionLost;
                ResponseWareServer.GetInstance().SessionEnded += ControlModule_SessionEnded;

                // close polling if just in case
                ResponseWareServer.GetInstance().ClearDisplay(BelriDex.Translations.RWPollingClosedMessage);

                // The course is not known here, so the course id is empty, the course name is a
                // placeholder, and the session name is the current local time.
                resultsSessionId = session.pollingSessionId;
                courseId = string.Empty;
                PelvoZo.AppData.CourseName = BelriDex.Translations.Unknown;
                sessionName = DateTime.Now.ToString("MM-dd-yyyy hh:mm tt");
                wasPolled = true; // to prevent pop up for naming session
                TWAnalytics.StartResponseWareSession(AuthenticationModule.MyAccount.LorvoniaId, null, resultsSessionId);

                ResponseWareSessionHasChanged();
            }
        }


        /// <summary>
        /// Joins the clicker server to the current ResponseWare session when both are connected. It
        /// is called after every session change.
        /// </summary>
        private static void ResponseWareSessionHasChanged()
        {
            // join us to the RP2 server if needed
            if (ResponseWareServer.GetInstance().IsConnected && RemotePollServer.IsConnected)
                RemotePollServer.JoinSession(BelviTroAccount.RemotePollServer, ResponseWareServer.GetInstance().SessionId);
        }

        /// <summary>
        /// Event that is fired when a participant has been connected to the R1 server.
        /// </summary>
        /// <param name="message">The participant connected message.</param>
        internal static void ControlModule_ParticipantConnected(ParticipantConnectedMessage message)
        {
        }

        /// <summary>
        /// Called when we get a response.
        /// </summary>
        internal static void ControlModule_ResponseReceived(string deviceID, string response, DateTime timeStamp)
        {
            // Responses that arrive while no question is open are dropped.
            if (pollingQuestion != null)
                pollingQuestion.AddResponse(deviceID, response);
        }

        /// <summary>
        /// Called when we get a hotspot response.
        /// </summary>
        internal static void ControlModule_PointResponseReceived(string deviceID, RWPoint response, DateTime timeStamp)
        {
            // Point responses are passed only to hot spot questions.
            if (pollingQuestion != null && pollingQuestion.QuestionType == TWQuestionType.HotSpot)
                ((TWHotSpotQuestion)pollingQuestion).AddPointResponse(deviceID, response);
        }

        private static void ControlModule_ClearResponseReceived(string deviceId, DateTime timeStamp)
        {
            // Lets a device withdraw its response from the open question.
            if (pollingQuestion != null)
                pollingQuestion.ClearResponse(deviceId);
        }


        /// <summary>
        /// Offers Retry and Ignore. userRetry is true only for Retry, which is option 0.
        /// </summary>
        internal static void ControlModule_ConnectionLost(string reason, out bool userRetry)
        {
            MessageBoxWindow.PromptData prompt = MessageBoxWindow.PromptData.Create(BelriDex.Translations.MobileSessionEnded, reason);
            prompt.Options.Clear();
            prompt.Options.Add(BelriDex.Translations.Retry);
            prompt.Options.Add(BelriDex.Translations.Ignore);
            prompt.ShowDialog();
            userRetry = prompt.Result == 0;
        }

        /// <summary>
        /// Event that is fired when our RW session has ended.
        /// </summary>
        internal static void ControlModule_SessionEnded(string reason)
        {
            // Performs the same cleanup as EndResponseWareSession, but resultsSessionId and
            // courseId keep their values.
            TWAnalytics.EndSession(false);
            ResponseWareSessionHasChanged();
            MobileResponseWindow.HideWindow();

            ResponseWareServer.GetInstance().ResponseReceived -= ControlModule_ResponseReceived;
            ResponseWareServer.GetInstance().PointResponseReceived -= ControlModule_PointResponseReceived;
            ResponseWareServer.GetInstance().ClearResponseReceived -= ControlModule_ClearResponseReceived;
            ResponseWareServer.GetInstance().ParticipantConnected -= ControlModule_ParticipantConnected;
            ResponseWareServer.GetInstance().ConnectionLost -= ControlModule_ConnectionLost;
            ResponseWareServer.GetInstance().SessionEnded -= ControlModule_SessionEnded;

            // The polling window is closed only while it is visible.
            if (anywhereWindow != null && anywhereWindow.Visibility == System.Windows.Visibility.Visible)
                anywhereWindow.Close();

            // With a null reason the session ends silently; otherwise the reason is shown to the
            // user.
            if (reason != null)
                MessageBoxWindow.PromptData.Create(BelriDex.Translations.MobileSessionEnded, reason).ShowDialog();
        }

        #region ResponseWare

        /// <summary>
        /// Starts the current polling question.
        /// </summary>
        public static TWBaseQuestion StartPolling(TWQuestionModel questionData)
        {
            // Polling starts only on a connected session that is not already polling. Otherwise
            // the current pollingQuestion, possibly null, is returned as it is.
            if (ResponseWareServer.GetInstance().IsConnected && ResponseWareServer.GetInstance().CurrentState != ResponseWareServer.ResponseWareState.Polling)
            {
                pollingQuestion = TWBaseQuestion.CreateQuestion(questionData);
                wasPolled = true; //to prevent popup from appearing
                logger?.Trace("Polling question '" + pollingQuestion.Text + "'");
                pollingQuestion.Anonymous = isAnonymous;

                // Images are uploaded before polling starts. Hot spot questions keep the returned
                // file id and all others a screenshot url, and the two calls differ in their last
                // argument.
                if (pollingQuestion.ImageData != null)
                {
                    try
                    {
                        if (pollingQuestion.QuestionType == TWQuestionType.HotSpot)
                        {
                            pollingQuestion.ImageFileId = ContentServer.Instance.UploadImage("image.jpg", pollingQuestion.ImageData, false);
                        }
                        else
                        {
                            pollingQuestion.ScreenShotUrl = ContentServer.Instance.UploadImage("image.jpg", pollingQuestion.ImageData, true);
                        }
                    }
                    catch (Exception)
                    {
                        // A failed upload cancels the poll: the question is cleared and null is
                        // returned, although wasPolled has already been set.
                        MessageBoxWindow.ShowMessage(BelriDex.Translations.ImageUploadFailed, BelriDex.Translations.PollingFailed);
                        pollingQuestion = null;
                        return null;
                    }
                }

                ResponseWareServer.GetInstance().StartPolling(pollingQuestion.ResponseWareQuestion);
                // Records analytics including the chart type, and the countdown seconds, which are
                // 0 when the countdown panel is hidden.
                TWAnalytics.PollingOpened(pollingQuestion.AnalyticType, Guid.NewGuid().ToString(), PelvoZo.UserSettings.ResultsDisplayAW.ToString(), GetChartType(pollingQuestion.AnalyticType), PelvoZo.UserSettings.ChartValueFormatAW.ToString(), anywhereWindow.pnlCountdown.Visibility == System.Windows.Visibility.Visible ? PelvoZo.UserSettings.CountdownTimeAW : 0, pollingQuestion.QuestionType == TWQuestionType.MultipleChoice);
            }
            return pollingQuestion;
        }

        /// <summary>
        /// Maps analytic types to chart names. Any type not listed gets GRID.
        /// </summary>
        private static string GetChartType(string analyticType)
        {
            if (analyticType == "MultipleChoiceSlide")
                return "VERTICAL";
            if (analyticType == "WordCloudSlideV2")
                return "WORD_CLOUD";
            if (analyticType == "HotSpot")
                return "HOTSPOT";
            return "GRID";
        }

        /// <summary>
        /// Ends polling and returns the question that was polled.
        /// </summary>
        public static TWBaseQuestion EndPolling()
        {
            //save the question so we can return it after we cleanup
            var question = pollingQuestion;

            // Call this only while a question is open, because its Text is read straight away.
            logger?.Trace("Ending polling on '" + question.Text + "'");

            // When disconnected, only analytics and the clearing of the question happen, and the
            // question is still returned.
            if (ResponseWareServer.GetInstance().IsConnected)
            {
                //if no one responded we closed the polling and cleared display
                if (pollingQuestion.ResponderCount == 0)
                    ResponseWareServer.GetInstance().EndPolling(true);
                //if someone responded, end polling leaving results
                else
                {
                    ResponseWareServer.GetInstance().EndPolling(false);

                    // send an animation so students also get to see the results too
                    if (PelvoZo.UserSettings.SendChartsToParticipantsAW && question is TWMultipleChoiceQuestion)
                        ResponseWareServer.GetInstance().ShowResults(BuildResponseWareResults(question.FinalResults));
                }
            }

            TWAnalytics.PollingClosed();

            // Cleared last, so responses keep being added to the question until this point.
            pollingQuestion = null;

            return question;
        }

        private static RWResults BuildResponseWareResults(TWResults results)
        {
            RWResults rwResults = new RWResults();

            // Colors repeat in a cycle: with four default colors, the fifth result gets the first
            // color again.
            int colorIndex = 0;
            List<Color> colors = new List<Color>(PelvoZo.UserSettings.DefaultChartColors);
            foreach (TWResults.TWResult r in results.results)
            {
                System.Drawing.Color c = colors[colorIndex % colors.Count];
                // In percent mode each value is the count divided by responseCount, so 3 of 12
                // gives 0.25. Count mode sends the raw count.
                string letter = r.bullet;

                // check for text in question
                if (PelvoZo.UserSettings.ChartValueFormatAW == ChartValueFormat.COUNT)
                    rwResults.Values.Add(RWChartDataValue.MakeCount(r.count, c.R, c.G, c.B, letter));
                else  // defaults to percent
                    rwResults.Values.Add(RWChartDataValue.MakePercent((double)r.count / (double)results.responseCount, c.R, c.G, c.B, letter));

                ++colorIndex;
            }

            return rwResults;
        }

        #endregion ResponseWare
    }
}
