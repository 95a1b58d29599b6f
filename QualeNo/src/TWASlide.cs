using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Interop.PowerPoint;
using QualeNo.Slides;
using QualeNo.Utilities;

namespace QualeNo
{
    /// <summary>
    /// A slide of the add-in: the PowerPoint slide, its kind (the "TYPE" tag) and the shapes and effects it owns.
    /// PollingSlide and ResultsSlide build on it; a slide of a kind the add-in can't poll loads as UnsupportedSlide.
    /// </summary>
    abstract class TWASlide
    {
        public static string SLIDE_TYPE_TAG = "TYPE";
        public static string GUID_TAG = "SLIDEGUID";

        protected static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        internal Slide _slide;
        internal TPSlideType _slideType;
        internal bool _isDirty;

        public event EventHandler Update;

        public abstract string SlideTypeText { get; }

        public Slide PPSlide { get { return _slide; } }
        public TPSlideType SlideType { get { return _slideType; } }
        public bool IsDisposed { get; private set; }

        /// <summary> While set (a chart is being drawn), Dispose leaves the slide alone. </summary>
        public bool BlockDispose { get; set; }

        public PollingSlide PollingSlide { get { return this as PollingSlide; } }
        public IChartSlide ChartSlide { get { return this as IChartSlide; } }

        public virtual string LorvoniaQuestionID
        {
            get { return _slide.Tags[GUID_TAG]; }
            set { _slide.Tags.Add(GUID_TAG, value); }
        }

        /// <summary> The add-in's slide for a PowerPoint slide, or null for a slide that isn't one. </summary>
        public static TWASlide LoadSlide(Slide slide)
        {
            return ConditionalLoadSlide(slide, null);
        }

        /// <summary> As LoadSlide, for a slide of one of the kinds (all kinds when null). </summary>
        public static TWASlide ConditionalLoadSlide(Slide slide, TPSlideType[] types)
        {
            TPSlideType type;
            if (slide == null || !Enum.TryParse(slide.Tags[SLIDE_TYPE_TAG], out type) || (types != null && !types.Contains(type)))
            {
                return null;
            }
            TWASlide loaded = type == TPSlideType.MultiChoiceResultSlide ? (TWASlide)ResultsSlide.LoadSlide(slide) : PollingSlide.LoadSlide(slide);
            return loaded ?? UnsupportedSlide.LoadSlide(slide, type);
        }

        public virtual void Save()
        {
            _slide.Tags.Add(SLIDE_TYPE_TAG, _slideType.SaveValue());
        }

        public virtual bool Dispose()
        {
            if (BlockDispose)
            {
                return false;
            }
            IsDisposed = true;
            return true;
        }

        public Shape FindShape(string name)
        {
            return _slide.FindShape(name);
        }

        public IEnumerable<Shape> FindShapes(string namePrefix)
        {
            return _slide.FindAllShapeStartsWith(namePrefix);
        }

        /// <summary> The effects of the main sequence on shapes whose names start with the prefix. </summary>
        public List<Effect> FindEffects(string namePrefix)
        {
            List<Effect> effects = new List<Effect>();
            foreach (Effect effect in _slide.TimeLine.MainSequence)
            {
                if (effect.Shape != null && effect.Shape.Name.StartsWith(namePrefix))
                {
                    effects.Add(effect);
                }
            }
            return effects;
        }

        /// <summary> Moves the running show on (as a click would). </summary>
        public void AdvanceSlide()
        {
            if (ControlModule.powerPointApp.SlideShowWindows.Count > 0)
            {
                ControlModule.powerPointApp.SlideShowWindows[1].View.Next();
            }
        }

        /// <summary> Makes the slide a plain slide again, when the shapes it needs are gone. </summary>
        public void DemoteSlide()
        {
            logger.Info("Demoting slide " + _slide.SlideIndex + " (" + SlideTypeText + ")");
            _slide.Tags.Delete(SLIDE_TYPE_TAG);
            Dispose();
        }

        protected void OnUpdate(object data)
        {
            Update?.Invoke(this, EventArgs.Empty);
        }

        internal virtual void HandleNextSlide()
        {
        }

        internal virtual void HandleOnPrevious()
        {
        }

        internal virtual void HandleOnNext()
        {
        }

        internal virtual void HandleColorSchemeChanged()
        {
        }

        public virtual void ConvertMacSlide()
        {
        }

        public abstract void HandleWindowSelectionChange(Selection sel);

        public abstract void ProcessLastSelectionData(ControlModule.LastSelectionData sel, bool selectionChanged);
    }
}
