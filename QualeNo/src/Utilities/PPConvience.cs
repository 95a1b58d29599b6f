using System;
using System.Drawing;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Win32;

namespace QualeNo.Utilities
{
    /// <summary> Small conveniences around PowerPoint. </summary>
    static class PPConvience
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        // The older DraleZa 6 add-in, which the desktop app sets aside while it starts PowerPoint with this one
        private const string DRALEZA6_ADDIN_KEY = @"Software\Microsoft\Office\PowerPoint\Addins\DraleZa6.Connect";

        /// <summary> Whether PowerPoint loads the DraleZa 6 add-in, which this add-in can't run beside. </summary>
        public static bool IsDraleZa6Loaded()
        {
            using (RegistryKey addin = Registry.CurrentUser.OpenSubKey(DRALEZA6_ADDIN_KEY))
            {
                object loadBehavior = addin?.GetValue("LoadBehavior");
                return loadBehavior is int && ((int)loadBehavior & 1) != 0;
            }
        }

        /// <summary> Checks again when PowerPoint's add-ins change; true when this add-in should not run. </summary>
        public static bool ShouldBlockLoad()
        {
            bool block = IsDraleZa6Loaded();
            if (block)
            {
                logger.Warn("The DraleZa 6 add-in is loaded beside this one");
            }
            return block;
        }

        public static void QuitPowerPoint()
        {
            ControlModule.powerPointApp.Quit();
        }

        /// <summary> PowerPoint's colour (0xBBGGRR) as an opaque ARGB value. </summary>
        public static int FixColor(int color)
        {
            return Color.FromArgb(255, color & 0xFF, (color >> 8) & 0xFF, (color >> 16) & 0xFF).ToArgb();
        }

        public static Shape FindShape(Slide slide, string name)
        {
            return slide.FindShape(name);
        }

        public static string MyFormatNumber(double value, int decimals)
        {
            return value.ToString("F" + decimals);
        }
    }
}
