/*
 * Runs a small always-on-top style polling bar that starts ad hoc questions, shows live and final
 * result charts, runs a countdown, and lets the presenter mark correct answers after a poll. A 100
 * ms DispatcherTimer drives the response count, throttled chart redraws and the countdown, while
 * StartPolling and EndPolling hand the question to ControlModule and keep displayQuestion as the
 * question shown. Turning on correct-answer mode fetches the server copy into resultQuestion, and
 * turning it off writes the edits back through SetAnswerCorrectness. Visibility changes to the
 * drawers go through NotifyPropertyChanged and AdjustDrawerCorners so that bindings and rounded
 * corners stay in step.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;
using ResponseWare;
using static TTChartEngine.TTChartResults;
using NorlaLio;
using RenriBex;
using ValvoTia;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using DraleZaWeb.Utilities;
using PelvoZo;
using BelviTroApi.Models.QuestionModels;
using BelviTroApi.Servers;
using BelriDex.UserInterface.Behaviors;

using System.Runtime.CompilerServices;
using Window = System.Windows.Window;
using System.Windows.Media.Imaging;
using DrawingImage = System.Drawing.Image;
using System.Diagnostics;
using BelriDex.Dialogs;
using RemotePollLib;
using System.Windows.Media;
using Shape = System.Windows.Shapes.Shape;
using static DraleZaWeb.Utilities.ChartModule;
using System.Windows.Forms;
using NLog;
using MenuItem = System.Windows.Controls.MenuItem;
using ContextMenu = System.Windows.Controls.ContextMenu;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using Size = System.Drawing.Size;

namespace DraleZaWeb.Dialogs
{
    /// <summary>
    /// Interaction logic for AnywhereWindow.xaml
    /// </summary>
    public partial class AnywhereWindow : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Class-wide NLog logger; it is created once per type.
        /// </summary>
        static Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Minimum gap in milliseconds between live chart redraws for short answer, numeric and
        /// unknown question types.
        /// </summary>
        const int DEFAULT_LIVE_POLLING_DELAY = 5000;
        /// <summary>
        /// Shorter redraw gap in milliseconds used for multiple choice and hotspot charts, so those
        /// refresh up to five times as often as the default.
        /// </summary>
        const int MULTIPLE_CHOICE_LIVE_POLLING_DELAY = 1000;

        /// <summary>
        /// Single UI-thread timer created with the window; the constructor sets it to tick every
        /// 100 ms and starts it, and it is never stopped here.
        /// </summary>
        DispatcherTimer timer = new DispatcherTimer();

        
        /// <summary>
        /// Earliest time at which Timer_Tick may redraw the live chart; MinValue lets the first
        /// eligible tick redraw at once, and ShowResults pushes it forward after each draw.
        /// </summary>
        DateTime nextChartUpdate = DateTime.MinValue;

        /// <summary>
        /// Number placed into the QuestionX caption of each generated question; it starts at 1 and
        /// StartPolling increments it after every started poll.
        /// </summary>
        private int questionIndex = 1;
        /// <summary>
        /// Countdown length in whole seconds; while the countdown runs it is recomputed from
        /// countdownEndTime, otherwise it is the value shown and the one StartCountdown counts down
        /// from.
        /// </summary>
        private int countdownTime = 30;
        /// <summary>
        /// Question whose responses and results the window shows; it is replaced by the value
        /// ControlModule.StartPolling returns and kept after polling ends so results and
        /// correctness edits still apply to it.
        /// </summary>
        private TWBaseQuestion displayQuestion;

        #region NotifyProperty
        /// <summary>
        /// Raised by NotifyPropertyChanged so XAML bindings on IsPolling, IsNotPolling,
        /// ShowBottomDrawer and ShowSessionInfo re-read these computed properties.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Wall-clock time at which a running countdown reaches zero; remaining seconds are derived
        /// from it on every tick.
        /// </summary>
        DateTime countdownEndTime;
        /// <summary>
        /// True only while a countdown is running during a poll; when false, ticks still refresh
        /// the display but never end polling.
        /// </summary>
        bool isCountdownActive;
        /// <summary>
        /// Backing field for hoveredAnswer: the chart result under the mouse in correct-answer
        /// mode, or null when none.
        /// </summary>
        TTChartEngine.TTChartResults.TTChartResult _hoverAnswer;
        /// <summary>
        /// Server-side copy of the current question, fetched when correct-answer mode is switched
        /// on and cleared when it is switched off; SetAnswerCorrectness edits and sends it back.
        /// </summary>
        BelviTroApi.Models.QuestionModels.BaseQuestion resultQuestion;

        delegate void NoArgDelegate();


        /// <summary>
        /// Computed from ControlModule's shared state rather than stored, so bindings only update
        /// when StartPolling or EndPolling raise PropertyChanged for it.
        /// </summary>
        public bool IsPolling { get { return ControlModule.pollingQuestion != null; } }
        public bool IsNotPolling { get { return ControlModule.pollingQuestion == null; } }

        /// <summary>
        /// True when the countdown panel or the anonymous-mode panel is showing below the bar;
        /// AdjustDrawerCorners uses it to decide which panel owns the rounded bottom corners.
        /// </summary>
        public bool ShowBottomDrawer
        {
            get
            {
                // Named elements are null until InitializeComponent has run, so this guard keeps
                // bindings evaluated during construction from failing.
                if (pnlCountdown == null)
                    return false;

                return (pnlCountdown.Visibility == Visibility.Visible || pnlAnonymous.Visibility == Visibility.Visible);
            }
        }

        /// <summary>
        /// True when both the info drawer and the session info panel inside it are visible.
        /// </summary>
        public bool ShowSessionInfo
        {
            get
            {
                // Before the named elements exist the session info is treated as shown.
                if (pnlSessionInfo == null)
                {
                    return true;
                }
                else
                {
                    return pnlInfo.Visibility == Visibility.Visible && pnlSessionInfo.Visibility == Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// Raises PropertyChanged for the given name; a ShowBottomDrawer change also reshapes the
        /// corners because which panel is lowest may have changed.
        /// </summary>
        private void NotifyPropertyChanged(string property)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
            if (property == "ShowBottomDrawer")
                AdjustDrawerCorners();
        }
        #endregion

        #region Init
        /// <summary>
        /// Sets up the window: optional borderless style, the 100 ms refresh timer, localized
        /// headers for the answer-count menu items, server event subscriptions and the first
        /// session info display.
        /// </summary>
        public AnywhereWindow()
        {
            InitializeComponent();
            // When the settings hide the title bar the window is drawn without a system frame;
            // Window_MouseDown then provides dragging.
            if (!SystemSettings.showShowbarTitlebar)
            {
                WindowStyle = WindowStyle.None;
            }

            //Setup countdown timer
            this.timer.Tick += new EventHandler(Timer_Tick);
            // Ticks every 100 ms; chart redraws are further throttled by nextChartUpdate, so this
            // only sets how often the counter and countdown refresh.
            this.timer.Interval = new TimeSpan(0, 0, 0, 0, 100);
            this.timer.Start();

            //Replace the placeholders for the number of answers for the drop down menu's headers with a numeric value
            ContextMenu menu = Resources["PollingContextMenu"] as ContextMenu;
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse2")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 2);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse2")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 2);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse3")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 3);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse3")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 3);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse4")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 4);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse4")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 4);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse5")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 5);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse5")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 5);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse6")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 6);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse6")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 6);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse7")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 7);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse7")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 7);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse8")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 8);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse8")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 8);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse9")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 9);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse9")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 9);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuMultipleResponse10")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 10);
            ((MenuItem)LogicalTreeHelper.FindLogicalNode(menu, "mnuSingleResponse10")).Header = string.Format(BelriDex.Translations.XAnswers, string.Empty, 10);

            // Registers this window as the parent for dialogs opened through WindowBehavior;
            // Window_Closed clears it again.
            WindowBehavior.SetParentWindow = this;

            // These subscriptions keep the session ID, participant count and channel list current;
            // the participant events arrive through handlers that marshal to the dispatcher.
            RemotePollServer.Receivers.ListChanged += Receivers_ListChanged;
            ResponseWareServer.GetInstance().ParticipantEventReceived += SessionInfoWindow_ParticipantEventReceived;
            ResponseWareServer.GetInstance().ParticipantConnected += SessionInfoWindow_ParticipantConnected;
            
            // The numeric text boxes raise a routed value-changed event from their behavior; the
            // handlers copy the parsed value straight into the displayed numeric question.
            txtMinimum.AddHandler(TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtMinimum_ValueChanged));
            txtMaximum.AddHandler(TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtMaximum_ValueChanged));
            UpdateConnectionInfo();
        }

        /// <summary>
        /// Refreshes the response count, the live chart and the countdown
        /// </summary>
        private void Timer_Tick(object sender, EventArgs e)
        {
            // Nothing is refreshed until a question has been started at least once.
            if (displayQuestion != null)
            {
                // Responder count is read from the question on every tick, so it keeps counting
                // during a live poll.
                lblResponses.Text = displayQuestion.ResponderCount.ToString();

                if (ControlModule.pollingQuestion != null)
                {
                    // Live charts are redrawn only while polling, only if the chart drawer is open
                    // and only once the per-type delay set by the previous ShowResults call has
                    // passed; with multiple choice this is at most about once per second even
                    // though the timer ticks ten times a second.
                    if (btnChart.IsChecked == true && DateTime.Now > nextChartUpdate)
                        ShowResults(displayQuestion);
                }

                // A zero modifier recomputes the remaining time from countdownEndTime and ends the
                // poll when it reaches zero.
                UpdateCountdown(0);
            }
        }

        #region FUNCTION
        //Builds an image from low-level data.
        static BitmapSource GetImageStream(DrawingImage myImage)
        {
            // Converts a System.Drawing image to a WPF BitmapSource through a GDI bitmap handle:
            // GetHbitmap creates a GDI object that the caller must release, so DeleteObject is
            // called once WPF has copied the pixels.
            var bitmap = new Bitmap(myImage);
            IntPtr bmpPt = bitmap.GetHbitmap();
            BitmapSource bitmapSource =
             System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(
                  bmpPt,
                  IntPtr.Zero,
                  Int32Rect.Empty,
                  BitmapSizeOptions.FromEmptyOptions());

            // Freezing makes the bitmap read-only so WPF can render it without tracking changes
            // and it can be shared across threads.
            bitmapSource.Freeze();

            DraleZaWeb.Utilities.WindowsAPI.DeleteObject(bmpPt);

            return bitmapSource;
        }

        #region Window Events
        /// <summary>
        /// Left-button presses on the window background start a drag, which is the only way to move
        /// the window when it has no title bar.
        /// </summary>
        void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            //Move the window when the user clicks the background
            if (e.ChangedButton == MouseButton.Left)
                this.DragMove();
        }

        /// <summary>
        /// Default position is the top-right corner of the primary work area; saved settings are
        /// applied afterwards so a stored location wins over the default.
        /// </summary>
        private void PositionShowbar()
        {
            Rect workingArea = SystemParameters.WorkArea;

            this.Left = workingArea.Right - this.Width;
            this.Top = workingArea.Top;

            //Restore saved settings
            SystemSettings.RestoreWindowLocation(this);
        }

        /// <summary>
        /// Shifts Left by the change in width so the right edge stays put when the bar grows or
        /// shrinks; for example growing from 300 to 400 wide moves Left 100 pixels to the left.
        /// </summary>
        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            this.Left = this.Left + (e.PreviousSize.Width - e.NewSize.Width);
        }

        /// <summary>
        /// The chart value format is a shared ChartModule setting, so it is reset to this window's
        /// user setting whenever the window loads.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ChartModule.chartValueFormat = UserSettings.ChartValueFormatAW;

            PositionShowbar();
        }

        /// <summary>
        /// Closing first leaves correct-answer mode, which saves pending correctness edits through
        /// the Unchecked handler, then ends any running poll; if ControlModule refuses to end the
        /// session the close is cancelled and the window stays open.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            HideCorrectEditor();
            if (ControlModule.pollingQuestion != null)
                EndPolling();
            if (!ControlModule.EndResponseWare(false))
            {
                e.Cancel = true;
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        #endregion

        /// <summary>
        /// Rounds only the outermost visible edges: a panel gets rounded bottom corners when
        /// nothing is shown below it, and the tab row loses its bottom rounding when any drawer
        /// hangs beneath it.
        /// </summary>
        private void AdjustDrawerCorners()
        {
            Border border = null;
            //adjust the main drawer
            if (ShowBottomDrawer || ShowSessionInfo)
            {
                if (pnlChartDrawer != null)
                    pnlChartDrawer.CornerRadius = new CornerRadius(0, 0, 0, 0);
            }
            else
            {
                if (pnlChartDrawer != null)
                    pnlChartDrawer.CornerRadius = new CornerRadius(0, 0, 8, 8);
            }

            // The info panel is lowest unless the countdown or anonymous panel is showing under
            // it.
            if (ShowBottomDrawer)
            {
                if (pnlInfo != null)
                    pnlInfo.CornerRadius = new CornerRadius(0, 0, 0, 0);
            }
            else
            {
                if (pnlInfo != null)
                    pnlInfo.CornerRadius = new CornerRadius(0, 0, 8, 8);
            }


            //adjust the tabs
            CornerRadius tabRadius;
            // An ActualHeight above 2 pixels counts the chart drawer as open; if it or either
            // lower panel is showing, the tabs only round their top corners.
            if (pnlChartDrawer.ActualHeight > 2.0 || ShowBottomDrawer || ShowSessionInfo)
            {
                pnlIcon.CornerRadius = new CornerRadius(8, 0, 0, 0);
                btnCloseBorder.CornerRadius = new CornerRadius(0, 8, 0, 0);
                tabRadius = new CornerRadius(0, 8, 0, 0);
            }
            else
            {
                pnlIcon.CornerRadius = new CornerRadius(8, 0, 0, 8);
                pnlShowbar.CornerRadius = new CornerRadius(0, 8, 8, 0);
                btnCloseBorder.CornerRadius = new CornerRadius(0, 8, 8, 0);
                tabRadius = new CornerRadius(0, 8, 8, 0);
            }
            pnlShowbar.CornerRadius = tabRadius;

            //the outermost visible tab gets the rounded corner
            if (btnExpand.Visibility == Visibility.Visible)
            {
                // The expand button's rounded border lives in its control template, so it is
                // looked up by name; if the template has no element named border nothing is
                // changed.
                border = (Border)btnExpand.Template.FindName("border", btnExpand);
                if (border != null)
                {
                    border.CornerRadius = tabRadius;
                }
            }
            else
            {
                border = (Border)btnExpand.Template.FindName("border", btnExpand);
                if (border != null)
                {
                    border.CornerRadius = new CornerRadius(0);
                }
                btnCloseBorder.CornerRadius = tabRadius;
            }
        }

        /// <summary>
        /// Opening or closing the chart drawer changes its ActualHeight, which AdjustDrawerCorners
        /// reads, so corners are recomputed on each size change.
        /// </summary>
        private void pnlChartDrawer_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            AdjustDrawerCorners();
        }

        private void pnlInfo_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            AdjustDrawerCorners();
        }
        #endregion

        #region Window code
        /// <summary>
        /// Clears the dialog parent set in the constructor so later dialogs do not attach to a
        /// closed window.
        /// </summary>
        void Window_Closed(object sender, EventArgs e)
        {
            WindowBehavior.SetParentWindow = null;
        }

        /// <summary>
        /// Draws the results for a question: every result view is hidden first, then exactly one
        /// view is chosen by question type, the next allowed live redraw time is set, and a
        /// correct-answer caption is shown when one exists and correct-answer mode is off.
        /// </summary>
        private void ShowResults(TWBaseQuestion question)
        {
            //Reset correct answer display
            lblNoResults.Visibility = Visibility.Collapsed;
            imgChart.Visibility = Visibility.Collapsed;
            grdResults.Visibility = Visibility.Collapsed;
            hotspotCanvas.Visibility = Visibility.Collapsed;
            btnToggleValue.Visibility = Visibility.Collapsed;
            lblCorrectText.Visibility = Visibility.Collapsed;

            // With no question, or no responses once polling is over, only the no-results label
            // shows and the correct-answer button is hidden; during a live poll an empty chart is
            // still drawn.
            if (question == null || ((question.ResponderCount == 0) && !IsPolling))
            {
                lblNoResults.Visibility = Visibility.Visible;
                btnCorrectAnswerMode.Visibility = Visibility.Collapsed;
                return;
            }

            string correctText = string.Empty;
            //Get correct values

            ValvoTia.TWQuestion.Models.TWResults twresult = ((ControlModule.pollingQuestion == question) ? question.LiveResults : question.FinalResults);

            switch (question.QuestionType)
            {
                case ValvoTia.TWQuestion.TWQuestionType.MultipleChoice:
                    {
                        btnToggleValue.Visibility = Visibility.Visible;
                        nextChartUpdate = DateTime.Now.AddMilliseconds(MULTIPLE_CHOICE_LIVE_POLLING_DELAY);
                        // The multiple choice chart is rendered at 780 by 540 and, in
                        // correct-answer mode, is drawn with the correctness markings that clicks
                        // on the chart toggle.
                        imgChart.Source = GetImageStream(ChartModule.CreateResultImage(twresult, question, new Size(780, 540), btnCorrectAnswerMode.IsChecked.GetValueOrDefault()));
                        imgChart.Visibility = Visibility.Visible;
                        break;
                    }
                case ValvoTia.TWQuestion.TWQuestionType.ShortAnswer:
                    {
                        nextChartUpdate = DateTime.Now.AddMilliseconds(DEFAULT_LIVE_POLLING_DELAY);
                        ValvoTia.TWQuestion.TWShortAnswerQuestion saq = (ValvoTia.TWQuestion.TWShortAnswerQuestion)question;

                        // Word-cloud short answers are drawn as an image at 780 by 580; plain
                        // short answers use the results grid, which is the only short-answer view
                        // with the count/percent toggle.
                        if (saq.IsWordcloud)
                        {
                            //Draw short answer question as word cloud
                            imgChart.Source = GetImageStream(ChartModule.CreateWordcloudImage(twresult, question, new Size(780, 580)));
                            imgChart.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            btnToggleValue.Visibility = Visibility.Visible;
                            grdResults.Visibility = Visibility.Visible;
                            grdResults.ShowResults(twresult);
                        }

                        // Keywords are joined with semicolons after the localized caption, for
                        // example two keywords give the caption followed by "red;blue".
                        if (saq.Keywords != null && saq.Keywords.Count > 0)
                            correctText = BelriDex.Translations.CorrectKeywordsX + " " + string.Join(";", saq.Keywords);
                        break;
                    }
                case ValvoTia.TWQuestion.TWQuestionType.NumericResponse:
                    {
                        btnToggleValue.Visibility = Visibility.Visible;
                        nextChartUpdate = DateTime.Now.AddMilliseconds(DEFAULT_LIVE_POLLING_DELAY);
                        ValvoTia.TWQuestion.TWNumericResponseQuestion nrq = (ValvoTia.TWQuestion.TWNumericResponseQuestion)question;

                        grdResults.Visibility = Visibility.Visible;
                        grdResults.ShowResults(twresult);

                        // A set minimum with a different maximum is shown as a range; an equal
                        // maximum, including a null maximum against a set minimum, is treated as a
                        // single correct value. For example 5 and 10 give "5 - 10", while 5 and 5
                        // give just "5".
                        if (nrq.MinimumValue != null)
                        {
                            if (nrq.MaximumValue != nrq.MinimumValue)
                                correctText = BelriDex.Translations.CorrectRangesX + " " + nrq.MinimumValue + " - " + nrq.MaximumValue;
                            else
                                correctText = BelriDex.Translations.CorrectValueX + " " + nrq.MinimumValue;
                        }
                        break;
                    }
                case ValvoTia.TWQuestion.TWQuestionType.HotSpot:
                    {
                        nextChartUpdate = DateTime.Now.AddMilliseconds(MULTIPLE_CHOICE_LIVE_POLLING_DELAY);
                        DrawingImage image = ChartModule.CreateHotspotImage(twresult, (ValvoTia.TWQuestion.Models.TWHotSpotQuestionModel)question.baseModel, btnCorrectAnswerMode.IsChecked.GetValueOrDefault());

                        // In correct-answer mode the hotspot image goes to the editable canvas
                        // along with the stored correct areas so rectangles can be added or
                        // cleared; otherwise it is shown as a plain image.
                        if (btnCorrectAnswerMode.IsChecked.GetValueOrDefault())
                        { 
                            hotspotCanvas.LoadData(image, ((ValvoTia.TWQuestion.TWHotSpotQuestion)displayQuestion).GetCorrectAnswerArea());
                            hotspotCanvas.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            imgChart.Source = GetImageStream(image);
                            imgChart.Visibility = Visibility.Visible;
                        }
                        break;
                    }
                // Unsupported question types only show the no-results label but still set the
                // redraw delay, so they are retried every five seconds while polling.
                default:
                    {
                        nextChartUpdate = DateTime.Now.AddMilliseconds(DEFAULT_LIVE_POLLING_DELAY);
                        lblNoResults.Visibility = Visibility.Visible;
                        break;
                    }
            }

            // The caption is hidden in correct-answer mode because the editor panels show the same
            // information in editable form.
            if (!string.IsNullOrEmpty(correctText) && !btnCorrectAnswerMode.IsChecked.GetValueOrDefault())
            {
                lblCorrectText.Visibility = Visibility.Visible;
                lblCorrectText.Text = correctText;
            }
        }

        /// <summary>
        /// Opens the editor panel that fits the question type and fills it from resultQuestion, so
        /// it must run after resultQuestion has been fetched; multiple choice has no panel because
        /// its answers are toggled by clicking the chart.
        /// </summary>
        private void ShowCorrectAnswerMode(TWBaseQuestion question)
        {
            if (question == null || ((question.ResponderCount == 0) && !IsPolling))
            {
                lblNoResults.Visibility = Visibility.Visible;
                return;
            }
            switch (question.QuestionType)
            {
                case ValvoTia.TWQuestion.TWQuestionType.MultipleChoice:
                    break;
                case ValvoTia.TWQuestion.TWQuestionType.ShortAnswer:
                    pnlCorrectData.Visibility = Visibility.Visible;
                    pnlShortAnswer.Visibility = Visibility.Visible;
                    // Only the first stored keyword is loaded into the single keyword box;
                    // SetAnswerCorrectness later replaces the whole list with that one value.
                    if (resultQuestion.ShortAnswer.keywords != null && resultQuestion.ShortAnswer.keywords.Count > 0)
                        txtKeyword.Text = resultQuestion.ShortAnswer.keywords[0];
                    else
                        txtKeyword.Text = String.Empty;

                    break;
                case ValvoTia.TWQuestion.TWQuestionType.NumericResponse:
                    pnlCorrectData.Visibility = Visibility.Visible;
                    pnlNumeric.Visibility = Visibility.Visible;

                    ValvoTia.TWQuestion.TWNumericResponseQuestion nrq = (ValvoTia.TWQuestion.TWNumericResponseQuestion)question;

                    // With no stored minimum the editor starts empty in single-value mode; a
                    // stored maximum that differs from the minimum switches to range mode,
                    // otherwise single-value mode.
                    if (resultQuestion.Numeric.minimumValue == null)
                    {
                        txtMinimum.Text = string.Empty;
                        optValue.IsChecked = true;
                    }
                    else
                    {
                        txtMinimum.Text = (resultQuestion.Numeric.minimumValue.GetValueOrDefault()).ToString();
                        if (resultQuestion.Numeric.maximumValue != null && resultQuestion.Numeric.maximumValue != resultQuestion.Numeric.minimumValue)
                        {
                            txtMaximum.Text = (resultQuestion.Numeric.maximumValue.GetValueOrDefault()).ToString();
                            optRange.IsChecked = true;
                        }
                        else
                            optValue.IsChecked = true;
                    }
                    break;
                case ValvoTia.TWQuestion.TWQuestionType.HotSpot:
                    pnlCorrectData.Visibility = Visibility.Visible;
                    pnlHotSpot.Visibility = Visibility.Visible;
                    break;
            }
        }

        /// <summary>
        /// Starts a poll with the given question, or a default single-response question using the
        /// configured answer count; correct-answer mode is closed first so its edits are saved
        /// against the previous question before displayQuestion is replaced.
        /// </summary>
        public void StartPolling(TWQuestionModel newQuestion = null)
        {
            HideCorrectEditor();
            if (newQuestion == null)//Start the default question
                newQuestion = MakeSingleResponseQuestion(UserSettings.DefaultAnswerChoicesAW);

            // ControlModule returns the runtime question for the model, and that object is what
            // the timer, charts and correctness editor use from now on.
            displayQuestion = ControlModule.StartPolling(newQuestion);

            ChartModule.chartValueFormat = UserSettings.ChartValueFormatAW;

            // Setting the next update to now lets the next timer tick draw the first live chart
            // straight away.
            nextChartUpdate = DateTime.Now;

            // Anonymous mode cannot be toggled while a question is running; EndPolling enables it
            // again.
            mnuAnonymous.IsEnabled = false;

            // A visible countdown panel restarts the countdown for every new poll from the current
            // countdownTime.
            if (pnlCountdown.Visibility == Visibility.Visible)
                StartCountdown();

            // AFTER_POLLING hides the chart during the poll and DURING_POLLING shows it; any other
            // setting leaves the chart toggle as the user set it.
            if (UserSettings.ResultsDisplayAW == TWResultDisplay.AFTER_POLLING)
            {
                btnChart.IsChecked = false;
            }
            else if (UserSettings.ResultsDisplayAW == TWResultDisplay.DURING_POLLING)
            {
                btnChart.IsChecked = true;
            }


            questionIndex++;

            AdjustDrawerCorners();
            NotifyPropertyChanged("IsPolling");
            NotifyPropertyChanged("IsNotPolling");
        }

        /// <summary>
        /// Ends the running poll through ControlModule, shows the final responder count and
        /// results, offers the correct-answer editor and resets the countdown to the configured
        /// length.
        /// </summary>
        public void EndPolling()
        {
            //finish the question and get the final results
            TWBaseQuestion EndedQuestion = ControlModule.EndPolling();
            lblResponses.Text = EndedQuestion.FinalResults.responderCount.ToString();

            // If the chart is already open it is redrawn with final results; with the
            // after-polling setting a closed chart is opened, and checking the button also fires
            // btnChart_Checked.
            if (btnChart.IsChecked == true)
            {
                ShowResults(displayQuestion);
            }
            else if (UserSettings.ResultsDisplayAW == TWResultDisplay.AFTER_POLLING)
            {
                btnChart.IsChecked = true;
                ShowResults(displayQuestion);
            }


            ShowCorrectEditor();

            mnuAnonymous.IsEnabled = true;
            // The countdown is stopped and reset here so a countdown reaching zero, which calls
            // EndPolling, leaves the timer at the full configured length for the next poll.
            isCountdownActive = false;
            countdownTime = UserSettings.CountdownTimeAW;

            if (pnlCountdown.Visibility == Visibility.Visible)
                ShowCountdownTimer();

            AdjustDrawerCorners();
            NotifyPropertyChanged("IsPolling");
            NotifyPropertyChanged("IsNotPolling");
        }

        /// <summary>
        /// Builds a single-response multiple choice question with answerCount answers lettered from
        /// A; for example 4 gives A, B, C and D. Zero gives a question with no answers, which the
        /// True/False menu relies on.
        /// </summary>
        TWQuestionModel MakeSingleResponseQuestion(int answerCount)
        {
            TWMultipleChoiceQuestionModel question = new TWMultipleChoiceQuestionModel();
            question.questiontext = string.Format(BelriDex.Translations.QuestionX, string.Empty, questionIndex);
            for(int i = 0; i < answerCount; i++)
            {
                // The answer letter is computed from the loop index, so counts above 26 would run
                // past Z; the menu offers 2 to 10.
                question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer(string.Format(BelriDex.Translations.AnswerX, null, (char)(('A') + i))));
            }

            if (UserSettings.SendScreenshotToParticipantsAW)
                TakeScreenShot(question);

            return question;
        }

        /// <summary>
        /// Same as the single-response builder but sets the response limit to the number of
        /// answers, so participants may pick every answer.
        /// </summary>
        TWQuestionModel MakeMultipleResponseQuestion(int answerCount)
        {
            TWMultipleChoiceQuestionModel question = new TWMultipleChoiceQuestionModel();
            question.questiontext = string.Format(BelriDex.Translations.QuestionX, string.Empty, questionIndex);
            // The limit equals the answer count, so with 3 answers a participant may choose up to
            // all 3.
            question.responselimit = answerCount;
            for (int i = 0; i < answerCount; i++)
            {
                question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer(string.Format(BelriDex.Translations.AnswerX, null, (char)(('A') + i))));
            }

            if (UserSettings.SendScreenshotToParticipantsAW)
                TakeScreenShot(question);

            return question;
        }

        TWQuestionModel MakeShortAnswerQuestion()
        {
            TWShortAnswerQuestionModel question = new TWShortAnswerQuestionModel();
            question.questiontext = string.Format(BelriDex.Translations.QuestionX, string.Empty, questionIndex);
            if (UserSettings.SendScreenshotToParticipantsAW)
                TakeScreenShot(question);

            return question;
        }

        TWQuestionModel MakeWordcloudQuestion()
        {
            TWShortAnswerQuestionModel question = new TWShortAnswerQuestionModel();
            // The word-cloud flag is stored as the string "True"; ShowResults then draws such
            // questions as a word cloud instead of a grid.
            question.wordcloud = "True";
            question.questiontext = string.Format(BelriDex.Translations.QuestionX, string.Empty, questionIndex);

            if (UserSettings.SendScreenshotToParticipantsAW)
                TakeScreenShot(question);

            return question;
        }

        /// <summary>
        /// Captures the working area of the screen that holds this window, scales it down to fit
        /// the hotspot size limits, stores it as JPEG bytes in the question and returns the scaled
        /// image.
        /// </summary>
        DrawingImage TakeScreenShot(TWQuestionModel newQuestion)
        {
            // The window is minimized during the capture so the bar itself does not appear in the
            // screenshot, then restored once the image is taken.
            WindowState = WindowState.Minimized;
            System.Drawing.Rectangle s = Screen.FromRectangle(new System.Drawing.Rectangle((int)Left, (int)Top, (int)Width, (int)Height)).WorkingArea;
            DrawingImage image = new Bitmap(s.Width, s.Height);
            // Taking the smaller of the width and height ratios scales both axes equally so
            // neither limit is exceeded and the aspect ratio is kept.
            float ratio = Math.Min((float)TWHotSpotQuestion.MAX_HOTSPOT_WIDTH / (float)s.Width, (float)TWHotSpotQuestion.MAX_HOTSPOT_HEIGHT / (float)s.Height);

            System.Drawing.Graphics.FromImage(image).CopyFromScreen(s.Left, s.Top, 0, 0, s.Size);
            image = DrawingCommon.ScaleImage(ref image, new SizeF(ratio, ratio));
            WindowState = WindowState.Normal;

            //Convert the image to a byte array so we can store and reuse it later.
            using (var m = new MemoryStream())
            {
                var jpgInfo = ImageCodecInfo.GetImageEncoders().FirstOrDefault(x => x.FormatID == ImageFormat.Jpeg.Guid);
                var p = new EncoderParameters(1);
                // JPEG quality 80 on a 0 to 100 scale keeps the image data sent with the question
                // smaller than lossless encoding.
                p.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 80L);
                image.Save(m, jpgInfo, p);
                newQuestion.imageData = m.GetBuffer();
            }

            return image;
        }

        /// <summary>
        /// Hotspot questions always take a screenshot, regardless of the screenshot setting,
        /// because the captured image is the surface participants click on; it is also stored in
        /// ChartModule for drawing results.
        /// </summary>
        TWQuestionModel MakeHotspotQuestion()
        {
            TWHotSpotQuestionModel question = new TWHotSpotQuestionModel();
            question.questiontext = string.Format(BelriDex.Translations.QuestionX, string.Empty, questionIndex);

            ChartModule.hotspotImage = TakeScreenShot(question);

            return question;
        }

        TWQuestionModel MakeNumericResponseQuestion()
        {
            TWNumericResponseQuestionModel question = new TWNumericResponseQuestionModel();
            question.questiontext = string.Format(BelriDex.Translations.QuestionX, string.Empty, questionIndex);
            if (UserSettings.SendScreenshotToParticipantsAW)
                TakeScreenShot(question);

            return question;
        }

        #endregion

        #region Toolbar
        #region play/ stop button
        /// <summary>
        /// The single play button toggles polling: it starts the default question when idle and
        /// ends the running poll otherwise.
        /// </summary>
        private void btnPlay_Click(object sender, RoutedEventArgs e)
        {
            if (ControlModule.pollingQuestion == null)
            {
                StartPolling();
            }
            else
            {
                EndPolling();
            }
        }

        private void mnuMultipleResponse_Clicked(object sender, RoutedEventArgs e)
        {
            MenuItem menu = (MenuItem)sender;
            // The answer count comes from the menu item's name suffix, for example
            // mnuMultipleResponse7 gives 7; a name without a numeric suffix starts nothing.
            var parsed = int.TryParse(menu.Name.Replace("mnuMultipleResponse",""), out int answerCount);

            if (parsed)
            {
                StartPolling(MakeMultipleResponseQuestion(answerCount));
            }
        }

        private void mnuSingleResponse_Clicked(object sender, RoutedEventArgs e)
        {
            MenuItem menu = (MenuItem)sender;
            var parsed = int.TryParse(menu.Name.Replace("mnuSingleResponse", ""), out int answerCount);

            if (parsed)
            {
                StartPolling(MakeSingleResponseQuestion(answerCount));
            }
        }

        private void mnuTrueFalse_Click(object sender, RoutedEventArgs e)
        {
            // Starts from a zero-answer single-response question and adds two fixed answer texts.
            TWMultipleChoiceQuestionModel question = (TWMultipleChoiceQuestionModel)MakeSingleResponseQuestion(0);
            question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer("True"));
            question.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer("False"));
            StartPolling(question);
        }

        private void mnuShortAnswer_Click(object sender, RoutedEventArgs e)
        {
            StartPolling(MakeShortAnswerQuestion());
        }

        private void mnuWordcloud_Click(object sender, RoutedEventArgs e)
        {
            StartPolling(MakeWordcloudQuestion());
        }

        /// <summary>
        /// Starts the hotspot poll from a one-shot timer 150 ms after the click instead of inside
        /// the click handler; the tick handler stops the timer after its first run.
        /// </summary>
        private void mnuHotspot_Click(object sender, RoutedEventArgs e)
        {
            DispatcherTimer timer = new DispatcherTimer(DispatcherPriority.Send);
            timer.Tick += (s, args) =>
            {
                StartPolling(MakeHotspotQuestion());
                ((DispatcherTimer)s).Stop();
            };
            timer.Interval = TimeSpan.FromMilliseconds(150);
            timer.Start();
        }

        private void mnuNumeric_Click(object sender, RoutedEventArgs e)
        {
            StartPolling(MakeNumericResponseQuestion());
        }

        /// <summary>
        /// Opens the question-type menu anchored under the button on a normal left click.
        /// </summary>
        private void btnPlayMore_Click(object sender, RoutedEventArgs e)
        {
            btnPlayMore.ContextMenu.PlacementTarget = btnPlayMore;
            btnPlayMore.ContextMenu.IsOpen = true;
        }

        private void btnMore_Click(object sender, RoutedEventArgs e)
        {
            btnMore.ContextMenu.IsOpen = true;
        }
        #endregion
        #endregion

        #region Countdown code
        /// <summary>
        /// Updates the countdown timer by the specified number of seconds
        /// </summary>
        private void UpdateCountdown(int modifier = 0)
        {
            if (isCountdownActive)
            {
                countdownEndTime = countdownEndTime.AddSeconds(modifier);
                // Rounding up keeps a part second on screen, for example 4.2 seconds left shows as
                // 5 and zero is only reached once the end time has passed.
                countdownTime = (int)Math.Ceiling((countdownEndTime - DateTime.Now).TotalSeconds);
                TWAnalytics.CountdownModified();
            }
            else
            {
                countdownTime = countdownTime + modifier;
            }

            //handle the countdown reaching zero
            if (countdownTime <= 0)
            {
                countdownTime = 0;
                if (ControlModule.pollingQuestion != null && isCountdownActive)
                    EndPolling();
            }

            // Displayed as minutes and two-digit seconds, for example 75 seconds shows 1:15.
            TimeSpan time = new TimeSpan(0, 0, countdownTime);
            this.txtCountdownTime.Text = time.Minutes + ":" + time.Seconds.ToString("00");
        }

        /// <summary>
        /// Updates the elements that show whether countdown timer is currently showing
        /// </summary>
        private void ShowCountdownTimer()
        {
            if (ControlModule.pollingQuestion == null)
            {
                btnPauseCountdown.IsEnabled = false;
                btnStartCountdown.IsEnabled = false;
            }
            else
            {
                btnPauseCountdown.IsEnabled = true;
                btnStartCountdown.IsEnabled = true;
            }
            if (isCountdownActive)
            {
                btnPauseCountdown.Visibility = Visibility.Visible;
                btnStartCountdown.Visibility = Visibility.Collapsed;
            }
            else
            {
                btnPauseCountdown.Visibility = Visibility.Collapsed;
                btnStartCountdown.Visibility = Visibility.Visible;
            }

            UpdateCountdown(0);
            mnuCountdown.Header = BelriDex.Translations.HideCountdownTimer;
            pnlCountdown.Visibility = Visibility.Visible;

            NotifyPropertyChanged("ShowBottomDrawer");
        }

        /// <summary>
        /// Updates the elements that show whether countdown timer is not showing
        /// </summary>
        private void HideCountdownTimer()
        {
            isCountdownActive = false;
            pnlCountdown.Visibility = Visibility.Collapsed;
            mnuCountdown.Header = BelriDex.Translations.ShowCountdownTimer;

            NotifyPropertyChanged("ShowBottomDrawer");
        }

        /// <summary>
        /// Starts the countdown timer from the current time
        /// </summary>
        private void StartCountdown()
        {
            countdownEndTime = DateTime.Now.AddSeconds(countdownTime);
            isCountdownActive = ControlModule.pollingQuestion != null;
            this.ShowCountdownTimer();
        }
        #endregion

        #region Countdown
        #region Countdown event handlers
        /// <summary>
        /// Adding or removing time works whether or not the countdown is running; removing time can
        /// end the poll at once if it reaches zero.
        /// </summary>
        private void btnRemoveCountdownTime_Click(object sender, RoutedEventArgs e)
        {
            UpdateCountdown(-5);
        }

        private void btnAddCountdownTime_Click(object sender, RoutedEventArgs e)
        {
            UpdateCountdown(5);
        }

        private void btnStartCountdown_Click(object sender, RoutedEventArgs e)
        {
            StartCountdown();
        }

        /// <summary>
        /// Pausing keeps the remaining seconds in countdownTime, and StartCountdown later resumes
        /// from that value with a new end time.
        /// </summary>
        private void btnPauseCountdown_Click(object sender, RoutedEventArgs e)
        {
            isCountdownActive = false;
            this.ShowCountdownTimer();
        }
        #endregion
        #endregion

        #region Menu eventhandlers
        void mnuSettings_Click(object sender, RoutedEventArgs e)
        {
            BelriDex.Dialogs.SettingsWindow window = new BelriDex.Dialogs.SettingsWindow(false, true);
            window.ShowDialog();
        }

        void mnuFeedback_Click(object sender, RoutedEventArgs e)
        {
            Process.Start("https://feedback.example/");
        }

        /// <summary>
        /// Shows/hides the countdown timer
        /// </summary>
        void mnuCountdown_Click(object sender, RoutedEventArgs e)
        {
            if (pnlCountdown.Visibility == Visibility.Visible)
            {
                this.HideCountdownTimer();
            }
            else
            {
                countdownTime = UserSettings.CountdownTimeAW;
                countdownEndTime = DateTime.Now.AddSeconds(countdownTime);

                this.StartCountdown();
            }
        }

        /// <summary>
        /// Toggles anonymous mode
        /// </summary>
        void mnuAnonymous_Click(object sender, RoutedEventArgs e)
        {
            ControlModule.isAnonymous = !ControlModule.isAnonymous;
            if (ControlModule.isAnonymous)
            {
                mnuAnonymous.Header = BelriDex.Translations.DisableAnonymous;
                pnlAnonymous.Visibility = Visibility.Visible;
            }
            else
            {
                mnuAnonymous.Header = BelriDex.Translations.EnableAnonymous;
                pnlAnonymous.Visibility = Visibility.Collapsed;
            }

            NotifyPropertyChanged("ShowBottomDrawer");
        }

        /// <summary>
        /// Toggles the session info panel and raises ShowSessionInfo so bound elements and corners
        /// follow.
        /// </summary>
        void mnuSessionInfo_Click(object sender, RoutedEventArgs e)
        {
            if (pnlSessionInfo.Visibility == Visibility.Visible)
            {
                mnuSessionInfo.Header = BelriDex.Translations.ShowSessionInfo;
                pnlSessionInfo.Visibility = Visibility.Collapsed;
                NotifyPropertyChanged("ShowSessionInfo");
            }
            else
            {
                mnuSessionInfo.Header = BelriDex.Translations.HideSessionInfo;
                pnlSessionInfo.Visibility = Visibility.Visible;
                NotifyPropertyChanged("ShowSessionInfo");
            }
        }
        #endregion

        #region Other button eventhandlers
        /// <summary>
        /// Collapses the bar to just the expand tab and the responder count; unchecking the chart
        /// and correct-answer mode also triggers their Unchecked handlers, so pending correctness
        /// edits are saved.
        /// </summary>
        void btnCollapse_Click(object sender, RoutedEventArgs e)
        {
            btnChart.IsChecked = false;

            btnExpand.Visibility = Visibility.Visible;
            btnCollapse.Visibility = Visibility.Collapsed;
            btnChart.Visibility = Visibility.Collapsed;
            btnClose.Visibility = Visibility.Collapsed;
            btnMore.Visibility = Visibility.Collapsed;
            btnPlayMore.Visibility = Visibility.Collapsed;
            lblPlayText.Visibility = Visibility.Collapsed;
            btnStopMore.Visibility = Visibility.Collapsed;
            lblStopText.Visibility = Visibility.Collapsed;
            pnlChartDrawer.Visibility = Visibility.Collapsed;
            pnlInfo.Visibility = Visibility.Collapsed;
            lblResponsesText.Visibility = Visibility.Collapsed;
            // Centers the responder count in a 50 pixel tall bar; for example a 20 pixel tall
            // label gets a 15 pixel margin on each side.
            lblResponses.Margin = new Thickness((50d - lblResponses.ActualHeight) / 2);
            lblAnonymousText.Visibility = Visibility.Collapsed;

            AdjustDrawerCorners();

            btnCorrectAnswerMode.IsChecked = false;
        }
        void btnExpand_Click(object sender, RoutedEventArgs e)
        {
            btnExpand.Visibility = Visibility.Collapsed;
            btnCollapse.Visibility = Visibility.Visible;
            btnChart.Visibility = Visibility.Visible;
            btnClose.Visibility = Visibility.Visible;
            btnPlayMore.Visibility = Visibility.Visible;
            btnMore.Visibility = Visibility.Visible;
            lblPlayText.Visibility = Visibility.Visible;
            btnStopMore.Visibility = Visibility.Visible;
            lblStopText.Visibility = Visibility.Visible;
            pnlChartDrawer.Visibility = Visibility.Visible;
            pnlInfo.Visibility = Visibility.Visible;
            lblResponsesText.Visibility = Visibility.Visible;
            lblResponses.Margin = new Thickness(0);
            lblAnonymousText.Visibility = Visibility.Visible;
            
            AdjustDrawerCorners();
        }

        /// <summary>
        /// Closing the chart also leaves correct-answer mode, whose Unchecked handler saves any
        /// edits.
        /// </summary>
        void btnChart_Unchecked(object sender, RoutedEventArgs e)
        {
            btnCorrectAnswerMode.IsChecked = false;
        }

        void btnChart_Checked(object sender, RoutedEventArgs e)
        {
            this.ShowResults(this.displayQuestion);
        }
        #endregion
        #endregion

        #region Info Display code
        /// <summary>
        /// Participant messages are handed to the window's dispatcher with BeginInvoke so the label
        /// updates run on the window's thread.
        /// </summary>
        private void SessionInfoWindow_ParticipantConnected(ParticipantConnectedMessage message)
        {
            this.Dispatcher.BeginInvoke(new Action(UpdateConnectionInfo));
        }

        private void SessionInfoWindow_ParticipantEventReceived(RWParticipantEventInfo newEvent)
        {
            this.Dispatcher.BeginInvoke(new Action(UpdateConnectionInfo));
        }

        /// <summary>
        /// List changes call the update directly, on the thread that raises the ListChanged event.
        /// </summary>
        private void Receivers_ListChanged(object sender, System.ComponentModel.ListChangedEventArgs e)
        {
            UpdateConnectionInfo();
        }
        #endregion

        #region Info event handlers
        /// <summary>
        /// Shows the session ID and participant count when connected, plus a comma-separated list
        /// of receiver channels when receivers exist; when not connected only a not-connected label
        /// is shown and the channel row is hidden.
        /// </summary>
        public void UpdateConnectionInfo()
        {
            if (ResponseWareServer.GetInstance().IsConnected)
            {
                this.lblSessionId.Text = string.Format(BelriDex.Translations.SessionIdX, string.Empty, ResponseWareServer.GetInstance().SessionId);
                this.lblActiveParticipants.Text = ResponseWareServer.GetInstance().ParticipantCount.ToString();

                if (RemotePollServer.IsConnected && RemotePollServer.Receivers.Count > 0)
                {
                    string theme = string.Empty;
                    // Builds the channel list with separators only between items, for example
                    // channels 11 and 42 give "11, 42".
                    foreach (ReceiverModel receiver in RemotePollServer.Receivers)
                    {
                        if (theme == string.Empty)
                        {
                            theme = theme + receiver.channel;
                        }
                        else
                        {
                            theme = theme + ", " + receiver.channel;
                        }
                    }
                    this.lblChannels.Text = theme;
                    this.pnlChannels.Visibility = Visibility.Visible;
                }
                else
                {
                    this.pnlChannels.Visibility = Visibility.Collapsed;
                }
            }
            else
            {
                this.lblSessionId.Text = BelriDex.Translations.NotConnected;
                this.pnlChannels.Visibility = Visibility.Collapsed;
            }
        }
        #endregion

        #region ResultsGrid
        /// <summary>
        /// Fetches the server copy of the current question, then redraws in correct-answer style
        /// and opens the matching editor; any failure clears the fetched copy and unchecks the
        /// button, so the Unchecked handler runs without saving.
        /// </summary>
        private void btnCorrectAnswerMode_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                resultQuestion = ResultsServer.Instance.GetSessionQuestion(ControlModule.resultsSessionId, ResponseWareServer.GetInstance().CurrentQuestionId);
                ShowResults(this.displayQuestion);
                ShowCorrectAnswerMode(this.displayQuestion);
            }
            catch (Exception)
            {
                resultQuestion = null;
                btnCorrectAnswerMode.IsChecked = false;
            }
        }

        /// <summary>
        /// Leaving correct-answer mode saves edits only if a server copy was fetched, then clears
        /// the hover highlight and copy, closes every editor panel and redraws the normal chart.
        /// </summary>
        private void btnCorrectAnswerMode_Unchecked(object sender, RoutedEventArgs e)
        {
            if(resultQuestion != null)
                SetAnswerCorrectness(this.displayQuestion);
            hoveredAnswer = null;
            resultQuestion = null;
            pnlCorrectData.Visibility = Visibility.Collapsed;
            pnlNumeric.Visibility = Visibility.Collapsed;
            pnlHotSpot.Visibility = Visibility.Collapsed;
            pnlShortAnswer.Visibility = Visibility.Collapsed;

            ShowResults(this.displayQuestion);
        }

        /// <summary>
        /// Copies the presenter's correctness choices between the local question and
        /// resultQuestion, applies the configured points, and sends the edited question to the
        /// results server by type; any exception, including a missing resultQuestion, is reported
        /// in a message box instead of being thrown.
        /// </summary>
        private void SetAnswerCorrectness(TWBaseQuestion question)
        {
            try
            {
                switch (question.QuestionType)
                {
                    case TWQuestionType.MultipleChoice:
                        ValvoTia.TWQuestion.TWMultipleChoiceQuestion mcq = (ValvoTia.TWQuestion.TWMultipleChoiceQuestion)question;
                        // Correctness is matched by index, so the local answers and the server
                        // copy must list the same answers in the same order.
                        for (int i = 0; i < mcq.answers.Count; i++)
                        {
                            mcq.answers[i].valuetype = ((resultQuestion).MultipleChoice.answers[i].isCorrect) ? ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Correct : ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Incorrect;
                        }
                        break;
                    case TWQuestionType.ShortAnswer:
                        ValvoTia.TWQuestion.TWShortAnswerQuestion saq = (ValvoTia.TWQuestion.TWShortAnswerQuestion)question;
                        // Only one keyword is kept, taken from the text box with surrounding
                        // spaces removed; an empty box clears the keywords on both copies.
                        string answers = txtKeyword.Text.Trim();
                        if (!String.IsNullOrEmpty(answers))
                        {
                            (resultQuestion).ShortAnswer.keywords = new List<string>();
                            (resultQuestion).ShortAnswer.keywords.Add(answers);
                            saq.Keywords = (resultQuestion).ShortAnswer.keywords;
                        }
                        else
                        {
                            (resultQuestion).ShortAnswer.keywords = null;
                            saq.Keywords = null;
                        }
                        break;
                    case TWQuestionType.NumericResponse:
                        ValvoTia.TWQuestion.TWNumericResponseQuestion nrq = (ValvoTia.TWQuestion.TWNumericResponseQuestion)question;
                        
                        // The local min and max, kept current by the numeric text boxes, are
                        // written into the server copy; adjustCorrectValues then sets its minimum
                        // and maximum, which are copied back so both sides show the same values.
                        if ((resultQuestion).Numeric.correctValue == null)
                            (resultQuestion).Numeric.correctValue = new NumericCorrectValue();
                        (resultQuestion).Numeric.correctValue.min = nrq.MinimumValue;
                        (resultQuestion).Numeric.correctValue.max = nrq.MaximumValue;
                        
                        (resultQuestion).Numeric.adjustCorrectValues();

                        nrq.MinimumValue = (resultQuestion).Numeric.minimumValue;
                        nrq.MaximumValue = (resultQuestion).Numeric.maximumValue;
                        break;
                    case TWQuestionType.HotSpot:
                        ValvoTia.TWQuestion.TWHotSpotQuestion hsq = (ValvoTia.TWQuestion.TWHotSpotQuestion)question;

                        // Every drawn rectangle becomes a correct-answer rectangle from its
                        // top-left and bottom-right points; with no shapes the server list is
                        // cleared, and the canvas areas are applied to the local question in both
                        // cases.
                        if (hotspotCanvas.Areas.shapes.Count > 0)
                        {
                            resultQuestion.HotSpot.correctAnswerRectangles = new List<CorrectAnswerRectangles>();
                            foreach (var shape in hotspotCanvas.Areas.shapes)
                            {
                                CorrectAnswerRectangles correctAnswerRectangle = new CorrectAnswerRectangles();
                                correctAnswerRectangle.topLeft = new HotSpotPoint(shape.topLeft);
                                correctAnswerRectangle.bottomRight = new HotSpotPoint(shape.bottomRight);
                                resultQuestion.HotSpot.correctAnswerRectangles.Add(correctAnswerRectangle);
                            }
                            hsq.SetCorrectAnswerArea(hotspotCanvas.Areas);
                        }
                        else
                        {
                            resultQuestion.HotSpot.correctAnswerRectangles = null;
                            hsq.SetCorrectAnswerArea(hotspotCanvas.Areas);
                        }
                        break;
                }
                // Points are applied to the server copy first and then copied to the local
                // question, with a null result treated as zero.
                resultQuestion.SetPoints(UserSettings.CorrectPointsAW);
                question.Points = resultQuestion.points.GetValueOrDefault();
                switch (question.QuestionType)
                {
                    case TWQuestionType.MultipleChoice:
                        ResultsServer.Instance.EditMultipleChoiceQuestion(ControlModule.resultsSessionId, resultQuestion.MultipleChoice);
                        break;
                    case TWQuestionType.ShortAnswer:
                        ResultsServer.Instance.EditShortAnswerQuestion(ControlModule.resultsSessionId, resultQuestion.ShortAnswer);
                        break;
                    case TWQuestionType.NumericResponse:
                        ResultsServer.Instance.EditNumericResponseQuestion(ControlModule.resultsSessionId, resultQuestion.Numeric);
                        break;
                    case TWQuestionType.HotSpot:
                        ResultsServer.Instance.EditHotSpotQuestion(ControlModule.resultsSessionId, resultQuestion.HotSpot);
                        break;
                }
            }
            catch (Exception)
            {
                MessageBoxWindow.ShowMessage(BelriDex.Translations.SetCorrectMessage, BelriDex.Translations.SetCorrectFailed);
            }

        }
        #endregion

        #region NumericCorrect
        /// <summary>
        /// The two options act as a radio pair: single-value mode hides the maximum box and its
        /// separator label.
        /// </summary>
        private void optValue_Checked(object sender, RoutedEventArgs e)
        {
            optRange.IsChecked = false;
            txtMaximum.Visibility = Visibility.Collapsed;
            lblTo.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Range mode starts with the maximum equal to the minimum, so the range is zero-width
        /// until the maximum is edited.
        /// </summary>
        private void optRange_Checked(object sender, RoutedEventArgs e)
        {
            optValue.IsChecked = false;
            txtMaximum.Text = txtMinimum.Text;
            txtMaximum.Visibility = Visibility.Visible;
            lblTo.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// The behavior passes the parsed number as OriginalSource; anything that is not a double,
        /// such as an empty box, sets the minimum to null.
        /// </summary>
        private void txtMinimum_ValueChanged(object sender, RoutedEventArgs e)
        {
            ((TWNumericResponseQuestion)displayQuestion).MinimumValue = e.OriginalSource is double ? (double?)e.OriginalSource : null;
        }


        /// <summary>
        /// Same as the minimum handler; a non-double source clears the maximum.
        /// </summary>
        private void txtMaximum_ValueChanged(object sender, RoutedEventArgs e)
        {
            ((TWNumericResponseQuestion)displayQuestion).MaximumValue = e.OriginalSource is double ? (double?)e.OriginalSource : null;
        }
        #endregion

        #region Hotspot
        /// <summary>
        /// In correct-answer mode a click on a hovered multiple choice answer flips its
        /// correctness; answers still without a value become Incorrect first, so once any answer is
        /// marked each one has an explicit state.
        /// </summary>
        private void imgChart_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (btnCorrectAnswerMode.IsChecked == true && _hoverAnswer != null)
            {
                TWMultipleChoiceQuestion mcq = (TWMultipleChoiceQuestion)displayQuestion;
                int i = 0;
                foreach (var ans in mcq.answers)
                {
                    if (ans.valuetype == ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.NoValue)
                    {
                        ans.valuetype = ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Incorrect;
                    }
                    if (ans.guid == _hoverAnswer.guid)
                    {
                        // The flip is based on the correctness stored with the hovered chart
                        // result, so a correct answer becomes Incorrect and any other becomes
                        // Correct.
                        ans.valuetype = _hoverAnswer.isCorrect ? ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Incorrect : ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Correct;
                    }

                    // The server copy is updated by the same index so the later save in
                    // SetAnswerCorrectness sends the choices made here.
                    resultQuestion.MultipleChoice.answers[i].isCorrect = (ans.valuetype == TWQuestionModel.TTValueType.Correct);
                    i++;
                }
                // Results are recalculated before the redraw so the chart reflects the new correct
                // answers.
                displayQuestion.RecalculateResults();

                ShowResults(this.displayQuestion);
            }
        }
        
        private void imgChart_MouseMove(object sender, MouseEventArgs e)
        {
            if (btnCorrectAnswerMode.IsChecked == true)
            {
                // The mouse position is turned into fractions of the image size, since chart hit
                // areas are stored in that form; for example x 195 on a 390-pixel-wide image gives
                // 0.5.
                var p = e.GetPosition(imgChart);
                TTChartResult answer = ChartModule.FindResultAtPoint(new PointF((float)(p.X / imgChart.ActualWidth), (float)(p.Y / imgChart.ActualHeight)));

                hoveredAnswer = answer;
            }
        }
        /// <summary>
        /// Stores the hovered result but redraws the highlight only when it really changes: a
        /// switch between null and a result, a different correctness, or a different answer box;
        /// moving within the same box does nothing.
        /// </summary>
        TTChartResult hoveredAnswer
        {
            set
            {
                if (_hoverAnswer == null && value == null)
                    return;
                if (_hoverAnswer == null && value != null)
                    _hoverAnswer = value;
                else if (_hoverAnswer != null && value == null)
                    _hoverAnswer = value;
                else if (_hoverAnswer.isCorrect != value.isCorrect)
                    _hoverAnswer = value;
                else if (_hoverAnswer.answerBox != value.answerBox)
                    _hoverAnswer = value;
                else
                    return;

                DrawCorrectPossibility();
            }
        }

        /// <summary>
        /// Positions the highlight rectangle over the hovered answer by scaling its fractional box
        /// back to pixels; for example a left of 0.25 on a 400-pixel-wide image gives a 100-pixel
        /// left margin.
        /// </summary>
        private void DrawCorrectPossibility()
        {
            if (_hoverAnswer == null)
            {
                rectCorrectArea.Visibility = Visibility.Collapsed;
                return;
            }

            Thickness margin = new Thickness(_hoverAnswer.answerBox.Value.Left * imgChart.ActualWidth,
                _hoverAnswer.answerBox.Value.Top * imgChart.ActualHeight, 0, 0);
            rectCorrectArea.Margin = margin;
            rectCorrectArea.Width = _hoverAnswer.answerBox.Value.Width * imgChart.ActualWidth;
            rectCorrectArea.Height = _hoverAnswer.answerBox.Value.Height * imgChart.ActualHeight;
            rectCorrectArea.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Leaving the window clears the hover so no highlight is left behind.
        /// </summary>
        private void Window_MouseLeave(object sender, MouseEventArgs e)
        {
            hoveredAnswer = null;
        }

        /// <summary>
        /// Switches the shared chart format between percent and count and redraws; StartPolling and
        /// Window_Loaded reset it to the saved setting.
        /// </summary>
        private void btnToggleValue_Click(object sender, RoutedEventArgs e)
        {
            if (ChartModule.chartValueFormat == ChartValueFormat.PERCENT)
            {
                ChartModule.chartValueFormat = ChartValueFormat.COUNT;
            }
            else
            {
                ChartModule.chartValueFormat = ChartValueFormat.PERCENT;
            }

            ShowResults(this.displayQuestion);
        }
        #endregion

        #region Editor Button
        /// <summary>
        /// The correct-answer button is offered only after a poll that received at least one
        /// response.
        /// </summary>
        private void ShowCorrectEditor()
        {
            if (this.displayQuestion != null && this.displayQuestion.ResponderCount > 0)
            {
                btnCorrectAnswerMode.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Hiding the editor also unchecks it, which runs the Unchecked handler and saves any
        /// pending correctness edits.
        /// </summary>
        private void HideCorrectEditor()
        {
            btnCorrectAnswerMode.Visibility = Visibility.Collapsed;
            btnCorrectAnswerMode.IsChecked = false;
        }

        /// <summary>
        /// Adds a new correct-answer rectangle to the hotspot canvas; SetAnswerCorrectness turns
        /// the canvas shapes into saved rectangles.
        /// </summary>
        private void btnAddHotspot_Click(object sender, RoutedEventArgs e)
        {
            hotspotCanvas.InsertArea();
        }

        /// <summary>
        /// Removes all areas from the hotspot canvas; leaving correct-answer mode afterwards saves
        /// the question with no correct rectangles.
        /// </summary>
        private void btnClear_Click(object sender, RoutedEventArgs e)
        {
            hotspotCanvas.Areas = null;
        }
        #endregion
    }
}
