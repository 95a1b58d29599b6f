/*
 * A small always-on-top-style control bar for a running slide show: a 100 ms DispatcherTimer reads
 * the static polling state in ControlModule and refreshes labels, buttons and panels, while the
 * click handlers repoll, insert saved custom questions, page through results and drive a
 * countdown. The window is kept from becoming the active window by setting WS_EX_NOACTIVATE and by
 * answering WM_MOUSEACTIVATE in a message hook. The CountdownTime field is shared by
 * UpdateCountdownTime, the plus and minus buttons and the start/stop handler, and CustomMenu is
 * rebuilt from the saved custom questions whenever they may have changed. A second class,
 * UpdateDialog, shows a message while an Action runs on a BackgroundWorker and closes itself when
 * it finishes.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Threading;
using System.ComponentModel;
using Microsoft.Office.Core;
using System.Xml.Xsl;
using System.Resources;
using ValvoTia;
using RemotePollLib;
using ResponseWare;
using QualeNo.Utilities;
using System.Windows.Interop;
using RenriBex;

namespace QualeNo.Dialogs
{
    /// <summary>
    /// Interaction logic for ShowbarWindow.xaml
    /// </summary>
    public partial class ShowbarWindow : Window
    {
        /// <summary>
        /// Wires up the timer, the expand/collapse images, the saved collapsed state, a keyboard
        /// shortcut and receiver-list change notifications, then fills in the connection text once
        /// before any event arrives.
        /// </summary>
        public ShowbarWindow()
        {
            InitializeComponent();

            // With ShowActivated false, the first Show does not make this window the active one.
            this.ShowActivated = false;

            if (!PelvoZo.SystemSettings.showShowbarTitlebar)
                WindowStyle = WindowStyle.None;

            // The display is refreshed by polling on this timer rather than by events from the
            // slides, so every state change appears within about 100 ms.
            timer.Tick += new EventHandler(Timer_Tick);
            timer.Interval = new TimeSpan(0, 0, 0, 0, 100);
            timer.Start();

            // siteoforigin pack URIs resolve against the application's launch location, so these
            // PNG files must sit in a Resources folder beside the program rather than be compiled
            // in.
            expandImage = new BitmapImage();
            expandImage.BeginInit();
            expandImage.UriSource = new Uri("pack://siteoforigin:,,,/Resources/TP_Expand_96x96.png", UriKind.RelativeOrAbsolute);
            expandImage.EndInit();

            collapseImage = new BitmapImage();
            collapseImage.BeginInit();
            collapseImage.UriSource = new Uri("pack://siteoforigin:,,,/Resources/TP_Collapse_96x96.png", UriKind.RelativeOrAbsolute);
            collapseImage.EndInit();

            pnlCountdown.Visibility = System.Windows.Visibility.Collapsed;

            // When the setting is false nothing is changed here, so the panel and image keep what
            // the markup gives them.
            if (PelvoZo.UserSettings.ShowbarCollapsed)
            {
                pnlOptions.Visibility = System.Windows.Visibility.Collapsed;
                imgExpandCollapse.Source = expandImage;
                btnExpandCollapse.ToolTip = Translations.ShowbarCollapsedTip;
            }

            UpdateConnectionInfo();
            // The T key with the three flag arguments is routed to the start/stop handler, which
            // reads neither of its parameters, so nulls are passed.
            timerShortCut = Utilities.KeyboardHandler.AddShortCut(System.Windows.Forms.Keys.T, true, true, false);
            timerShortCut.ShortCutPressed += new EventHandler(TimerShortCut_ShortCutPressed);

            RemotePollServer.Receivers.ListChanged += new ListChangedEventHandler(Receivers_ListChanged);
        }

        private void TimerShortCut_ShortCutPressed(object sender, EventArgs e)
        {
            btnStartStop_Click(null, null);
        }

        void Receivers_ListChanged(object sender, ListChangedEventArgs e)
        {
            UpdateConnectionInfo();
        }

        /// <summary>
        /// Index -20 selects the extended window style for GetWindowLong/SetWindowLong; OR-ing in
        /// WS_EX_NOACTIVATE keeps clicks from activating the window.
        /// </summary>
        private const int GWL_EXSTYLE = -20;
        private const int WS_EX_NOACTIVATE = 0x08000000;

        [System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint = "SetWindowLong")]
        public static extern IntPtr SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);
        [System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint = "GetWindowLong")]
        public static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        /// <summary>
        /// A DispatcherTimer raises Tick on the UI thread, so Timer_Tick can set control properties
        /// directly.
        /// </summary>
        DispatcherTimer timer = new DispatcherTimer();
        /// <summary>
        /// Null means there are no saved custom questions; btnInsertCustom_Click then opens the
        /// insert dialog instead of a menu.
        /// </summary>
        ContextMenu CustomMenu = null;

        BitmapImage expandImage;
        BitmapImage collapseImage;
        BitmapImage playImage;
        BitmapImage pauseImage;

        Utilities.KeyboardHandler.TWAShortCut timerShortCut;
        /// <summary>
        /// Countdown length in seconds as last shown; StartTimer receives it and the plus/minus
        /// buttons change it.
        /// </summary>
        int CountdownTime = 0;

        /// <summary>
        /// Each tick stores the UI SynchronizationContext for SynchronizedTimer, then takes one of
        /// two branches: an open poll shows the live responder count and locks repoll and insert, a
        /// closed poll shows the current slide's last results and paging.
        /// </summary>
        private void Timer_Tick(object sender, EventArgs e)
        {
            Utilities.SynchronizedTimer.SyncContext = SynchronizationContext.Current;
            ValvoTia.TWQuestion.TWBaseQuestion pq = ControlModule.pollingQuestion;
            if (pq != null)
            {
                lblResponses.Content = pq.ResponderCount;

                lblPollingStatus.Text = Translations.PollingOpen;
                lblPollingStatus.Foreground = new SolidColorBrush(Colors.Green);
                btnRepoll.IsEnabled = false;
                btnInsertCustom.IsEnabled = false;

                pnlResults.Visibility = System.Windows.Visibility.Collapsed;
                // A silent countdown may only be added when the polling slide does not already use
                // its own countdown timer.
                if (ControlModule.pollingSlide.UseCountdownTimer)
                    btnCountdownTimer.IsEnabled = false;
                else
                    btnCountdownTimer.IsEnabled = true;
                
            }
            else
            {
                pnlCountdown.Visibility = System.Windows.Visibility.Collapsed;
                lblPollingStatus.Text = Translations.PollingClosed;
                lblPollingStatus.Foreground = new SolidColorBrush(Colors.Red);
                btnRepoll.IsEnabled = true;
                btnInsertCustom.IsEnabled = true;

                btnCountdownTimer.IsEnabled = false;
                // Only slides whose type is a supported polling type are cast to PollingSlide;
                // other slides, or no slide, show zero responses and a disabled repoll.
                if (ControlModule.CurrentShowSlide != null && ControlModule.CurrentShowSlide.SlideType.IsSupportedPolling())
                {
                    var pollSlide = (PollingSlide)ControlModule.CurrentShowSlide;
                    if (pollSlide.LastResults != null)
                    {
                        lblResponses.Content = pollSlide.LastResults.responderCount;
                    }
                    else
                    {
                        lblResponses.Content = 0;
                    }

                    // The cast to PagedResultSlide relies on polling slides that can transition
                    // results being paged slides. PageXofY gets null as argument 0, so for page 2
                    // of 5 the arguments are null, 2 and 5.
                    if (pollSlide.CanTransitionResults)
                    {
                        var resultSlide = (PagedResultSlide)pollSlide;
                        pnlResults.Visibility = System.Windows.Visibility.Visible;
                        txtResultsInfo.Text = string.Format(Translations.PageXofY, null, resultSlide.CurrentPage, resultSlide.PageCount);
                    }
                    else
                    {
                        pnlResults.Visibility = System.Windows.Visibility.Collapsed;
                    }
                }
                else
                {
                    lblResponses.Content = 0;
                    btnRepoll.IsEnabled = false;
                    pnlResults.Visibility = System.Windows.Visibility.Collapsed;
                }
            }
        }

        /// <summary>
        /// Dragging with the left button lets the bar be moved even when the title bar is removed.
        /// </summary>
        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
                DragMove();
        }

        /// <summary>
        /// Clears any stored results, then sends the first slide-show window (Office collections
        /// start at 1) back to the same slide index so polling starts again on that slide.
        /// </summary>
        private void btnRepoll_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.CurrentShowSlide is PollingSlide)
                ((PollingSlide)ControlModule.CurrentShowSlide).ClearResults();

            ControlModule.powerPointApp.SlideShowWindows[1].View.GotoSlide(ControlModule.CurrentShowSlide.PPSlide.SlideIndex, MsoTriState.msoTrue);
            NorlaLio.TWAnalytics.RepollClick();
        }

        private void btnConnectionInfo_Click(object sender, RoutedEventArgs e)
        {
            if (pnlConnectionInfo.Visibility == System.Windows.Visibility.Collapsed)
                pnlConnectionInfo.Visibility = System.Windows.Visibility.Visible;
            else
                pnlConnectionInfo.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// Chooses among three texts: the session id when the ResponseWare server is connected, a
        /// simulated-polling label, or not connected. The channel line appears only when connected
        /// to both servers and at least one receiver exists.
        /// </summary>
        public void UpdateConnectionInfo()
        {
            if (ResponseWareServer.GetInstance().IsConnected)
            {
                txtConnectionInfo.Text = string.Format(Translations.SessionIdX, string.Empty, ResponseWareServer.GetInstance().SessionId);

                if (RemotePollServer.IsConnected && RemotePollServer.Receivers.Count > 0)
                {
                    // Channels are joined with ", " and no leading separator, so receivers on
                    // channels 41 and 12 give "41, 12".
                    string channels = string.Empty;
                    foreach (ReceiverModel receiver in RemotePollServer.Receivers)
                    {
                        if (channels == string.Empty)
                            channels += receiver.channel;
                        else
                            channels += ", " + receiver.channel;
                    }
                    txtChannels.Text = string.Format(string.Format(Translations.ChannelX, string.Empty, channels));
                    txtChannels.Visibility = System.Windows.Visibility.Visible;
                }
                else
                    txtChannels.Visibility = System.Windows.Visibility.Collapsed;
            }
            else if (ControlModule.useSimulated)
            {
                txtConnectionInfo.Text = Translations.SimulatedPolling;
                txtChannels.Visibility = System.Windows.Visibility.Collapsed;
            }
            else
            {
                txtConnectionInfo.Text = Translations.NotConnected;
                txtChannels.Visibility = System.Windows.Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Places the bar at the top-right of the work area (the screen minus the taskbar) and then
        /// lets RestoreWindowLocation apply any saved position over that default.
        /// </summary>
        private void PositionShowbar()
        {
            Rect workArea = System.Windows.SystemParameters.WorkArea;
            this.Left = workArea.Right - this.Width;
            this.Top = workArea.Top;
            PelvoZo.SystemSettings.RestoreWindowLocation(this);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The window handle exists by the Loaded event, so the no-activate style can be added
            // here; it is OR-ed into the existing extended style so other bits are kept.
            WindowInteropHelper helper = new WindowInteropHelper(this);
            SetWindowLong(helper.Handle, GWL_EXSTYLE, GetWindowLong(helper.Handle, GWL_EXSTYLE) | WS_EX_NOACTIVATE);

            PositionShowbar();
            UpdateInsertQuestionMenu();
        }

        /// <summary>
        /// The hook can only be added once the HwndSource exists, which is why it is done after the
        /// base OnSourceInitialized.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            (PresentationSource.FromVisual(this) as HwndSource).AddHook(WndProc);
        }

        private const int WM_MOUSEACTIVATE = 0x0021;
        private const int MA_NOACTIVATE = 0x0003;
        /// <summary>
        /// Answering WM_MOUSEACTIVATE with MA_NOACTIVATE lets a click reach the control without
        /// activating the window. Every other message returns zero with handled left false, so WPF
        /// processes it normally.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == WM_MOUSEACTIVATE)
            {
                handled = true;
                return new IntPtr(MA_NOACTIVATE);
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// If the window is activated anyway, for example from the keyboard, the no-activate style
        /// is applied again.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            WindowInteropHelper helper = new WindowInteropHelper(this);
            SetWindowLong(helper.Handle, GWL_EXSTYLE, GetWindowLong(helper.Handle, GWL_EXSTYLE) | WS_EX_NOACTIVATE);
        }

        /// <summary>
        /// Rebuilds the menu first so it lists the current saved questions. With saved questions
        /// and the menu closed, it drops down below the button; with none, or while it is already
        /// open, the insert dialog opens instead.
        /// </summary>
        private void btnInsertCustom_Click(object sender, RoutedEventArgs e)
        {
            UpdateInsertQuestionMenu();
            if (CustomMenu != null && !CustomMenu.IsOpen)
            {
                CustomMenu.PlacementTarget = btnInsertCustom;
                CustomMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                CustomMenu.StaysOpen = false;
                CustomMenu.IsOpen = true;
            }
            else
                InsertCustom(sender, e);
        }

        /// <summary>
        /// Shows the modal insert dialog; a null customQuestion afterwards means nothing was
        /// entered. The question is saved before its slideType is parsed, so a name that does not
        /// parse is kept but creates no slide.
        /// </summary>
        private void InsertCustom(object sender, RoutedEventArgs e)
        {
            InsertQuestionWindow insertWindow = new InsertQuestionWindow();
            insertWindow.ShowDialog();
            if (insertWindow.customQuestion != null)
            {
                PelvoZo.UserSettings.AddCustomQuestion(insertWindow.customQuestion);
                TWAPollingType pollingType = default(TWAPollingType);
                // Enum.TryParse accepts a member name or a numeric string and is case-sensitive in
                // this overload.
                if (Enum.TryParse(insertWindow.customQuestion.slideType, out pollingType))
                {
                    PollingSlide.CreateSlide(QualeNo.Utilities.Extensions.ToTPSlideType(pollingType), insertWindow.customQuestion.BuildQuestion(pollingType));
                    NorlaLio.TWAnalytics.CustomQuestionInsert();
                    UpdateInsertQuestionMenu();
                }
            }
        }

        /// <summary>
        /// Rebuilds the dropdown from scratch on each call: a first item that opens the insert
        /// dialog, then a Recent submenu with one item per saved question, each carrying its
        /// question in Tag for CustomQuestion_Click.
        /// </summary>
        private void UpdateInsertQuestionMenu()
        {
            if (PelvoZo.UserSettings.CustomQuestions.Count > 0)
            {
                if (CustomMenu == null)
                {
                    CustomMenu = new ContextMenu();
                    btnInsertCustom.ContextMenu = CustomMenu;
                }
                else
                    CustomMenu.Items.Clear();

                MenuItem custom = new MenuItem();
                custom.Header = Translations.Custom;
                custom.Click += InsertCustom;
                // Here btnInsertCustom.ContextMenu is the CustomMenu assigned to the button when
                // that menu was created.
                btnInsertCustom.ContextMenu.Items.Add(custom);

                MenuItem container = new MenuItem();
                container.Header = Translations.Recent;
                CustomMenu.Items.Add(container);

                foreach (PelvoZo.UserSettings.CustomQuestion question in PelvoZo.UserSettings.CustomQuestions)
                {
                    custom = new MenuItem();
                    custom.Header = question.name;
                    custom.Tag = question;
                    custom.Click += CustomQuestion_Click;
                    container.Items.Add(custom);
                }
            }
            else
                CustomMenu = null;
        }

        /// <summary>
        /// Creates a slide from the saved question held in the clicked item's Tag, then removes the
        /// question and adds it again so it is stored as newly added, and rebuilds the menu to show
        /// the new order.
        /// </summary>
        private void CustomQuestion_Click(object sender, RoutedEventArgs e)
        {
            PelvoZo.UserSettings.CustomQuestion question = (PelvoZo.UserSettings.CustomQuestion)(((MenuItem)sender).Tag);
            TWAPollingType pollingType = default(TWAPollingType);
            if (Enum.TryParse(question.slideType, out pollingType))
            {
                PollingSlide.CreateSlide(QualeNo.Utilities.Extensions.ToTPSlideType(pollingType), question.BuildQuestion(pollingType));
                PelvoZo.UserSettings.CustomQuestions.Remove(question);
                PelvoZo.UserSettings.AddCustomQuestion(question);
                UpdateInsertQuestionMenu();
            }
        }

        /// <summary>
        /// The cast assumes every supported polling slide is a PagedResultSlide; the page label is
        /// refreshed on the next timer tick.
        /// </summary>
        private void btnBack_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.CurrentShowSlide.SlideType.IsSupportedPolling())
            {
                ((PagedResultSlide)ControlModule.CurrentShowSlide).PreviousPage();
                NorlaLio.TWAnalytics.UsedPaging();
            }
        }

        private void btnForward_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.CurrentShowSlide.SlideType.IsSupportedPolling())
            {
                var resultSlide = (PagedResultSlide)ControlModule.CurrentShowSlide;
                resultSlide.NextPage();
                NorlaLio.TWAnalytics.UsedPaging();
            }
        }

        /// <summary>
        /// Shows the time as minutes and two-digit seconds, so 75 gives "1:15". When no polling
        /// slide or countdown exists, the panel is hidden and the play icon is restored; the value
        /// is stored either way.
        /// </summary>
        public void UpdateCountdownTime(int time)
        {
            if (ControlModule.pollingSlide == null || ControlModule.pollingSlide.Countdown == null)
            {
                pnlCountdown.Visibility = System.Windows.Visibility.Collapsed;
                imgPlay.Visibility = System.Windows.Visibility.Visible;
                imgPause.Visibility = System.Windows.Visibility.Collapsed;
            }
            else
                pnlCountdown.Visibility = System.Windows.Visibility.Visible;

            TimeSpan t = new TimeSpan(0, 0, time);
            txtCountdownTime.Text = t.Minutes + ":" + t.Seconds.ToString("00");
            CountdownTime = time;
        }

        /// <summary>
        /// Changes the slide's countdown by 5 seconds and the shown value by the same amount, so
        /// the two stay in step.
        /// </summary>
        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.CurrentShowSlide.SlideType.IsSupportedPolling())
            {
                ((PollingSlide)ControlModule.CurrentShowSlide).Countdown.ModifyTime(5);
                CountdownTime += 5;
                UpdateCountdownTime(CountdownTime);
                NorlaLio.TWAnalytics.CountdownModified();
            }
        }

        /// <summary>
        /// The shown value is clamped at 0, so 3 seconds minus 5 shows 0:00.
        /// </summary>
        private void btnMinus_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.CurrentShowSlide.SlideType.IsSupportedPolling())
            {
                ((PollingSlide)ControlModule.CurrentShowSlide).Countdown.ModifyTime(-5);
                CountdownTime -= 5;
                if (CountdownTime < 0)
                    CountdownTime = 0;
                UpdateCountdownTime(CountdownTime);
                NorlaLio.TWAnalytics.CountdownModified();
            }
        }

        /// <summary>
        /// Toggles the slide's countdown and swaps the play/pause icons; a start uses
        /// CountdownTime, the value last shown, so adjustments made while stopped take effect.
        /// </summary>
        private void btnStartStop_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.CurrentShowSlide != null && ControlModule.CurrentShowSlide.SlideType.IsSupportedPolling()
                && ((PollingSlide)ControlModule.CurrentShowSlide).Countdown != null)
            {
                var slide = (PollingSlide)ControlModule.CurrentShowSlide;
                if (slide.Countdown.IsRunning)
                {
                    slide.Countdown.StopTimer();
                    imgPlay.Visibility = System.Windows.Visibility.Visible;
                    imgPause.Visibility = System.Windows.Visibility.Collapsed;
                }
                else
                {
                    slide.Countdown.StartTimer(CountdownTime);
                    imgPlay.Visibility = System.Windows.Visibility.Collapsed;
                    imgPause.Visibility = System.Windows.Visibility.Visible;
                }
                NorlaLio.TWAnalytics.CountdownModified();
            }
        }

        /// <summary>
        /// Toggles the options panel with its image and tooltip, then saves the collapsed state at
        /// once so the next window opens the same way.
        /// </summary>
        private void btnExpandCollapse_Click(object sender, RoutedEventArgs e)
        {
            if (pnlOptions.Visibility == System.Windows.Visibility.Visible)
            {
                pnlOptions.Visibility = System.Windows.Visibility.Collapsed;
                imgExpandCollapse.Source = expandImage;
                btnExpandCollapse.ToolTip = Translations.ShowbarCollapsedTip;
            }
            else
            {
                pnlOptions.Visibility = System.Windows.Visibility.Visible;
                imgExpandCollapse.Source = collapseImage;
                btnExpandCollapse.ToolTip = Translations.ShowbarExpandedTip;
            }

            PelvoZo.UserSettings.ShowbarCollapsed = pnlOptions.Visibility == System.Windows.Visibility.Collapsed;
            PelvoZo.UserSettings.SaveSettings();
        }

        /// <summary>
        /// Moves Left by the change in width so the right edge stays put: shrinking from 300 to 200
        /// adds 100 to Left.
        /// </summary>
        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            this.Left = this.Left + (e.PreviousSize.Width - e.NewSize.Width);
        }

        /// <summary>
        /// Reports to analytics each time the countdown panel becomes visible.
        /// </summary>
        private void pnlCountdown_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (pnlCountdown.Visibility == System.Windows.Visibility.Visible)
                NorlaLio.TWAnalytics.CountdownModified();
        }

        private void pnlResults_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (pnlResults.Visibility == System.Windows.Visibility.Visible)
                NorlaLio.TWAnalytics.UsedPaging();
        }

        /// <summary>
        /// A null slide casts to null and is skipped, but a slide of another type would throw at
        /// the cast. The silent countdown starts at the user's default length, and the button is
        /// disabled until the next tick sets it again.
        /// </summary>
        private void btnCountdownTimer_Click(object sender, RoutedEventArgs e)
        {
            var currentPollingSlide = (PollingSlide)ControlModule.CurrentShowSlide;
            if (currentPollingSlide != null)
            {
                currentPollingSlide.AddSilentCountdown().StartTimer(PelvoZo.UserSettings.CountdownTime);
                btnCountdownTimer.IsEnabled = false;
            }
        }
    }

    public partial class UpdateDialog : Window
    {
        /// <summary>
        /// Run on a worker thread, so it must not touch WPF controls directly.
        /// </summary>
        public Action action;
        public BackgroundWorker worker = new BackgroundWorker();
        /// <summary>
        /// Only prepares the worker; the work starts in Window_Loaded.
        /// </summary>
        public UpdateDialog(string message, Action myAction)
        {
            InitializeComponent();
            lblMessage.Text = message;
            action = myAction;
            worker.DoWork += Worker_DoWork;
            worker.RunWorkerCompleted += Worker_RunWorkerCompleted;
        }

        /// <summary>
        /// Raised after DoWork ends, including when the action throws (the exception then sits in
        /// e.Error), so the dialog closes in both cases.
        /// </summary>
        void Worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Runs on a thread-pool thread, not the UI thread.
        /// </summary>
        void Worker_DoWork(object sender, DoWorkEventArgs e)
        {
            action.Invoke();
        }

        /// <summary>
        /// Starting the work after Loaded means the message is on screen before the action begins.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            this.worker.RunWorkerAsync();
        }
    }
}
