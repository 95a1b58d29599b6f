/*
 * Shared countdown logic for slide timers. It keeps the seconds value in memory and in a shape
 * tag, and sets up the appear, disappear and pulse effects positioned around the polling effects.
 * At run time it counts down with a 100 ms WinForms timer against an absolute end time. Each tick
 * recomputes the remaining whole seconds and redraws only when that number changes, and it updates
 * ControlModule.showbar. When the count reaches zero it advances the slide and calls EndTimer.
 * Subclasses decide how the number is drawn by overriding WriteCountdownTime.
 */
using System.Windows.Forms;
using System;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using PelvoZo;
using ValvoTia;
using ControlModule = QualeNo.ControlModule;

namespace QualeNo.SlideObjects.CountdownTimer
{
    internal abstract class TWCountdown : TWSlideObject
    {
        internal static string COUNTDOWN_SECONDS = "TPCountdownSeconds";
        internal static string COUNTDOWN_TYPE = "Type";

        internal const string COUNTDOWN_SHAPE = "TPCountdown";
        internal const string COUNTDOWN_TEXT_SHAPE = "CountdownText";
        /// <summary>
        /// Text scale is measured relative to this width, the size of the default circle.
        /// </summary>
        internal const float DEFAULT_WIDTH = 66.0f;
        protected Shape textShape;
        private Timer countdownTimer;
        private DateTime endTime;


        internal int countdownTime = UserSettings.CountdownTime;
        /// <summary>
        /// The last second value that was drawn. It lets the tick handler skip redrawing the same
        /// number roughly ten times per second.
        /// </summary>
        private int lastTime = -1;

        internal abstract void Recreate();

        public override void SetAnimations()
        {
            ClearAnimations();
            AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
            AddDisppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
        }

        /// <summary>
        /// The grow/shrink effect scales to 80%, repeats 3 times and auto-reverses, so the shape
        /// pulses and returns to full size. It is then moved next to the polling effects.
        /// </summary>
        public void AddPulseAnimation()
        {
            var mainSequence = parent.PPSlide.TimeLine.MainSequence;
            Effect pulse = null;

            pulse = mainSequence.AddEffect(myShape, MsoAnimEffect.msoAnimEffectGrowShrink, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnPageClick);

            pulse.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick;
            pulse.Timing.Duration = .166f;
            pulse.Timing.RepeatCount = 3;
            pulse.Timing.AutoReverse = MsoTriState.msoTrue;

            foreach (AnimationBehavior ab in pulse.Behaviors)
            {
                if (ab.Type == MsoAnimType.msoAnimTypeScale)
                {
                    ab.ScaleEffect.ByX = 80;
                    ab.ScaleEffect.ByY = 80;
                }
            }

            PositionAnimationEffect(pulse);
        }

        /// <summary>
        /// Exit effects go after the "TPPolling" effect FindEffect returns, and entry effects go
        /// after the last "TPPolling" effect. If neither is found, the effect stays where it is.
        /// </summary>
        public override void PositionAnimationEffect(Effect myEffect)
        {
            Effect cdAnim = null;
            if (myEffect.Exit == MsoTriState.msoTrue)
            {
                cdAnim = FindEffect("TPPolling", MsoTriState.msoTrue, false);
            }
            else
            {
                cdAnim = FindLastEffectWith("TPPolling", MsoTriState.msoFalse);
            }
            if (cdAnim != null)
            {
                myEffect.MoveAfter(cdAnim);
            }
        }

        /// <summary>
        /// True when the countdown's entry effect does not wait for a click. False if there is no
        /// such effect.
        /// </summary>
        public bool AutoStart
        {
            get
            {
                bool autostart = false;
                Effect myEffect = this.FindEffect(COUNTDOWN_SHAPE, MsoTriState.msoFalse, false);
                if (myEffect != null)
                {
                    autostart = myEffect.Timing.TriggerType != MsoAnimTriggerType.msoAnimTriggerOnPageClick;
                }
                return autostart;
            }
            set
            {
                // Rebuilding the animations first ensures the entry effect exists before its
                // trigger is changed.
                SetAnimations();
                Effect myEffect = FindEffect(COUNTDOWN_SHAPE, MsoTriState.msoFalse, false);
                if (myEffect != null)
                {
                    myEffect.Timing.TriggerType = value ? Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerAfterPrevious : Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerOnPageClick;
                }
            }
        }

        /// <summary>
        /// Stores the seconds in memory and on the shape's tag, so CircleCountDown.Load and
        /// Recreate can read them back, then redraws the number.
        /// </summary>
        public virtual void SetCountdownTime(int seconds)
        {
            countdownTime = seconds;
            myShape.Tags.Add(COUNTDOWN_SECONDS, seconds.ToString());
            WriteCountdownTime(seconds);
        }

        protected virtual void WriteCountdownTime(int seconds)
        {
            WriteTextImageToShape(textShape, seconds.ToString(), textShape.Width / DEFAULT_WIDTH);
        }

        public void Refresh()
        {
            WriteCountdownTime(countdownTime);
        }

        public bool IsRunning
        {
            get
            {
                return countdownTimer != null && countdownTimer.Enabled;
            }
        }

        /// <summary>
        /// Calls made while a timer already exists are ignored, so the end time cannot be reset by
        /// starting twice. The end time is absolute, so tick delays do not make the count drift.
        /// </summary>
        internal void StartTimer(int countdownTime)
        {
            if (countdownTimer == null)
            {
                countdownTimer = new Timer();
                countdownTimer.Interval = 100;
                countdownTimer.Tick += CountdownTimer_Tick;
                endTime = DateTime.Now.AddSeconds(countdownTime);
                countdownTimer.Start();
                WriteCountdownTime(countdownTime);
                QualeNo.ControlModule.showbar.UpdateCountdownTime(countdownTime);
            }
        }

        /// <summary>
        /// Setting the timer to null is what makes IsRunning false and allows StartTimer to run
        /// again.
        /// </summary>
        internal void StopTimer()
        {
            if (countdownTimer != null)
            {
                countdownTimer.Tick -= CountdownTimer_Tick;
                countdownTimer.Stop();
                countdownTimer = null;
            }
        }

        internal virtual void EndTimer()
        {
            StopTimer();
            QualeNo.ControlModule.showbar.UpdateCountdownTime(0);
        }

        private void CountdownTimer_Tick(object sender, EventArgs e)
        {
            // Rounds up, so 4.2 seconds left shows as 5. The display only reaches 0 once the end
            // time has actually passed.
            var count = (int)Math.Ceiling((endTime - DateTime.Now).TotalSeconds);
            if (count <= 0)
            {
                count = 0;
                lastTime = count;
                WriteCountdownTime(count);
                // The timer is stopped before AdvanceSlide so that no further ticks run while the
                // slide changes. EndTimer then releases the timer.
                countdownTimer.Stop();
                parent.AdvanceSlide();
                EndTimer();
                QualeNo.ControlModule.showbar.UpdateCountdownTime(count);
            }
            else
            {
                if (count != lastTime)
                {
                    lastTime = count;
                    WriteCountdownTime(count);
                    QualeNo.ControlModule.showbar.UpdateCountdownTime(count);
                }
            }
        }

        /// <summary>
        /// Shifts the absolute end time. A negative value shortens the countdown, and the next tick
        /// shows the new remaining time.
        /// </summary>
        internal void ModifyTime(int modTime)
        {
            endTime = endTime.AddSeconds(modTime);
        }
    }
}
