/*
 * Connects PowerPoint's application events, the clicker receiver server and the mobile response
 * session to one set of static state, and runs slide polling during a slide show. Initialize
 * registers callbacks, timers and JSON and TLS defaults, and it reads powerPointApp, so that
 * property must already be set. InitializeUIThread captures the UI synchronization context that
 * later posts use. While editing, selection events keep _activePresentation, its CurrentEditSlide
 * and selectedSlides in step. During a show, _runningPresentation.CurrentShowSlide tracks the
 * visible slide, and StartPolling and EndPolling set and clear pollingQuestion and pollingSlide,
 * which incoming responses feed. The login and response-session regions set up or tear down the
 * account-based servers behind all of this.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using ResponseWare;
using RemotePollLib;
using System;
using System.Collections.Generic;
using System.IO;
using System.Globalization;
using System.Reflection;
using System.Threading;
using QualeNo.Dialogs;
using NorlaLio;
using ValvoTia;
using ValvoTia.TWQuestion.Models;
using QualeNo.TaskPane;
using LanbeRo;
using BelviTroApi;
using BelviTroApi.Account;
using BelviTroApi.Servers;
using BelriDex;
using NLog;
using Microsoft.Office.Interop.PowerPoint;
using System.Windows;
using BelriDex.Dialogs;
using PelvoZo;
using System.Runtime.InteropServices;
using BelviTroAddin.Utilities.Analytics;
using QualeNo.Utilities.Conversion;
using QualeNo.Utilities.Conversion.TWBeta;
using ValvoTia.TWQuestion;
using ValvoTia.Results;
using QualeNo.Utilities;
using Newtonsoft.Json;
using System.Drawing;
using System.Net;
using QualeNo.TWCharts;
namespace QualeNo
{
    internal static class ControlModule
    {

        static private NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        static public PowerPointVersionEnum PowerPointVersion = PowerPointVersionEnum.POWERPOINT_UNKNOWN;
        /// <summary>
        /// Static initializers run once, when the class is first touched, so this keeps the culture
        /// of whichever thread first uses ControlModule, not the culture at any later call.
        /// </summary>
        static public System.Globalization.CultureInfo DefaultCulture = Thread.CurrentThread.CurrentCulture;

        /// <summary>
        /// Built with 250 ms, but Initialize resets this to 500 ms. SelectionMoveTimer_Elapsed
        /// doubles it on repeated COM errors, up to 4000 ms, and sets it back to 500 ms after a
        /// successful pass.
        /// </summary>
        static public Utilities.SynchronizedTimer selectionMoveTimer = new Utilities.SynchronizedTimer(250);
        /// <summary>
        /// The 100 ms here is only a starting value. StartShowSlide always assigns Interval before
        /// it starts this timer.
        /// </summary>
        static public Utilities.SynchronizedTimer showSlideTimer = new Utilities.SynchronizedTimer(100);
        /// <summary>
        /// Null until InitializeUIThread runs on the UI thread. Login checks it for null before
        /// posting follow-up checks.
        /// </summary>
        static public System.Threading.SynchronizationContext UIContext = null;
        static public Dialogs.ShowbarWindow showbar;
        /// <summary>
        /// Created in Initialize, not here, so it is null until Initialize has run. Its elapsed
        /// handler calls Start again after each refresh, which keeps live results coming while a
        /// during-polling slide is open.
        /// </summary>
        static public Utilities.SynchronizedTimer liveResultsTimer;

        /// <summary>
        /// The presentation being edited. SetActivePresentation replaces it from the selection
        /// events whenever PowerPoint's active presentation changes.
        /// </summary>
        static public QualeNo.TWPresentation _activePresentation = null;
        /// <summary>
        /// Set by SlideShowBegin and cleared by SlideShowEnd, so CurrentShowSlide reads null
        /// outside a show.
        /// </summary>
        static public QualeNo.TWPresentation _runningPresentation = null;
        /// <summary>
        /// True while a screenshot of a non-polling slide is open as a poll on the response server.
        /// HideSlide clears it.
        /// </summary>
        static bool showingSlide = false;

        /// <summary>
        /// The question that is currently polling. ControlModule_ResponseReceived and the other
        /// response handlers add to it only while it is non-null.
        /// </summary>
        static public ValvoTia.TWQuestion.TWBaseQuestion pollingQuestion;
        static public string pollingSlideId;
        static public PollingSlide pollingSlide;
        /// <summary>
        /// resultsSessionId, courseId and sessionName describe the open response session.
        /// EndResponseWareSession either keeps or deletes the results session under this id.
        /// </summary>
        static public string resultsSessionId = null;
        static public string courseId = null;
        static public string sessionName = null;
        /// <summary>
        /// Decides how EndResponseWare ends a session. When false, the session ends quietly and its
        /// results session is deleted. When true, DisconnectWindow asks the user first.
        /// StartResponseWareSession sets it false, and RecoverResponseWareSession, ShowSlide and
        /// StartPolling set it true.
        /// </summary>
        static public bool wasPolled = false;

        /// <summary>
        /// Copies of the last session whose results were kept, written by EndResponseWareSession
        /// when removeResults is false. Logout clears the id and course but leaves the name.
        /// </summary>
        static public string lastResultsSessionId = null;
        static public string lastCourseId = null;
        static public string lastSessionName = null;

        static private Microsoft.Office.Core.IRibbonUI _ribbon = null;
        static private Microsoft.Office.Interop.PowerPoint.Application _powerpoint = null;

        /// <summary>
        /// True when no account is logged in. StartPolling then opens polling on the simulated
        /// response source, but only if the response server is not connected.
        /// </summary>
        static public bool useSimulated = false;

#region Initialization Calls
        /// <summary>
        /// Runs once at start-up, before InitializeUIThread. It needs powerPointApp already
        /// assigned, because the analytics call reads its Version and Build.
        /// </summary>
        static public void Initialize()
        {
            // Location gives the loaded assembly file's path. The AppDirectory property further
            // down works out its directory from CodeBase instead.
            SystemSettings.AppDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            // Lets the mobile response window start or recover a session by calling back into this
            // class, since it holds no session logic of its own.
            MobileResponseWindow.StartResponseWareSession = StartResponseWareSession;
            MobileResponseWindow.RecoverResponseWareSession = RecoverResponseWareSession;

            // SecurityProtocolType is a flags enum, so this enables TLS 1.0, 1.1 and 1.2 together
            // for every ServicePointManager connection in the process.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls
                                                   | System.Net.SecurityProtocolType.Tls11
                                                   | System.Net.SecurityProtocolType.Tls12;

            // The second argument joins version and build with a dot. For example, a Version of
            // "16.0" and a Build of "1234" give "16.0.1234".
            TWAnalytics.Initialize(AppVersion.ToString(), powerPointApp.Version + "." + powerPointApp.Build);

            // 1500 ms is only the default. StartPolling overwrites Interval with the polling
            // slide's LivePollingInterval before each start.
            liveResultsTimer = new SynchronizedTimer(1500);
            liveResultsTimer.Interval = 1500;
            liveResultsTimer.Elapsed += LiveResultsTimer_Elapsed;

            selectionMoveTimer.Interval = 500;
            selectionMoveTimer.Elapsed += SelectionMoveTimer_Elapsed;

            showSlideTimer.Elapsed += ShowSlideTimer_Elapsed;

            // Presenter-card commands, changes in the receiver list and connection status changes
            // all come in through these handlers.
            RemotePollServer.CommandReceived += RemotePollServer_CommandReceived;
            RemotePollServer.ReceiversChanged += RemotePollServer_ReceiversChanged;
            RemotePollServer.StatusChanged += RemotePollServer_StatusChanged;
            RemotePollServer.Disconnected += RemotePollWarningWindow.RemotePollServer_Disconnected;

            // The server starts here only when clicker support is on. HandlePostLogin and
            // CheckClickerSupport may call Start again later, after settings reload.
            if (UserSettings.SupportsClickers)
            {
                RemotePollServer.Start(SystemSettings.AppDirectory);
            }
            // Becomes the default for every JsonConvert call that passes no settings of its own,
            // including the region serialization in SetupRegion and Login: enums are written as
            // their names, and dates in ISO format.
            JsonConvert.DefaultSettings = () => new JsonSerializerSettings
            {
                Converters = new List<JsonConverter>
                            {
                                new Newtonsoft.Json.Converters.StringEnumConverter(),
                                new Newtonsoft.Json.Converters.IsoDateTimeConverter()
                            }
            };
        }

        /// <summary>
        /// The ribbon may not be loaded yet, hence the null-conditional call. InvalidateControl
        /// makes Office query the receivers button's callbacks again.
        /// </summary>
        static private void RemotePollServer_ReceiversChanged(object sender, EventArgs e)
        {
            ribbon?.InvalidateControl("Receivers.Button");
        }

        /// <summary>
        /// A joined status closes the disconnection warning. The join is attempted only while the
        /// clicker server is connected but not yet joined and a response session is connected. It
        /// uses that session's id, so clicker votes reach the same session.
        /// </summary>
        static private void RemotePollServer_StatusChanged(object sender, EventArgs e)
        {
            if (RemotePollServer.IsJoined)
                RemotePollWarningWindow.Reconnected();
            if (RemotePollServer.IsConnected && !RemotePollServer.IsJoined && ResponseWareServer.GetInstance().IsConnected && RemotePollServer.IsConnected)
            {
                RemotePollServer.JoinSession(BelviTroAccount.RemotePollServer, ResponseWareServer.GetInstance().SessionId);
            }
        }

        /// <summary>
        /// Maps presenter-card buttons onto the slide show. Commands are ignored when no show is
        /// running. Index 1 is the first slide show window, because the COM collections used here
        /// start at 1.
        /// </summary>
        static private void RemotePollServer_CommandReceived(object sender, RemotePollServer.CommandArgs e)
        {
            if (e != null)
            {
                if (powerPointApp.SlideShowWindows.Count > 0)
                {
                    switch (e.Command)
                    {
                   
                        case RemotePollServer.PresenterCardCommands.FORWARD:
                            {
                                powerPointApp.SlideShowWindows[1].View.Next();
                                break;
                            }
                        case RemotePollServer.PresenterCardCommands.BACKWARD:
                            {
                                powerPointApp.SlideShowWindows[1].View.Previous();
                                break;
                            }
                        // While a poll is open, the polling slide advances itself. Otherwise, if
                        // the visible slide is a polling slide, GotoSlide to its own index with
                        // msoTrue restarts that slide so it can be polled again, and this is
                        // recorded as a repoll.
                        case RemotePollServer.PresenterCardCommands.START_STOP:
                            {
                                if (pollingSlide != null)
                                {
                                    pollingSlide.AdvanceSlide();
                                }
                                else if (CurrentShowSlide != null && CurrentShowSlide.PollingSlide != null)
                                {
                                    powerPointApp.SlideShowWindows[1].View.GotoSlide(CurrentShowSlide.PPSlide.SlideIndex, MsoTriState.msoTrue);
                                    TWAnalytics.RepollClick();
                                }
                                break;
                            }
                        case RemotePollServer.PresenterCardCommands.SHOW_HIDE:
                            {
                                // Toggles between a black screen and the running show, whatever
                                // state the view was in before.
                                if (powerPointApp.SlideShowWindows[1].View.State == PpSlideShowState.ppSlideShowBlackScreen)
                                { powerPointApp.SlideShowWindows[1].View.State = PpSlideShowState.ppSlideShowRunning; }
                                else
                                { powerPointApp.SlideShowWindows[1].View.State = PpSlideShowState.ppSlideShowBlackScreen; }
  
                                break;
                            }
                    }
                }
            }

        }

        /// <summary>
        /// Must be called on the UI thread. SynchronizationContext.Current is null on a thread that
        /// has none, and the clicker server and keyboard handler get whatever is captured here.
        /// </summary>
        static public void InitializeUIThread()
        {
            UIContext = SynchronizationContext.Current;
            RemotePollServer.SetUIContext(UIContext);
            QualeNo.Utilities.KeyboardHandler.Initialize(UIContext);

            // Passes null because these methods take an unused state object, which lets Login post
            // them to UIContext later.
            CheckUpdates(null);
            CheckClickerSupport(null);
        }

        /// <summary>
        /// Set as the first step of Terminate, so timer ticks already queued return at once instead
        /// of touching objects that are being shut down.
        /// </summary>
        static private bool terminating = false;
        /// <summary>
        /// Stops the timers and clears LastSelection, which also stops the selection timer, before
        /// logging out and stopping the clicker server. It then starts the update launcher and
        /// keeps the message loop running for a fixed 200 ms of wall-clock time.
        /// </summary>
        static public void Terminate()
        {
            terminating = true;

            logger.Debug("Started Termination");
            TWAnalytics.Terminate();
            liveResultsTimer.Stop();
            selectionMoveTimer.Stop();
            LastSelection = null;

            if (ResponseWareServer.GetInstance() != null)
            {
                ResponseWareServer.GetInstance().Logout();
            }
            RemotePollServer.Stop();

            Utilities.KeyboardHandler.Terminate();
            logger.Debug("Launching update check");
            UpdateWindow.LaunchUpdate();
            DateTime cutoff = DateTime.Now.AddMilliseconds(200);
            while (DateTime.Now < cutoff)
            {   //necessary to give the update process a chance to launch.  Unfortunate global event.
                // DoEvents keeps the UI thread's message queue pumping during the wait, so the
                // loop does not block the window messages it depends on.
                System.Windows.Forms.Application.DoEvents();
            }
            logger.Debug("Finished Termination");
        }

        /// <summary>
        /// Reruns the stored selection's processing on each tick. A success resets the interval to
        /// 500 ms. Other COM errors double it, 500, 1000, 2000, then 4000 ms, where it is capped.
        /// </summary>
        static private void SelectionMoveTimer_Elapsed(object sender, EventArgs e)
        {
            if (terminating)
                return;

            if (LastSelection != null)
            {
                try
                {
                    // Skips disposed slides. The false argument here differs from the true that
                    // powerpoint_WindowSelectionChange passes for the same call.
                    if (LastSelection.SelectedSlide != null && !LastSelection.SelectedSlide.IsDisposed)
                        LastSelection.SelectedSlide.ProcessLastSelectionData(LastSelection, false);
                    selectionMoveTimer.Interval = 500;
                }
                catch (COMException ex_com)
                {
                    // The code 0x80048010, which the handlers here log as the object not being
                    // found, clears LastSelection, and its setter stops this timer. The code
                    // 0x8001010A falls through both branches, so the same interval is simply tried
                    // again.
                    if (ex_com.HResult == unchecked((int)0x80048010))
                    {
                        // Logs through the reoccurrence watch rather than on every failure.
                        LogModule.LogOnReoccurrance(logger, LogModule.ReoccuranceWatch.SelectionMoveTimer_ObjectNotFound, 10, ex_com, "Exception in SelectionMoveTimer_Elapsed");
                        LastSelection = null;
                    }
                    else if (ex_com.HResult != unchecked((int)0x8001010A))
                    {
                        logger.Error(ex_com, "Exception in SelectionMoveTimer_Elapsed");
                        selectionMoveTimer.Interval = selectionMoveTimer.Interval * 2;
                        if (selectionMoveTimer.Interval > 4000)
                            selectionMoveTimer.Interval = 4000;
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes the chart from the question's live results only when the polling slide shows
        /// results during polling. Once the poll is gone or the display mode changes, the timer is
        /// not restarted.
        /// </summary>
        static private void LiveResultsTimer_Elapsed(object sender, EventArgs e)
        {
            if (terminating)
                return;

            if (pollingSlide != null && pollingSlide.ResultDisplay == TWResultDisplay.DURING_POLLING)
            {
                pollingSlide.ShowResults(pollingQuestion.LiveResults);
                liveResultsTimer.Start();
            }
        }
#endregion
#region Accessors
        static public string AppName
        { get { return "DraleZa"; } }

        static public string ApplicationId
        { get { return "<APPLICATION_ID>"; } }

        static public string AppLongName
        { get { return "DraleZa web for PowerPoint"; } }
        /// <summary>
        /// Read from the executing assembly's version. It is passed to analytics in Initialize and
        /// to the automatic update check.
        /// </summary>
        static public Version AppVersion
        { get { return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version; } }
        /// <summary>
        /// Assigned from outside this class. Some callers use it with a null check and some
        /// without, so it needs to be set before selection, logout or session code runs.
        /// </summary>
        static public IRibbonUI ribbon
        {
            get { return _ribbon; }
            set { _ribbon = value; }
        }
        
        /// <summary>
        /// Unhooks the old application before storing the new one, so handlers are never attached
        /// twice. Assigning the same instance again unhooks and then hooks it again, and assigning
        /// null leaves nothing hooked.
        /// </summary>
        static public Microsoft.Office.Interop.PowerPoint.Application powerPointApp
        {
            get { return _powerpoint; }
            set
            {
                if (_powerpoint != null)
                {
                    HookEvents(_powerpoint, false);
                }
                _powerpoint = value;
                if (_powerpoint != null)
                {
                    HookEvents(_powerpoint, true);
                }
            }
        }

        // PowerPoint's events that the add-in follows
        static private void HookEvents(Microsoft.Office.Interop.PowerPoint.Application app, bool hook)
        {
            // The add and remove lists cover the same fifteen events, and they must stay in step,
            // or an unhook would leave a handler attached to a released application object.
            if (hook)
            {
                app.NewPresentation += powerpoint_NewPresentation;
                app.AfterPresentationOpen += powerpoint_AfterPresentationOpen;
                app.PresentationBeforeSave += powerpoint_PresentationBeforeSave;
                app.PresentationBeforeClose += powerpoint_PresentationBeforeClose;
                app.SlideSelectionChanged += powerpoint_SlideSelectionChanged;
                app.PresentationNewSlide += powerpoint_PresentationNewSlide;
                app.SlideShowOnNext += powerpoint_SlideShowOnNext;
                app.SlideShowOnPrevious += powerpoint_SlideShowOnPrevious;
                app.SlideShowNextBuild += powerpoint_SlideShowNextBuild;
                app.SlideShowNextClick += powerpoint_SlideShowNextClick;
                app.SlideShowEnd += powerpoint_SlideShowEnd;
                app.SlideShowBegin += powerpoint_SlideShowBegin;
                app.SlideShowNextSlide += powerpoint_SlideShowNextSlide;
                app.WindowSelectionChange += powerpoint_WindowSelectionChange;
                app.ColorSchemeChanged += powerpoint_ColorSchemeChanged;
            }
            else
            {
                app.NewPresentation -= powerpoint_NewPresentation;
                app.AfterPresentationOpen -= powerpoint_AfterPresentationOpen;
                app.PresentationBeforeSave -= powerpoint_PresentationBeforeSave;
                app.PresentationBeforeClose -= powerpoint_PresentationBeforeClose;
                app.SlideSelectionChanged -= powerpoint_SlideSelectionChanged;
                app.PresentationNewSlide -= powerpoint_PresentationNewSlide;
                app.SlideShowOnNext -= powerpoint_SlideShowOnNext;
                app.SlideShowOnPrevious -= powerpoint_SlideShowOnPrevious;
                app.SlideShowNextBuild -= powerpoint_SlideShowNextBuild;
                app.SlideShowNextClick -= powerpoint_SlideShowNextClick;
                app.SlideShowEnd -= powerpoint_SlideShowEnd;
                app.SlideShowBegin -= powerpoint_SlideShowBegin;
                app.SlideShowNextSlide -= powerpoint_SlideShowNextSlide;
                app.WindowSelectionChange -= powerpoint_WindowSelectionChange;
                app.ColorSchemeChanged -= powerpoint_ColorSchemeChanged;
            }
        }

        static public string AppDirectory
        {
            get
            {
                // CodeBase is a file URI. UriBuilder.Path keeps escapes such as %20, so the path
                // is unescaped before its directory is taken.
                UriBuilder uri = new UriBuilder(Assembly.GetExecutingAssembly().CodeBase);
                return System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(uri.Path));
            }
        }

        /// <summary>
        /// Kept in a static field of TWPresentation. The setter also runs the selection timer,
        /// which stops on null and starts otherwise.
        /// </summary>
        static public ControlModule.LastSelectionData LastSelection
        {
            get { return QualeNo.TWPresentation.lastSelection; }
            set
            {
                QualeNo.TWPresentation.lastSelection = value;
                if (QualeNo.TWPresentation.lastSelection == null)
                {
                    selectionMoveTimer.Stop();
                }
                else
                {
                    selectionMoveTimer.Start();
                    // Invalidating the four position menu items makes the ribbon query their state
                    // again for the new selection.
                    ribbon.InvalidateControl("SaveGroupPosition.MenuItem");
                    ribbon.InvalidateControl("ClearGroupPosition.MenuItem");
                    ribbon.InvalidateControl("SaveFreeformPosition.MenuItem");
                    ribbon.InvalidateControl("ClearFreeformPosition.MenuItem");
                }

            }
        }

        /// <summary>
        /// Null when no presentation has been activated through a selection event yet.
        /// </summary>
        static public Utilities.TWSelectedSlides SelectedSlides
        {
            get
            {
                if (_activePresentation == null) return null;
                return _activePresentation.selectedSlides;
            }
        }
       
        static public TWASlide CurrentEditSlide
        {
            get
            {
                if (_activePresentation == null) return null;
                return _activePresentation.CurrentEditSlide;
            }

        }
        /// <summary>
        /// Reads from the running presentation, not the edited one, so it is null whenever no slide
        /// show is running.
        /// </summary>
        static public TWASlide CurrentShowSlide
        {
            get
            {
                if (_runningPresentation == null) return null;
                return _runningPresentation.CurrentShowSlide;
            }
        }
#endregion
#region PowerPoint Events
        static private void SetActivePresentation(Microsoft.Office.Interop.PowerPoint.Presentation active)
        {
            // A presentation is loaded again only when it is a different COM presentation from the
            // current one, so repeated selection events in the same document keep the same
            // wrapper.
            if (_activePresentation == null || !_activePresentation.ppPresentation.Equals(active))
            {
                _activePresentation = QualeNo.TWPresentation.Load(active);
            }
        }

        static private void powerpoint_NewPresentation(Microsoft.Office.Interop.PowerPoint.Presentation Pres)
        {
            logger?.Trace("NewPresentation " + Pres.Name);
            TWAnalytics.CreatedPresentation();
        }

        /// <summary>
        /// Conversion runs before TWPresentation.Load, so the load sees converted data. The beta
        /// conversion takes precedence. Otherwise, analysis and repair run only when the last
        /// saving product tag is not AppLongName and TPConverter says analysis is needed, and the
        /// prompt appears only if issues were found.
        /// </summary>
        static private void powerpoint_AfterPresentationOpen(Microsoft.Office.Interop.PowerPoint.Presentation Pres)
        {
            logger?.Trace("AfterPresentationOpen " + Pres.Name);
            TWAnalytics.OpenedPresentation();
            if (TWBetaConverter.IsConvertable(Pres))
            {
                TWBetaConverter converter = new TWBetaConverter(Pres);
                converter.Convert();
            }
            else if (Pres.Tags[TWPresentation.LastSaveProduct] != AppLongName && TPConverter.NeedsAnalysis(Pres))
            {
                TPConverter converter = new TPConverter();
                converter.AnalyzeAndRepair(Pres);
                if (converter.Issues.Count > 0)
                {
                    Dialogs.ConversionWindow.DisplayPrompt(converter);
                }
            }

            TWPresentation pres = TWPresentation.Load(Pres);
            // When the reopened file is the active one with a slide being edited, the edit slide
            // is resolved again from its PowerPoint slide through the new load, and selectedSlides
            // is rebuilt around it.
            if (pres == _activePresentation && pres.CurrentEditSlide != null)
            {
                Microsoft.Office.Interop.PowerPoint.Slide selectedPPSlide = _activePresentation.CurrentEditSlide.PPSlide; //we are reloading - so the slides will be different
                _activePresentation.CurrentEditSlide = null;
                _activePresentation.selectedSlides.ClearSlides();
                _activePresentation.CurrentEditSlide = pres.LoadSlide(selectedPPSlide);
                _activePresentation.selectedSlides.AddSlide(_activePresentation.CurrentEditSlide);
                // LoadSlide returns null for slides it does not treat as its own, and the settings
                // pane is then detached from any slide.
                if (TaskPaneModule.SettingsPane != null && _activePresentation.CurrentEditSlide == null)
                    TaskPaneModule.SettingsPane.SetSlide(null);
            }
        }
        static private void powerpoint_PresentationBeforeSave(Presentation Pres, ref bool Cancel)
        {
            logger?.Trace("PresentationBeforeSave " + Pres.Name);
            // Saves the add-in's slide data before PowerPoint writes the file, so it goes into the
            // same save.
            QualeNo.TWPresentation curPres = QualeNo.TWPresentation.Load(Pres);
            if (curPres != null)
                curPres.Save();
        }

        static private void powerpoint_PresentationBeforeClose(Presentation Pres, ref bool Cancel)
        {
            logger?.Trace("PresentationBeforeClose " + Pres.Name);

            // Detaches the settings pane from any slide before the presentation's slides go away.
            if (TaskPaneModule.SettingsPane != null)
                TaskPaneModule.SettingsPane.SetSlide(null);
        }

        /// <summary>
        /// Moves editing to the newly selected slides. The old edit slide first gets a null window
        /// selection. If the selection is still that single slide, nothing more happens. Otherwise
        /// it is saved before being replaced.
        /// </summary>
        static private void powerpoint_SlideSelectionChanged(Microsoft.Office.Interop.PowerPoint.SlideRange SldRange)
        {
            logger?.Trace("SlideSelectionChanged");

            SetActivePresentation(_powerpoint.ActivePresentation); //potential a change in presentations.
            if (_activePresentation.ppPresentation.Slides.Count > 0)
            {
                if (_activePresentation.CurrentEditSlide != null)
                {
                    try
                    {
                        _activePresentation.CurrentEditSlide.HandleWindowSelectionChange(null);

                        if (SldRange.Count == 1 && _activePresentation.CurrentEditSlide.PPSlide.SlideIndex == SldRange[1].SlideIndex)
                        {
                            return;
                        }
                        else
                        {
                            _activePresentation.CurrentEditSlide.Save();
                        }
                    }
                    catch (COMException ex_com)
                    {
                        // Per this branch's warning text, this code means the slide no longer
                        // exists, for example because it was deleted. It is only a warning, and in
                        // every failure case the edit slide is still cleared below.
                        if (ex_com.HResult == unchecked((int)0x80048010))
                        {
                            logger.Warn(ex_com, "Slide object does not exist (slide deleted).");
                        }
                        else
                        {
                            logger.Error(ex_com, "Exception thrown in SlideSelectionChanged.");
                        }
                    }
                    catch (Exception ex)
                    {
                        logger.Error(ex, "Exception thrown in SlideSelectionChanged.");
                    }

                    _activePresentation.CurrentEditSlide = null;
                }

                // One selected slide becomes the edit slide. With several, there is no edit slide
                // and each one is loaded into selectedSlides. SldRange starts at 1, so a
                // three-slide selection runs i = 1, 2, 3.
                if (SldRange.Count == 1)
                {
                    _activePresentation.selectedSlides.ClearSlides();
                    _activePresentation.CurrentEditSlide = _activePresentation.LoadSlide(SldRange[1]);
                    _activePresentation.selectedSlides.AddSlide(_activePresentation.CurrentEditSlide);
                    if (TaskPaneModule.SettingsPane != null && _activePresentation.CurrentEditSlide == null)
                        TaskPaneModule.SettingsPane.SetSlide(null);
                }
                else
                {
                    _activePresentation.CurrentEditSlide = null;
                    _activePresentation.selectedSlides.ClearSlides();
                    for (int i = 1; i < SldRange.Count + 1; i++)
                        _activePresentation.selectedSlides.AddSlide(_activePresentation.LoadSlide(SldRange[i]));
                }
                if (TaskPaneModule.SettingsPane != null)
                    TaskPaneModule.SettingsPane.SetSlide(_activePresentation.selectedSlides);
            }
            else
            {
                // An empty presentation leaves nothing to edit, so both the edit slide and the
                // selection are cleared and the pane gets the empty selection.
                _activePresentation.CurrentEditSlide = null;
                _activePresentation.selectedSlides.ClearSlides();
                if (TaskPaneModule.SettingsPane != null)
                    TaskPaneModule.SettingsPane.SetSlide(_activePresentation.selectedSlides);
            }


            // A drop in the slide count since the last selection event counts as a deletion, for
            // example 10 then 9. Because slideCount starts at 0, the first event never triggers
            // it.
            if (slideCount > powerPointApp.ActivePresentation.Slides.Count)
                _activePresentation.HandleSlideDeletes();
                
            slideCount = powerPointApp.ActivePresentation.Slides.Count;
        }

        static int slideCount = 0;

        static private void powerpoint_PresentationNewSlide(Slide Sld)
        {
            logger?.Trace("PresentationNewSlide " + Sld.SlideIndex);

            // Only slides that TWASlide.LoadSlide recognizes get a new question id, built from a
            // new GUID through ShowGuid, so a copied slide does not keep its source's id.
            TWASlide slide = QualeNo.TWASlide.LoadSlide(Sld);
            if (slide != null)
                slide.LorvoniaQuestionID = TWQuestionModel.ShowGuid(Guid.NewGuid());
        }

        static private void powerpoint_SlideShowOnNext(SlideShowWindow Wn)
        {
            // Cancels any delayed screenshot of the slide being left before deciding what this
            // click does.
            showSlideTimer.Stop();
            logger?.Trace("SlideShowOnNext Index=" + Wn.View.Slide.SlideIndex + " ClickIndex=" + Wn.View.GetClickIndex());
            // A polling slide handles the click itself. Any other slide is scheduled to be sent to
            // participants as an image.
            if (_runningPresentation != null && _runningPresentation.CurrentShowSlide != null && _runningPresentation.CurrentShowSlide.PollingSlide != null)
            {
                _runningPresentation.CurrentShowSlide.HandleOnNext();
            }
            else
            {
                StartShowSlide(Wn.View.Slide);
            }
        }

        static private void powerpoint_SlideShowOnPrevious(SlideShowWindow Wn)
        {
            logger?.Trace("SlideShowOnPrevious Index=" + Wn.View.Slide.SlideIndex + " ClickIndex=" + Wn.View.GetClickIndex());
            if (_runningPresentation != null && _runningPresentation.CurrentShowSlide != null && _runningPresentation.CurrentShowSlide.PollingSlide != null)
            {
                _runningPresentation.CurrentShowSlide.HandleOnPrevious();
            }
            else
                StartShowSlide(Wn.View.Slide);
            // Reloads CurrentShowSlide from the view's slide index after the previous-slide
            // handling, so the next event sees the slide now on screen.
            _runningPresentation.CurrentShowSlide = _runningPresentation.LoadSlide(Wn.Presentation.Slides[Wn.View.Slide.SlideIndex]);
        }

        /// <summary>
        /// Subscribed in HookEvents but does nothing, as does the next-click handler below.
        /// </summary>
        static private void powerpoint_SlideShowNextBuild(SlideShowWindow Wn)
        {
        }

        static private void powerpoint_SlideShowNextClick(SlideShowWindow Wn, Effect nEffect)
        {
        }
        /// <summary>
        /// Closes a poll left open on a supported polling slide and deactivates result storage.
        /// Errors there are only logged. The rest of the cleanup, which hides the showbar, clears
        /// the polling slide and the running presentation, and hides a shown screenshot, always
        /// runs.
        /// </summary>
        static private void powerpoint_SlideShowEnd(Presentation Pres)
        {
            logger?.Trace("SlideShowEnd " + Pres.Name);
            try
            {
                if (pollingSlide != null && pollingQuestion != null && _runningPresentation.CurrentShowSlide.SlideType.IsSupportedPolling())
                {
                    pollingSlide.HandlePollingClosed();
                }
                ResultStorage.Deactivate();
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Failed to end SlideShow.");
            }
            showbar.Hide();
            pollingSlide = null;
            _runningPresentation.CurrentShowSlide = null;
            _runningPresentation = null;
            if (showingSlide)
                HideSlide();
        }

        static private void powerpoint_SlideShowBegin(SlideShowWindow Wn)
        {
            logger?.Trace("SlideShowBegin");
            try
            {
                // Loads each slide until the first supported polling slide. Setting i past Count
                // ends the loop, so hasPoll means at least one poll exists.
                _runningPresentation = TWPresentation.Load(Wn.Presentation);
                bool hasPoll = false;
                for (int i = 1; i <= Wn.Presentation.Slides.Count; i++)
                {
                    var slide = _runningPresentation.LoadSlide(Wn.Presentation.Slides[i]);
                    if (slide != null && slide.SlideType.IsSupportedPolling())
                    {
                        hasPoll = true;
                        i = Wn.Presentation.Slides.Count + 1;
                    }
                }

                // The mobile response window opens to start a session only when the show has a
                // poll, someone is logged in, no session is connected and the simulated source is
                // not in use.
                if (hasPoll && BelviTroApi.AuthenticationModule.MyAccount != null && !ResponseWareServer.GetInstance().IsConnected && !useSimulated)
                {
                    ShowResponseWare();
                }

                showbar.pnlConnectionInfo.Visibility = System.Windows.Visibility.Visible;
                // The showbar appears at once only with the always-visible setting. Otherwise it
                // appears with the first slide that needs it.
                if (UserSettings.ShowbarAlwaysVisible)
                {
                    showbar.Show();
                }
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Failed to start SlideShow.");
            }
        }

        static private void powerpoint_SlideShowNextSlide(SlideShowWindow Wn)
        {
            logger?.Trace("SlideShowNextSlide Index=" + Wn.View.Slide.SlideIndex);
            try
            {
                // Closes a poll left open when the view has moved to a slide other than the
                // current show slide. Otherwise it takes down a shown screenshot. Failures are
                // logged and rethrown to PowerPoint's event call.
                if (pollingSlide != null && Wn.View.Slide != _runningPresentation.CurrentShowSlide.PPSlide && pollingQuestion != null && _runningPresentation.CurrentShowSlide.SlideType.IsSupportedPolling())
                {
                    logger?.Warn("Closing Polling in SlideShowNextSlide");
                    pollingSlide.HandlePollingClosed();
                }
                else if (showingSlide)
                    HideSlide();
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Failed to close out polling.");
                throw ex;
            }

            try
            {
                // LoadSlide gives null for slides the add-in does not own. A polling slide runs
                // its own HandleNextSlide. Every other slide goes through ShowSlide, and the
                // showbar is shown unless the slide is not the add-in's and the always-visible
                // setting is off.
                _runningPresentation.CurrentShowSlide = _runningPresentation.LoadSlide(Wn.Presentation.Slides[Wn.View.Slide.SlideIndex]);
                AnalyticsModule.SlideShown(_runningPresentation.CurrentShowSlide);

                if (_runningPresentation.CurrentShowSlide != null || UserSettings.ShowbarAlwaysVisible)
                {
                    if (_runningPresentation.CurrentShowSlide != null && _runningPresentation.CurrentShowSlide.PollingSlide != null)
                    {
                        logger?.Trace("Showing DraleZa Slide");
                        _runningPresentation.CurrentShowSlide.HandleNextSlide();
                    }
                    else
                    {
                        ShowSlide();
                    }
                    showbar.Show();
                }
                else
                {
                    showbar.Hide();
                    ShowSlide();
                }
                // When a session is connected but showing nothing, participants see the
                // polling-closed message instead of a blank screen.
                if (ResponseWareServer.GetInstance().CurrentState == ResponseWareServer.ResponseWareState.Connected_no_slide)
                {
                    ResponseWareServer.GetInstance().ClearDisplay(Translations.RWPollingClosedMessage);
                }
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Failed to update CurrentShowSlide.");
                // Clearing CurrentShowSlide on failure keeps later slide show events from acting
                // on a slide that was never confirmed as current.
                if (_runningPresentation != null)
                    _runningPresentation.CurrentShowSlide = null;
                throw ex;
            }
        }

        /// <summary>
        /// An edit slide receives the new selection directly. With no edit slide, a stored
        /// LastSelection is processed with true and then cleared, which stops the selection timer.
        /// </summary>
        static private void powerpoint_WindowSelectionChange(Microsoft.Office.Interop.PowerPoint.Selection Sel)
        {
            logger?.Trace("WindowSelectionChanged");

            SetActivePresentation(_powerpoint.ActivePresentation); //potential a change in presentations.

            if (_activePresentation != null && _activePresentation.CurrentEditSlide != null)
            {
                _activePresentation.CurrentEditSlide.HandleWindowSelectionChange(Sel);
            }
            else if (LastSelection != null && LastSelection.SelectedSlide != null && !LastSelection.SelectedSlide.IsDisposed)
            {
                LastSelection.SelectedSlide.ProcessLastSelectionData(LastSelection, true);
                LastSelection = null;
            }
            
        }

        static private void powerpoint_ColorSchemeChanged(SlideRange SldRange)
        {
            logger?.Trace("ColorSchemeChanged");

            TWASlide currentSlide = null;
            // Each slide in the range is reloaded, and only slides the add-in recognizes update
            // their own content for the new colour scheme.
            foreach (Microsoft.Office.Interop.PowerPoint.Slide slideTest in SldRange)
            {
                currentSlide = QualeNo.TWASlide.LoadSlide(slideTest);
                if (currentSlide != null)
                    currentSlide.HandleColorSchemeChanged();
            }
        }
#endregion
#region Login

        /// <summary>
        /// Restores the region saved as JSON by Login, then loads the region list. A failed load
        /// stops the launch only when no region was saved. A successful load swaps the saved region
        /// for the list's entry with the same id, and keeps the saved one if the id is not in the
        /// list.
        /// </summary>
        public static bool SetupRegion()
        {
            string serializedRegionData = SystemSettings.currentRegion;
            bool launch = true;
            if (!String.IsNullOrEmpty(serializedRegionData))
            {
                RegionsServer.SelectedRegion = JsonConvert.DeserializeObject<RegionsServer.RegionData>(serializedRegionData);
            }

            RegionsServer.Initialize("https://api.regions.example", ApiRequestHandler.CleanInstance);

            if (!RegionsServer.Instance.LoadRegions())
            {   //failed to initialize
                logger.Error("Failed to load regions.");
                if (RegionsServer.SelectedRegion == null)
                {
                    // check internet
                    BelriDex.Dialogs.MessageBoxWindow.PromptData prompt = BelriDex.Dialogs.MessageBoxWindow.PromptData.Create(Translations.LaunchFailedTitle, Translations.RegionServerErrorMessage);
                    prompt.TopMost = true;
                    prompt.ShowDialog();
                    launch = false;
                }
            }
            else if (RegionsServer.SelectedRegion != null && RegionsServer.Instance.GetRegion(RegionsServer.SelectedRegion.id) != null)
            {
                RegionsServer.SelectedRegion = (RegionsServer.Instance.GetRegion(RegionsServer.SelectedRegion.id));
            }
            return (launch);
        }
        /// <summary>
        /// Prefers the remembered user, then the one-time dashboard user, and otherwise switches to
        /// the simulated source. The result of AffirmCredentials is not checked: HandlePostLogin
        /// decides from MyAccount. The dashboard user is cleared and saved on every call.
        /// </summary>
        static public void CheckRememberMe()
        {
            logger?.Trace("CheckRememberMe");
            if (!String.IsNullOrEmpty(SystemSettings.rememberedUser))
            {
                AuthenticationModule.AffirmCredentials(SystemSettings.rememberedUser);
                HandlePostLogin();
                TWAnalytics.RememberedLogin();
            }
            else if (!string.IsNullOrEmpty(SystemSettings.dashboardUser))
            {
                AuthenticationModule.AffirmCredentials(SystemSettings.dashboardUser);
                HandlePostLogin();
            }
            else
            {
                //Do not remember me, use simulated
                useSimulated = true;
            }
            SystemSettings.dashboardUser = null; //this is a one time parameter.
            SystemSettings.Save();
        }

        /// <summary>
        /// Refreshes the login-related ribbon controls, then builds the account's servers.
        /// ApiRequestHandler is initialized first, because the servers after it take its Instance.
        /// Without an account, the clicker server is stopped instead.
        /// </summary>
        static private void HandlePostLogin()
        {
            if (ribbon != null)
            {
                ribbon.InvalidateControl("Login.Button");
                ribbon.InvalidateControl("Connect.Button");
                ribbon.InvalidateControl("Account.Button");
                ribbon.InvalidateControl("User.Label");
                ribbon.InvalidateControl("Session.Label");
                ribbon.InvalidateControl("Gradebook.Menu");
                ribbon.InvalidateControl("Polling.Combo");
            }

            if (AuthenticationModule.MyAccount != null)
            {
                useSimulated = false;
                ResponseWare.ResponseWareServer.GetInstance().SetURL(BelviTroAccount.ResponseWareServer, BelviTroAccount.OldResponseWareServer);
                ResponseWare.ResponseWareServer.GetInstance().Authenticate(BelviTroAccount.LoginCookies);
                ApiRequestHandler.Initialize(BelviTroAccount.AuthCookie, BelviTroAccount.IdentCookie, BelviTroAccount.GatewayServer);
                SettingsServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                RosterServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                ContentServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                AccountServer.Initialize(BelviTroAccount.AccountServer, ApiRequestHandler.Instance);
                TicketServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
                RosterServer.CourseChangedEvent += RosterServer_CourseChangedEvent;
                UserSettings.ReloadSettings();
                // A failure to start the clicker server is logged rather than thrown, so login
                // still finishes and courses still download.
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
                RosterServer.Instance.DownloadCourses();
                TWAnalytics.LoggedIn(AuthenticationModule.MyAccount.LorvoniaId);
                logger?.Trace("Logged in as " + AuthenticationModule.MyAccount.Email);
            }
            else
                RemotePollServer.Stop();
        }

        private static void RosterServer_CourseChangedEvent(object sender, EventArgs e)
        {
            if (ribbon != null)
            {
                ribbon.InvalidateControl("Gradebook.Menu");
            }
        }

        /// <summary>
        /// Asks for a region first if none is set and saves the choice. If none is chosen, it
        /// returns false. Login itself runs inside UpdateDialog. The credentials come out of the
        /// lambda's out parameter and are checked only after the dialog closes.
        /// </summary>
        static public bool Login()
        {
            logger?.Trace("Attempting Login");
            try
            {
                if (RegionsServer.SelectedRegion == null)
                {
                    RegionWindow window = new RegionWindow();
                    window.ShowDialog();
                    SystemSettings.currentRegion = JsonConvert.SerializeObject(RegionsServer.SelectedRegion);
                    SystemSettings.Save();
                }

                if (RegionsServer.SelectedRegion == null)
                {
                    return (false);
                }

                string credentials = null;

                UpdateDialog updateDialog = new UpdateDialog(Translations.WaitingForSignIn,
                        () =>
                        {
                            AuthenticationModule.DoLogin(null, out credentials);
                        }
                    );
                updateDialog.ShowDialog();
                bool success = AuthenticationModule.AffirmCredentials(credentials);
                // A login error stored by the authentication module is rethrown here, so the catch
                // below shows it with its stack trace and returns false.
                if (AuthenticationModule.loginException != null)
                {
                    throw AuthenticationModule.loginException;
                }

                if (!success)
                {
                    logger?.Debug("Could not confirm credentials");
                }

                HandlePostLogin();
                if (AuthenticationModule.MyAccount != null)
                {
                    bool remember = UserSettings.RememberMe;

                    // Without suppression, the user is asked each time. Result 0, the first
                    // option, counts as yes. With suppression, the stored RememberMe value is used
                    // without asking.
                    if (!UserSettings.SuppressRememberMe)
                    {
                        BelriDex.Dialogs.MessageBoxWindow.PromptData rememberPrompt = BelriDex.Dialogs.MessageBoxWindow.PromptData.Create(Translations.RememberMe, String.Format(Translations.RememberMeMessage, string.Empty, AppName));
                        rememberPrompt.MakeYesNo();
                        rememberPrompt.ShowSuppress = true;
                        rememberPrompt.ShowDialog();
                        remember = rememberPrompt.Result == 0;
                        UserSettings.SuppressRememberMe = rememberPrompt.SuppressState;
                    }
                    UserSettings.RememberMe = remember;
                    if (remember)
                    {
                        // Remembering stores the account's login data, which CheckRememberMe uses
                        // at the next start. Declining clears it.
                        SystemSettings.rememberedUser = BelviTroAccount.LoginData;
                    }
                    else
                    {
                        SystemSettings.rememberedUser = null;
                    }

                    SystemSettings.Save();
                    UserSettings.SaveSettings();
                    // Posting queues the update and clicker checks on the UI thread instead of
                    // running them inside the login call.
                    if (UIContext != null)
                        UIContext.Post(CheckUpdates, null);
                    if (UIContext != null)
                        UIContext.Post(CheckClickerSupport, null);
                }
                return (success);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Attempting to Login");
                BelriDex.Dialogs.MessageBoxWindow.ShowMessage(ex.Message + "\n" + String.Join("\n", new string[] { ex.StackTrace }), "Login Failed");

                return (false);
            }
        }


        /// <summary>
        /// Runs only for a logged-in user with automatic update checks on. The state argument is
        /// ignored and exists only to fit the SynchronizationContext.Post callback.
        /// </summary>
        static public void CheckUpdates(object state)
        {
            if (AuthenticationModule.MyAccount != null && UserSettings.AutoUpdateCheck)
            {
                BelriDex.Dialogs.UpdateWindow.AutoCheckUpdate(AppVersion, AppDirectory, false);
            }
        }

        /// <summary>
        /// Needs both the user's clicker setting and server support. A start failure is logged and
        /// not thrown.
        /// </summary>
        static public void CheckClickerSupport(object state)
        {
            if (UserSettings.SupportsClickers)
            {
                if (RemotePollServer.IsSupported)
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
            }
        }

        /// <summary>
        /// If a session is connected and the user declines to end it, this returns false before
        /// anything is logged out. Otherwise it clears the last session ids, logs out, refreshes
        /// the ribbon, turns on the simulated source, shuts down the API handler and settings
        /// server, and forgets the remembered user.
        /// </summary>
        static public bool Logout()
        {
            logger?.Trace("Attempting Logout");

            if (ResponseWareServer.GetInstance().IsConnected && !EndResponseWare(false))
            {
                return (false);
            }
            lastResultsSessionId = null;
            lastCourseId = null;

            bool result = AuthenticationModule.Logout();
            ribbon.InvalidateControl("Login.Button");
            ribbon.InvalidateControl("Connect.Button");
            ribbon.InvalidateControl("Account.Button");
            ribbon.InvalidateControl("User.Label");
            ribbon.InvalidateControl("Session.Label");
            ribbon.InvalidateControl("Gradebook.Menu");
            useSimulated = true;
            ribbon.InvalidateControl("Polling.Combo");

            TWAnalytics.LoggedOut();
            ApiRequestHandler.Terminate();

            SettingsServer.Terminate();
            SystemSettings.rememberedUser = null;
            SystemSettings.Save();

            return (result);
        }

        #endregion
#region ResponseWare
        static public void ShowResponseWare()
        {
            MobileResponseWindow.ShowWindow(false);
        }

        /// <summary>
        /// A session with no polls ends without asking, deletes its results session and returns
        /// true. Otherwise DisconnectWindow gets EndResponseWareSession as its callback, and a
        /// dialog result of null counts as false.
        /// </summary>
        static public bool EndResponseWare(bool forceEnd)
        {
            if (!wasPolled)
            {
                EndResponseWareSession(true, null);
                return (true);
            }
            else
            {
                DisconnectWindow sessionWindow = new DisconnectWindow(sessionName, EndResponseWareSession, forceEnd);
                return (sessionWindow.ShowDialog().GetValueOrDefault());
            }
        }

        static public void RecoverResponseWareSession(ActiveSessionInfo session)
        {
            logger?.Trace("Recovering Session " + session.Id);

            // On reconnection, the same six handlers that StartResponseWareSession uses are
            // attached, and the participant display is cleared.
            if (ResponseWare.ResponseWareServer.GetInstance().ReconnectSession(session.id).Success)
            {
                ResponseWare.ResponseWareServer.GetInstance().ResponseReceived += ControlModule_ResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().PointResponseReceived += ControlModule_PointResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().ClearResponseReceived += ControlModule_ClearResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().ParticipantConnected += ControlModule_ParticipantConnected;
                ResponseWare.ResponseWareServer.GetInstance().ConnectionLost += ControlModule_ConnectionLost;
                ResponseWare.ResponseWareServer.GetInstance().SessionEnded += ControlModule_SessionEnded;

                ResponseWare.ResponseWareServer.GetInstance().ClearDisplay(Translations.RWPollingClosedMessage);
                
                resultsSessionId = session.pollingSessionId; //we cannot get the session so we always have the last session polling session
                courseId = String.Empty;
                AppData.CourseName = Translations.Unknown;
                // The course cannot be recovered, so the name is built from the current time:
                // month-day-year, then 12-hour time with the culture's AM/PM designator.
                sessionName = DateTime.Now.ToString("MM-dd-yyyy hh:mm tt");
                // Set true so that ending a recovered session goes through DisconnectWindow
                // instead of silently deleting its results.
                wasPolled = true;
                TWAnalytics.StartResponseWareSession(AuthenticationModule.MyAccount.LorvoniaId, null, resultsSessionId);
                ResponseWareSessionHasChanged();
            }
        }

        //Note callback can come in on a separate thread - it is not tied to the main thread.
        static public void StartResponseWareSession(string courseId, string courseName, string sessionId, bool enforceRoster, bool requireLogin)
        {
            string sessionResultsId = null;
            ResponseWareResult retVal;

            // The out argument writes the new session name straight into the static sessionName,
            // even if generating the session fails afterwards.
            sessionResultsId = RosterServer.Instance.GetResultsSession(out sessionName);
            
            retVal = ResponseWare.ResponseWareServer.GetInstance().GenerateSession(sessionId, sessionResultsId, courseId, enforceRoster, requireLogin);
            
            // Success attaches the response handlers and records the session. wasPolled starts
            // false, so a session ended before any poll deletes its results.
            if (retVal.Success)
            {
                ResponseWare.ResponseWareServer.GetInstance().ResponseReceived += ControlModule_ResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().PointResponseReceived += ControlModule_PointResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().ClearResponseReceived += ControlModule_ClearResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().ParticipantConnected += ControlModule_ParticipantConnected;
                ResponseWare.ResponseWareServer.GetInstance().ConnectionLost += ControlModule_ConnectionLost;
                ResponseWare.ResponseWareServer.GetInstance().SessionEnded += ControlModule_SessionEnded;

                resultsSessionId = sessionResultsId;
                ControlModule.courseId = courseId;
                AppData.CourseName = courseName;
                wasPolled = false;

                TWAnalytics.StartResponseWareSession(AuthenticationModule.MyAccount.LorvoniaId, ControlModule.courseId, resultsSessionId);
            }
            else
            {
                switch (retVal.Failure)
                {
                    // Internal errors share the not-available message. Every other failure code
                    // gets the generic failure message.
                    case ErrorCodes.INTERNAL_ERROR:
                    case ErrorCodes.SESSION_NOT_AVAILABLE:
                        Common.ShowMessage(Translations.StartSessionError_NotAvailable);
                        break;
                    default:
                        Common.ShowMessage(Translations.StartSessionError_Failed);
                        break;
                };
            }
            // Runs on success and failure alike, so the ribbon and showbar always reflect the
            // server's current state.
            ResponseWareSessionHasChanged();
            
        }

        /// <summary>
        /// Refreshes the session-related ribbon controls and the showbar. While a session is
        /// connected, it joins the clicker server to that session and leaves the simulated source.
        /// </summary>
        static private void ResponseWareSessionHasChanged()
        {
            ribbon.InvalidateControl("Connect.Button");
            ribbon.InvalidateControl("Disconnect.Button");
            ribbon.InvalidateControl("Session.Label");
            ribbon.InvalidateControl("Polling.Combo");

            showbar.UpdateConnectionInfo();
            if (ResponseWareServer.GetInstance().IsConnected)
            {
                if (RemotePollServer.IsConnected)
                {
                    RemotePollServer.JoinSession(BelviTroAccount.RemotePollServer, ResponseWareServer.GetInstance().SessionId);
                }
                useSimulated = false;
            }
        }

        /// <summary>
        /// Keeping results renames the results session and copies it into the last* fields.
        /// Removing deletes it. The ids are cleared either way. Handlers are detached only when
        /// DestroySession succeeds, so after a failure they stay attached.
        /// </summary>
        static public void EndResponseWareSession(bool removeResults, string name)
        {
            if (resultsSessionId != null)
            {
                if (!removeResults)
                {

                    RosterServer.Instance.RenameResultsSession(resultsSessionId, name);
                    sessionName = name;
                    lastResultsSessionId = resultsSessionId;
                    lastCourseId = courseId;
                    lastSessionName = name;

                }
                else
                    RosterServer.Instance.DeleteResultsSession(resultsSessionId);
            }
            resultsSessionId = null;
            courseId = null;


            ribbon?.InvalidateControl("Gradebook.Menu");

            ResponseWareResult retVal = ResponseWare.ResponseWareServer.GetInstance().DestroySession(null);
            if (!retVal.Success)
            {
                Common.ShowMessage(Translations.EndSessionError_Failed);
            }
            else
            {
                ResponseWare.ResponseWareServer.GetInstance().ResponseReceived -= ControlModule_ResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().PointResponseReceived -= ControlModule_PointResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().ClearResponseReceived -= ControlModule_ClearResponseReceived;
                ResponseWare.ResponseWareServer.GetInstance().ParticipantConnected -= ControlModule_ParticipantConnected;
                ResponseWare.ResponseWareServer.GetInstance().ConnectionLost -= ControlModule_ConnectionLost;
                ResponseWare.ResponseWareServer.GetInstance().SessionEnded -= ControlModule_SessionEnded;
            }

            TWAnalytics.EndSession(UserSettings.ShowbarCollapsed);

            ResponseWareSessionHasChanged();
        }

        /// <summary>
        /// Responses that arrive while no question is polling are dropped.
        /// </summary>
        internal static void ControlModule_ResponseReceived(string deviceID, string response, DateTime timeStamp)
        {
            if (pollingQuestion != null)
            {
                pollingQuestion.AddResponse(deviceID, response);
            }
        }

        internal static void ControlModule_PointResponseReceived(string deviceID, ResponseWare.RWPoint response, DateTime timeStamp)
        {
            // Point responses are accepted only for hot-spot questions, and the cast below relies
            // on that QuestionType check.
            if (pollingQuestion != null && pollingQuestion.QuestionType == TWQuestionType.HotSpot)
            {
                ((TWHotSpotQuestion)pollingQuestion).AddPointResponse(deviceID, response);
            }
        }

        private static void ControlModule_ClearResponseReceived(string deviceId, DateTime timeStamp)
        {
            if (pollingQuestion != null)
            {
                pollingQuestion.ClearResponse(deviceId);
            }
        }

        internal static void ControlModule_ParticipantConnected(ParticipantConnectedMessage message)
        {

        }

        /// <summary>
        /// The prompt's options are replaced with Retry and Ignore. Result 0 is Retry, which sets
        /// userRetry to true.
        /// </summary>
        internal static void ControlModule_ConnectionLost(string reason, out bool userRetry)
        {
            BelriDex.Dialogs.MessageBoxWindow.PromptData prompt = BelriDex.Dialogs.MessageBoxWindow.PromptData.Create(BelriDex.Translations.MobileSessionEnded, reason);
            prompt.Options.Clear();
            prompt.Options.Add(BelriDex.Translations.Retry);
            prompt.Options.Add(BelriDex.Translations.Ignore);
            prompt.ShowDialog();
            userRetry = prompt.Result == 0 ? true : false;
        }

        /// <summary>
        /// Handles a session ended by the server. It refreshes the UI, hides the mobile window and
        /// detaches all six handlers. A reason is shown to the user only when one is given.
        /// </summary>
        internal static void ControlModule_SessionEnded(string reason)
        {
            TWAnalytics.EndSession(UserSettings.ShowbarCollapsed);
            ResponseWareSessionHasChanged();

            BelriDex.Dialogs.MobileResponseWindow.HideWindow();

            ResponseWare.ResponseWareServer.GetInstance().ResponseReceived -= ControlModule_ResponseReceived;
            ResponseWare.ResponseWareServer.GetInstance().PointResponseReceived -= ControlModule_PointResponseReceived;
            ResponseWare.ResponseWareServer.GetInstance().ClearResponseReceived -= ControlModule_ClearResponseReceived;
            ResponseWare.ResponseWareServer.GetInstance().ParticipantConnected -= ControlModule_ParticipantConnected;
            ResponseWare.ResponseWareServer.GetInstance().ConnectionLost -= ControlModule_ConnectionLost;
            ResponseWare.ResponseWareServer.GetInstance().SessionEnded -= ControlModule_SessionEnded;

            if (reason != null)
            {
                BelriDex.Dialogs.MessageBoxWindow.PromptData prompt = BelriDex.Dialogs.MessageBoxWindow.PromptData.Create(Translations.MobileSessionEnded, reason);
                prompt.ShowDialog();
            }

        }

        /// <summary>
        /// Does nothing unless non-polling slides are sent. A non-zero delay is used as the timer
        /// interval as given. Otherwise the slide's animation time sets the wait, for example 2
        /// seconds gives 2 * 1000 + 250 = 2250 ms. With no animation, the slide is sent at once.
        /// </summary>
        public static void StartShowSlide(Slide slide, float delay=0f)
        {
            // Stopping any pending timer first means only the most recently shown slide is sent.
            showSlideTimer.Stop();
            if (UserSettings.SendNonPollingSlides)
            {
                if (delay != 0)
                {
                    showSlideTimer.Interval = delay;
                    showSlideTimer.Start();
                    return;
                }
                var animationTime = NonTPSlide.AnimationTime(slide);
                if (animationTime > 0)
                {
                    showSlideTimer.Interval = (animationTime*1000) + 250; //give an extra quarter second
                    showSlideTimer.Start();
                    return;
                }
                ShowSlide();
            }
        }

        /// <summary>
        /// Any earlier screenshot poll is ended first. pollingQuestion is cleared so responses are
        /// not counted toward an old question. When connected, the first slide show window is
        /// captured by its HWND, uploaded, and opened as an image poll.
        /// </summary>
        static internal void ShowSlide()
        {
            if (showingSlide)
                HideSlide();
            if (UserSettings.SendNonPollingSlides)
            {
                pollingQuestion = null;
                logger?.Trace("Polling Info Slide");

                if (ResponseWareServer.GetInstance().IsConnected)
                {
                    try
                    {
                        string url = QualeNo.Utilities.ScreenShot.UploadScreenShort((IntPtr)_powerpoint.SlideShowWindows[1].HWND);
                        ResponseWareServer.GetInstance().StartPolling(NonTPSlide.CreateRWSlide(url));
                        showingSlide = true;
                    }
                    catch (Exception)
                    {
                        // An upload failure returns before wasPolled is set, so the session can
                        // still end without asking. When not connected, no image is sent, but
                        // wasPolled is still set below.
                        MessageBoxWindow.ShowMessage(Translations.ImageUploadFailed, Translations.PollingFailed);
                        pollingQuestion = null;
                        return;
                    }
                }
                wasPolled = true;
                _ribbon.InvalidateControl("Disconnect.Button");
            }
        }

        /// <summary>
        /// Stops the timer before showing, so each scheduled screenshot fires once.
        /// </summary>
        static private void ShowSlideTimer_Elapsed(object sender, EventArgs e)
        {
            showSlideTimer.Stop();
            ShowSlide();
        }

        static public void HideSlide()
        {
            // The server poll is ended only while connected, but showingSlide is cleared in every
            // case.
            if (ResponseWareServer.GetInstance().IsConnected)
                ResponseWareServer.GetInstance().EndPolling(true);
            showingSlide = false;
        }

        /// <summary>
        /// Opens a question on the connected server, uploading its image first. A failed upload
        /// aborts the poll. If the server already has a poll open, this becomes fakePoll and the
        /// existing polling state is kept. When not connected, the simulated source opens only if
        /// useSimulated is true, yet the polling state is still set.
        /// </summary>
        static public void StartPolling(PollingSlide slide, TWQuestionModel questionData)
        {
            bool fakePoll = false;
            

            ValvoTia.TWQuestion.TWBaseQuestion question = ValvoTia.TWQuestion.TWBaseQuestion.CreateQuestion(questionData);
            wasPolled = true;
            logger?.Trace("Polling question '" + question.Text + "'");

            if (ResponseWareServer.GetInstance().IsConnected)
            {
                if (ResponseWareServer.GetInstance().CurrentState != ResponseWareServer.ResponseWareState.Polling_Open)
                {
                    if (question.ImageData != null)
                    {
                        try
                        {
                            string imageFileId = ContentServer.Instance.UploadImage("image.jpg", question.ImageData, false);
                            question.ImageFileId = imageFileId;
                        }
                        catch (Exception)
                        {
                            MessageBoxWindow.ShowMessage(Translations.ImageUploadFailed, Translations.PollingFailed);
                            pollingQuestion = null;
                            return;
                        }
                    }
                    ResponseWareServer.GetInstance().StartPolling(question.ResponseWareQuestion);
                }
                else
                {
                    logger?.Error("Polling was already open.");
                    fakePoll = true;
                }
            }
            else if (useSimulated)
            {
                QualeNo.ResponseSource.Simulated.OpenPolling(QualeNo.ResponseSource.Simulated.DefaultDevices);
            }

            if (!fakePoll)
            {
                pollingQuestion = question;
                pollingSlide = slide;
                pollingSlideId = slide.LorvoniaQuestionID;
                AnalyticsModule.PollingOpened(slide);
            }
            // For during-polling display, the live timer is started with this slide's own
            // interval.
            if (pollingSlide.ResultDisplay == TWResultDisplay.DURING_POLLING)
            {
                liveResultsTimer.Interval = pollingSlide.LivePollingInterval;
                logger?.Trace("Starting Live Results Timer");
                liveResultsTimer.Start();
            }
            wasPolled = true;
            _ribbon.InvalidateControl("Disconnect.Button");
        }

        /// <summary>
        /// Expects an open poll, because pollingQuestion is read at once. It returns that question
        /// after clearing all polling state, so the caller keeps the results.
        /// </summary>
        static public ValvoTia.TWQuestion.TWBaseQuestion EndPolling()
        {
            ValvoTia.TWQuestion.TWBaseQuestion question = pollingQuestion;
            liveResultsTimer.Stop();

            logger?.Trace("Ending polling on '" + question.Text + "'");
            if (ResponseWareServer.GetInstance().IsConnected)
            {
                // Zero responders, or a word cloud not set to after-polling while non-polling
                // slides are sent, ends the poll with true. Otherwise it ends with false and may
                // then send results to participants.
                if (pollingQuestion.ResponderCount == 0 || (UserSettings.SendNonPollingSlides && pollingSlide is WordCloudSlide && pollingSlide.ResultDisplay != TWResultDisplay.AFTER_POLLING) )
                {
                    ResponseWareServer.GetInstance().EndPolling(true);
                }
                else
                {
                    ResponseWareServer.GetInstance().EndPolling(false);
                    if (UserSettings.SendChartsToParticipants)
                    {
                        // Charts go to participants only for multiple-choice slides, with that
                        // slide's bullet setting. Correct answers are sent only when the slide
                        // shows them and the question can build the info.
                        if (pollingSlide is MultipleChoiceSlide)
                        {
                            bool bullets = false;
                            if (pollingSlide is MultipleChoiceSlide)
                                bullets = ((MultipleChoiceSlide)pollingSlide).UseBulletsOnChart;
                            ResponseWareServer.GetInstance().ShowResults(pollingQuestion.BuildResponseWareResults(pollingSlide, bullets));
                        }
                        if (pollingSlide.ShowCorrectAnswers)
                        {
                            RWCorrectAnswerInfo info=pollingQuestion.BuildResponseWareCorrectAnswerInfo();
                            if (info != null)
                                ResponseWareServer.GetInstance().ShowCorrectAnswer(info);
                        }
                    }
                }
            }

            if (pollingSlide != null && pollingSlide.Countdown != null)
            {
                pollingSlide.Countdown.EndTimer();
            }
            // Closed on every call, whether or not the simulated source was used for this poll.
            QualeNo.ResponseSource.Simulated.ClosePolling();
            TWAnalytics.PollingClosed();
            pollingQuestion = null;
            pollingSlideId = null;
            pollingSlide = null;
            
            return (question);
        }
#endregion

        /// <summary>
        /// Handed to the settings window, which applies chart settings to every polling slide in
        /// the active presentation.
        /// </summary>
        static internal BelriDex.Dialogs.SettingsWindow.ApplySettings applySlideChartSettings = new BelriDex.Dialogs.SettingsWindow.ApplySettings(ApplySlideChartSettings);
        private static void ApplySlideChartSettings(UserSettings.InternalUserSettings userSettings)
        {
            if (powerPointApp.ActivePresentation != null)
            {
                try
                {
                    // Slides are indexed from 1. An exception on any slide ends the loop and is
                    // logged, so the slides after it keep their old settings.
                    for (int i = 1; i <= powerPointApp.ActivePresentation.Slides.Count; i++)
                    {

                        PollingSlide slide = SelectedSlides.LoadPollingSlide(powerPointApp.ActivePresentation.Slides[i]);


                        if (slide != null)
                        {
                            slide.ChartValue = userSettings.chartValueFormat;
                            if (slide.PollingType == TWAPollingType.MULTIPLE_CHOICE)
                            {
                                MultipleChoiceSlide multi = (MultipleChoiceSlide)slide;
                                multi.UseBulletsOnChart = userSettings.useBulletsOnChart;
                                multi.UseCorrectAnswerIndicators = userSettings.showCorrectAnswerIndicators;
                            }

                            slide.Save();  
                            slide.ResultDisplay = userSettings.resultsDisplay;

                            // A changed chart type rebuilds the chart. Otherwise the results are
                            // only refreshed, so the new value format and bullet settings show.
                            if (slide.chart != null && slide.chart.ChartType != userSettings.chartType)
                            {
                                TWChart.AddChart(slide, userSettings.chartType);
                            }
                            else
                            { 
                                slide.RefreshResults();
                            }

                        }
                    }
                    TaskPaneModule.SettingsPane.UpdatePanel();

                }
                catch (Exception ex)
                {
                    logger.Error(ex, "Attempting to Apply slide / chart settings");
                }
            }
        }



        /// <summary>
        /// Applies countdown time and visibility to each polling slide. AutoStart is set only on
        /// slides that already have a countdown object.
        /// </summary>
        internal static BelriDex.Dialogs.SettingsWindow.ApplySettings applyCountdownSettings = new BelriDex.Dialogs.SettingsWindow.ApplySettings(ApplyCountdownSettings);
        private static void ApplyCountdownSettings(UserSettings.InternalUserSettings userSettings)
        {
            if (powerPointApp.ActivePresentation != null)
            {
                try
                {
                    for (int i = 1; i <= powerPointApp.ActivePresentation.Slides.Count; i++)
                    {

                        PollingSlide slide = SelectedSlides.LoadPollingSlide(powerPointApp.ActivePresentation.Slides[i]);


                        if (slide != null)
                        {
                            slide.CountdownTime = userSettings.countdownTime;
                            slide.UseCountdownTimer = userSettings.showCountdownTimer;
                            if (slide.Countdown != null)
                            {
                                slide.Countdown.AutoStart = userSettings.autoStartCountdown;
                            }

                            slide.Save();
                        }
                    }
                    TaskPaneModule.SettingsPane.UpdatePanel();
                }
                catch (Exception ex)
                {
                    logger.Error(ex, "Attempting to Apply countdown slide settings");
                }
            }
        }
#region nested
        /// <summary>
        /// A snapshot of one selection: its slide, slide indexes, shape names, and a location and
        /// size kept as points. The properties below judge only single-shape selections.
        /// </summary>
        public class LastSelectionData
        {
            public TWASlide SelectedSlide;
            public List<int> SlideIndex = new List<int>();
            public List<String> ShapeNames = new List<string>();
            public System.Drawing.PointF ShapeLocation = new System.Drawing.PointF(0, 0);
            public System.Drawing.PointF ShapeSize = new System.Drawing.PointF(0, 0);
            /// <summary>
            /// True only when exactly one shape is selected and it is TPCountdown or TPChart, or it
            /// starts with CAI_ and its indicator-type tag is "1". For example, ["TPChart"] gives
            /// true and ["TPChart", "TPCountdown"] gives false.
            /// </summary>
            public bool CanSavePosition
            {
                get
                {
                    bool retVal = false;
                    if (ShapeNames.Count == 1)
                    {
                        string checkName = ShapeNames[0];
                        switch (checkName)
                        {
                            case "TPCountdown":
                                retVal = true;
                                break;
                            case "TPChart":
                                retVal = true;
                                break;
                        }

                        if (ShapeNames[0].StartsWith("CAI_"))
                        {
                            string indicatorType = SelectedSlide.FindShape(ShapeNames[0]).Tags[SlideObjects.CorrectAnswerIndicator.CorrectAnswerIndicator.IndicatorTypeTag];
                            if (indicatorType == "1")
                                retVal = true;
                        }
                    }
                    return retVal;
                }
            }

            /// <summary>
            /// Stores the single shape's size and position as the user's custom default. A CAI_
            /// shape with type "1" is loaded as a checkmark indicator on a multiple-choice slide to
            /// get its size and position.
            /// </summary>
            public void SaveSizePosition()
            {
                if (ShapeNames.Count == 1)
                {
                    string checkName = ShapeNames[0];
                    switch (checkName)
                    {
                        case "TPCountdown":
                        case "TPChart":
                            UserSettings.SaveCustomSizePosition(QualeNo.SlideObjects.TWSlideObject.GetSizePosition(QualeNo.Utilities.PPConvience.FindShape(SelectedSlide.PPSlide, checkName), SelectedSlide.PPSlide));
                            break;

                    }

                    if (ShapeNames[0].StartsWith("CAI_"))
                    {
                        string indicatorType = SelectedSlide.FindShape(ShapeNames[0]).Tags[SlideObjects.CorrectAnswerIndicator.CorrectAnswerIndicator.IndicatorTypeTag];
                        if (indicatorType == "1")
                        {
                            UserSettings.SaveCustomSizePosition(((QualeNo.SlideObjects.CorrectAnswerIndicator.CheckmarkIndicator)QualeNo.SlideObjects.CorrectAnswerIndicator.CorrectAnswerIndicator.Load((MultipleChoiceSlide)SelectedSlide, QualeNo.Utilities.PPConvience.FindShape(SelectedSlide.PPSlide, checkName))).GetSizePosition());
                        }
                    }
                }
            }
            /// <summary>
            /// Every CAI_ shape shares the one key "CAI_", while other shapes are cleared under
            /// their own name. Unlike the other members, this does not check the indicator type.
            /// </summary>
            public void ClearSizePosition()
            {
                if (ShapeNames.Count == 1)
                {
                    string checkName = ShapeNames[0];
                    if(checkName.StartsWith("CAI_"))
                        UserSettings.ClearCustomSizePosition("CAI_");
                    else
                        UserSettings.ClearCustomSizePosition(checkName);
                }
            }

            /// <summary>
            /// Uses the same rule as CanSavePosition, so the save and clear menu items are enabled
            /// for the same selections.
            /// </summary>
            public bool CanClearPosition
            {
                get
                {
                    bool retVal = false;
                    if (ShapeNames.Count == 1)
                    {
                        string checkName = ShapeNames[0];
                        switch (checkName)
                        {
                            case "TPCountdown":
                                retVal = true;
                                break;
                            case "TPChart":
                                retVal = true;
                                break;
                        }

                        if (ShapeNames[0].StartsWith("CAI_"))
                        {
                            string indicatorType = SelectedSlide.FindShape(ShapeNames[0]).Tags[SlideObjects.CorrectAnswerIndicator.CorrectAnswerIndicator.IndicatorTypeTag];
                            if (indicatorType == "1")
                                retVal = true;
                        }
                    }
                    return retVal;
                }
            }

        }

        /// <summary>
        /// Each named release carries its major version number as its value, and an unknown version
        /// is 0.
        /// </summary>
        public enum PowerPointVersionEnum : int { POWERPOINT_UNKNOWN = 0, POWERPOINT_2003 = 11, POWERPOINT_2007 = 12, POWERPOINT_2010 = 14, POWERPOINT_2013 = 15, POWERPOINT_2016 = 16 };
#endregion
    }
}
