/*
 * Shows one shared warning dialog when the remote poll link drops, either as a plain notice or
 * with a Retry button. The first call opens the dialog modally and clears instance once ShowDialog
 * returns. Calls that arrive while the dialog is open only update its text and buttons, so a
 * second web disconnect shows the reconnect-failed prompt. Reconnected closes the dialog, and
 * Retry rejoins the account's RemotePoll server with the current ResponseWare session id.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelviTroApi.Servers;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for RemotePollWarningWindow.xaml
    /// </summary>
    public partial class RemotePollWarningWindow : Window
    {
        /// <summary>
        /// Non-null only while a dialog is open; it decides between opening a new dialog and
        /// updating the open one.
        /// </summary>
        private static RemotePollWarningWindow instance;

        public static void ShowDisconnected()
        {
            if (instance == null)
            {
                instance = new RemotePollWarningWindow();
                instance.DisplayDisconnect(Translations.RemotePollDisconnectedPrompt);
                instance.ShowDialog();
                instance = null;
            }
            else
                instance.DisplayDisconnect(Translations.RemotePollDisconnectedPrompt);
        }

        public static void ShowWebDisconnected()
        {
            if (instance == null)
            {
                instance = new RemotePollWarningWindow();
                instance.DisplayReconnect(Translations.RemotePollWebReconnectPrompt);
                instance.ShowDialog();
                instance = null;
            }
            else
                instance.DisplayReconnect(Translations.RemotePollWebReconnectFailedPrompt);
        }

        /// <summary> For RemotePollServer.Disconnected: the receivers' bridge lost its link to the session (Retry joins it again) or ended. </summary>
        public static void RemotePollServer_Disconnected(object sender, EventArgs e)
        {
            if (RemotePollLib.RemotePollServer.IsConnected)
                ShowWebDisconnected();
            else
                ShowDisconnected();
        }

        public static void Reconnected()
        {
            if (instance != null)
            {
                // Closing ends the pending ShowDialog in the Show method that opened it.
                instance.Close();
                instance = null;
            }
        }

        private RemotePollWarningWindow()
        {
            InitializeComponent();
        }
        
        private void DisplayReconnect(string message)
        {
            lblDescription.Text = message;
            btnRetry.Visibility = Visibility.Visible;
            // Resets the view after a Retry attempt by hiding the spinner and unlocking both
            // buttons.
            prgSpinner.Visibility = Visibility.Collapsed;
            btnRetry.IsEnabled = true;
            btnClose.IsEnabled = true;
        }

        private void DisplayDisconnect(string message)
        {
            lblDescription.Text = message;
            btnRetry.Visibility = Visibility.Collapsed;
            prgSpinner.Visibility = Visibility.Collapsed;
            btnClose.IsEnabled = true;
        }

        private void btnRetry_Click(object sender, RoutedEventArgs e)
        {
            // Both buttons stay locked with the spinner showing until Reconnected closes the
            // dialog or another disconnect call redraws it.
            prgSpinner.Visibility = Visibility.Visible;
            btnRetry.IsEnabled = false;
            btnClose.IsEnabled = false;

            // Reconnect to RemotePoll
            RemotePollLib.RemotePollServer.JoinSession(BelviTroApi.Account.BelviTroAccount.RemotePollServer, ResponseWare.ResponseWareServer.GetInstance().SessionId);
        }
    }
}
