/*
 * Runs a settings dialog that edits a working settings object obtained from UserSettings.Copy().
 * The Display* methods push that object's values into the radio buttons, chart list and text
 * boxes, and the matching Set* methods read the controls back into it. Save runs every Set* method
 * and passes the object to UserSettings.ApplyUserSettings, while the optional apply-all buttons
 * hand it to caller-supplied callbacks. Separately, the dialog shows the live remote poll receiver
 * state, subscribing to the server's static events on load and unsubscribing on close.
 */
using NLog;
using ResponseWare;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using ValvoTia;
using PelvoZo;
using BelviTroApi;
using BelviTroApi.Servers;
using BelriDex.UserInterface.Behaviors;
using RemotePollLib;
using Newtonsoft.Json;

namespace BelriDex.Dialogs
{
	/// <summary>
	/// Interaction logic for SettingsWindow.xaml
	/// </summary>
	public partial class SettingsWindow : Window
	{
		private static Logger logger = LogManager.GetCurrentClassLogger();
		/// <summary>
		/// Working settings object; control values reach UserSettings only when Save passes it to
		/// ApplyUserSettings.
		/// </summary>
		private UserSettings.InternalUserSettings userSettings;
		public delegate void ApplySettings(UserSettings.InternalUserSettings settings);
		/// <summary>
		/// Both callbacks may be null, in which case the constructor hides the matching apply-all
		/// button.
		/// </summary>
		private ApplySettings applySlideChartSettings;
		private ApplySettings applyCountdownSettings;

		public SettingsWindow(bool showPowerPoint, bool showAnywhere, ApplySettings slideChart = null, ApplySettings countdown = null, bool jumpToClickers = false)
		{
			this.InitializeComponent();
			userSettings = UserSettings.Copy();

			tabPowerPoint.Visibility = showPowerPoint ? Visibility.Visible : Visibility.Collapsed;
			tabAnywhere.Visibility = showAnywhere ? Visibility.Visible : Visibility.Collapsed;
			
			// Selection order matters: a later assignment wins, so with both tabs shown the
			// Anywhere tab ends up selected, and the clickers tab overrides both when
			// jumpToClickers is true or neither tab is shown.
			if (showPowerPoint)
			{
				tabPowerPoint.Visibility = Visibility.Visible;
				tabPowerPoint.IsSelected = true;
			}
			if (showAnywhere)
			{
				tabAnywhere.Visibility = Visibility.Visible;
				tabAnywhere.IsSelected = true;
			}
			if (jumpToClickers || (!showPowerPoint && !showAnywhere))
			{
				tabClickers.IsSelected = true;
			}


			// If show slide chart button
			if (slideChart != null)
			{
				this.applySlideChartSettings = slideChart;
				this.btnApplyAll_SlideChart.Visibility = Visibility.Visible;
			}
			else
			{
				this.btnApplyAll_SlideChart.Visibility = Visibility.Collapsed;
			}

			// If show slide countdown button
			if (countdown != null)
			{
				this.applyCountdownSettings = countdown;
				this.btnApplyAll_Countdown.Visibility = Visibility.Visible;
			}
			else
			{
				this.btnApplyAll_Countdown.Visibility = Visibility.Collapsed;
			}

			// Both options of each pair are set explicitly so exactly one is checked whatever the
			// stored value is.
			optEnableClickers.IsChecked = userSettings.supportsClickers;
			optDisableClickers.IsChecked = !userSettings.supportsClickers;
			
			// These must run after InitializeComponent and after userSettings is assigned, because
			// they read the copy into named controls.
			DisplayAnywhereSettings();
			DisplayPowerPointSettings();
			DisplayAdminSettings();

			// Set window owner to UI window
			WindowBehavior.TrySetOwner(this);
		}

		/// <summary>
		/// The receiver list and status events belong to the static server, so this subscription
		/// must be matched by the removal in Window_Closed, or the server keeps referencing this
		/// window and calling its handlers after it closes.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			this.lstChannels.ItemsSource = RemotePollServer.Receivers;
			RemotePollServer.Receivers.ListChanged += new ListChangedEventHandler(Receivers_ListChanged);
			RemotePollServer.StatusChanged += RemotePollServer_StatusChanged;
			UpdateRemotePoll();
		}

		private void Window_Closed(object sender, EventArgs e)
		{
			// Removing with a fresh delegate instance works because delegates compare equal when
			// they share the same target and method.
			RemotePollServer.Receivers.ListChanged -= new ListChangedEventHandler(Receivers_ListChanged);
			RemotePollServer.StatusChanged -= RemotePollServer_StatusChanged;
		}

		private void RemotePollServer_StatusChanged(object sender, EventArgs e)
		{
			UpdateRemotePoll();
		}

		/// <summary>
		/// Checks are ordered by priority: failure first, then "connecting" while running but not
		/// connected, then a disconnected prompt when ResponseWare is connected but the poll server
		/// is not, then a warning for zero receivers, and only otherwise the channel list. When the
		/// server is not running, both panels are hidden.
		/// </summary>
		private void UpdateRemotePoll()
		{
			if (RemotePollServer.HasFailed)
			{
				pnlChannels.Visibility = Visibility.Collapsed;
				pnlError.Visibility = Visibility.Visible;
				pnlError.Style = (Style)this.Resources["ErrorBlock"];
				lblError.Text = Translations.RemotePollDisconnectedStatus;
				return;
			}

			if (RemotePollServer.IsRunning)
			{
				if (!RemotePollServer.IsConnected)
				{
					// connecting ...
					pnlChannels.Visibility = Visibility.Collapsed;
					pnlError.Visibility = Visibility.Visible;
					pnlError.Style = (Style)this.Resources["DefaultBlock"];
					lblError.Text = Translations.Receivers_Connecting;
				}
				else if (ResponseWareServer.GetInstance().IsConnected && RemotePollServer.ServerNotConnected)
				{
					// connected but disconnected ...
					pnlChannels.Visibility = Visibility.Collapsed;
					pnlError.Visibility = Visibility.Visible;
					pnlError.Style = (Style)this.Resources["ErrorBlock"];
					lblError.Text = Translations.RemotePollDisconnectedPrompt;
				}
				else if (RemotePollServer.Receivers.Count == 0)
				{
					// no receivers ...
					pnlChannels.Visibility = Visibility.Collapsed;
					pnlError.Visibility = Visibility.Visible;
					pnlError.Style = (Style)this.Resources["WarningBlock"];
					lblError.Text = Translations.Receivers_NoReceivers;
				}
				else
				{
					// normal ...
					pnlError.Visibility = Visibility.Collapsed;
					pnlChannels.Visibility = Visibility.Visible;
				}
			}
			else
			{
				// disabled ...
				pnlError.Visibility = Visibility.Collapsed;
				pnlChannels.Visibility = Visibility.Collapsed;
			}
		}

		private void Receivers_ListChanged(object sender, ListChangedEventArgs e)
		{
			UpdateRemotePoll();
		}

		public void DisplayAdminSettings()
		{
			// Region can only be changed while no account is signed in; the two labels show
			// whichever of the general warning or the region warning applies.
			cboRegion.IsEnabled = AuthenticationModule.MyAccount == null;
			lblWarning.Visibility = cboRegion.IsEnabled ? Visibility.Visible : Visibility.Collapsed; ;
			lblRegionWarning.Visibility = !cboRegion.IsEnabled ? Visibility.Visible : Visibility.Collapsed;

			// An absent server instance, a null list or an empty list all disable the combo and
			// show the region warning, overriding the state set above.
			if (RegionsServer.Instance?.Regions == null || RegionsServer.Instance.Regions.Count == 0)
			{
				cboRegion.IsEnabled = false;
				lblRegionWarning.Visibility = Visibility.Visible;
			}
			else
			{
				cboRegion.ItemsSource = RegionsServer.Instance.Regions;
				cboRegion.DisplayMemberPath = "DisplayName";
				// Selected values are region ids, which SetAdminSettings passes to GetRegion to
				// resolve the full region object.
				cboRegion.SelectedValuePath = "Id";
				if (RegionsServer.SelectedRegion != null)
				{
					cboRegion.SelectedValue = RegionsServer.SelectedRegion.id;
				}
			}

			optAutoUpdateYes.IsChecked = userSettings.autoUpdateCheck;
			optAutoUpdateNo.IsChecked = !userSettings.autoUpdateCheck;
		}

		/// <summary>
		/// The auto-update flag goes into the working copy, but the region is written straight to
		/// SystemSettings as JSON and saved at once, rather than waiting for ApplyUserSettings.
		/// </summary>
		public void SetAdminSettings()
		{
			this.userSettings.autoUpdateCheck = optAutoUpdateYes.IsChecked.GetValueOrDefault(); ;

			if (cboRegion.SelectedValue != null)
			{
				RegionsServer.SelectedRegion = RegionsServer.Instance.GetRegion((string)cboRegion.SelectedValue);
				PelvoZo.SystemSettings.currentRegion = JsonConvert.SerializeObject(RegionsServer.SelectedRegion);
				PelvoZo.SystemSettings.Save();
			}
		}

		/// <summary>
		/// Each stored value checks one radio button of its group; any results-display value other
		/// than after or during polling falls to Hide, and an unknown chart type falls back to
		/// vertical.
		/// </summary>
		public void DisplayPowerPointSettings()
		{
			if (userSettings.sendNonPollingSlides)
				optAllSlides.IsChecked = true;
			else
				optInteractiveSlides.IsChecked = true;

			if (userSettings.resultsDisplay == TWResultDisplay.AFTER_POLLING)
				optClosePolling.IsChecked = true;
			else if (userSettings.resultsDisplay == TWResultDisplay.DURING_POLLING)
				optOpenPolling.IsChecked = true;
			else
				optHide.IsChecked = true;

			optSendResults.IsChecked = userSettings.sendChartsToParticipants;
			optDontSendResults.IsChecked = !userSettings.sendChartsToParticipants;

			if (userSettings.chartValueFormat == ChartValueFormat.COUNT)
				optCount.IsChecked = true;
			else
				optPercent.IsChecked = true;

			switch (userSettings.chartType)
			{
				case TWChartType.VERTICAL:
					chartVertical.IsSelected = true;
					break;
				case TWChartType.HORIZONTAL:
					chartHorizontal.IsSelected = true;
					break;
				case TWChartType.DOUGHNUT:
					chartDoughnut.IsSelected = true;
					break;
				case TWChartType.PIE:
					chartPie.IsSelected = true;
					break;
                case TWChartType.RESPONSESONLY:
                    chartResponsesOnly.IsSelected = true;
                    break;
                default:
					chartVertical.IsSelected = true;
					break;
			}


			if (userSettings.useBulletsOnChart)
				optUseBulletsYes.IsChecked = true;
			else
				optUseBulletsNo.IsChecked = true;


			if (userSettings.showCorrectAnswerIndicators)
				optCorrectIndicatorYes.IsChecked = true;
			else
				optCorrectIndicatorNo.IsChecked = true;

			if (userSettings.showbarAlwaysVisible)
				optDisplayShowbarYes.IsChecked = true;
			else
				optDisplayShowbarNo.IsChecked = true;

			if (userSettings.showCountdownTimer)
				optEnableCountdownYes.IsChecked = true;
			else
				optEnabledCountdownNo.IsChecked = true;

			if (userSettings.autoStartCountdown)
				optStartCountdownYes.IsChecked = true;
			else
				optStartCountdownNo.IsChecked = true;

			txtSeconds.Text = userSettings.countdownTime.ToString();
		}

		public void SetPowerPointSettings()
		{
			userSettings.sendNonPollingSlides = optAllSlides.IsChecked.GetValueOrDefault();
			// Open polling is tested first, then close polling; if neither is checked the result
			// is HIDE.
			userSettings.resultsDisplay = (optOpenPolling.IsChecked.GetValueOrDefault()) ? TWResultDisplay.DURING_POLLING : (optClosePolling.IsChecked.GetValueOrDefault()) ? TWResultDisplay.AFTER_POLLING : TWResultDisplay.HIDE;
			userSettings.sendChartsToParticipants = optSendResults.IsChecked.GetValueOrDefault();
			userSettings.chartValueFormat = (optPercent.IsChecked.GetValueOrDefault()) ? ChartValueFormat.PERCENT : ChartValueFormat.COUNT;

			// The chart list is read back in its own order, and anything not matched, including no
			// selection, becomes VERTICAL.
			if (chartResponsesOnly.IsSelected)
				userSettings.chartType = TWChartType.RESPONSESONLY;
			else if (chartHorizontal.IsSelected)
				userSettings.chartType = TWChartType.HORIZONTAL;
			else if (chartDoughnut.IsSelected)
				userSettings.chartType = TWChartType.DOUGHNUT;
			else if (chartPie.IsSelected)
				userSettings.chartType = TWChartType.PIE;
			else
				userSettings.chartType = TWChartType.VERTICAL;

			userSettings.useBulletsOnChart = optUseBulletsYes.IsChecked.GetValueOrDefault();

			userSettings.showCorrectAnswerIndicators = optCorrectIndicatorYes.IsChecked.GetValueOrDefault();

			userSettings.showbarAlwaysVisible = optDisplayShowbarYes.IsChecked.GetValueOrDefault();

			userSettings.showCountdownTimer = optEnableCountdownYes.IsChecked.GetValueOrDefault();
			userSettings.autoStartCountdown = optStartCountdownYes.IsChecked.GetValueOrDefault();
			int seconds;
			// Unparsable text such as "abc" leaves countdownTime at its previous value instead of
			// failing.
			if (int.TryParse(txtSeconds.Text, out seconds))
				userSettings.countdownTime = seconds;
		}

		/// <summary>
		/// Values other than after or during polling select the on-click option, which
		/// SetAnywhereSettings maps back to HIDE.
		/// </summary>
		public void DisplayAnywhereSettings()
		{
			if (userSettings.resultsDisplayAW == TWResultDisplay.AFTER_POLLING)
				optClosePollingAW.IsChecked = true;
			else if (userSettings.resultsDisplayAW == TWResultDisplay.DURING_POLLING)
				optOpenPollingAW.IsChecked = true;
			else
				optOnClickAW.IsChecked = true;

			optSendResultsAW.IsChecked = userSettings.sendChartsToParticipantsAW;
			optDontSendResultsAW.IsChecked = !userSettings.sendChartsToParticipantsAW;

			if (userSettings.chartValueFormatAW == ChartValueFormat.COUNT)
				optCountAW.IsChecked = true;
			else
				optPercentAW.IsChecked = true;

			optSendScreenshotAW.IsChecked = userSettings.sendScreenshotToParticipantsAW;
			optDontSendScreenshotAW.IsChecked = !userSettings.sendScreenshotToParticipantsAW;

			txtAnswerCount.Text = userSettings.defaultAnswerChoicesAW.ToString();
			txtCorrectPointsAW.Text = userSettings.correctPointsAW.ToString();
			txtSecondsAW.Text = userSettings.countdownTimeAW.ToString();
		}

		public void SetAnywhereSettings()
		{
			userSettings.resultsDisplayAW = (optOpenPollingAW.IsChecked.GetValueOrDefault()) ? TWResultDisplay.DURING_POLLING : (optClosePollingAW.IsChecked.GetValueOrDefault()) ? TWResultDisplay.AFTER_POLLING : TWResultDisplay.HIDE;
            userSettings.sendChartsToParticipantsAW = optSendResultsAW.IsChecked.GetValueOrDefault();
			userSettings.chartValueFormatAW = (optPercentAW.IsChecked.GetValueOrDefault()) ? ChartValueFormat.PERCENT : ChartValueFormat.COUNT;
			userSettings.sendScreenshotToParticipantsAW = optSendScreenshotAW.IsChecked.GetValueOrDefault();

			// Unlike the other numeric fields this uses Parse; txtAnswerCount_LostFocus normally
			// keeps the text an integer from 2 to 10.
			userSettings.defaultAnswerChoicesAW = int.Parse(txtAnswerCount.Text);
			double correctPoints;
			if (double.TryParse(txtCorrectPointsAW.Text, out correctPoints))
				userSettings.correctPointsAW = correctPoints;
			int secondsAW;
			if (int.TryParse(txtSecondsAW.Text, out secondsAW))
				userSettings.countdownTimeAW = secondsAW;
		}



		/// <summary>
		/// Every tab is read into the copy before it is applied, so edits on tabs the user never
		/// opened are carried over unchanged from the displayed values.
		/// </summary>
		private void btnSave_Click(object sender, RoutedEventArgs e)
		{
			this.SetPowerPointSettings();
			this.SetAnywhereSettings();
			this.SetAdminSettings();

            this.userSettings.supportsClickers = this.optEnableClickers.IsChecked.GetValueOrDefault();

            UserSettings.ApplyUserSettings(userSettings);
			this.Close();
		}

		/// <summary>
		/// Closing without applying discards the working copy, though a clicker start or stop
		/// already triggered by the radio buttons has taken effect.
		/// </summary>
		private void btnCancel_Click( object sender, RoutedEventArgs e)
		{
			this.Close();
		}

		/// <summary>
		/// Only the selected tab is reset. Clickers reset checks the enable option, which fires
		/// optEnableClickers_Checked and starts the server if it is not connected. Admin reset sets
		/// auto-update back to true and redisplays that tab.
		/// </summary>
		private void btnReset_Click(object sender, RoutedEventArgs e)
		{
			if (this.tabPowerPoint.IsSelected)
			{
				this.userSettings.ResetAddinSettings();
				this.DisplayPowerPointSettings();
			}
			if (this.tabAnywhere.IsSelected)
			{
				this.userSettings.ResetAWSettings();
				this.DisplayAnywhereSettings();
			}
			if (this.tabClickers.IsSelected)
			{
                this.optEnableClickers.IsChecked = true;
				UpdateRemotePoll();
			}
			if (this.tabAdmin.IsSelected)
			{
				this.userSettings.autoUpdateCheck = true;
				this.DisplayAdminSettings();
			}
		}

        /// <summary>
        /// Runs for each receiver row's combo; its DataContext is that row's ReceiverModel, whose
        /// current channel becomes the selection among the possible choices.
        /// </summary>
        private void cboChannel_Loaded(object sender, RoutedEventArgs e)
        {
            ComboBox channels = (ComboBox)sender;
            channels.ItemsSource = ChannelChoices.PossibleChoices();
            channels.SelectedItem = ((ReceiverModel)channels.DataContext).channel;
        }

        private void cboChannel_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox channels = (ComboBox)sender;
            // A null selection is ignored so the receiver keeps its channel; otherwise the
            // selected item is cast to int and stored.
            if (channels.SelectedItem != null)
                ((ReceiverModel)channels.DataContext).channel = (int)channels.SelectedItem;
        }

        /// <summary>
        /// The server starts as soon as the option is checked, not on Save, using the application
        /// directory.
        /// </summary>
        private void optEnableClickers_Checked(object sender, RoutedEventArgs e)
        {
			// starts remote poll ...
			if (!RemotePollServer.IsConnected) 
				RemotePollServer.Start(PelvoZo.SystemSettings.AppDirectory);
        }

        private void optDisableClickers_Checked(object sender, RoutedEventArgs e)
        {
			// clears remote poll ...
			if (RemotePollServer.IsConnected)
				RemotePollServer.Stop();
        }

        /// <summary>
        /// Clamps the answer count when the box loses focus, e.g. "15" becomes "10" and "1" or "-3"
        /// becomes "2", while non-numeric text is replaced by the stored default.
        /// </summary>
        private void txtAnswerCount_LostFocus(object sender, RoutedEventArgs e)
		{
			int count = 0;
			if (int.TryParse(txtAnswerCount.Text, out count))
			{
				if (count > 10)
				{
					txtAnswerCount.Text = 10.ToString();
				}
				else if (count < 2)
				{
					txtAnswerCount.Text = 2.ToString();
				}
			}
			else
			{
				txtAnswerCount.Text = PelvoZo.UserSettings.DefaultAnswerChoicesAW.ToString();
			}
		}

		/// <summary>
		/// Reads the PowerPoint controls into the working copy and hands it to the callback without
		/// saving, so a later Cancel still leaves UserSettings unchanged.
		/// </summary>
		private void btnApplyAll_SlideChart_Click(object sender, RoutedEventArgs e)
		{
			this.SetPowerPointSettings();

			this.applySlideChartSettings?.Invoke(this.userSettings);
		}

		private void btnApplyAll_Countdown_Click(object sender, RoutedEventArgs e)
		{
			this.SetPowerPointSettings();

			this.applyCountdownSettings?.Invoke(this.userSettings);
		}
    }
}
