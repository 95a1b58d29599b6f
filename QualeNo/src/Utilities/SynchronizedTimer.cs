/*
 * Wraps a System.Timers.Timer so that its Elapsed event reaches subscribers through a
 * SynchronizationContext rather than on the timer's own thread. The context sits in a static
 * property that each constructor overwrites with the constructing thread's current context, so all
 * instances use the most recently captured or assigned one.
 */
using System;
using System.Threading;
using System.Timers;

namespace QualeNo.Utilities
{
    class SynchronizedTimer
    {
        public SynchronizedTimer(int time)
        {
            // Because the property is static, constructing a new instance replaces the context
            // used by every existing instance. On a thread with no context, Current is null.
            SyncContext = SynchronizationContext.Current;
            timer = new System.Timers.Timer(time);
            timer.Elapsed += new ElapsedEventHandler(Timer_Elapsed);
        }

        public event EventHandler Elapsed;
        public static SynchronizationContext SyncContext { get; set; }
        private System.Timers.Timer timer;

        #region Public Properties

        public double Interval
        {
            get { return timer.Interval; }
            set { timer.Interval = value; }
        }

        #endregion

        #region Public Methods

        public void Start()
        {
            timer.Start();
        }

        public void Stop()
        {
            timer.Stop();
        }

        #endregion

        #region Private Methods

        //The timer's Thread is different to the SynchronizationContext's Thread                                                          
        //so execute the event Thread in the original Thread
        private void Timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Send is synchronous, so the timer thread waits until all handlers have returned.
            SyncContext.Send(state =>
                {
                    if (Elapsed != null) Elapsed(this, EventArgs.Empty);
                }, null);
        }
        #endregion
    }
}
