/*
 * Shows the name, email, organization and seat count of the signed-in account; when no one is
 * signed in, it shows a not-connected notice and disables the profile button.
 */
using System.Diagnostics;
using System.Windows;
using BelviTroApi;
using BelviTroApi.Account;
using BelviTroApi.Servers;
using BelriDex.UserInterface.Behaviors;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for UserInfoWindow.xaml: the signed-in account and a link to its profile page.
    /// </summary>
    public partial class UserInfoWindow : Window
    {
        public UserInfoWindow()
        {
            InitializeComponent();
            WindowBehavior.TrySetOwner(this);
            IAccount account = AuthenticationModule.MyAccount;
            if (account == null)
            {
                lblName.Text = Translations.NotConnected;
                btnProfile.IsEnabled = false;
                return;
            }
            lblName.Text = account.FirstName + " " + account.LastName;
            lblEmail.Text = account.Email;
            lblOrganization.Text = account.OrganizationName;
            // string.Empty fills the first placeholder of the translated text, and the seat count
            // fills the second.
            lblSeats.Text = string.Format(Translations.XSeats, string.Empty, account.SeatCount);
        }

        private void btnProfile_Click(object sender, RoutedEventArgs e)
        {
            // Opens, in the default browser, the address that AccountServer.RequestUrl builds from
            // the instructor server's address followed by "#".
            Process.Start(AccountServer.RequestUrl(BelviTroAccount.InstructorServer + "#"));
        }
    }
}
