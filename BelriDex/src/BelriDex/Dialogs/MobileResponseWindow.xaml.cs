/*
 * Runs the ResponseWare session dialog through three panels: reclaiming orphaned sessions, a start
 * form for picking a course and session id, and a status view once connected. ShowWindow keeps one
 * shared instance, opening it modally while disconnected and modelessly once connected, and
 * HideWindow closes it and forgets it. Start and Reclaim call the static StartResponseWareSession
 * and RecoverResponseWareSession delegates, then check the ResponseWareServer singleton's
 * IsConnected to decide whether to show status and close. The chosen default course is kept in a
 * field and written to UserSettings only after a successful connection, while the default reserved
 * session goes to the server object's SetDefaultSession or ClearDefaultSession as soon as its
 * checkbox changes.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using ValvoTia.Dialogs;
using PelvoZo;
using BelviTroApi.Account;
using BelviTroApi.Models;
using BelviTroApi.Servers;
using BelriDex.UserInterface.Behaviors;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for MobileResponseWindow.xaml
    /// </summary>
    public partial class MobileResponseWindow : Window
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Course id marked as default. It is loaded from UserSettings in the constructor, changed
        /// by the chkDefault handlers, and saved back only after a session connects; null means no
        /// default.
        /// </summary>
        private string DefaultCourse;

        /// <summary>
        /// Orders DictionaryEntry items by a culture-sensitive comparison of their Value text, so
        /// course entries would sort by name; ToString on a null Value throws.
        /// </summary>
        private class CourseSorter : IComparer<System.Collections.DictionaryEntry>
        {
            public int Compare(System.Collections.DictionaryEntry x, System.Collections.DictionaryEntry y)
            {
                return string.Compare(x.Value.ToString(), y.Value.ToString());
            }
        }

        /// <summary>
        /// Single shared window, replaced by ShowWindow once its presentation source is gone or
        /// disposed, as after the window has been closed.
        /// </summary>
        private static MobileResponseWindow _instance;
        /// <summary>
        /// When true, a successful Start or Reclaim closes the window. ShowWindow sets it to true
        /// on every call, whatever its close parameter.
        /// </summary>
        private bool closeOnConnect;

        /// <summary>
        /// Receives course id, course name, reserved session id (null for the random choice),
        /// enforce-roster and require-login flags. With no handler the call is skipped, and only
        /// the IsConnected check after it decides what follows.
        /// </summary>
        public static Action<string, string, string, bool, bool> StartResponseWareSession;
        public static Action<ActiveSessionInfo> RecoverResponseWareSession;

        public static void ShowWindow(bool close = false)
        {
            // A closed WPF window cannot be shown again, so a new one is built when the old one
            // has no live presentation source.
            if (_instance == null || PresentationSource.FromVisual(_instance) == null ||
                PresentationSource.FromVisual(_instance).IsDisposed)
                _instance = new MobileResponseWindow();

            WindowBehavior.TrySetOwner(_instance);
            _instance.closeOnConnect = true;

            // Disconnected: the window is shown modally, so the caller waits for Start, Reclaim or
            // Cancel. If the dialog ends connected and close is false, the recursive call takes
            // the connected branch and reopens the window modelessly on the status panel.
            if (!ResponseWare.ResponseWareServer.GetInstance().IsConnected)
            {
                _instance.ShowDialog();
                if (ResponseWare.ResponseWareServer.GetInstance().IsConnected && !close)
                {
                    ShowWindow();
                    return;
                }
            }
            else if (ResponseWare.ResponseWareServer.GetInstance().IsConnected)
            {
                // Connected: Show and Activate display the window without blocking, or bring an
                // already open one to the front.
                _instance.Show();
                _instance.Activate();
            }
        }

        /// <summary>
        /// Dropping the reference makes the next ShowWindow build a fresh window.
        /// </summary>
        public static void HideWindow()
        {
            if (_instance != null)
            {
                _instance.Close();
                _instance = null;
            }
        }

        /// <summary>
        /// Refreshes the participant count every 500 ms, but only while the server reports a
        /// connection; started in the constructor.
        /// </summary>
        private System.Windows.Threading.DispatcherTimer timer = new System.Windows.Threading.DispatcherTimer();

        private MobileResponseWindow()
        {
            InitializeComponent();

            DefaultCourse = UserSettings.DefaultCourse;

            LoadSessionOptions();

            timer.Tick += new EventHandler(Timer_Tick);
            timer.Interval = new TimeSpan(0, 0, 0, 0, 500);
            timer.Start();

            // A disconnected window starts by looking for orphaned sessions to reclaim; a
            // connected one opens straight on the status panel.
            if (!ResponseWare.ResponseWareServer.GetInstance().IsConnected)
                TryRecover();
            else
                ShowStatus();
        }

        private void LoadSessionOptions()
        {
            // GetSessionOptions is called first, and the two boxes are then filled from the server
            // object's SessionOptions.
            ResponseWare.ResponseWareServer.GetInstance().GetSessionOptions();
            chkEnforce.IsChecked = ResponseWare.ResponseWareServer.GetInstance().SessionOptions.enforceRoster;
            chkRequireLogin.IsChecked = ResponseWare.ResponseWareServer.GetInstance().SessionOptions.requireLogin;
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            // The empty string fills the format's first slot and the count fills its second, the
            // same pattern ShowStatus uses.
            if (ResponseWare.ResponseWareServer.GetInstance().IsConnected)
                lblConnections.Text = string.Format(Translations.ConnectionsX, string.Empty,
                    ResponseWare.ResponseWareServer.GetInstance().ParticipantCount);
        }

        private void TryRecover()
        {
            // Start and status panels stay hidden while active sessions are fetched; either
            // pnlRecover or pnlStart is made visible below.
            pnlStatus.Visibility = Visibility.Collapsed;
            pnlStart.Visibility = Visibility.Collapsed;

            List<ActiveSessionInfo> orphanedSessions = new List<ActiveSessionInfo>();
            // Check to see if we have any existing orphaned
            ResponseWare.ResponseWareResult result = ResponseWare.ResponseWareServer.GetInstance().GetActiveSessions();
            if (result.Success)
            {
                // Only orphaned sessions that still have a polling session id are offered.
                foreach (ActiveSessionInfo session in ResponseWare.ResponseWareServer.GetInstance().ActiveSessions)
                    if (session.isOrphaned && !string.IsNullOrEmpty(session.pollingSessionId))
                        orphanedSessions.Add(session);
            }

            // A failed GetActiveSessions call and a result with no usable orphan both give a count
            // of 0 and lead to the start form.
            if (orphanedSessions.Count == 0)
                ShowStart();
            else
            {
                lstSessions.ItemsSource = orphanedSessions;
                // Preselecting the first entry raises lstSessions_SelectionChanged, which enables
                // Reclaim.
                lstSessions.SelectedIndex = 0;

                pnlRecover.Visibility = Visibility.Visible;
            }
        }

        private void ShowStart()
        {
            pnlRecover.Visibility = Visibility.Collapsed;
            pnlStatus.Visibility = Visibility.Collapsed;
            pnlStart.Visibility = Visibility.Visible;

            // Populate Courses
            var courses = RosterServer.Instance.DownloadCourses();
            List<System.Collections.DictionaryEntry> list = new List<System.Collections.DictionaryEntry>();
            object newDefault = null;
            // Each course becomes an entry keyed by id and shown by name. newDefault keeps the key
            // whose id equals DefaultCourse, so a default that matches no downloaded course leaves
            // nothing selected.
            foreach (BelviTroApi.Models.GetCourseListResponse.CourseInfoModel course in courses)
            {
                System.Collections.DictionaryEntry entry = new System.Collections.DictionaryEntry(course.id, course.name);
                list.Add(entry);
                if (course.id == DefaultCourse)
                    newDefault = entry.Key;
            }

            // Reserved sessions are reloaded with the server's own DefaultSession as the preferred
            // choice.
            UpdateReservedSessions(null);

            // Index 0 is the new-course entry with a null key; btnStart_Click and the selection
            // handlers read index 0 as "create a course from txtCourseName".
            list.Insert(0, new System.Collections.DictionaryEntry(null, Translations.NewCourse));

            cboCourses.ItemsSource = list;
            cboCourses.DisplayMemberPath = "Value";
            // The list shows each entry's Value (name), and SelectedValue yields its Key (course
            // id).
            cboCourses.SelectedValuePath = "Key";

            if (newDefault != null)
                cboCourses.SelectedValue = newDefault;
        }

        /// <summary>
        /// Rebuilds the session list: item 0 is the random choice, then, if reserved ids exist, a
        /// disabled grey separator and the sorted ids. A null defaultSession falls back to the
        /// server's DefaultSession, and an id not in the list leaves index 0 selected.
        /// </summary>
        private void UpdateReservedSessions(string defaultSession)
        {
            ResponseWare.ResponseWareServer.GetInstance().GetReservedSessions();
            cboSession.Items.Clear();
            cboSession.Items.Add(Translations.Random);

            if (defaultSession == null)
                defaultSession = ResponseWare.ResponseWareServer.GetInstance().DefaultSession;

            cboSession.SelectedIndex = 0;
            if (ResponseWare.ResponseWareServer.GetInstance().ReservedSessions != null && ResponseWare.ResponseWareServer.GetInstance().ReservedSessions.Count > 0)
            {
                // The ids are sorted before they are added, so the list shows them in order.
                ResponseWare.ResponseWareServer.GetInstance().ReservedSessions.Sort();
                System.Windows.Controls.ComboBoxItem item = new System.Windows.Controls.ComboBoxItem();
                System.Windows.Controls.Separator sep = new System.Windows.Controls.Separator();
                item.Content = sep;
                // The separator is a disabled item at most 2 pixels high, so it is visible but
                // cannot be chosen; it occupies index 1.
                item.MaxHeight = 2;
                item.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(128, 128, 128));
                item.IsEnabled = false;
                cboSession.Items.Add(item);

                foreach (string session in ResponseWare.ResponseWareServer.GetInstance().ReservedSessions)
                {
                    int index = cboSession.Items.Add(session);
                    if (session == defaultSession)
                        cboSession.SelectedIndex = index;
                }
            }
            // Count includes the random entry and the separator, so at most 9 reserved ids keep
            // Add enabled: 1 + 1 + 9 = 11 < 12, while 10 ids give 12 and disable it.
            btnAddSession.IsEnabled = cboSession.Items.Count < 12;
        }

        /// <summary>
        /// Fills session id, participant count and AppData.CourseName from the current connection.
        /// </summary>
        private void ShowStatus()
        {
            pnlRecover.Visibility = Visibility.Collapsed;
            pnlStart.Visibility = Visibility.Collapsed;
            pnlStatus.Visibility = Visibility.Visible;

            lblSessionId.Text = string.Format(Translations.SessionIdX, string.Empty,
                ResponseWare.ResponseWareServer.GetInstance().SessionId);
            lblConnections.Text = string.Format(Translations.ConnectionsX, string.Empty,
                ResponseWare.ResponseWareServer.GetInstance().ParticipantCount);
            lblCourse.Text = string.Format(Translations.CourseX, string.Empty, AppData.CourseName);
        }

        private void btnStart_Click(object sender, RoutedEventArgs e)
        {
            string courseName = null;
            string courseId = null;
            // On the new-course entry the course is created first from the typed name. Any
            // exception from CreateManualCourse ends the click here, with no session started and
            // no message shown.
            if (cboCourses.SelectedIndex == 0)
            {
                // Create Course
                try
                {
                    courseId = RosterServer.Instance.CreateManualCourse(txtCourseName.Text);
                    courseName = txtCourseName.Text;
                }
                catch (Exception)
                {
                    return;
                }
            }
            else
            {
                // Otherwise the selected entry supplies the id (Key, through SelectedValuePath)
                // and the display name (Value).
                courseId = (string)cboCourses.SelectedValue;
                courseName = (string)((System.Collections.DictionaryEntry)cboCourses.SelectedItem).Value;
            }

            // Index 0 is the random choice and is passed as null; any other item is the reserved
            // id text.
            string mySession = cboSession.SelectedIndex == 0 ? null : cboSession.SelectedItem.ToString();
            StartResponseWareSession?.Invoke(courseId, courseName, mySession, chkEnforce.IsChecked.GetValueOrDefault(), chkRequireLogin.IsChecked.GetValueOrDefault());

            // Success is judged only by the server reporting a connection after the delegate
            // returns. Only then is the pending DefaultCourse saved; otherwise the form stays as
            // it is.
            if (ResponseWare.ResponseWareServer.GetInstance().IsConnected)
            {
                UserSettings.DefaultCourse = DefaultCourse;
                UserSettings.SaveSettings();
                ShowStatus();
                if (closeOnConnect)
                    Close();
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void cboCourses_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // SelectedIndex -1, for example when the stored default course was not found, changes
            // nothing.
            if (cboCourses.SelectedIndex >= 0)
            {
                chkDefault.IsEnabled = true;
                // For a real course, Start is allowed and the default box mirrors whether this
                // course is the stored default. Setting IsChecked raises the Checked/Unchecked
                // handlers, but they only write back the same key or leave another course's
                // default alone.
                if (cboCourses.SelectedIndex > 0)
                {
                    btnStart.IsEnabled = true;
                    chkDefault.IsEnabled = true;
                    chkDefault.IsChecked = DefaultCourse == (string)((System.Collections.DictionaryEntry)cboCourses.SelectedItem).Key;
                    txtCourseName.Visibility = Visibility.Collapsed;
                }
                else
                {
                    // On the new-course entry, Start waits for a name, and a course not yet
                    // created cannot be made default. Unchecking here keeps DefaultCourse, because
                    // the Unchecked handler needs an index above 0.
                    btnStart.IsEnabled = false;
                    txtCourseName.Text = string.Empty;
                    txtCourseName.Visibility = Visibility.Visible;
                    chkDefault.IsChecked = false;
                    chkDefault.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// Index 0 is ignored because the new course has no id yet.
        /// </summary>
        private void chkDefault_Checked(object sender, RoutedEventArgs e)
        {
            if (cboCourses.SelectedIndex > 0)
                DefaultCourse = (string)((System.Collections.DictionaryEntry)cboCourses.SelectedItem).Key;
        }

        private void chkDefault_Unchecked(object sender, RoutedEventArgs e)
        {
            // Unchecking clears the default only if it belongs to the selected course, so another
            // course's default is never lost.
            if (cboCourses.SelectedIndex > 0 && DefaultCourse == (string)cboCourses.SelectedValue)
                DefaultCourse = null;
        }

        private void btnIgnore_Click(object sender, RoutedEventArgs e)
        {
            // Skips recovery of orphaned sessions and moves to the start form.
            ShowStart();
        }

        private void btnReclaim_Click(object sender, RoutedEventArgs e)
        {
            // Hands the selected orphaned session to the recovery delegate, then follows the same
            // connected check as Start: save the pending default, show status, and close when
            // closeOnConnect is set.
            RecoverResponseWareSession?.Invoke((ActiveSessionInfo)lstSessions.SelectedItem);
            if (ResponseWare.ResponseWareServer.GetInstance().IsConnected)
            {
                UserSettings.DefaultCourse = DefaultCourse;
                UserSettings.SaveSettings();
                ShowStatus();
                if (closeOnConnect)
                    Close();
            }
        }

        private void lstSessions_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // Any selection event enables Reclaim.
            btnReclaim.IsEnabled = true;
        }

        private void txtCourseName_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            // On the new-course entry, Start needs a non-empty name; whitespace counts as text.
            btnStart.IsEnabled = txtCourseName.Text.Length > 0;
        }
        
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Loaded runs on the UI thread, so SynchronizationContext.Current here is that
            // thread's context, which is passed to the server.
            ResponseWare.ResponseWareServer.SetSynchronizationContext(System.Threading.SynchronizationContext.Current);
        }

        private void chkDefaultSession_Checked(object sender, RoutedEventArgs e)
        {
            // IsEnabled works as a guard: cboSession_SelectionChanged disables the box while it
            // sets IsChecked, so only a user click reaches SetDefaultSession or
            // ClearDefaultSession.
            if (chkDefaultSession.IsEnabled)
                ResponseWare.ResponseWareServer.GetInstance().SetDefaultSession((string)cboSession.SelectedItem);
        }

        private void chkDefaultSession_Unchecked(object sender, RoutedEventArgs e)
        {
            if (chkDefaultSession.IsEnabled)
                ResponseWare.ResponseWareServer.GetInstance().ClearDefaultSession();
        }

        private void cboSession_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // The random choice cannot be a default or be removed, so the box is left disabled and
            // unchecked and the server default is not touched.
            if (cboSession.SelectedIndex == 0)
            {
                chkDefaultSession.IsEnabled = false;
                chkDefaultSession.IsChecked = false;
                btnRemoveSession.IsEnabled = false;
            }
            else
            {
                // The box is disabled while it is synced to the server's DefaultSession, so the
                // checkbox handlers skip the server call, and then enabled again for the user.
                chkDefaultSession.IsEnabled = false;
                if ((string)cboSession.SelectedItem == ResponseWare.ResponseWareServer.GetInstance().DefaultSession)
                    chkDefaultSession.IsChecked = true;
                else
                    chkDefaultSession.IsChecked = false;
                chkDefaultSession.IsEnabled = true;
                btnRemoveSession.IsEnabled = true;
            }
        }

        private void btnAddSession_Click(object sender, RoutedEventArgs e)
        {
            // The prompt has one option, Reserve, with CreateReservedSession as its action.
            InputDialog.PromptData prompt = new InputDialog.PromptData();
            prompt.Title = Translations.ReserveSession;
            prompt.Prompt = Translations.EnterReservedSessionId;
            prompt.Options.Add(Translations.Reserve);
            prompt.Actions.Add(new InputDialog.InputAction(CreateReservedSession));

            prompt.ShowDialog();

            // On Result 0 the list is reloaded, and the entered id is preselected if the server
            // now lists it.
            if (prompt.Result == 0)
                UpdateReservedSessions(prompt.Input);
        }

        /// <summary>
        /// Asks the server to reserve data.Input and returns its success flag; on failure a message
        /// box explains the cause first.
        /// </summary>
        private bool CreateReservedSession(InputDialog.PromptData data)
        {
            ResponseWare.ResponseWareResult result = ResponseWare.ResponseWareServer.GetInstance().CreateReservedSession(data.Input);

            if (!result.Success)
            {
                // Server-side and unlisted codes share the server-error message. Proxy,
                // authorization, timeout and name-resolution codes share the connection-error
                // message, and the remaining codes each have their own message.
                switch (result.Failure)
                {
                    case ResponseWare.ErrorCodes.INVALID_RESPONSE:
                    case ResponseWare.ErrorCodes.UNKNOWN_ERROR:
                    case ResponseWare.ErrorCodes.INTERNAL_ERROR:
                        MessageBoxWindow.ShowMessage(Translations.ServerErrorMessage, Translations.ServerErrorTitle);
                        break;
                    case ResponseWare.ErrorCodes.PROXY_RESOLUTION_FAILED:
                    case ResponseWare.ErrorCodes.PROXY_AUTHENTICATION_FAILED:
                    case ResponseWare.ErrorCodes.UNAUTHORIZED:
                    case ResponseWare.ErrorCodes.TIME_OUT:
                    case ResponseWare.ErrorCodes.NAME_RESOLUTION_FAILED:
                        MessageBoxWindow.ShowMessage(Translations.ConnectionErrorMessage, Translations.ConnectionErrorTitle);
                        break;
                    case ResponseWare.ErrorCodes.VALIDATION_ERROR:
                        MessageBoxWindow.ShowMessage(Translations.InvalidIdMessage, Translations.InvalidIdTitle);
                        break;
                    case ResponseWare.ErrorCodes.RESERVED_LIMIT_EXCEEDED:
                        MessageBoxWindow.ShowMessage(Translations.ReservationLimitMessage, Translations.ReservationLimitTitle);
                        break;
                    case ResponseWare.ErrorCodes.SESSION_IN_USE:
                        MessageBoxWindow.ShowMessage(Translations.InUseIdMessage, Translations.InUseIdTitle);
                        break;
                    case ResponseWare.ErrorCodes.SESSION_NOT_AVAILABLE:
                        MessageBoxWindow.ShowMessage(Translations.ReservedIdMessage, Translations.ReservedIdTitle);
                        break;
                    default:
                        MessageBoxWindow.ShowMessage(Translations.ServerErrorMessage, Translations.ServerErrorTitle);
                        break;
                }
            }

            return result.Success;
        }

        private void btnRemoveSession_Click(object sender, RoutedEventArgs e)
        {
            // Remove is enabled only for entries other than index 0. After the delete, the list is
            // reloaded with the server's default session as the preferred selection.
            ResponseWare.ResponseWareServer.GetInstance().DeleteReservedSession((string)cboSession.SelectedItem);
            UpdateReservedSessions(null);
        }
    }
}
