/*
 * Sets up NLog at startup so all loggers, from Trace level up, write to a per-name text file under
 * the user's application data folder, to the attached debugger, to a Sentry target and to a debug
 * window target, and it also counts repeated warnings by code. Initialize must run before the
 * first SentryTarget is built, because that constructor reads the stored version. The stored tag
 * callback is read later, when an error is uploaded. The Sentry target keeps the last ten rendered
 * entries as breadcrumbs. For an Error-level event that carries an exception, it sends that
 * exception along with them, unless it is the same exception object as the previous upload.
 */
using NLog;
using System;
using System.Collections.Generic;
using NLog.Targets;
using SharpRaven;
using SharpRaven.Data;

/*
 * Make sure to initialize the module with LogModule.Initialize() at the beginning of your code.
 */

namespace LanbeRo
{
    public static class LogModule
    {

        public delegate void GenerateLogEntryTags(SortedList<string, string> tags);

        private static Logger logger = LogManager.GetCurrentClassLogger();
        internal static GenerateLogEntryTags generateLogEntryTags = null;
        internal static Version appVersion;

        public static void TestLog()
        {
            logger.Error(new Exception("Test Log"));
        }

        //Reoccurance Watch tracks warnings that are not necessarily fatal, but are worth recording how often they occur.
        public enum ReoccuranceWatch
        {
            SelectionMoveTimer_ObjectNotFound
        }
        private static SortedList<ReoccuranceWatch, int> reoccurances = new SortedList<ReoccuranceWatch, int>();
        /// <summary>
        /// The first call for a code stores 1 and logs a warning. Later calls add one, and only the
        /// call whose count equals limit logs an Error with the count appended. With limit 3, calls
        /// one and two warn, call three errors, and call four onward warn again. With limit 1 the
        /// first call still only warns, because it never reaches the comparison.
        /// </summary>
        public static void LogOnReoccurrance(Logger log, ReoccuranceWatch code, int limit, Exception ex, string message)
        {
            if (reoccurances.ContainsKey(code))
            {
                reoccurances[code] += 1;
                if (reoccurances[code] == limit)
                    log.Error(ex, message + " occurred at least " + limit.ToString() + " times.");
                else
                    log.Warn(ex, message);
            }
            else
            {
                reoccurances.Add(code, 1);
                log.Warn(ex, message);
            }
        }

        /// <summary>
        /// Stores the tag callback and version for SentryTarget, then replaces
        /// LogManager.Configuration as a whole with four rules, each taking Trace and above.
        /// </summary>
        public static void Initialize(string name, GenerateLogEntryTags tagGenerator, Version version)
        {
            generateLogEntryTags = tagGenerator;
            appVersion = version;

            //Mostly for debugging purposes.  ThrowConfigExceptions causes the app to fail when there is a problem with the config.
            LogManager.ThrowConfigExceptions = false;
            var config = new NLog.Config.LoggingConfiguration();
            var fileTarget = new FileTarget();
            config.AddTarget("file", fileTarget);
            fileTarget.FileName = "${specialfolder:folder=ApplicationData}/BelviTroAddin/" + name + ".txt";
            fileTarget.Layout = "* ${longdate} ${level} ${threadid} ${logger} ${newline}" +
                    "${message} ${exception:format=toString,Data:maxInnerExceptionLevel=10}";
            // At each startup the existing file is moved to the archives folder, named by date,
            // and at most 20 archives are kept.
            fileTarget.ArchiveOldFileOnStartup = true;
            fileTarget.ArchiveFileName = "${specialfolder:folder=ApplicationData}/BelviTroAddin/archives/" + name + ".{#}.txt";
            fileTarget.ArchiveNumbering = ArchiveNumberingMode.Date;
            fileTarget.MaxArchiveFiles = 20;

            var rule = new NLog.Config.LoggingRule("*", LogLevel.Trace, fileTarget);
            config.LoggingRules.Add(rule);

            var debugTarget = new NLog.Targets.DebuggerTarget();
            debugTarget.Layout = "* ${longdate} ${level} ${threadid} ${logger} ${newline}" +
                    "${message} ${exception:format=toString,Data:maxInnerExceptionLevel=10}";
            var debugRule = new NLog.Config.LoggingRule("*", LogLevel.Trace, debugTarget);
            config.LoggingRules.Add(debugRule);

            // Built only after appVersion is set, because its constructor reads it.
            var sentryTarget = new SentryTarget();
            config.AddTarget("sentry", sentryTarget);
            sentryTarget.Layout = "${message} ${exception:format=toString,Data:maxInnerExceptionLevel=10}";
            var sentryRule = new NLog.Config.LoggingRule("*", LogLevel.Trace, sentryTarget);
            config.LoggingRules.Add(sentryRule);

            // Feeds the debug window
            var debugWindowTarget = new QualeNo.Utilities.Logging.DebugWindowTarget();
            // Reuses the debugger layout so the window and debugger show identical text.
            debugWindowTarget.Layout = debugTarget.Layout;
            config.LoggingRules.Add(new NLog.Config.LoggingRule("*", LogLevel.Trace, debugWindowTarget));

            LogManager.Configuration = config;

        }
    }


    //Log target for uploading to Sentry.io
    class SentryTarget : TargetWithLayout
    {
        static string SENTRY_URL = "YOUR_SENTRY_DSN";
        static RavenClient sentry;


        //Keep a queue of log events, in Sentry they are attached to errors on upload
        List<Breadcrumb> eventQueue = new List<Breadcrumb>();
        public SentryTarget()
        {
            if(sentry == null)
            {
                sentry = new RavenClient(SENTRY_URL);
                sentry.Release = LogModule.appVersion.ToString(3);
            }
        }

        /// <summary>
        /// Every event becomes a breadcrumb, but only an event whose level is exactly Error and
        /// that has an exception triggers an upload. Fatal events are not uploaded.
        /// </summary>
        protected override void Write(NLog.Common.AsyncLogEventInfo logEvent)
        {
            var crumb = new Breadcrumb(logEvent.LogEvent.Level.Name, BreadcrumbType.Navigation);
            crumb.Message = Layout.Render(logEvent.LogEvent);
            eventQueue.Add(crumb);
            // Drops the oldest entries so the newest ten remain, including the current one.
            while(eventQueue.Count > 10)
            {
                eventQueue.RemoveAt(0);
            }

            if (logEvent.LogEvent.Level == LogLevel.Error && logEvent.LogEvent.Exception != null)
            {
                UploadLog(logEvent.LogEvent.Message, logEvent.LogEvent.Exception);
            }
        }

        /// <summary>
        /// Static and shared by all instances, so the same exception object logged twice in a row
        /// is sent only once.
        /// </summary>
        static Exception lastSentryException = null;
        private void UploadLog(String message, Exception ex)
        {
            if (ex != lastSentryException)
            {
                lastSentryException = ex;
                SentryEvent sentryEvent = new SentryEvent(ex);
                sentryEvent.Message = new SentryMessage(message);

                if (LogModule.generateLogEntryTags != null)
                {
                    var tags = new SortedList<string, string>();
                    // The callback fills a fresh list on each upload. Its keys overwrite any tags
                    // of the same name already on the event.
                    LogModule.generateLogEntryTags(tags);
                    foreach (string key in tags.Keys)
                    {
                        sentryEvent.Tags[key] = tags[key];
                    }
                }
                sentryEvent.Breadcrumbs = eventQueue;
                sentry.Capture(sentryEvent);
            }
        }
    }
}
