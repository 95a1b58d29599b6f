using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Interop;

namespace BelriDex.UserInterface.Behaviors
{
    /// <summary>
    /// Gives the shared dialogs their owner: the window the program names as parent, else the main window of the
    /// process they run in (PowerPoint's for the add-in).
    /// </summary>
    public static class WindowBehavior
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public static Window SetParentWindow { get; set; }

        public static void TrySetOwner(Window window)
        {
            try
            {
                if (SetParentWindow != null && SetParentWindow != window && SetParentWindow.IsLoaded)
                {
                    window.Owner = SetParentWindow;
                }
                else
                {
                    new WindowInteropHelper(window).Owner = Process.GetCurrentProcess().MainWindowHandle;
                }
            }
            catch (Exception ex)
            {
                logger.Warn(ex, "Unable to set the owner of " + window.GetType().Name);
            }
        }
    }
}
