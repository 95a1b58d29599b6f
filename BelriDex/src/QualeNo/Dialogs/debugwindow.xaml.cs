/*
 * Shows one shared debug log window that first replays the queued log messages and then appends
 * new entries as the log target raises them. ShowWindow reuses the static instance unless it has
 * no live presentation source. If so, it builds a new window and replays the queue. Entries from
 * any thread are posted to the synchronization context captured in the constructor.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Threading;
using QualeNo.Utilities.Logging;
using Microsoft.Win32;

namespace QualeNo.Dialogs
{
    /// <summary>
    /// Interaction logic for DebugWindow.xaml
    /// </summary>
    public partial class DebugWindow : Window
    {
        static DebugWindow _instance;

        bool isDisposed = false;

        public static SynchronizationContext UIContext;

        public static void ShowWindow()
        {
            // A closed window has no presentation source, so this rebuilds the window instead of
            // showing a closed one.
            if (_instance == null || PresentationSource.FromVisual(_instance) == null || PresentationSource.FromVisual(_instance).IsDisposed)
            {
                _instance = new DebugWindow();
                // ToList loops over a copied list rather than the queue itself.
                foreach (string logMessage in DebugWindowTarget.LogQueue.ToList())
                {
                    _instance.AddLogMessage(logMessage);
                }
            }
            _instance.Show();
            _instance.Activate();
        }

        public DebugWindow()
        {
            InitializeComponent();

            DebugWindowTarget.NewLogEntry += DebugWindowTarget_NewLogEntry;
            // The field is static, so each newly built window replaces the captured context.
            UIContext = SynchronizationContext.Current;
        }

        private void AddLogMessage(string message)
        {
            var source = PresentationSource.FromVisual(this);
            if (!isDisposed)
            {
                // Follows new text only if already at the bottom: offset 300 of 300 scrolls, while
                // offset 120 stays put.
                bool autoScroll = scrLog.VerticalOffset == scrLog.ScrollableHeight;
                txtLog.AppendText(message + "\n");
                if (autoScroll)
                {
                    scrLog.ScrollToEnd();
                }
            }
        }

        private void DebugWindowTarget_NewLogEntry(string newLogEntry)
        {
            UIContext.Post(delegate (object state)
            {
                AddLogMessage(newLogEntry);
            }, null);
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog { FileName = "debug.log", Filter = "Log files (*.log)|*.log|All files (*.*)|*.*" };
            if (dialog.ShowDialog(this) == true)
            {
                System.IO.File.WriteAllText(dialog.FileName, txtLog.Text);
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Makes AddLogMessage ignore entries still posted after closing.
            isDisposed = true;
        }
    }
}
