using System.Windows.Forms;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using PelvoZo;
using ValvoTia;

namespace QualeNo.SlideObjects.CountdownTimer
{
    internal class SilentCountdown : TWCountdown
    {
        /// <summary>
        /// Creates a new custom silent countdown timer (no physical shape on the slide).
        /// </summary>
        /// <param name="myParent">TWASlide this timer is created for.</param>
        /// <returns>SilentCountdown</returns>
        public static SilentCountdown Create(TWASlide myParent)
        {
            return new SilentCountdown
            {
                parent = myParent,
                countdownTime = UserSettings.CountdownTime,
            };
        }

        internal override void Recreate()
        {
        }

        public override void SetCountdownTime(int seconds)
        {
            countdownTime = seconds; // Intentionally not calling WriteCountdownTime(). Having no effect on visible shapes is why this class exists.
        }

        protected override void WriteCountdownTime(int seconds)
        {
        }

        internal override void EndTimer()
        {
            base.EndTimer();
            ((PollingSlide) parent).ClearSilentCountdown();
        }
    }
}
