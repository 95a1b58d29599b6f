using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;

namespace DraleZaWeb
{
    /// <summary>
    /// Finds PowerPoint and registers the PowerPoint add-in (QualeNo.dll beside this program) for the current user:
    /// its COM classes (the add-in's Connect and its task pane) and its entry among PowerPoint's add-ins. The older
    /// DraleZa 6 add-in, which the add-in refuses to run beside, is set aside while PowerPoint starts and restored after.
    /// </summary>
    public class RegisterAddIn
    {
        public const string ADDIN_PROGID = "_DraleZaWebAddin.Connect";
        private const string ADDIN_CLSID = "{E42B2F92-73E7-46A3-B49B-63B451A7DD30}";
        private const string TASKPANE_PROGID = "_DraleZaWebAddin.TWATaskPane";
        private const string TASKPANE_CLSID = "{19B0E2E6-45DE-4859-869B-70528885E570}";
        private const string ADDINS_KEY = @"Software\Microsoft\Office\PowerPoint\Addins\";
        public const string DRALEZA6_PROGID = "DraleZa6.Connect";
        private const string SAVED_DRALEZA6_LOAD_BEHAVIOR = "DraleZa6LoadBehavior";
        private const int LOAD_AT_STARTUP = 3;

        public string PPTPath { get; private set; }

        public bool IsPPTInstalled
        {
            get { return !string.IsNullOrEmpty(PPTPath) && File.Exists(PPTPath); }
        }

        public RegisterAddIn()
        {
            PPTPath = PelvoZo.SystemSettings.PowerPointPath;
            if (string.IsNullOrEmpty(PPTPath))
            {
                using (RegistryKey appPath = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\powerpnt.exe"))
                {
                    PPTPath = appPath?.GetValue(null) as string;
                }
            }
        }

        /// <summary> Registers the add-in's COM classes and its PowerPoint add-in entry for the current user. </summary>
        public void RegisterTP()
        {
            string addinPath = Path.Combine(PelvoZo.SystemSettings.AppDirectory ?? AppDomain.CurrentDomain.BaseDirectory, "QualeNo.dll");
            string assemblyName = AssemblyName.GetAssemblyName(addinPath).FullName;
            RegisterClass(ADDIN_PROGID, ADDIN_CLSID, "QualeNo.Connect", assemblyName, addinPath);
            RegisterClass(TASKPANE_PROGID, TASKPANE_CLSID, "QualeNo.TWATaskPane", assemblyName, addinPath);

            using (RegistryKey addin = Registry.CurrentUser.CreateSubKey(ADDINS_KEY + ADDIN_PROGID))
            {
                addin.SetValue("FriendlyName", ControlModule.AppLongName);
                addin.SetValue("Description", ControlModule.AppLongName);
                addin.SetValue("LoadBehavior", LOAD_AT_STARTUP, RegistryValueKind.DWord);
            }
        }

        private static void RegisterClass(string progId, string clsid, string className, string assemblyName, string path)
        {
            using (RegistryKey prog = Registry.CurrentUser.CreateSubKey(@"Software\Classes\" + progId))
            {
                prog.SetValue(null, className);
                using (RegistryKey id = prog.CreateSubKey("CLSID"))
                {
                    id.SetValue(null, clsid);
                }
            }
            using (RegistryKey cls = Registry.CurrentUser.CreateSubKey(@"Software\Classes\CLSID\" + clsid))
            {
                cls.SetValue(null, className);
                using (RegistryKey id = cls.CreateSubKey("ProgId"))
                {
                    id.SetValue(null, progId);
                }
                using (RegistryKey server = cls.CreateSubKey("InprocServer32"))
                {
                    server.SetValue(null, "mscoree.dll");
                    server.SetValue("ThreadingModel", "Both");
                    server.SetValue("Class", className);
                    server.SetValue("Assembly", assemblyName);
                    server.SetValue("RuntimeVersion", "v4.0.30319");
                    server.SetValue("CodeBase", new Uri(path).AbsoluteUri);
                }
            }
        }

        /// <summary> Makes PowerPoint load the add-in at start again, also after Office turned it off. </summary>
        public void EnableLoadBehavior()
        {
            using (RegistryKey addin = Registry.CurrentUser.CreateSubKey(ADDINS_KEY + ADDIN_PROGID))
            {
                addin.SetValue("LoadBehavior", LOAD_AT_STARTUP, RegistryValueKind.DWord);
            }
        }

        /// <summary> Keeps the DraleZa 6 add-in from loading, remembering how it loaded. </summary>
        public void BlockDraleZa6()
        {
            using (RegistryKey old = Registry.CurrentUser.OpenSubKey(ADDINS_KEY + DRALEZA6_PROGID, true))
            using (RegistryKey addin = Registry.CurrentUser.CreateSubKey(ADDINS_KEY + ADDIN_PROGID))
            {
                object loadBehavior = old?.GetValue("LoadBehavior");
                if (loadBehavior != null && addin.GetValue(SAVED_DRALEZA6_LOAD_BEHAVIOR) == null)
                {
                    addin.SetValue(SAVED_DRALEZA6_LOAD_BEHAVIOR, loadBehavior, RegistryValueKind.DWord);
                    old.SetValue("LoadBehavior", 0, RegistryValueKind.DWord);
                }
            }
        }

        /// <summary> Lets the DraleZa 6 add-in load as it did before BlockDraleZa6. </summary>
        public void RestoreDraleZa6()
        {
            using (RegistryKey addin = Registry.CurrentUser.CreateSubKey(ADDINS_KEY + ADDIN_PROGID))
            {
                object saved = addin.GetValue(SAVED_DRALEZA6_LOAD_BEHAVIOR);
                if (saved == null)
                {
                    return;
                }
                using (RegistryKey old = Registry.CurrentUser.OpenSubKey(ADDINS_KEY + DRALEZA6_PROGID, true))
                {
                    old?.SetValue("LoadBehavior", saved, RegistryValueKind.DWord);
                }
                addin.DeleteValue(SAVED_DRALEZA6_LOAD_BEHAVIOR);
            }
        }
    }
}
