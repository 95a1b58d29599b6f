using System;
using System.IO;
using BelriDex.Dialogs;

namespace DraleZaWeb
{
    internal static class Common
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary> The folder of the temporary files (chart images, screenshots) the programs write. </summary>
        public static string TempDirectory
        {
            get { return Path.Combine(Path.GetTempPath(), "BelviTroAddin"); }
        }

        /// <summary> Deletes the temporary files left from earlier runs; files still in use stay. </summary>
        public static void CleanUp()
        {
            if (!Directory.Exists(TempDirectory))
            {
                return;
            }
            foreach (string file in Directory.GetFiles(TempDirectory))
            {
                try
                {
                    File.Delete(file);
                }
                catch (Exception ex)
                {
                    logger.Debug(ex, "Unable to delete " + file);
                }
            }
        }

        public static void ShowMessage(string message)
        {
            MessageBoxWindow.ShowMessage(message, ControlModule.AppLongName);
        }
    }
}
