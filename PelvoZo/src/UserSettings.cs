/*
 * Holds per-user preferences in a single InternalUserSettings object, read lazily from
 * settings.json in the BelviTroAddin folder of ApplicationData, with defaults used when that file
 * is missing or unreadable. Static properties read and write its fields. While Override is set,
 * nine getters for chart format and countdown values return ISettingsOverride values instead, and
 * their setters keep writing the stored fields. SaveSettings serializes the object on a
 * BackgroundWorker. It sends the result to SettingsServer when an account is signed in and always
 * writes the local file, folding requests made during a running save into one follow-up save. Most
 * setters change memory only; a few save at once when their value changes.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using NLog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using ValvoTia;
using ValvoTia.TWQuestion.Models;
using BelviTroApi;
using BelviTroApi.Servers;

namespace PelvoZo
{
    public static class AppData
    {
        public static string CourseName;
    }

    public class UserSettings
    {
        /// <summary>
        /// Serialized shape of the user settings, whose public fields are the JSON properties.
        /// Fields ending in AW form a separate set that parallels the unsuffixed ones. The defaults
        /// are the values of a freshly constructed instance, which the Reset methods reuse.
        /// </summary>
        public class InternalUserSettings
        {
            public bool suppressRememberMe = false;
            public bool rememberMe = false;

            public TWChartType chartType = TWChartType.VERTICAL;
            public bool useBulletsOnChart = true;
            public bool useBulletsOnChartAW = true;
            public ChartValueFormat chartValueFormat = ValvoTia.ChartValueFormat.PERCENT;
            public ChartValueFormat chartValueFormatAW = ValvoTia.ChartValueFormat.PERCENT;
            public TWColorType chartColorType = ValvoTia.TWColorType.SCHEME;
            public CAIType correctAnswerIndicator = CAIType.CHECKMARK;

            public string defaultCourse = null;

            public string highestUsedVersion = null;

            public TWResultDisplay resultsDisplay = TWResultDisplay.AFTER_POLLING;
            public bool sendChartsToParticipants = true;

            public TWResultDisplay resultsDisplayAW = ValvoTia.TWResultDisplay.AFTER_POLLING;
            public bool sendChartsToParticipantsAW = true;
            public bool sendScreenshotToParticipantsAW = true;

            public bool showbarCollapsed = false;

            public int defaultAnswerChoicesAW = 4;
            public double correctPointsAW = 0;

            public bool showbarAlwaysVisible = false;

            public bool showCountdownTimer = false;
            public int countdownTime = 60;
            public int countdownTimeAW = 60;
            public bool showCorrectAnswerIndicators = false;
            public bool autoStartCountdown = false;
            public string ignoreWindowsVersionUpdate = null;

            public List<CustomQuestion> customQuestions = new List<CustomQuestion>();
            public List<SizePosition> customSizePositions = new List<SizePosition>();

            public bool resultSlideHidePollingSlideResults = true;

            public bool supportsClickers = true;

            public bool sendNonPollingSlides = true;

            public bool autoUpdateCheck = true;

            /// <summary>
            /// Newtonsoft places any JSON property without a matching field here on read and writes
            /// it back on save, so unknown properties survive a load and save.
            /// </summary>
            [JsonExtensionData]
            public Dictionary<string, JToken> schemalessData;

            /// <summary>
            /// Makes a deep copy through a JSON round trip, in which enums are written as names and
            /// read back and the extension data is carried along. Edits to the copy leave the live
            /// settings untouched until the copy is passed to ApplyUserSettings.
            /// </summary>
            public InternalUserSettings Copy()
            {
                return JsonConvert.DeserializeObject<InternalUserSettings>(JsonConvert.SerializeObject(this, Formatting.None, new StringEnumConverter(), new IsoDateTimeConverter()));
            }

            /// <summary>
            /// Restores ten of the unsuffixed fields to their constructor defaults. Chart colour
            /// type, correct answer indicator, custom questions and the remember-me fields are left
            /// alone, and nothing is saved.
            /// </summary>
            public void ResetAddinSettings()
            {
                var defaultSettings = new InternalUserSettings();
                chartType = defaultSettings.chartType;
                useBulletsOnChart = defaultSettings.useBulletsOnChart;
                resultsDisplay = defaultSettings.resultsDisplay;
                sendChartsToParticipants = defaultSettings.sendChartsToParticipants;
                chartValueFormat = defaultSettings.chartValueFormat;
                showCountdownTimer = defaultSettings.showCountdownTimer;
                countdownTime = defaultSettings.countdownTime;
                autoStartCountdown = defaultSettings.autoStartCountdown;
                showCorrectAnswerIndicators = defaultSettings.showCorrectAnswerIndicators;
                showbarAlwaysVisible = defaultSettings.showbarAlwaysVisible;
            }

            /// <summary>
            /// Restores the eight AW fields to their constructor defaults without saving.
            /// </summary>
            public void ResetAWSettings()
            {
                var defaultSettings = new InternalUserSettings();
                countdownTimeAW = defaultSettings.countdownTimeAW;
                resultsDisplayAW = defaultSettings.resultsDisplayAW;
                sendChartsToParticipantsAW = defaultSettings.sendChartsToParticipantsAW;
                sendScreenshotToParticipantsAW = defaultSettings.sendScreenshotToParticipantsAW;
                useBulletsOnChartAW = defaultSettings.useBulletsOnChartAW;
                chartValueFormatAW = defaultSettings.chartValueFormatAW;
                defaultAnswerChoicesAW = defaultSettings.defaultAnswerChoicesAW;
                correctPointsAW = defaultSettings.correctPointsAW;
            }
        }

        /// <summary>
        /// A named rectangle in float coordinates; SaveCustomSizePosition keeps at most one per
        /// name.
        /// </summary>
        public class SizePosition
        {
            public string name;
            public float left;
            public float top;
            public float width;
            public float height;
            /// <summary>
            /// Newtonsoft uses this public parameterless constructor when reading settings, then
            /// fills the fields.
            /// </summary>
            public SizePosition()
            {

            }
            public SizePosition(string Name, float Left, float Top, float Width, float Height)
            {
                name = Name;
                left = Left;
                top = Top;
                width = Width;
                height = Height;
            }
        }

        /// <summary>
        /// A saved question template; AddCustomQuestion keeps the five most recent at the front of
        /// the list.
        /// </summary>
        public class CustomQuestion
        {
            public string name;
            public string slideType;
            public string questionText;
            public List<string> answers;
            public bool pinned;

            /// <summary>
            /// Creates a question model for the given polling type and copies questionText into it.
            /// Multiple choice adds one answer per string, and short answer and word cloud share
            /// one model. Any other type returns null with no text set.
            /// </summary>
            public TWQuestionModel BuildQuestion(TWAPollingType pollingType)
            {
                TWQuestionModel qm = null;

                switch (pollingType)
                {
                    case TWAPollingType.MULTIPLE_CHOICE:
                        var mq = new TWMultipleChoiceQuestionModel();
                        // For multiple choice, answers must not be null, since a foreach over null
                        // throws.
                        foreach (string answer in answers)
                        {
                            mq.answers.answer.Add(new TWMultipleChoiceQuestionModel.TPAnswer(answer));
                        }
                        qm = mq;
                        break;
                    case TWAPollingType.SHORT_ANSWER:
                    case TWAPollingType.WORDCLOUD:
                        var saq = new TWShortAnswerQuestionModel();
                        qm = saq;
                        break;
                    case TWAPollingType.NUMERIC_RESPONSE:
                        var nq = new TWNumericResponseQuestionModel();
                        qm = nq;
                        break;
                }

                if (qm != null)
                {
                    qm.questiontext = questionText;
                }


                return qm;
            }

        }

        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Backing field for Instance. It stays null until first access, and ApplyUserSettings and
        /// ReloadSettings replace it wholesale.
        /// </summary>
        private static InternalUserSettings settings;
        private static BackgroundWorker saveWorker;
        /// <summary>
        /// Set when SaveSettings is called while the worker is busy, so that one more save runs
        /// once the current one finishes.
        /// </summary>
        private static bool savePending;

        private static ISettingsOverride _override;

        /// <summary>
        /// Default chart palette of eleven fully opaque colours, ending with black.
        /// </summary>
        internal static Color[] defaultColors = {
            Color.FromArgb(255,80,95,181),
            Color.FromArgb(255,242,141,42),
            Color.FromArgb(255,176,101,146),
            Color.FromArgb(255,56,151,211),
            Color.FromArgb(255,167,169,170),
            Color.FromArgb(255,249,206,88),
            Color.FromArgb(255,30,160,136),
            Color.FromArgb(255,28,106,143),
            Color.FromArgb(255,163,164,207),
            Color.FromArgb(255,230,231,232),
            Color.Black
        };

        /// <summary>
        /// Word cloud palette: the chart palette without its fifth, tenth and eleventh entries.
        /// </summary>
        internal static Color[] defaultWordcloudColors = {
            Color.FromArgb(255,80,95,181),
            Color.FromArgb(255,242,141,42),
            Color.FromArgb(255,176,101,146),
            Color.FromArgb(255,56,151,211),            
            Color.FromArgb(255,249,206,88),
            Color.FromArgb(255,30,160,136),
            Color.FromArgb(255,28,106,143),
            Color.FromArgb(255,163,164,207),           
        };

        /// <summary>
        /// Loads the settings on first access and caches them. A missing file, or a file holding
        /// JSON null, gives defaults; any read or parse error is logged and also gives defaults, so
        /// the getter does not return null. The file is not reread while the cached object exists.
        /// </summary>
        private static InternalUserSettings Instance
        {
            get
            {
                if (settings == null)
                {
                    try
                    {
                        string appDataFolder = iFileAccess.Instance.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BelviTroAddin";
                        iFileAccess.Instance.CreateDirectory(appDataFolder);
                        if (iFileAccess.Instance.FileExists(appDataFolder + @"\settings.json"))
                        {
                            settings = JsonConvert.DeserializeObject<InternalUserSettings>(iFileAccess.Instance.FileReadAllText(appDataFolder + @"\settings.json"));
                        }

                        if (settings == null)
                        {
                            settings = new InternalUserSettings();
                        }
                    }
                    catch (Exception ex)
                    {
                        settings = new InternalUserSettings();
                        logger.Error(ex, "Exception occurred while reading settings file.");
                    }
                }

                return settings;
            }
        }

        /// <summary>
        /// While non-null, this drives ChartType, ChartColorType, ShowCountdownTimer, and both the
        /// plain and AW forms of UseBulletsOnChart, ChartValueFormat and CountdownTime. Setting it
        /// back to null makes those getters return the stored values again.
        /// </summary>
        public static ISettingsOverride Override
        {
            get
            {
                return _override;
            }

            set
            {
                _override = value;
            }
        }

        /// <summary>
        /// this is adjusting to only write the user file if the user is logged in.
        /// Otherwise we will keep what is in memory and in the .json file already
        /// </summary>
        /// <param name="sender">this doesnt do anythign</param>
        /// <param name="e">this is also not used</param>
        private static void SaveWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            // Runs on the worker thread and serializes the field as it stands at that moment, with
            // enums written as names. The same text goes to the server and to the local file.
            string sSettings = JsonConvert.SerializeObject(settings, Formatting.Indented, new StringEnumConverter(), new IsoDateTimeConverter());
            if (SettingsServer.Instance != null)
            {
                try
                {
                    // The server copy is written only while an account is signed in. A server
                    // failure is logged, and the local write below still runs.
                    if (AuthenticationModule.MyAccount != null)
                    {
                        SettingsServer.Instance.WriteUserSettings(sSettings);
                    }
                }
                catch (Exception ex)
                {
                    logger.Error(ex, "Exception occurred while saving user settings.");

                }
            }

            //save them locally too, just in case following the rules have them logged out
            string appDataFolder = iFileAccess.Instance.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BelviTroAddin";
            iFileAccess.Instance.CreateDirectory(appDataFolder);

            // The local write sits outside any try; if it throws, BackgroundWorker passes the
            // exception to RunWorkerCompleted.
            iFileAccess.Instance.FileWriteAllText(appDataFolder + @"\settings.json", sSettings);

        }

        /// <summary>
        /// Runs after each save and, if more requests arrived meanwhile, starts exactly one more
        /// save, which serializes the newest state. For example, three calls during a running save
        /// lead to one extra save, not three.
        /// </summary>
        private static void SaveWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (savePending)
            {
                savePending = false;
                SaveSettings();
            }
        }

        /// <summary>
        /// Creates the worker on first use and starts it when idle. While it is busy, the request
        /// is only flagged, so a call here does not start a second run while one is in progress.
        /// </summary>
        public static void SaveSettings()
        {
            if (saveWorker == null)
            {
                saveWorker = new BackgroundWorker();
                saveWorker.DoWork += SaveWorker_DoWork;
                saveWorker.RunWorkerCompleted += SaveWorker_RunWorkerCompleted;
            }

            if (saveWorker != null && !saveWorker.IsBusy)
            {
                saveWorker.RunWorkerAsync();
            }
            else
            {
                savePending = true;
            }
        }

        /// <summary>
        /// Swaps in a whole settings object, for example an edited result of Copy, and saves it.
        /// </summary>
        public static void ApplyUserSettings(InternalUserSettings newSettings)
        {
            settings = newSettings;
            SaveSettings();
        }

        /// <summary>
        /// Returns a detached copy; changes to it take effect only through ApplyUserSettings.
        /// </summary>
        public static InternalUserSettings Copy()
        {
            return Instance.Copy();
        }

        /// <summary>
        /// returns true if it was able to reload it from the website, returns false if the web server couldnt be called, however, there is no guarantee
        /// that there are user settings there so you can't be totally sure that the user is logged in or not if false is returned
        /// </summary>
        /// <returns></returns>
        public static bool ReloadSettings()
        {
            bool ret = false;
            if (SettingsServer.Instance != null)
            {
                try
                {
                    // This local variable shadows the static field, which is why the assignment
                    // below names UserSettings.settings explicitly.
                    string settings = SettingsServer.Instance.ReadUserSettings();
                    if (settings != null)
                    {
                        // The server copy replaces the cached object without being written to the
                        // local file. If the server text is JSON null, the field becomes null and
                        // the next Instance access reloads from the local file.
                        UserSettings.settings = JsonConvert.DeserializeObject<InternalUserSettings>(settings);
                        ret = true;
                    }
                }
                catch (Exception ex)
                {
                    logger.Error(ex, "Exception occurred while loading user settings.");
                }
            }

            return ret;
        }

        /// <summary>
        /// Puts newQuestion first, trims the list to five and saves. No duplicate check is made, so
        /// adding the same question again keeps both copies.
        /// </summary>
        public static void AddCustomQuestion(UserSettings.CustomQuestion newQuestion)
        {
            //Make sure the question is at the top of the list
            Instance.customQuestions.Insert(0, newQuestion);
            //Drop off the last question above 5
            while (Instance.customQuestions.Count > 5)
            {
                // With five stored questions, inserting a sixth shifts the old fifth to index 5,
                // which is removed here.
                Instance.customQuestions.RemoveAt(5);
            }
            SaveSettings();
        }

        /// <summary>
        /// Getters like this one return Override's value while Override is set, but the setter
        /// always writes the stored field, which shows again once Override is cleared. Setters of
        /// this kind do not save.
        /// </summary>
        public static TWChartType ChartType
        {
            get
            {
                if (Override != null)
                {
                    return Override.ChartType;
                }
                return Instance.chartType;
            }
            set
            {
                Instance.chartType = value;
            }
        }

        public static bool UseBulletsOnChart
        {
            get
            {
                if (Override != null)
                {
                    // With an override in place, bullets are used exactly when its
                    // ChartLabelFormat is BULLETS.
                    return Override.ChartLabelFormat == TWLabelFormat.BULLETS;
                }
                return Instance.useBulletsOnChart;
            }
            set
            {
                Instance.useBulletsOnChart = value;
            }
        }

        public static ChartValueFormat ChartValueFormat
        {
            get
            {
                if (Override != null)
                {
                    return Override.ChartValueFormat;
                }
                return Instance.chartValueFormat;
            }
            set
            {
                Instance.chartValueFormat = value;
            }
        }

        public static TWColorType ChartColorType
        {
            get
            {
                if (Override != null)
                {
                    return Override.ChartColorType;
                }
                return Instance.chartColorType;
            }
            set
            {
                Instance.chartColorType = value;
            }
        }

        /// <summary>
        /// Pass-through properties like this one change memory only; the value reaches disk at the
        /// next SaveSettings call.
        /// </summary>
        public static bool SendNonPollingSlides
        {
            get
            {
                return Instance.sendNonPollingSlides;
            }
            set
            {
                Instance.sendNonPollingSlides = value;
            }
        }

        public static TWResultDisplay ResultsDisplay
        {
            get
            {
                return Instance.resultsDisplay;
            }
            set
            {
                Instance.resultsDisplay = value;
            }
        }

        public static bool SendChartsToParticipants
        {
            get
            {
                return Instance.sendChartsToParticipants;
            }
            set
            {
                Instance.sendChartsToParticipants = value;
            }
        }

        public static bool ShowCountdownTimer
        {
            get
            {
                if (Override != null)
                {
                    return Override.ShowCountdownTimer;
                }
                return Instance.showCountdownTimer;
            }
            set
            {
                Instance.showCountdownTimer = value;
            }
        }

        public static int CountdownTime
        {
            get
            {
                if (Override != null)
                {
                    return Override.CountdownTime;
                }
                return Instance.countdownTime;
            }
            set
            {
                Instance.countdownTime = value;
            }
        }

        public static bool ShowCorrectAnswerIndicators
        {
            get
            {
                return Instance.showCorrectAnswerIndicators;
            }
            set
            {
                Instance.showCorrectAnswerIndicators = value;
            }
        }

        public static bool SuppressRememberMe
        {
            get
            {
                return Instance.suppressRememberMe;
            }
            set
            {
                Instance.suppressRememberMe = value;
            }
        }

        public static bool RememberMe
        {
            get
            {
                return Instance.rememberMe;
            }
            set
            {
                Instance.rememberMe = value;
            }
        }

        public static string DefaultCourse
        {
            get
            {
                return Instance.defaultCourse;
            }
            set
            {
                Instance.defaultCourse = value;
            }
        }

        public static string HighestUsedVersion
        {
            get
            {
                return Instance.highestUsedVersion;
            }
            set
            {
                Instance.highestUsedVersion = value;
            }
        }

        public static bool ShowbarCollapsed
        {
            get
            {
                return Instance.showbarCollapsed;
            }
            set
            {
                Instance.showbarCollapsed = value;
            }
        }

        public static bool ShowbarAlwaysVisible
        {
            get
            {
                // True only when an account is signed in and the stored flag is set. The
                // non-short-circuit & evaluates both sides, and the stored flag itself is kept
                // while signed out.
                return AuthenticationModule.MyAccount != null & Instance.showbarAlwaysVisible;
            }
            set
            {
                Instance.showbarAlwaysVisible = value;
            }
        }

        public static bool AutoUpdateCheck
        {
            get
            {
                return Instance.autoUpdateCheck;
            }
            set
            {
                // Changing this clears any ignored version and saves at once; setting the same
                // value again does nothing.
                if (Instance.autoUpdateCheck != value)
                {
                    Instance.autoUpdateCheck = value;
                    Instance.ignoreWindowsVersionUpdate = null;
                    SaveSettings();
                }
            }
        }

        /// <summary>
        /// Holds the version the user chose to skip; AutoUpdateCheck clears it whenever that
        /// setting changes.
        /// </summary>
        public static string IgnoreVersionUpdate
        {
            get
            {
                return Instance.ignoreWindowsVersionUpdate;
            }
            set
            {
                // only allow setting this if the auto update setting is turned on otherwise this is completely useless
                if (Instance.autoUpdateCheck && Instance.ignoreWindowsVersionUpdate != value)
                {
                    Instance.ignoreWindowsVersionUpdate = value;
                    SaveSettings();
                }
            }
        }

        public static bool AutoStartCountdown
        {
            get
            {
                return Instance.autoStartCountdown;
            }
            set
            {
                Instance.autoStartCountdown = value;
            }
        }

        public static bool SupportsClickers
        {
            get
            {
                return Instance.supportsClickers;
            }
            set
            {
                // Like ResultSlideHidePollingSlideResults below, this saves at once, but only when
                // the value actually changes.
                if (Instance.supportsClickers != value)
                {
                    Instance.supportsClickers = value;
                    SaveSettings();
                }
            }
        }

        public static bool ResultSlideHidePollingSlideResults
        {
            get
            {
                return Instance.resultSlideHidePollingSlideResults;
            }
            set
            {
                if (Instance.resultSlideHidePollingSlideResults != value)
                {
                    Instance.resultSlideHidePollingSlideResults = value;
                    SaveSettings();
                }
            }
        }

        public static CAIType CorrectAnswerIndicator
        {
            get
            {
                return Instance.correctAnswerIndicator;
            }
            set
            {
                Instance.correctAnswerIndicator = value;
            }
        }

        /// <summary>
        /// Returns the live list, so edits through it change the settings in memory; the setter
        /// replaces the list without saving.
        /// </summary>
        public static List<CustomQuestion> CustomQuestions
        {
            get
            {
                return Instance.customQuestions;
            }
            set
            {
                Instance.customQuestions = value;
            }
        }

        /// <summary>
        /// Returns the first entry whose name matches exactly, or null. The stored object itself is
        /// returned, so editing it edits the settings.
        /// </summary>
        public static SizePosition GetCustomSizePosition(string name)
        {
            foreach (SizePosition item in Instance.customSizePositions)
            {
                if (name == item.name)
                {
                    return item;
                }
            }

            return null;
        }

        /// <summary>
        /// Clears the custom size position with the given name
        /// </summary>
        /// <param name="name"></param>
        public static void ClearCustomSizePosition(string name)
        {
            for (int i = 0; i < Instance.customSizePositions.Count; i++)
            {
                if (name == Instance.customSizePositions[i].name)
                {
                    // Only the first match is removed and nothing is saved; SaveCustomSizePosition
                    // relies on this to keep one entry per name.
                    Instance.customSizePositions.RemoveAt(i);
                    break;
                }
            }
        }

        /// <summary>
        /// Replaces any entry with the same name by removing it and appending the new one at the
        /// end, then saves. A null argument is ignored.
        /// </summary>
        public static void SaveCustomSizePosition(SizePosition newSizePosition)
        {
            if (newSizePosition != null)
            {
                ClearCustomSizePosition(newSizePosition.name);
                Instance.customSizePositions.Add(newSizePosition);
                SaveSettings();
            }
        }

        public static int CountdownTimeAW
        {
            get
            {
                if (Override != null)
                {
                    // The override has a single CountdownTime, which serves both this property and
                    // CountdownTime.
                    return Override.CountdownTime;
                }
                return Instance.countdownTimeAW;
            }
            set
            {
                Instance.countdownTimeAW = value;
            }
        }

        public static int DefaultAnswerChoicesAW
        {
            get
            {
                //Sanitize the value, in case the setting file has some dodgy numbers
                if (Instance.defaultAnswerChoicesAW <= 1 || Instance.defaultAnswerChoicesAW >= 11)
                {
                    // Valid counts run from 2 to 10; a stored 1 or 11 both read as 4, while a
                    // stored 7 reads as 7.
                    return 4;
                }
                return Instance.defaultAnswerChoicesAW;
            }
            // The same 2 to 10 range applies on write, so setting 0 or 12 stores 4.
            set
            {
                //Sanitize the value
                Instance.defaultAnswerChoicesAW = (value > 1 && value < 11) ? value : 4;
            }
        }

        public static bool UseBulletsOnChartAW
        {
            get
            {
                if (Override != null)
                {
                    return Override.ChartLabelFormat == TWLabelFormat.BULLETS;
                }
                return Instance.useBulletsOnChartAW;
            }
            set
            {
                Instance.useBulletsOnChartAW = value;
            }
        }

        public static TWResultDisplay ResultsDisplayAW
        {
            get
            {
                return Instance.resultsDisplayAW;
            }
            set
            {
                Instance.resultsDisplayAW = value;
            }
        }

        public static bool SendChartsToParticipantsAW
        {
            get
            {
                return Instance.sendChartsToParticipantsAW;
            }
            set
            {
                Instance.sendChartsToParticipantsAW = value;
            }
        }

        public static bool SendScreenshotToParticipantsAW
        {
            get
            {
                return Instance.sendScreenshotToParticipantsAW;
            }
            set
            {
                Instance.sendScreenshotToParticipantsAW = value;
            }
        }

        public static ChartValueFormat ChartValueFormatAW
        {
            get
            {
                if (Override != null)
                {
                    return Override.ChartValueFormat;
                }
                return Instance.chartValueFormatAW;
            }
            set
            {
                Instance.chartValueFormatAW = value;
            }

        }

        public static double CorrectPointsAW
        {
            get
            {
                return Instance.correctPointsAW;
            }
            set
            {
                Instance.correctPointsAW = value;
            }
        }

        public static Color[] DefaultChartColors
        {
            get
            {
                // Returns the shared array itself, so a change to an element is seen by every
                // later caller.
                return defaultColors;
            }
        }

        public static Color[] DefaultWordcloudColors
        {
            get
            {
                // Shares its array in the same way as DefaultChartColors.
                return defaultWordcloudColors;
            }
        }
    }
}
