using System;
using System.Windows;
using BelriDex.UserInterface.Behaviors;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for DisconnectWindow.xaml: ends the mobile session, keeping its results under a name or
    /// removing them. Without forceEnd the session may also be left running (Cancel).
    /// </summary>
    public partial class DisconnectWindow : Window
    {
        private Action<bool, string> endSession;

        public DisconnectWindow(string sessionName, Action<bool, string> endSession, bool forceEnd)
        {
            InitializeComponent();
            WindowBehavior.TrySetOwner(this);
            this.endSession = endSession;
            txtSessionName.Text = sessionName;
            btnCancel.Visibility = forceEnd ? Visibility.Collapsed : Visibility.Visible;
        }

        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            endSession(false, txtSessionName.Text);
            DialogResult = true;
        }

        private void btnDiscard_Click(object sender, RoutedEventArgs e)
        {
            endSession(true, null);
            DialogResult = true;
        }
    }
}
