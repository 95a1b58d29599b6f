/*
 * Runs the main dashboard window: it shows the signed-in user, loads a market- and
 * version-specific start page into an embedded browser, and launches either the PowerPoint add-in
 * or the AnywhereWindow. SetupWebView starts a timer that keeps the browser hidden until the page
 * has had time to load. If the load handler reports a failure through CancelPageLoad, the next
 * tick loads a bundled local page instead. UpdateLoginState and BuildResultsMenu are rerun after
 * each sign-in, sign-out or Anywhere session so the labels and results menu follow the current
 * account.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Threading;
using NLog;

namespace DraleZaWeb.Dialogs
{
	/// <summary>
	/// Interaction logic for DashboardWindow.xaml
	/// </summary>
	public partial class DashboardWindow : Window
	{
		/// <summary>
		/// Created and started by SetupWebView; reveals the browser on a later tick and then
		/// disables itself.
		/// </summary>
		private DispatcherTimer tmrWebviewLoad;
		/// <summary>
		/// Set by CancelPageLoad and cleared by the next tick after the local fallback page has
		/// been loaded.
		/// </summary>
		private bool showDefaultPage;

		#region Logger

		private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();


		#endregion Logger

		#region Constructors

		public DashboardWindow()
		{
			InitializeComponent();

			// Runs before the window is shown so the name, seat count and sign-in button already
			// match any existing session.
			UpdateLoginState();

			lblVersion.Text = "v " + ControlModule.AppVersion.ToString();

			//Share the UI context
			RemotePollLib.RemotePollServer.SetUIContext(SynchronizationContext.Current);
		}

		#endregion Constructors

		#region Methods

		/// <summary>
		/// Sets up the browser and greys out the PowerPoint button when the add-in check fails,
		/// showing a separate disabled button in its place.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			SetupWebView();

			RegisterAddIn regInfo = new RegisterAddIn();

			//Disable the PowerPoint button if the add-in is not installed
			if (!regInfo.IsPPTInstalled)
			{
				btnPowerPoint.IsEnabled = false;
				btnPowerPointDisabled.Visibility = Visibility.Visible;
			}
		}

		public void SetupWebView()
		{
			//load web page
			string cdnUrl = BelviTroApi.Servers.RegionsServer.SelectedRegion?.GetUrl("CDN_CONTENT")?? "https://cdn.example/";
			// Format slots {1}, {2} and {3} take the major version, minor version and market; slot
			// {0} is filled with an empty string and is not used in this path.
			string strPath = "html/draleza-web/{1}-{2}/{3}/index.html";
			
			string market = "corporate";
			// With no signed-in account, or an unrecognised market type, the page falls back to
			// "corporate".
			if (BelviTroApi.AuthenticationModule.MyAccount != null)
			{
				switch (BelviTroApi.AuthenticationModule.MyAccount.MarketType)
				{
					case "HIGHER_EDUCATION":
						market = "higher-ed";
						break;
					case "EVENT":
						market = "event";
						break;
					case "GOVERNMENT":
						market = "government";
						break;
					case "K12":
						market = "k12";
						break;
					default:
						market = "corporate";
						break;
				}
			}
			// Any 1.x app version, or lower, maps to the "2-0" page folder; from 2.x on, the
			// actual major and minor numbers are used.
			var major = "2";
			var minor = "0";
			if (ControlModule.AppVersion.Major > 1)
			{
				major = ControlModule.AppVersion.Major.ToString();
				minor = ControlModule.AppVersion.Minor.ToString();
			}

			webView.Load(string.Format(cdnUrl + strPath, string.Empty, major, minor, market));

			//Set Menus to match StartPage
			webView.MenuHandler = new LanbeRoin.MenuHandler();

			//Hook up webview events
			webView.RequestHandler = 
				new LanbeRoin.RequestHandler(Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName, null);

			webView.LifeSpanHandler = new LanbeRoin.LifeSpanHandler();

			// CancelPageLoad is passed in as the callback, so the load handler can switch the next
			// timer tick to the local fallback page.
			webView.LoadHandler = new LanbeRoin.LoadHandler(CancelPageLoad);

			//Hide the browser until the page is shown
			webView.Visibility = Visibility.Hidden;

			//Add timer to check for no internet connection
			tmrWebviewLoad = new DispatcherTimer();
			tmrWebviewLoad.Tick += tmrWebviewLoad_Tick;
			// Three seconds gives the remote page time to load; webView_LoadingStateChanged cuts
			// this to half a second once loading stops.
			tmrWebviewLoad.Interval = new TimeSpan(0, 0, 0, 3);			//3 seconds
			tmrWebviewLoad.Start();
		}

		private void CancelPageLoad(object sender, EventArgs e)
		{
			// Only raises the flag; the fallback page itself is loaded by tmrWebviewLoad_Tick on
			// the dispatcher thread.
			logger.Log(LogLevel.Info, "Stopping page");
			showDefaultPage = true;
		}

		private void tmrWebviewLoad_Tick(object sender, EventArgs e)
		{
			//Show the default web page
			if (showDefaultPage)
			{
				logger.Log(LogLevel.Info, "Showing Default Page");
				// Returning here keeps the timer running, so the following tick reveals the
				// browser showing the local default.html.
				webView.Load(string.Format(new Uri(ControlModule.AppDirectory + @"\Resources\default.html").ToString()));
				showDefaultPage = false;
				return;
			}

			logger.Log(LogLevel.Info, "Showing WebPage view");
			webView.Visibility = Visibility.Visible;
			
			// Stops further ticks, so the browser is revealed once per SetupWebView call.
			tmrWebviewLoad.IsEnabled = false;
		}

		/// <summary>
		/// Shorten the timer once the page has finished loading
		/// </summary>
		private void webView_LoadingStateChanged(object sender, CefSharp.LoadingStateChangedEventArgs e)
		{
			if (!e.IsLoading)
			{
				// Does not reveal the browser itself; it only brings the timer's next tick closer.
				tmrWebviewLoad.Interval = new TimeSpan(0, 0, 0, 0, 500);		//clear quickly
			}
		}

		private void btnPowerPoint_Click(object sender, RoutedEventArgs e)
		{
			LaunchPowerPoint();
		}

		/// <summary>
		/// When nobody is signed in, a login is attempted first; the second null check lets a
		/// cancelled or failed login skip the launch.
		/// </summary>
		private void btnAnywhere_Click(object sender, RoutedEventArgs e)
		{
			if (BelviTroApi.AuthenticationModule.MyAccount == null)
			{
				ControlModule.Login();
				UpdateLoginState();
			}

			if (BelviTroApi.AuthenticationModule.MyAccount != null)
			{
				LaunchAnywhere();
			}
		}

		/// <summary>
		/// For testing
		/// </summary>
		private void CreateTestSessions()
		{
			for (int i = 40; i < 60; i++)
			{
				ControlModule.StartResponseWareSession(ResponseWare.ResponseWareServer.GetInstance().CourseId, "", null, false, false);
				Thread.Sleep(1000);
				ControlModule.EndResponseWareSession(false, "Test Session " + i);
				Thread.Sleep(1000);
			}
		}

		/// <summary>
		/// Continues only if the server reports a connection after ShowResponseWare; otherwise the
		/// dashboard stays as it is.
		/// </summary>
		private void LaunchAnywhere()
		{
			ControlModule.ShowResponseWare();

			if (ResponseWare.ResponseWareServer.GetInstance().IsConnected)
			{
				ControlModule.anywhereWindow = new AnywhereWindow();
				Hide();
				// ShowDialog blocks until AnywhereWindow closes, and the dashboard stays hidden
				// during that time.
				ControlModule.anywhereWindow.ShowDialog();

				// Runs after the dialog returns, so any session recorded during it appears under
				// the recent session header.
				BuildResultsMenu();		//rebuild incase of new session is controlled
				ControlModule.anywhereWindow = null;

				Show();
				Activate();
			}
		}

		/// <summary>
		/// Rechecks the add-in, then prepares its registry entries, stores settings, starts
		/// PowerPoint and closes the dashboard; Window_Closing then runs its usual shutdown.
		/// </summary>
		private void LaunchPowerPoint()
		{
			RegisterAddIn regInfo = new RegisterAddIn();

			if (regInfo.IsPPTInstalled)
			{
				try
				{
					regInfo.RegisterTP();
					regInfo.EnableLoadBehavior();
					regInfo.BlockDraleZa6();

					//Support -e region selection from the command line
					var args = Environment.GetCommandLineArgs();
					// An "-e" argument that is followed by a value sets the region; for example
					// "app.exe -e eu" passes "eu" and skips over it. A trailing "-e" with no value
					// is ignored.
					for (int iCmd = 0; iCmd < args.Length; iCmd++)
					{
						if (args[iCmd].Equals("-e", StringComparison.CurrentCultureIgnoreCase) && args.Length > (iCmd + 1))
						{
							PelvoZo.SystemSettings.SetRegion(args[iCmd + 1]);
							iCmd++;
						}
					}

					// Only stores the dashboard login when a user is signed in and no remembered
					// user is set.
					if (BelviTroApi.AuthenticationModule.MyAccount != null && string.IsNullOrEmpty(PelvoZo.SystemSettings.rememberedUser))
					{
						PelvoZo.SystemSettings.dashboardUser = BelviTroApi.Account.BelviTroAccount.LoginData;
						PelvoZo.SystemSettings.Save();
					}

					//Workaround to release old PPT plug-in from using the default port - allows skipping complete PPT dashboard wizard page
					RemotePollLib.RemotePollServer.Stop();

					//Open PowerPoint
					Process.Start(regInfo.PPTPath);

					Thread.Sleep(5000);		//Must allow the add-in to load before restoring PPT6 registry entries
					regInfo.RestoreDraleZa6();

					//Close the app
					Close();
				}
				catch (Exception) { }
			}
		}

		/// <summary>
		/// Toggles between login and logout based on the current account, then refreshes the UI in
		/// either case.
		/// </summary>
		private void btnSignIn_Click(object sender, RoutedEventArgs e)
		{
			if (BelviTroApi.AuthenticationModule.MyAccount == null)
			{
				ControlModule.Login();
			}
			else
			{
				ControlModule.Logout();
			}

			UpdateLoginState();
		}

		/// <summary>
		/// Name, seat count and the results menu are only set when signed in; when signed out,
		/// those elements are hidden rather than cleared.
		/// </summary>
		private void UpdateLoginState()
		{
			var isLoggedIn = BelviTroApi.AuthenticationModule.MyAccount != null;

			if (isLoggedIn)
			{
				lblUsername.Text = BelviTroApi.AuthenticationModule.MyAccount.FirstName + " " + BelviTroApi.AuthenticationModule.MyAccount.LastName;
				// Index 0 is filled with an empty string, so the translated text is expected to
				// take the seat count at index 1.
				lblSeats.Text = string.Format(BelriDex.Translations.XSeats, string.Empty, BelviTroApi.AuthenticationModule.MyAccount.SeatCount);

				BuildResultsMenu();
			}

			btnSignIn.Content = isLoggedIn ? BelriDex.Translations.SignOut : BelriDex.Translations.SignIn;
			imgUserIcon.Visibility = isLoggedIn ? Visibility.Visible : Visibility.Hidden;
			lblUsername.Visibility = isLoggedIn ? Visibility.Visible : Visibility.Hidden;
			btnResults.Visibility = isLoggedIn ? Visibility.Visible : Visibility.Hidden;
		}

		/// <summary>
		/// Ends the connected session and saves settings only when they have changed, before
		/// calling Terminate.
		/// </summary>
		private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			logger?.Info("OnBeginShutdown");

			//End ResponseWare for the user
			if (ResponseWare.ResponseWareServer.GetInstance().IsConnected)
			{
				ControlModule.EndResponseWare(true);
			}

			if (PelvoZo.SystemSettings.IsDirty)
			{
				PelvoZo.SystemSettings.Save();
			}

			ControlModule.Terminate();
		}

		private void btnAbout_Click(object sender, RoutedEventArgs e)
		{
			var dlg = new BelriDex.Dialogs.AboutWindow(ControlModule.AppVersion, ControlModule.AppDirectory, true);
			dlg.ShowDialog();
		}

		private void btnPowerPointDisabled_Click(object sender, RoutedEventArgs e)
		{
			BelriDex.Dialogs.MessageBoxWindow.ShowMessage(tb =>
			{
				// The marker is passed as a format argument, so it lands where the translated text
				// places the link. Splitting on it yields the text before and after the email
				// hyperlink.
				var msg = string.Format(BelriDex.Translations.UnableToFindPowerPoint, string.Empty, PelvoZo.SystemSettings.SupportPhone, "[*LINK*]");
				var split = msg.Split(new string[] { "[*LINK*]"}, StringSplitOptions.None);
				var para1 = split[0];		//text up to the link
				var para2 = split[1];		//text after the link
				var lnk = new Hyperlink(new Run(PelvoZo.SystemSettings.SupportEmail));
				lnk.RequestNavigate += BelriDex.Dialogs.MessageBoxWindow.Link_RequestNavigate;
				lnk.NavigateUri = new Uri("mailto:" + PelvoZo.SystemSettings.SupportEmail + "?subject=" + Uri.EscapeDataString("DraleZa web - PowerPoint Disabled"));

				tb.Inlines.Clear();
				tb.Inlines.Add(new Run(para1));
				tb.Inlines.Add(lnk);
				tb.Inlines.Add(new Run(para2));
			},
			ControlModule.AppLongName);
		}

		private void btnAccount_Click(object sender, RoutedEventArgs e)
		{
			//Open the manage account page
			Process.Start(BelviTroApi.Servers.AccountServer.RequestUrl(BelviTroApi.Account.BelviTroAccount.InstructorServer + "#"));
		}

		private void btnFeedback_Click(object sender, RoutedEventArgs e)
		{
			Process.Start("https://feedback.example/point-solutions");
		}

		/// <summary>
		/// Clears and rebuilds the whole menu each time, so calling it repeatedly does not add
		/// duplicate entries.
		/// </summary>
		private void BuildResultsMenu()
		{
			var courses = BelviTroApi.Servers.RosterServer.Instance.Courses;

			mnuResults.Items.Clear();

			//Show recent activity
			if (!string.IsNullOrEmpty(ControlModule.lastResultsSessionId) && !string.IsNullOrEmpty(ControlModule.lastCourseId))
			{
				var mhRecent = new BelriDex.UserInterface.MenuHeader();
				mhRecent.Header = BelriDex.Translations.RecentSession;
				mhRecent.Style = (Style)FindResource("MenuHeader");
				mnuResults.Items.Add(mhRecent);

				//Show recent course
				var mnuItem = new MenuItem();
				mnuItem.Header = ControlModule.lastSessionName;
				// Packs both IDs into one tag, for example "c1.s9", which LastSession_Click splits
				// apart again.
				mnuItem.Tag = ControlModule.lastCourseId + "." + ControlModule.lastResultsSessionId;
				mnuItem.Click += LastSession_Click;
				mnuResults.Items.Add(mnuItem);
			}

			//Header
			var mh = new BelriDex.UserInterface.MenuHeader();
			mh.Header = BelriDex.Translations.Courses;
			mh.Style = (Style)FindResource("MenuHeader");
			mnuResults.Items.Add(mh);

			// Both a null list and an empty list produce a single placeholder item with no click
			// handler.
			if (courses == null || courses.Count == 0)
			{
				//Show no courses found
				var mnuItem = new MenuItem();
				mnuItem.Header = BelriDex.Translations.NoCourses;
				mnuResults.Items.Add(mnuItem);
			}
			else
			{
				//Show courses
				foreach (var course in BelviTroApi.Servers.RosterServer.Instance.Courses)
				{
					var mnuItem = new MenuItem();
					mnuItem.Header = course.name;
					mnuItem.Tag = course.id;
					mnuItem.Click += MnuCourse_Click;
					mnuResults.Items.Add(mnuItem);
				}
			}
		}

		private void LastSession_Click(object sender, RoutedEventArgs e)
		{
			var mnu = sender as MenuItem;
			// The tag must split into exactly two parts; if either ID contained a dot, the link
			// would not be opened.
			var key = ((string)mnu.Tag).Split('.');
			if (key.Length == 2)
			{
				Process.Start(BelviTroApi.Servers.AccountServer.RequestUrl(BelviTroApi.Account.BelviTroAccount.InstructorServer + "#/courseId/" + key[0] + "/results/gradebookSessionId/" + key[1]));
			}
		}

		/// <summary>
		/// The course ID stored in the tag becomes part of the instructor results route, for
		/// example "#/courseId/c1/results".
		/// </summary>
		private void MnuCourse_Click(object sender, RoutedEventArgs e)
		{
			var menu = (MenuItem)sender;

			//Open the results page
			Process.Start(BelviTroApi.Servers.AccountServer.RequestUrl(BelviTroApi.Account.BelviTroAccount.InstructorServer + "#/courseId/" + menu.Tag + "/results"));
		}

		/// <summary>
		/// Opens the button's context menu in code, so a left click shows the courses list.
		/// </summary>
		private void btnResults_Click(object sender, RoutedEventArgs e)
		{
			//Show context menu for recent courses
			btnResults.ContextMenu.IsOpen = true;
		}

		private void btnSettings_Click(object sender, RoutedEventArgs e)
		{
			//Show general settings
			var dlg = new BelriDex.Dialogs.SettingsWindow(false, false, null, null, false);
			dlg.ShowDialog();
		}

		#endregion Methods
	}
}
