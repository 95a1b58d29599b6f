using System;
using System.Windows;
using BelriDex.UserInterface.Behaviors;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for AboutWindow.xaml: the version and folder of the program, and the update check. When an
    /// update was downloaded, ShutdownRequest asks the host to end so that its installer can run.
    /// </summary>
    public partial class AboutWindow : Window
    {
        public static bool ShutdownRequest { get; private set; }

        private Version version;
        private string appDirectory;
        private bool desktop;

        public AboutWindow(Version version, string appDirectory, bool desktop)
        {
            InitializeComponent();
            WindowBehavior.TrySetOwner(this);
            this.version = version;
            this.appDirectory = appDirectory;
            this.desktop = desktop;
            lblVersion.Text = string.Format(Translations.AboutX, string.Empty, version);
            lblDirectory.Text = appDirectory;
        }

        private void btnUpdate_Click(object sender, RoutedEventArgs e)
        {
            if (UpdateWindow.CheckUpdate(version, appDirectory, desktop))
            {
                ShutdownRequest = true;
                Close();
            }
        }
    }
}
