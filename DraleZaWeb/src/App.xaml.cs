using System.Windows;
using PelvoZo;
using DraleZaWeb;

namespace DraleZaWeb
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);

            // First make sure the cent module is initialized so we can check authentication, etc.
            ControlModule.Initialize();

            // Load system settings
            SystemSettings.Load();

            // Determine which region we should be talking to in LorvoniaCentral.
            // This will search for authentication with that region before continuing on.
            if (ControlModule.SetupRegion())
            {
                ControlModule.CheckRememberMe();
            }

        }
        protected override void OnExit(ExitEventArgs e)
        {
            // clean up the Chromium Embedded framework
            CefSharp.Cef.Shutdown();
            base.OnExit(e);

        }

    }
}
