/*
 * Checks the content server of the selected region for a newer version and, if the user agrees,
 * downloads the installer to the temp folder. AutoCheckUpdate shows nothing but an offer and skips
 * a version the user ignored. CheckUpdate tells the user when there is no update or the check
 * fails, and returns whether a download happened. The downloaded path waits in a static field
 * until LaunchUpdate starts it, so the download and the launch can happen in different windows and
 * at different times.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows;
using BelviTroApi.Models;
using BelviTroApi.Servers;
using BelriDex.UserInterface.Behaviors;
using Newtonsoft.Json;
using PelvoZo;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for UpdateWindow.xaml. The region's content server lists the newest version of the add-in
    /// and of the desktop app (updates/addin|desktop/version.json) beside its installer (setup.exe). A chosen update
    /// is downloaded now and its installer started by LaunchUpdate when the program ends: the add-in's host calls it, the
    /// desktop app's own end does.
    /// </summary>
    public partial class UpdateWindow : Window
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Path of the downloaded installer; it is set only after a download completes and is
        /// cleared by LaunchUpdate.
        /// </summary>
        private static string pendingInstaller;

        private string updateUrl;
        private string versionText;
        private bool desktop;

        /// <summary> Offers a newer version unless the user chose to ignore it. </summary>
        public static void AutoCheckUpdate(Version version, string appDirectory, bool desktop)
        {
            try
            {
                string url = UpdateUrl(desktop);
                UpdateVersion available = FindUpdate(url, version);
                // The ignored version is compared as text, such as "2.5.1", so any other version
                // is offered again.
                if (available != null && UserSettings.IgnoreVersionUpdate != VersionText(available))
                {
                    new UpdateWindow(url, available, true, desktop).ShowDialog();
                }
            }
            catch (Exception ex)
            {
                // Any failure only gets logged, including a missing selected region or an
                // unreadable version.json.
                logger.Error(ex, "Exception while checking for updates");
            }
        }

        /// <summary> Checks on request; true when an update was downloaded to be installed at the end. </summary>
        public static bool CheckUpdate(Version version, string appDirectory, bool desktop)
        {
            try
            {
                string url = UpdateUrl(desktop);
                UpdateVersion available = FindUpdate(url, version);
                if (available == null)
                {
                    MessageBoxWindow.ShowMessage(Translations.NoUpdate, Translations.Update);
                    return false;
                }
                // True only when btnUpdate_Click finished a download and set DialogResult.
                return new UpdateWindow(url, available, false, desktop).ShowDialog() == true;
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Exception while checking for updates");
                MessageBoxWindow.ShowMessage(Translations.UpdateCheckFailed, Translations.Update);
                return false;
            }
        }

        /// <summary> Starts the downloaded installer, if there is one. </summary>
        public static void LaunchUpdate()
        {
            if (pendingInstaller != null && File.Exists(pendingInstaller))
            {
                Process.Start(pendingInstaller);
            }
            // Cleared in every case, so a second call cannot start the same installer again.
            pendingInstaller = null;
        }

        private static string UpdateUrl(bool desktop)
        {
            // The CDN_CONTENT base is joined as it is, without an added slash; for the desktop
            // app, base + "updates/desktop/" is where version.json and setup.exe are read.
            return RegionsServer.SelectedRegion.GetUrl("CDN_CONTENT") + "updates/" + (desktop ? "desktop" : "addin") + "/";
        }

        private static UpdateVersion FindUpdate(string url, Version version)
        {
            using (WebClient client = new WebClient())
            {
                UpdateVersion available = JsonConvert.DeserializeObject<UpdateVersion>(client.DownloadString(url + "version.json"));
                // Null when ShouldUpdate turns the listed version down for the running one, so the
                // callers offer nothing.
                return available.ShouldUpdate(version) ? available : null;
            }
        }

        private static string VersionText(UpdateVersion version)
        {
            // Major 2, minor 5 and patch 1 give "2.5.1"; the same text names the installer file
            // and is stored when the version is ignored.
            return version.major + "." + version.minor + "." + version.patch;
        }

        private UpdateWindow(string updateUrl, UpdateVersion available, bool offerIgnore, bool desktop)
        {
            InitializeComponent();
            WindowBehavior.TrySetOwner(this);
            this.updateUrl = updateUrl;
            this.desktop = desktop;
            versionText = VersionText(available);
            Title = Translations.Update;
            // string.Empty fills the first placeholder of the translated text, and the version
            // fills the second.
            lblMessage.Text = string.Format(Translations.UpdateExists, string.Empty, versionText);
            btnIgnore.Visibility = offerIgnore ? Visibility.Visible : Visibility.Collapsed;
        }

        private void btnUpdate_Click(object sender, RoutedEventArgs e)
        {
            // The file name carries the version, such as setup-2.5.1.exe in the user's temp
            // folder.
            string installer = Path.Combine(Path.GetTempPath(), "setup-" + versionText + ".exe");
            try
            {
                using (WebClient client = new WebClient())
                {
                    client.DownloadFile(updateUrl + "setup.exe", installer);
                }
                pendingInstaller = installer;
                // The desktop app starts the installer when it exits; for the add-in, the host has
                // to call LaunchUpdate.
                if (desktop)
                {
                    Application.Current.Exit += (s, args) => LaunchUpdate();
                }
                DialogResult = true;
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Exception while downloading the update");
                // DialogResult is left unset on failure, so the window stays open and the user can
                // retry or close it.
                MessageBoxWindow.ShowMessage(Translations.UpdateDownloadFailed, Translations.Update);
            }
        }

        private void btnIgnore_Click(object sender, RoutedEventArgs e)
        {
            // Closing with false keeps CheckUpdate from reporting a download.
            UserSettings.IgnoreVersionUpdate = versionText;
            DialogResult = false;
        }
    }
}
