/*
 * Serves as the COM entry point that PowerPoint loads. OnConnection sets up logging, the UI
 * culture, ControlModule, the settings and the region connection, and any failure stops the load.
 * GetCustomUI supplies the ribbon XML, and onRibbonLoad keeps the IRibbonUI so later code can
 * invalidate controls. Each ribbon callback switches on the control id and reads shared static
 * state (ControlModule, AuthenticationModule, ResponseWareServer, RemotePollServer), so the ribbon
 * shows current state only after the matching controls are invalidated. OnBeginShutdown ends a
 * live session and saves changed settings, and OnDisconnection tears ControlModule down.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Resources;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Media;
using System.Windows.Interop;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using ResponseWare;
using NLog;
using RemotePollLib;
using RenriBex;
using PelvoZo;
using QualeNo.TaskPane;
using QualeNo.Utilities;
using QualeNo.UserInterface;
using BelviTroApi;
using BelviTroApi.Account;
using static BelviTroApi.Models.GetCourseListResponse;
using BelviTroApi.Servers;
using BelriDex.Dialogs;
using QualeNo.Dialogs;
using BelviTroAddin.Utilities.Analytics;

namespace QualeNo
{
    /// <summary>
    /// The object for implementing an Add-in.
    /// </summary>
    [Guid("E42B2F92-73E7-46A3-B49B-63B451A7DD30")]
    [ProgId("_DraleZaWebAddin.Connect")]
    public class Connect : Extensibility.IDTExtensibility2, IRibbonExtensibility, ICustomTaskPaneConsumer
    {
        /// <summary>
        /// Stays null until OnConnection initializes logging, which is why OnAddInsUpdate and
        /// OnBeginShutdown check it before logging.
        /// </summary>
        private static Logger logger = null;

        /// <summary>
        /// Set to the host-created add-in object at the start of OnConnection.
        /// </summary>
        public static Connect instance;

        /* =================================================================
         * Microsoft.Office.Core.ICustomTaskPaneConsumer Implementation
         * ================================================================= */

        void ICustomTaskPaneConsumer.CTPFactoryAvailable(Microsoft.Office.Core.ICTPFactory CTPFactoryInst)
        {
            // Kept on TaskPaneModule so the custom task pane can be created from this factory
            // later.
            TaskPaneModule.myCTPFactoryInst = CTPFactoryInst;
        }

        /* =================================================================
         * Extensibility.IDTExtensibility2 Implementation
         * ================================================================= */

        /// <summary>
        /// Implements the OnAddInsUpdate method of the IDTExtensibility2 interface.
        /// Receives notification that the collection of Add-ins has changed.
        /// </summary>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        void Extensibility.IDTExtensibility2.OnAddInsUpdate(ref System.Array custom)
        {
            if (logger != null)
                logger.Info("OnAddInsUpdate");

            PPConvience.ShouldBlockLoad();
        }

        /// <summary>
        /// Implements the OnBeginShutdown method of the IDTExtensibility2 interface.
        /// Receives notification that the host application is being unloaded.
        /// </summary>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        void Extensibility.IDTExtensibility2.OnBeginShutdown(ref System.Array custom)
        {
            if (logger != null)
                logger.Info("OnBeginShutdown");

            // An open ResponseWare session is ended with true here, unlike the false passed from
            // the Disconnect button, before the settings are saved.
            if (ResponseWareServer.GetInstance().IsConnected)
                ControlModule.EndResponseWare(true);

            // Settings are written only when something changed them.
            if (SystemSettings.IsDirty)
                SystemSettings.Save();
        }

        /// <summary>
        /// Implements the OnConnection method of the IDTExtensibility2 interface.
        /// Receives notification that the Add-in is being loaded.
        /// </summary>
        /// <param term='Application'>
        /// The host application. Through the host application's object model, the host application exposes
        /// various elements of its functionality that an Add-in can use to interact with and manipulate
        /// documents.
        /// </param>
        /// <param term='ConnectMode'>
        /// Describes how the Add-in is being loaded.
        /// </param>
        /// <param term='AddInInst'>
        /// Object representing this Add-in.
        /// </param>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        void Extensibility.IDTExtensibility2.OnConnection(object Application, Extensibility.ext_ConnectMode ConnectMode, object AddInInst, ref System.Array custom)
        {
            // Expected load failures are recorded here and thrown after the try block, so they
            // skip the message box in the catch and go straight to the host.
            Exception errorToReport = null;
            try
            {
                // Sets WPF rendering for the whole process, before any WPF window such as the
                // showbar is created.
                RenderOptions.ProcessRenderMode = RenderMode.SoftwareOnly;

                instance = this;
                // Logging must be initialized before the class logger is fetched, or the logger
                // would not get the configured targets.
                Logging.Initialize();
                logger = LogManager.GetCurrentClassLogger();
                logger.Info("OnConnection");

                ControlModule.powerPointApp = (Microsoft.Office.Interop.PowerPoint.Application)Application;

                // When the desktop product is already loaded, this add-in drops its PowerPoint
                // reference and refuses to load.
                if (PPConvience.IsDraleZa6Loaded())
                {
                    ControlModule.powerPointApp = null;
                    errorToReport = new Exception("DraleZa desktop loaded.");
                }
                else
                {
                    // PowerPoint's UI language ID becomes the current thread's UI culture, so
                    // resource lookups such as Translations follow PowerPoint's language.
                    int currentLCID = ControlModule.powerPointApp.LanguageSettings.get_LanguageID(MsoAppLanguageID.msoLanguageIDUI);

                    CultureInfo ci = new CultureInfo(currentLCID);
                    System.Threading.Thread.CurrentThread.CurrentUICulture = ci;

                    // ControlModule and the settings must be ready before SetupRegion. The
                    // showbar, the remember-me sign-in and the stored analytics upload run only if
                    // the region server was reached.
                    ControlModule.Initialize();
                    SystemSettings.Load();
                    if (ControlModule.SetupRegion())
                    {
                        ControlModule.showbar = new ShowbarWindow();
                        ControlModule.CheckRememberMe();

                        NorlaLio.TWAnalytics.StartStoredUpload();
                    }
                    else
                    {
                        errorToReport = new Exception("Unable to connect with Region Server.");
                    }
                }
            }
            catch (System.Exception except)
            {
                // Builds the text for the message box, adding the inner exception one level deep.
                string message = except.Message + "\n" + except.StackTrace;

                if (except.InnerException != null)
                {
                    message += "\nCaused by\n" + except.InnerException.Message +
                        "\n" + except.InnerException.StackTrace;
                }

                // The user sees the failure, then it is rethrown so the host also treats the load
                // as failed.
                Common.ShowMessage(message, Translations.LaunchFailedTitle);
                throw except;
            }

            if (errorToReport != null) throw errorToReport;
        }

        /// <summary>
        /// Implements the OnDisconnection method of the IDTExtensibility2 interface.
        /// Receives notification that the Add-in is being unloaded.
        /// </summary>
        /// <param term='RemoveMode'>
        /// Describes how the Add-in is being unloaded.
        /// </param>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        void Extensibility.IDTExtensibility2.OnDisconnection(Extensibility.ext_DisconnectMode RemoveMode, ref System.Array custom)
        {
            logger.Trace("OnDisconnection");

            // ControlModule is terminated first, while the PowerPoint reference is still set, then
            // the reference is cleared.
            ControlModule.Terminate();
            ControlModule.powerPointApp = null;
        }

        /// <summary>
        /// Implements the OnStartupComplete method of the IDTExtensibility2 interface.
        /// Receives notification that the host application has completed loading.
        /// </summary>
        /// <param term='custom'>
        /// Array of parameters that are host application specific.
        /// </param>
        void Extensibility.IDTExtensibility2.OnStartupComplete(ref System.Array custom)
        {
            logger.Trace("OnStartupComplete");
        }

        public void onRibbonLoad(Microsoft.Office.Core.IRibbonUI ribbonUI)
        {
            logger.Trace("OnRibbonLoad");
            // Kept so other code can call InvalidateControl, as the task pane toggle does, to make
            // the ribbon query these callbacks again.
            ControlModule.ribbon = ribbonUI;
        }

        /* =================================================================
         * IRibbonExtensibility Implementation 
         * ================================================================= */

        string IRibbonExtensibility.GetCustomUI(string RibbonID)
        {
            // The XML is built by RibbonGenerator, so control ids there must match the case labels
            // in these callbacks.
            return RibbonGenerator.Create();
        }

        /* =================================================================
         * Ribbon Call-back Methods
         * ================================================================= */

        public bool callbackGetEnabled(IRibbonControl control)
        {
            // Any id not listed below is enabled.
            bool enabled = true;

            switch (control.Id)
            {
                case "Connect.Button":
                case "Account.Button":
                case "Gradebook.Menu":
                    // These buttons need a signed-in account.
                    enabled = AuthenticationModule.MyAccount != null;
                    break;
                case "Polling.Combo":
                    // The live/simulated choice is locked while a session is connected.
                    enabled = !ResponseWareServer.GetInstance().IsConnected;
                    break;
                case "Receivers.Button":
                    enabled = RemotePollServer.IsSupported;
                    break;
                default:
                    // Enable button
                    break;
            }

            return enabled;
        }

        public bool callbackGetVisible(IRibbonControl control)
        {
            // Any id not listed is visible; the Disconnect button shows only while connected.
            bool visible = true;

            switch (control.Id)
            {
                case "Disconnect.Button":
                    visible = ResponseWareServer.GetInstance().IsConnected;
                    break;
                case "SaveGroupPosition.MenuItem":
                case "SaveFreeformPosition.MenuItem":
                case "SaveShapePosition.MenuItem":
                    // The save and clear menu items follow what ControlModule.LastSelection
                    // reports for the current selection.
                    visible = ControlModule.LastSelection.CanSavePosition;
                    break;
                case "ClearGroupPosition.MenuItem":
                case "ClearFreeformPosition.MenuItem":
                case "ClearShapePosition.MenuItem":
                    visible = ControlModule.LastSelection.CanClearPosition;
                    break;
            }

            return visible;
        }

        public string callbackGetLabel(IRibbonControl control)
        {
            // Ids without a case get an empty label.
            string label = string.Empty;
            switch (control.Id)
            {
                case "Login.Button":
                    label = (AuthenticationModule.MyAccount != null) ? Translations.SignOut : Translations.SignIn;
                    break;
                case "Connect.Button":
                    label = ResponseWareServer.GetInstance().IsConnected ? Translations.ConnectionStatus : Translations.Connect;
                    break;
                case "Disconnect.Button":
                    // The Disconnect button reads Save once polling has happened in the session
                    // and End before that.
                    label = ControlModule.wasPolled ? Translations.Save : Translations.End;
                    break;
            }

            return label;
        }

        public string callbackGetScreentip(IRibbonControl control)
        {
            string screentip = string.Empty;
            switch (control.Id)
            {
                case "Login.Button":
                    screentip = (AuthenticationModule.MyAccount != null) ? Translations.SignOutTip : Translations.SignInTip;
                    break;
                case "Connect.Button":
                    // Not signed in gives MustLoginTip, signed in and connected gives
                    // SessionInformationTip, and signed in but not connected gives ConnectTip.
                    screentip = (AuthenticationModule.MyAccount != null) ? ResponseWareServer.GetInstance().IsConnected ? Translations.SessionInformationTip : Translations.ConnectTip : Translations.MustLoginTip;
                    break;
                case "Disconnect.Button":
                    screentip = ControlModule.wasPolled ? Translations.SaveTip : Translations.SaveTip;
                    break;
                case "Account.Button":
                    screentip = (AuthenticationModule.MyAccount != null) ? Translations.UserInfoTip : Translations.MustLoginTip;
                    break;
                case "Gradebook.Menu":
                    screentip = (AuthenticationModule.MyAccount != null) ? Translations.GradebookTip : Translations.MustLoginTip;
                    break;
                case "Receivers.Button":
                    screentip = RemotePollServer.IsSupported ? Translations.SupportReceivers : Translations.Receivers_RequiresJava;
                    break;
            }

            return screentip;
        }

        public Bitmap callbackGetImage(IRibbonControl control)
        {
            // Stays null for ids without an icon, and a null icon skips the resize below.
            Bitmap icon = null;

            switch (control.Id)
            {
                case "Login.Button":
                    icon = (AuthenticationModule.MyAccount != null) ? LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.SIGN_OUT, 1.0) : LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.SIGN_IN, 1.0);
                    break;
                case "Insert.Menu":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.INSERT_SLIDE, 1.0);
                    break;
                case "Settings.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.SETTINGS, 1.0);
                    break;
                case "Feedback.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.HELP_FEEDBACK, 1.0);
                    break;
                case "Account.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.ACCOUNT, 1.0);
                    break;
                case "TaskPane.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.MULTIPOLL, 1.0);
                    // The task pane icon is darkened with the brand's primary color.
                    icon = DrawingCommon.DarkenImage(icon, Branding.Primary);
                    break;
                case "Connect.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.CONNECT, 1.0);
                    // The active connect icon replaces the plain one while a session is connected.
                    if (ResponseWareServer.GetInstance().IsConnected)
                        icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.CONNECT_ACTIVE, 1.0);
                    break;
                case "Disconnect.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.END, 1.0);
                    break;
                case "Gradebook.Menu":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.GRADEBOOK, 1.0);
                    break;
                case "Help.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.HELP, 1.0);
                    break;
                case "About.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.ABOUT, 1.0);
                    break;
                case "Debug.Button":
                    icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.ADVANCED, 1.0);
                    break;
                case "Receivers.Button":
                    // The receivers icon shows as active only when the remote poll server is
                    // connected and has at least one receiver.
                    if (RemotePollServer.IsConnected && (RemotePollServer.Receivers.Count > 0))
                        icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.RECEIVERS, 1.0);
                    else
                        icon = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.RECEIVERS_NONE, 1.0);
                    break;
            }

            if (icon != null)
                icon = (Bitmap)DrawingCommon.FixImageSize(icon, 32, 32);

            return icon;
        }

        public bool callbackGetPressed(IRibbonControl control)
        {
            bool pressed = false;

            switch (control.Id)
            {
                case "TaskPane.Button":
                    // Mirrors the pane's visibility, so the toggle button stays in step with the
                    // pane.
                    pressed = TaskPaneModule.customTaskPane.Visible;
                    break;
            }

            return pressed;
        }

        public void callbackOnAction(IRibbonControl control)
        {
            logger.Trace("OnAction " + control.Id);

            switch (control.Id)
            {
                case "Login.Button":
                    // One button signs in or out, depending on whether an account is present.
                    if (AuthenticationModule.MyAccount != null)
                        ControlModule.Logout();
                    else
                        ControlModule.Login();
                    break;
                case "Connect.Button":
                    ControlModule.ShowResponseWare();
                    break;
                case "Disconnect.Button":
                    ControlModule.EndResponseWare(false);
                    break;
                case "Account.Button":
                    UserInfoWindow info = new UserInfoWindow();
                    info.ShowDialog();
                    break;
                case "Settings.Button":
                    // The Settings and Receivers buttons open the same window. Only the last flag
                    // differs: false here and true for Receivers.
                    SettingsWindow settings = new SettingsWindow(true, false, ControlModule.applySlideChartSettings,
                                                                 ControlModule.applyCountdownSettings, false);
                    settings.ShowDialog();
                    break;
                case "MultipleChoice.Button":
                    PollingSlide.CreateSlide(Slides.TPSlideType.MultiChoiceSlide, null);
                    break;
                case "ShortAnswer.Button":
                    PollingSlide.CreateSlide(Slides.TPSlideType.ShortAnswerSlide, null);
                    break;
                case "WordCloud.Button":
                    PollingSlide.CreateSlide(Slides.TPSlideType.WordCloudSlideV2, null);
                    break;
                case "NumericResponse.Button":
                    PollingSlide.CreateSlide(Slides.TPSlideType.NumericSlide, null);
                    break;
                case "HotSpot.Button":
                    // Hot spot slides use their own insert path instead of
                    // PollingSlide.CreateSlide.
                    HotSpotSlide.InsertSlide();
                    break;
                case "Receivers.Button":
                    SettingsWindow settings2 = new SettingsWindow(true, false, ControlModule.applySlideChartSettings,
                                                                  ControlModule.applyCountdownSettings, true);
                    settings2.ShowDialog();
                    break;
                case "Help.Button":
                    QuickStartGuideWindow quick = new QuickStartGuideWindow();
                    quick.ShowDialog();
                    break;
                case "Feedback.Button":
                    System.Diagnostics.Process.Start("https://feedback.example/point-solutions");
                    break;
                case "About.Button":
                    AboutWindow aboutWindow = new AboutWindow(ControlModule.AppVersion, ControlModule.AppDirectory, false);
                    aboutWindow.ShowDialog();
                    // The About dialog is modal, so its static shutdown flag is read only after
                    // the window closes.
                    if (AboutWindow.ShutdownRequest)
                        PPConvience.QuitPowerPoint();
                    break;
                case "Debug.Button":
                    DebugWindow.ShowWindow();
                    break;

                case "SaveGroupPosition.MenuItem":
                case "SaveFreeformPosition.MenuItem":
                case "SaveShapePosition.MenuItem":
                    ControlModule.LastSelection.SaveSizePosition();
                    break;
                case "ClearGroupPosition.MenuItem":
                case "ClearFreeformPosition.MenuItem":
                case "ClearShapePosition.MenuItem":
                    ControlModule.LastSelection.ClearSizePosition();
                    break;
                default:
                    // Course and session buttons come from callbackGetMenuContent, and their ids
                    // carry the data. For example, "Course.Button.42" gives courseId "42".
                    if (control.Id.StartsWith("Course.Button."))
                    {
                        string courseId = control.Id.Replace("Course.Button.", "");
                        System.Diagnostics.Process.Start(AccountServer.RequestUrl(BelviTroAccount.InstructorServer + "#/courseId/" + courseId + "/results"));
                    }
                    else if (control.Id.StartsWith("Session.Button."))
                    {
                        // For example, "Session.Button.c1.s9" splits into "c1" and "s9". Ids whose
                        // parts contain extra dots give more than two items and open nothing.
                        string[] items = control.Id.Replace("Session.Button.", "").Split('.');
                        if (items.Length == 2)
                            System.Diagnostics.Process.Start(AccountServer.RequestUrl(BelviTroAccount.InstructorServer + "#/courseId/" + items[0] + "/results/gradebookSessionId/" + items[1]));
                    }
                    break;
            }
        }

        public void callbackOnToggle(IRibbonControl control, bool isPressed)
        {
            logger.Trace("OnToggle " + control.Id + " " + isPressed.ToString());

            switch (control.Id)
            {
                case "TaskPane.Button":
                    // The visibility is changed only if a pane exists. The button is invalidated
                    // so callbackGetPressed runs again and the button matches the pane.
                    if (TaskPaneModule.customTaskPane != null)
                    {
                        TaskPaneModule.customTaskPane.Visible = isPressed;
                        ControlModule.ribbon.InvalidateControl(control.Id);
                    }
                    break;
            }
        }

        public int callbackGetSelected(IRibbonControl control)
        {
            int selected = 0;

            switch (control.Id)
            {
                case "Polling.Combo":
                    // Index 1 is Simulated and 0 is Live, the same order that
                    // callbackGetListItemLabel and callbackGetListItemId use.
                    selected = ControlModule.useSimulated ? 1 : 0;
                    break;
            }

            return selected;
        }

        public void callbackOnSelectionChanged(IRibbonControl control, string selectedId, int seletedIndex)
        {
            logger.Trace("OnSelectionChanged " + control.Id + " " + selectedId);

            switch (control.Id)
            {
                case "Polling.Combo":
                    // Any item id other than LivePolling.Item switches to simulated polling.
                    if (selectedId == "LivePolling.Item")
                        ControlModule.useSimulated = false;
                    else
                        ControlModule.useSimulated = true;

                    // The showbar exists only if SetupRegion succeeded during OnConnection.
                    ControlModule.showbar.UpdateConnectionInfo();
                    break;
            }
        }

        public int callbackGetListCount(IRibbonControl control)
        {
            int count = 0;

            switch (control.Id)
            {
                case "Polling.Combo":
                    // The combo always has two items, Live and Simulated.
                    count = 2;
                    break;
            }

            return count;
        }

        public string callbackGetListItemLabel(IRibbonControl control, ref int index)
        {
            string label = string.Empty;

            switch (control.Id)
            {
                case "Polling.Combo":
                    switch (index)
                    {
                        case 0:
                            label = Translations.Live;
                            break;
                        case 1:
                            label = Translations.Simulated;
                            break;
                    }
                    break;
            }

            return label;
        }

        public string callbackGetListItemId(IRibbonControl control, ref int index)
        {
            string itemId = string.Empty;

            switch (control.Id)
            {
                case "Polling.Combo":
                    switch (index)
                    {
                        case 0:
                            itemId = "LivePolling.Item";
                            break;
                        case 1:
                            itemId = "SimulatedPolling.Item";
                            break;
                    }
                    break;
            }

            return itemId;
        }

        public string callbackGetMenuContent(IRibbonControl control)
        {
            // Builds the dynamic menu XML in the Office customui namespace. Button ids follow the
            // Course.Button. and Session.Button. patterns that callbackOnAction parses.
            var sb = new StringBuilder("<menu xmlns=\"http://schemas.microsoft.com/office/2006/01/customui\" >");

            List<CourseInfoModel> courses = RosterServer.Instance.Courses;

            // The recent session section appears only when both the course id and the results
            // session id are set.
            if (!string.IsNullOrEmpty(ControlModule.lastResultsSessionId)
                && !string.IsNullOrEmpty(ControlModule.lastCourseId))
            {
                sb.Append(string.Format(@"<menuSeparator id=""sessionTitle"" title=""{0}"" />", Translations.RecentSession));
                // The session name goes into an XML attribute, so it is escaped to keep quotes and
                // angle brackets from breaking the menu.
                sb.Append(string.Format(@"<button id=""Session.Button.{0}.{1}"" label=""{2}"" onAction=""{3}"" />",
                                        ControlModule.lastCourseId, ControlModule.lastResultsSessionId,
                                        System.Security.SecurityElement.Escape(ControlModule.lastSessionName), "callbackOnAction"));
            }

            sb.Append(string.Format(@"<menuSeparator id=""courseTitle"" title=""{0}"" />", Translations.Courses));

            // With no courses, or a null list, a single disabled placeholder button is shown.
            if ((courses == null) || (courses.Count == 0))
            {
                sb.Append(string.Format(@"<button id=""Course.EmptyButton"" label=""{0}"" enabled=""false"" />",
                                        Translations.NoCourses));
            }
            else
            {
                foreach (var courseInfo in RosterServer.Instance.Courses)
                {
                    // Each course becomes a button whose id carries the course id and whose label
                    // is the escaped course name.
                    sb.Append(string.Format(@"<button id=""Course.Button.{0}"" label=""{1}"" onAction=""{2}"" />",
                                            courseInfo.id, System.Security.SecurityElement.Escape(courseInfo.name), "callbackOnAction"));
                }
            }

            sb.Append("</menu>");

            return sb.ToString();
        }
    }
}
