using System;
using System.IO;
using System.Runtime.InteropServices;
using BelriDex.Dialogs;

namespace QualeNo.Utilities
{
    static class Common
    {
        /// <summary> The folder of the temporary files (chart images) the programs write; the desktop app empties it. </summary>
        public static string TempDirectory
        {
            get { return Path.Combine(Path.GetTempPath(), "BelviTroAddin"); }
        }

        public static void ShowMessage(string message, string title = null)
        {
            MessageBoxWindow.ShowMessage(message, title ?? ControlModule.AppLongName);
        }

        /// <summary> A new file name with the extension in the temporary folder. </summary>
        public static string GetTempFileName(string extension)
        {
            Directory.CreateDirectory(TempDirectory);
            return Path.Combine(TempDirectory, Guid.NewGuid().ToString("N") + "." + extension);
        }

        public static void ReleaseCOMObjects(object comObject)
        {
            if (comObject != null && Marshal.IsComObject(comObject))
            {
                Marshal.ReleaseComObject(comObject);
            }
        }
    }
}
