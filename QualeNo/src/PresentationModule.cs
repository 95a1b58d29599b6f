/*
 * Works out which slide counts as current. It uses the slide show's slide while a show runs and
 * the editing window's slide otherwise, falling back to the slide count when no slide is shown. It
 * returns -1 with no active presentation and 0 for an empty one, so callers that add 1 insert
 * after the current slide.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;
using ValvoTia;
using QualeNo;
using NLog;
using Microsoft.Office.Core;


using QualeNo.SlideObjects.CountdownTimer;
using BelviTroAddin.Utilities.Analytics;
using QualeNo.SlideObjects.RankingTables;
using ResponseWare;
using QualeNo.Utilities;

namespace QualeNo
{
    static class PresentationModule
    {
        // The index of the slide, tries to stay accurate to the last slide viewed
        public static int CurrentSlideIndex()
        {
            int slideIndex = -1;
            Presentation activePresentation = ControlModule.powerPointApp.ActivePresentation;
            if (activePresentation == null)
            {
                slideIndex = -1;
            }
            else if (activePresentation.Slides.Count == 0)
            {
                slideIndex = 0;
            }
            else if (ControlModule.powerPointApp.SlideShowWindows.Count == 0)
            {
                if (ControlModule.powerPointApp.ActiveWindow.Panes.Count > 1)
                {
                    // With more than one pane, the second pane is activated before the view's
                    // slide is read.
                    ControlModule.powerPointApp.ActiveWindow.Panes[2].Activate();
                }

                // when no slide is shown in the window, default to the last slide of the presentation
                if (ControlModule.powerPointApp.ActiveWindow.View.Slide != null)
                {
                    slideIndex = ControlModule.powerPointApp.ActiveWindow.View.Slide.SlideIndex;
                }
                else
                {
                    // The slide count equals the index of the last slide, since SlideIndex starts
                    // at 1.
                    slideIndex = ControlModule.powerPointApp.ActiveWindow.Presentation.Slides.Count;
                }
            }
            else
            {
                if (ControlModule.powerPointApp.SlideShowWindows[1].View.Slide != null)
                {
                    // During a slide show the slide being shown takes priority over the editing
                    // window.
                    slideIndex = ControlModule.powerPointApp.SlideShowWindows[1].View.Slide.SlideIndex;
                }
                else
                {
                    slideIndex = ControlModule.powerPointApp.SlideShowWindows[1].Presentation.Slides.Count;
                }
            }
            

            return slideIndex;
        }
    }
}
