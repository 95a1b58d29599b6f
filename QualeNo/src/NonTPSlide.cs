/*
 * Helpers for ordinary slides. One builds a response slide that shows only a screenshot URL. The
 * other estimates how much animation time the running slide show still has left from the current
 * click on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValvoTia;
using QualeNo.Slides;
using Microsoft.Office.Interop.PowerPoint;
using System.Windows.Forms;
using ResponseWare;
using BelviTroAddin.Utilities.Analytics;
using QualeNo.SlideObjects;
using QualeNo.Utilities;
using Microsoft.Office.Core;


namespace QualeNo
{
    static class NonTPSlide
    {
        public static ResponseWare.RWBaseSlide CreateRWSlide(string screenShotUrl)
        {
            // The html is just an image tag for the screenshot, and the same URL is the only entry
            // in the file list.
            return new RWBaseSlide()
            {
                text = "Slide",
                html = string.Format("<img src='{0}' />", screenShotUrl),
                files = new List<string>() { screenShotUrl },
            };
        }

        public static float AnimationTime(Slide slide)
        { // provide the amount of remaining animation time left for the given slide
            float baseAnimationTime = 0;
            float parallelAnimationTime = 0;

            // Click index and state are read from the first slide show window.
            int clickIndex = ControlModule.powerPointApp.SlideShowWindows[1].View.GetClickIndex();

            // if the slideshow isn't running, animations aren't firing
            if (ControlModule.powerPointApp.SlideShowWindows[1].View.State == PpSlideShowState.ppSlideShowPaused ||
                ControlModule.powerPointApp.SlideShowWindows[1].View.State == PpSlideShowState.ppSlideShowRunning)
            {
                Sequence sequence = ControlModule.powerPointApp.SlideShowWindows[1].View.Slide.TimeLine.MainSequence;
                Effect effect = sequence.FindFirstAnimationForClick(clickIndex);

                // Walks the main sequence from the first effect of this click. Effects started
                // with the previous one count only as the longest of the group, and each
                // after-previous effect closes the group and adds it to the total. The walk stops
                // at an on-click effect or at the end. For example, A (1s plus 0.5s delay) with B
                // (2s) gives 2, then C after previous (1s) gives a total of 3.
                while (effect != null)
                {
                    var delayTime = effect.Timing.Duration + effect.Timing.TriggerDelayTime;  // add the delay to the duration
                    if (delayTime > parallelAnimationTime)
                    {
                        parallelAnimationTime = delayTime;
                    }

                    // Sequence indexes are 1-based, so Index + 1 exists only while Count is
                    // greater than Index.
                    if (sequence.Count > effect.Index)
                    {
                        if (sequence[effect.Index + 1].Timing.TriggerType == MsoAnimTriggerType.msoAnimTriggerAfterPrevious)
                        {
                            effect = sequence[effect.Index + 1];
                            baseAnimationTime += parallelAnimationTime;
                            parallelAnimationTime = 0;
                        }
                        else if (sequence[effect.Index + 1].Timing.TriggerType == MsoAnimTriggerType.msoAnimTriggerWithPrevious)
                        {
                            effect = sequence[effect.Index + 1];
                        }
                        else
                        {
                            effect = null;
                        }
                    }
                    else
                    {
                        effect = null;
                    }
                }
            }
            // Returns 0 when the show is neither running nor paused.
            return baseAnimationTime + parallelAnimationTime;
        }

    }
}
