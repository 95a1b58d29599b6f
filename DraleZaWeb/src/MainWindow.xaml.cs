/*
 * Runs when the window loads and sets up and opens PowerPoint: if PowerPoint is installed, it
 * registers the add-in, enables its load behavior, blocks DraleZa6, applies an optional region
 * from the command line, starts PowerPoint, restores DraleZa6 five seconds later and closes.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using PelvoZo;

namespace DraleZaWeb
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            RegisterAddIn reg = new RegisterAddIn();
            if (reg.IsPPTInstalled)
            {
                try
                {
                    reg.RegisterTP();
                    reg.EnableLoadBehavior();

                    reg.BlockDraleZa6();
                    //OpenPowerpoint
                    string[] args = Environment.GetCommandLineArgs();
                    // Matches "-e" in any letter case; the next argument goes to SetRegion and i
                    // skips past it, while a trailing "-e" with no value is ignored.
                    for (int i = 0; i < args.Length; i++)
                    {
                        if (args[i].Equals("-e", StringComparison.CurrentCultureIgnoreCase))
                        {
                            if (args.Length > i+1)
                            {
                                SystemSettings.SetRegion(args[i + 1]);
                                i++;
                            }
                        }
                    }

                    Process.Start(reg.PPTPath);
                    // Blocks the UI thread five seconds after PowerPoint starts, so DraleZa6 stays
                    // blocked at least that long.
                    Thread.Sleep(5000);
                    reg.RestoreDraleZa6();
                    this.Close();
                }
                catch (Exception exc)
                {
                    lblMessage.Text = exc.Message + "\n" + exc.StackTrace.ToString();
                }
            }
        }
    }
}
