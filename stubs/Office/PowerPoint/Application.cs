// Stand-in for PowerPoint's Application (the host program): presentations, document windows with their selection,
// slide-show windows driven by clicks through the slides' animations, and the application events the add-in takes.
// The host's part (stubs/Office/Host) and the tests drive it through the members after "The host's controls".
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public delegate void EApplication_NewPresentationEventHandler(Presentation Pres);
    public delegate void EApplication_AfterPresentationOpenEventHandler(Presentation Pres);
    public delegate void EApplication_PresentationBeforeSaveEventHandler(Presentation Pres, ref bool Cancel);
    public delegate void EApplication_PresentationBeforeCloseEventHandler(Presentation Pres, ref bool Cancel);
    public delegate void EApplication_SlideSelectionChangedEventHandler(SlideRange SldRange);
    public delegate void EApplication_PresentationNewSlideEventHandler(Slide Sld);
    public delegate void EApplication_SlideShowOnNextEventHandler(SlideShowWindow Wn);
    public delegate void EApplication_SlideShowOnPreviousEventHandler(SlideShowWindow Wn);
    public delegate void EApplication_SlideShowNextBuildEventHandler(SlideShowWindow Wn);
    public delegate void EApplication_SlideShowNextClickEventHandler(SlideShowWindow Wn, Effect nEffect);
    public delegate void EApplication_SlideShowEndEventHandler(Presentation Pres);
    public delegate void EApplication_SlideShowBeginEventHandler(SlideShowWindow Wn);
    public delegate void EApplication_SlideShowNextSlideEventHandler(SlideShowWindow Wn);
    public delegate void EApplication_WindowSelectionChangeEventHandler(Selection Sel);
    public delegate void EApplication_ColorSchemeChangedEventHandler(SlideRange SldRange);

    public class Selection
    {
        private readonly DocumentWindow window;

        internal Selection(DocumentWindow window)
        {
            this.window = window;
        }

        public PpSelectionType Type { get; private set; }
        public ShapeRange ShapeRange { get; private set; }
        public SlideRange SlideRange { get; private set; }

        internal void SelectSlide(Slide slide)
        {
            window.View.Slide = slide;
            Type = PpSelectionType.ppSelectionSlides;
            SlideRange = new SlideRange(new[] { slide });
            ShapeRange = null;
        }

        internal void SelectShapes(IEnumerable<Shape> shapes, bool text)
        {
            List<Shape> selected = shapes.ToList();
            Type = text ? PpSelectionType.ppSelectionText : PpSelectionType.ppSelectionShapes;
            ShapeRange = new ShapeRange(window.View.Slide, selected);
        }
    }

    public class View
    {
        public dynamic Slide { get; internal set; }
    }

    public class Pane
    {
        public bool Active { get; private set; }

        public void Activate()
        {
            Active = true;
        }
    }

    public class Panes
    {
        private readonly List<Pane> panes = new List<Pane> { new Pane(), new Pane(), new Pane() };

        public int Count { get { return panes.Count; } }
        public Pane this[int Index] { get { return panes[Index - 1]; } }
    }

    public class DocumentWindow
    {
        private static int lastHandle = 0x10000;

        internal DocumentWindow(Presentation presentation)
        {
            Presentation = presentation;
            HWND = lastHandle += 0x10;
            Selection = new Selection(this);
        }

        public int HWND { get; private set; }
        public Presentation Presentation { get; private set; }
        public View View { get; } = new View();
        public Panes Panes { get; } = new Panes();
        public Selection Selection { get; private set; }
    }

    public class DocumentWindows
    {
        internal readonly List<DocumentWindow> list = new List<DocumentWindow>();

        public int Count { get { return list.Count; } }
        public DocumentWindow this[int Index] { get { return list[Index - 1]; } }
    }

    /// <summary> A running show: the slide shown and how many of its clicks were made. </summary>
    public class SlideShowView
    {
        private readonly SlideShowWindow window;
        private int clickIndex;

        internal SlideShowView(SlideShowWindow window)
        {
            this.window = window;
        }

        public Slide Slide { get; private set; }
        public PpSlideShowState State { get; set; } = PpSlideShowState.ppSlideShowRunning;

        public int GetClickIndex()
        {
            return clickIndex;
        }

        public void GotoSlide(int Index, MsoTriState ResetSlide = MsoTriState.msoTrue)
        {
            Slide = window.Presentation.Slides[Index];
            // ResetSlide is ignored and every visit starts again at click 0, whereas PowerPoint
            // with msoFalse picks up a revisited slide's animations where they stopped.
            clickIndex = 0;
            window.Application.OnSlideShowNextSlide(window);
        }

        /// <summary> The next click of the slide's animations, else the next slide; after the last, the show ends. </summary>
        public void Next()
        {
            if (clickIndex < Slide.TimeLine.MainSequence.Clicks)
            {
                clickIndex++;
                window.Application.OnSlideShowNextClick(window, Slide.TimeLine.MainSequence.FindFirstAnimationForClick(clickIndex));
                window.Application.OnSlideShowOnNext(window);
            }
            else if (Slide.SlideIndex < window.Presentation.Slides.Count)
            {
                GotoSlide(Slide.SlideIndex + 1);
                window.Application.OnSlideShowOnNext(window);
            }
            else
            {
                window.Application.EndSlideShow(window);
            }
        }

        public void Previous()
        {
            if (clickIndex > 0)
            {
                clickIndex--;
            }
            else if (Slide.SlideIndex > 1)
            {
                GotoSlide(Slide.SlideIndex - 1);
            }
            window.Application.OnSlideShowOnPrevious(window);
        }
    }

    public class SlideShowWindow
    {
        private static int lastHandle = 0x20000;

        internal SlideShowWindow(Application application, Presentation presentation)
        {
            Application = application;
            Presentation = presentation;
            HWND = lastHandle += 0x10;
            View = new SlideShowView(this);
        }

        internal Application Application { get; private set; }
        public Presentation Presentation { get; private set; }
        public SlideShowView View { get; private set; }
        public int HWND { get; private set; }
    }

    public class SlideShowWindows
    {
        internal readonly List<SlideShowWindow> list = new List<SlideShowWindow>();

        public int Count { get { return list.Count; } }
        public SlideShowWindow this[int Index] { get { return list[Index - 1]; } }
    }

    public class Application
    {
        private readonly List<Presentation> presentations = new List<Presentation>();

        /// <summary>
        /// These are fixed values here, whereas PowerPoint reports the version and build of the
        /// running program.
        /// </summary>
        public string Version { get; set; } = "16.0";
        public string Build { get; set; } = "4266";
        public LanguageSettings LanguageSettings { get; } = new LanguageSettings();
        public DocumentWindows Windows { get; } = new DocumentWindows();
        public SlideShowWindows SlideShowWindows { get; } = new SlideShowWindows();
        public bool HasQuit { get; private set; }

        public Presentation ActivePresentation { get { return ActiveWindow?.Presentation; } }
        /// <summary>
        /// The most recently added document window counts as active, whereas PowerPoint gives the
        /// window that has the focus.
        /// </summary>
        public DocumentWindow ActiveWindow { get { return Windows.list.LastOrDefault(); } }

        public void Quit()
        {
            // This only sets a flag, and windows, presentations and event handlers stay as they
            // are, whereas PowerPoint closes the application.
            HasQuit = true;
        }

        public event EApplication_NewPresentationEventHandler NewPresentation;
        public event EApplication_AfterPresentationOpenEventHandler AfterPresentationOpen;
        public event EApplication_PresentationBeforeSaveEventHandler PresentationBeforeSave;
        public event EApplication_PresentationBeforeCloseEventHandler PresentationBeforeClose;
        public event EApplication_SlideSelectionChangedEventHandler SlideSelectionChanged;
        public event EApplication_PresentationNewSlideEventHandler PresentationNewSlide;
        public event EApplication_SlideShowOnNextEventHandler SlideShowOnNext;
        public event EApplication_SlideShowOnPreviousEventHandler SlideShowOnPrevious;
        public event EApplication_SlideShowNextBuildEventHandler SlideShowNextBuild;
        public event EApplication_SlideShowNextClickEventHandler SlideShowNextClick;
        public event EApplication_SlideShowEndEventHandler SlideShowEnd;
        public event EApplication_SlideShowBeginEventHandler SlideShowBegin;
        public event EApplication_SlideShowNextSlideEventHandler SlideShowNextSlide;
        public event EApplication_WindowSelectionChangeEventHandler WindowSelectionChange;
        public event EApplication_ColorSchemeChangedEventHandler ColorSchemeChanged;

        internal void OnPresentationNewSlide(Slide slide) { PresentationNewSlide?.Invoke(slide); }
        internal void OnSlideShowOnNext(SlideShowWindow window) { SlideShowOnNext?.Invoke(window); }
        internal void OnSlideShowOnPrevious(SlideShowWindow window) { SlideShowOnPrevious?.Invoke(window); }
        internal void OnSlideShowNextSlide(SlideShowWindow window) { SlideShowNextSlide?.Invoke(window); }

        internal void OnSlideShowNextClick(SlideShowWindow window, Effect effect)
        {
            SlideShowNextBuild?.Invoke(window);
            SlideShowNextClick?.Invoke(window, effect);
        }

        internal void EndSlideShow(SlideShowWindow window)
        {
            window.View.State = PpSlideShowState.ppSlideShowDone;
            SlideShowWindows.list.Remove(window);
            SlideShowEnd?.Invoke(window.Presentation);
        }

        // The host's controls: what a user does in PowerPoint

        /// <summary> A new presentation in its own window, with one slide. </summary>
        public Presentation CreatePresentation(string name)
        {
            Presentation presentation = new Presentation(this, name);
            presentations.Add(presentation);
            Windows.list.Add(new DocumentWindow(presentation));
            NewPresentation?.Invoke(presentation);
            SelectSlide(presentation.Slides.Add(1, PpSlideLayout.ppLayoutText));
            return presentation;
        }

        /// <summary> Opens a presentation made earlier (such as one another add-in version saved). </summary>
        public void OpenPresentation(Presentation presentation)
        {
            if (!presentations.Contains(presentation))
            {
                presentations.Add(presentation);
                Windows.list.Add(new DocumentWindow(presentation));
            }
            AfterPresentationOpen?.Invoke(presentation);
        }

        public void SelectSlide(Slide slide)
        {
            ActiveWindow.Selection.SelectSlide(slide);
            SlideSelectionChanged?.Invoke(new SlideRange(new[] { slide }));
            WindowSelectionChange?.Invoke(ActiveWindow.Selection);
        }

        public void SelectShapes(bool text, params Shape[] shapes)
        {
            ActiveWindow.Selection.SelectShapes(shapes, text);
            WindowSelectionChange?.Invoke(ActiveWindow.Selection);
        }

        public bool SavePresentation(Presentation presentation)
        {
            bool cancel = false;
            PresentationBeforeSave?.Invoke(presentation, ref cancel);
            return !cancel;
        }

        public bool ClosePresentation(Presentation presentation)
        {
            bool cancel = false;
            PresentationBeforeClose?.Invoke(presentation, ref cancel);
            if (!cancel)
            {
                presentations.Remove(presentation);
                Windows.list.RemoveAll(w => w.Presentation == presentation);
            }
            return !cancel;
        }

        public void ChangeColorScheme(Presentation presentation)
        {
            ColorSchemeChanged?.Invoke(new SlideRange(presentation.Slides.Cast<Slide>()));
        }

        /// <summary> Starts the show of the presentation on its first slide. </summary>
        public SlideShowWindow RunSlideShow(Presentation presentation)
        {
            SlideShowWindow window = new SlideShowWindow(this, presentation);
            SlideShowWindows.list.Add(window);
            SlideShowBegin?.Invoke(window);
            window.View.GotoSlide(1);
            return window;
        }
    }
}
