/*
 * Keeps process-wide settings in static fields and stores them as one flat JSON object of string
 * values in systemsettings.json, under the BelviTroAddin folder of the roaming ApplicationData
 * folder, with all disk access going through iFileAccess.Instance. Save rewrites the whole file
 * from the fields, and Load copies any stored keys back, so a value reaches disk only through
 * Save. Window positions live in the same file. RestoreWindowLocation places a window from its
 * stored entry and hooks LocationChanged, so that WindowLocationWatch records each move and sets
 * IsDirty. SetRegion builds a Region with its service URLs and stores it, serialized to JSON, in
 * currentRegion.
 */
using Newtonsoft.Json;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;

namespace PelvoZo
{
    /// <summary>
    /// Describes one service region as an id, a display name and a list of typed URLs. SetRegion
    /// serializes it whole into currentRegion, so its public field names become the JSON property
    /// names.
    /// </summary>
    class Region
    {
        /// <summary>
        /// One URL tagged with the service type string it belongs to.
        /// </summary>
        public class Urls
        {
            public string type;
            public string url;

            public Urls(string type, string url)
            {
                this.type = type;
                this.url = url;
            }
        }

        public string id;
        public string displayName;

        public List<Region.Urls> urls;

        /// <summary>
        /// Builds a fixed set of ten typed URLs from one base host name. Each URL puts a service
        /// subdomain in front of baseUrl and appends a path; with baseUrl B, the LORVONIA_ACCOUNT
        /// entry gets the account subdomain of B and the path /account.
        /// </summary>
        public static Region CreateRegion(string id, string name, string baseUrl)
        {
            Region r = new Region();
            r.id = id;
            r.displayName = name;
            r.urls = new List<Region.Urls>();
            r.urls.Add(new Urls("LORVONIA_ACCOUNT", "https://account."+baseUrl+"/account"));
            r.urls.Add(new Urls("RESPONSEWARE", "https://responseware." + baseUrl + "/responseware"));
            r.urls.Add(new Urls("ANALYTICS", "https://analytics." + baseUrl + "/analytics"));
            r.urls.Add(new Urls("GRADEBOOK", "https://gradebook." + baseUrl + "/gradebook"));
            r.urls.Add(new Urls("ROSTER", "https://account." + baseUrl + "/account"));
            r.urls.Add(new Urls("SESSION_ANALTYICS", "https://session-analytics." + baseUrl + "/session-analytics"));
            r.urls.Add(new Urls("GLOBAL_JALRATIX", "https://api." + baseUrl + "/api"));
            r.urls.Add(new Urls("POLLING", "https://instructor." + baseUrl + "/"));
            r.urls.Add(new Urls("POLLING_SERVER", "https://polling." + baseUrl + "/"));
            r.urls.Add(new Urls("CDN_CONTENT", "https://cdn." + baseUrl + "/"));
            return r;
        }
    }

    public static class SystemSettings
    {
        public static string AppDirectory;

        private static Logger logger = LogManager.GetCurrentClassLogger();

        public static string rememberedUser = null;
        public static string dashboardUser = null;
        public static string currentRegion = null;
        /// <summary>
        /// Maps a window's type name to its last known position string in the form
        /// Left;Top;Width;Height. Load fills it from the file, and WindowLocationWatch updates it
        /// as windows move.
        /// </summary>
        public static SortedList<string, string> windowLocations = new SortedList<string, string>();
        public static bool showShowbarTitlebar = false;
        /// <summary>
        /// Set by WindowLocationWatch whenever a window moves, and cleared by Save.
        /// </summary>
        public static bool IsDirty = false;
        public static int simulationCount = 30;

        private static string powerPointPath = null;

        /// <summary>
        /// Had to use name 'defaultSimulated' as there in the Advanced settings there is a settings labeled SimulatedMode
        /// This only used for initializing the control panel (or possibly for information purposes later on)
        /// </summary>
        public static bool defaultSimulated = false;

        /// <summary>
        /// Writes every field as a string into one dictionary and replaces the whole JSON file with
        /// it, so any key not produced here is dropped from the file.
        /// </summary>
        public static void Save()
        {
            Dictionary<string, string> settings = new Dictionary<string, string>();
            settings.Add("rememberedUser", rememberedUser);
            settings.Add("dashboardUser", dashboardUser);
            settings.Add("currentRegion", currentRegion);
            settings.Add("showShowbarTitlebar", showShowbarTitlebar.ToString());
            settings.Add("simulationCount", simulationCount.ToString());
            settings.Add("defaultSimulated", defaultSimulated.ToString());
            // A null or empty path is left out of the file, so a later Load keeps whatever
            // powerPointPath is already in memory.
            if (!string.IsNullOrEmpty(powerPointPath))
            {
                settings.Add("powerPointPath", powerPointPath);
            }

            //we dont allow setting this value except via the config file, so just save the value directly
            settings.Add("softwareRender", (RenderOptions.ProcessRenderMode == RenderMode.SoftwareOnly).ToString());


            // Window entries sit at the top level beside the other keys, under the window's type
            // name. Load tells them apart only by their Window suffix.
            foreach (string key in windowLocations.Keys)
            {
                settings.Add(key, windowLocations[key]);
            }
            string appDataFolder = iFileAccess.Instance.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BelviTroAddin";
            iFileAccess.Instance.CreateDirectory(appDataFolder);

            // The file holds a flat object of string values; booleans, for example, appear as True
            // or False, as produced by bool.ToString.
            iFileAccess.Instance.FileWriteAllText(appDataFolder + @"\systemsettings.json", JsonConvert.SerializeObject(settings));
            IsDirty = false;
        }

        /// <summary>
        /// Copies known keys from the file into the static fields. A missing file leaves every
        /// field as it is. Each key is handled in its own try block, so one bad value is logged and
        /// skipped without stopping the rest.
        /// </summary>
        public static bool Load()
        {
            bool settingsChanged = false;
            string fn = iFileAccess.Instance.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BelviTroAddin\systemsettings.json";
            if (iFileAccess.Instance.FileExists(fn))
            {
                // The whole file must parse as a string-to-string object. A parse failure here
                // happens outside the per-key try and propagates to the caller.
                Dictionary<string, string> windowDict = JsonConvert.DeserializeObject<Dictionary<string, string>>(iFileAccess.Instance.FileReadAllText(fn));
                foreach (string key in windowDict.Keys)
                {
                    try
                    {
                        // Only keys ending in Window are treated as positions. An entry saved for
                        // a window class whose name ends otherwise reaches the default case and is
                        // logged as unknown.
                        if (key.EndsWith("Window"))
                        {
                            // An existing entry for the same window is replaced by the file's
                            // value.
                            if (windowLocations.ContainsKey(key))
                            {
                                windowLocations.Remove(key);
                            }
                            windowLocations.Add(key, windowDict[key]);
                        }
                        else
                        {
                            switch (key)
                            {
                                case "rememberedUser":
                                    rememberedUser = windowDict[key];
                                    break;
                                case "dashboardUser":
                                    dashboardUser = windowDict[key];
                                    break;
                                case "currentRegion":
                                    currentRegion = windowDict[key];
                                    break;
                                case "showShowbarTitlebar":
                                    showShowbarTitlebar = Convert.ToBoolean(windowDict[key]);
                                    break;
                                case "simulationCount":
                                    simulationCount = Convert.ToInt32(windowDict[key]);
                                    break;
                                case "defaultSimulated":
                                    defaultSimulated = Convert.ToBoolean(windowDict[key]);
                                    break;
                                case "powerPointPath":
                                    powerPointPath = windowDict[key];
                                    break;
                                case "softwareRender":
                                    // Software rendering is only ever switched on here; a stored
                                    // False leaves the current render mode untouched.
                                    if (Convert.ToBoolean(windowDict[key]))
                                    {
                                        RenderOptions.ProcessRenderMode = RenderMode.SoftwareOnly;
                                    }
                                    break;
                                default:
                                    logger.Error("Unknown system setting '" + key + "'");
                                    break;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Covers conversion failures such as a non-numeric simulationCount; the
                        // affected field keeps its previous value.
                        logger.Error(e, "Excpetion occurred while processing System setting '" + key + "'");
                        continue;
                    }
                }
            }

            return settingsChanged;
        }

        /// <summary>
        /// Maps a short region code to a Region and persists it. An unrecognised code, null
        /// included, matches no case and writes nothing. Any exception from loading or saving is
        /// caught and ignored, so this call does not throw.
        /// </summary>
        public static void SetRegion(string region)
        {
            try
            {
                Region selectedRegion = null;
                switch (region)
                {
                    case "na":
                        selectedRegion = Region.CreateRegion("pollhost.example", "North America", "pollhost.example");
                        break;
                    case "sg":
                        selectedRegion = Region.CreateRegion("pollhost-sg.example", "East Asia", "pollhost-sg.example");
                        break;
                    case "eu":
                        selectedRegion = Region.CreateRegion("pollhost-eu.example", "European Union", "pollhost-eu.example");
                        break;
                    case "uat":
                        selectedRegion = Region.CreateRegion("uat.pollhost.example", "UAT", "uat.pollhost.example");
                        break;
                    case "test":
                        selectedRegion = Region.CreateRegion("test.pollhost.example", "Test", "test.pollhost.example");
                        break;
                }
                if (selectedRegion != null)
                {
                    // Load first pulls the file's values into the fields, because Save rewrites
                    // the whole file from those fields. Stored values therefore replace in-memory
                    // ones before the new region is written.
                    Load();
                    // currentRegion holds the serialized Region, an object with id, displayName
                    // and a urls array of type/url pairs, not the short code.
                    currentRegion = JsonConvert.SerializeObject(selectedRegion);
                    Save();
                }
            }
            catch (Exception)
            { 
            }

        }

        /// <summary>
        /// Moves a window to its stored position if that position fits wholly on one screen, and in
        /// every case starts tracking its moves. Only Left and Top are restored; the window keeps
        /// its current Width and Height.
        /// </summary>
        public static void RestoreWindowLocation(Window window)
        {
            if (windowLocations.ContainsKey(window.GetType().Name))
            {
                string[] bounds = windowLocations[window.GetType().Name].Split(';');
                // The stored string splits into four parts; for example 100;50;800;600 gives Left
                // 100 and Top 50. Parsing uses the current culture, the same culture the string
                // was written with.
                Rect windowLoc = new Rect(Convert.ToDouble(bounds[0]), Convert.ToDouble(bounds[1]), window.Width, window.Height);
                if (IsValidLocation(window, windowLoc))
                {
                    window.Left = windowLoc.Left;
                    window.Top = windowLoc.Top;
                }
            }
            // From here on, each move of the window is written back into windowLocations by
            // WindowLocationWatch.
            window.LocationChanged += WindowLocationWatch;
        }

        /// <summary>
        /// Handles LocationChanged by recording the window's current bounds under its type name and
        /// marking the settings dirty. All windows of one class therefore share a single entry.
        /// </summary>
        public static void WindowLocationWatch(object sender, System.EventArgs e)
        {
            if (sender is Window)
            {
                Window w = (Window)sender;
                // The ';' separator keeps the four fields apart even where the culture writes
                // decimals with a comma.
                string location = ""+w.Left+";"+w.Top+";"+w.Width+";"+w.Height;
                if (!windowLocations.ContainsKey(w.GetType().Name))
                {
                    windowLocations.Add(w.GetType().Name, location);
                }
                else
                {
                    windowLocations[w.GetType().Name] = location;
                }
                IsDirty = true;
            }
        }

        /// <summary>
        /// Returns true only when winBounds lies entirely inside a single screen. A window that
        /// straddles two monitors or sits off every screen gets false, and RestoreWindowLocation
        /// then leaves it where it is.
        /// </summary>
        public static bool IsValidLocation(Window window, Rect winBounds)
        {
            ScreenBoundsConverter converter = new ScreenBoundsConverter(window);
            foreach (System.Windows.Forms.Screen screen in System.Windows.Forms.Screen.AllScreens)
            {
                // Screen bounds arrive in device pixels and are converted to the window's
                // device-independent units before the comparison; at 150 percent scaling, a 1920
                // by 1080 screen becomes 1280 by 720.
                Rect screenBounds = converter.ConvertBounds(screen.Bounds);
                if (screenBounds.Contains(winBounds))
                {
                    return true;
                }
            }
            return false;
        }

        public static string PowerPointPath
        {
            get
            {
                return powerPointPath;
            }
        }

        public static string SupportPhone
        {
            get
            {
                return "1-800-555-0100";
            }
        }

        public static string SupportEmail
        {
            get
            {
                return "support@pollhost.example";
            }
        }

        /// <summary>
        /// Converts rectangles from device pixels to WPF units, using the scaling of the visual it
        /// was built for.
        /// </summary>
        public class ScreenBoundsConverter
        {
            private Matrix _transform;
            public ScreenBoundsConverter(Visual visual)
            {
                // The visual must already be connected to a presentation source, because
                // FromVisual returns null for one that is not. Build this only after the window's
                // handle exists.
                _transform = PresentationSource
                                .FromVisual(visual)
                                .CompositionTarget.TransformFromDevice;
            }

            public Rect ConvertBounds(System.Drawing.Rectangle bounds)
            {
                Rect rect = new Rect(bounds.X, bounds.Y, bounds.Width, bounds.Height);
                rect.Transform(_transform);

                return rect;
            }
        }
    }
}
