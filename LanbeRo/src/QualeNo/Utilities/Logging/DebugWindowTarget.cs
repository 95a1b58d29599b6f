/*
 * Keeps every rendered log line in an in-memory queue and raises a static event with each one, so
 * a window can show both past and new entries. The static accessors follow whichever target was
 * constructed last.
 */
using System;
using System.Collections.Generic;
using NLog;
using NLog.Common;
using NLog.Targets;

namespace QualeNo.Utilities.Logging
{
    public class DebugWindowTarget : TargetWithLayout
    {
        private static DebugWindowTarget _instance;
        private Queue<string> logQueue = new Queue<string>();

        public DebugWindowTarget()
        {
            _instance = this;
        }

        public delegate void NewLogEntryDelegate(String newLogEntry);

        public static event NewLogEntryDelegate NewLogEntry;

        /// <summary>
        /// Null until a target has been constructed.
        /// </summary>
        public static Queue<string> LogQueue => _instance?.logQueue;

        protected override void Write(AsyncLogEventInfo logEvent)
        {
            var renderedMessage = Layout.Render(logEvent.LogEvent);
            logQueue.Enqueue(renderedMessage);
            NewLogEntry?.Invoke(renderedMessage);
        }
    }
}
