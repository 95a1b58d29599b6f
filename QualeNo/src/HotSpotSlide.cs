/*
 * Turns a PowerPoint slide into a hot spot polling question. The question text, an uploaded
 * picture and any number of rectangular "TWHSIShape_" indicator shapes mark the answer areas. A
 * new slide gets its image path through the static stagedImage, which InsertSlide sets before
 * creation and CreateSlide reads. Afterwards the slide's tags hold the question XML, and the
 * Question getter rebuilds its answer areas from the current indicator geometry on every read.
 * Selection handlers keep indicators unrotated rectangles and move them with the image. The
 * polling and result handlers feed the image data to polling and draw results on the HotSpotImage
 * wrapper.
 */
using System;
using ValvoTia;
using ValvoTia.Utilities;
using QualeNo.Slides;
using System.Drawing;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Win32;
using System.IO;
using QualeNo.SlideObjects;
using BelviTroAddin.Utilities.Analytics;
using QualeNo.SlideObjects.CountdownTimer;

using QualeNo.Utilities;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using PelvoZo;

namespace QualeNo
{
    class HotSpotSlide : PollingSlide
    {
        /// <summary>
        /// Parsed from the slide's question tag in LoadSlide, and handed to polling as-is apart
        /// from the areas and image data that Question and HandlePollingOpened overwrite.
        /// </summary>
        protected TWHotSpotQuestionModel _question;

        /// <summary>
        /// Image path handed from InsertSlide to CreateSlide; it is non-null only during the
        /// PollingSlide.CreateSlide call, and AddPicture in CreateSlide reads it.
        /// </summary>
        private static string stagedImage = null;
        /// <summary>
        /// Wrapper around the picture, loaded lazily by the Question getter or HandlePollingOpened,
        /// so it may still be null in the setter and result handlers, which check for that.
        /// </summary>
        private QualeNo.SlideObjects.HotSpotImage hotSpotImage;
        public static string HotspotStageImage = Path.GetTempFileName() + "jpg";

        public override TWAPollingType PollingType
        {
            get
            {
                return TWAPollingType.HOTSPOT;
            }
        }

        public override string SlideTypeText
        {
            get
            {
                return Translations.HotSpot;
            }
        }

        public override TWResultDisplay ResultDisplay
        {
            set
            {
                // Only a real change touches the question, animations and saved data, so setting
                // the current value again does nothing.
                if (ResultDisplay != value)
                {
                    if (value == TWResultDisplay.HIDE)
                    {
                        Question.showresults = false.ToLorvoniaBoolean();
                    }
                    else
                    {
                        Question.showresults = true.ToLorvoniaBoolean();
                        if (value == TWResultDisplay.DURING_POLLING)
                        {
                            // Live charting is on only for DURING_POLLING; any other visible mode
                            // shows results without live updates.
                            liveCharting = true;
                        }
                        else
                        {
                            liveCharting = false;
                        }
                    }
                    // must happen after the Question.showresults is set
                    if (hotSpotImage != null)
                    {
                        hotSpotImage.SetAnimations();
                    }
                    // Persists the changed showresults flag, since every setting change is written
                    // back immediately.
                    Save();
                }
            }
        }

        public static void InsertSlide()
        {
            // Lets the user pick a bitmap, JPEG, GIF or PNG file; the first filter entry is
            // preselected.
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = Translations.ImageFiles + " (*.bmp;*.jpg;*.gif;*.png;*.jpeg)|*.bmp;*.jpg;*.gif;*.png;*.jpeg";
            openFileDialog.FilterIndex = 1;
            if (openFileDialog.ShowDialog() == true)
            {
                // ValidateImage returns null for an image it rejects, in which case no slide is
                // created.
                stagedImage = TWHotSpotQuestion.ValidateImage(openFileDialog.FileName);
                if (stagedImage != null)
                {
                    QualeNo.PollingSlide.CreateSlide(TPSlideType.HotSpot, null);
                    // Cleared right away so a later CreateSlide call does not reuse this picture.
                    stagedImage = null;
                }
            }
        }

        public static HotSpotSlide LoadSlide(Slide slide)
        {
            // A null slide yields null rather than an exception.
            if (slide != null)
            {
                HotSpotSlide newSlide = new HotSpotSlide();
                newSlide._slide = slide;
                // If the type tag is missing or unparsable, TryParse leaves _slideType at its
                // default value instead of failing.
                Enum.TryParse<TPSlideType>(slide.Tags[SLIDE_TYPE_TAG], out newSlide._slideType);
                // The cast throws an InvalidCastException if the stored XML describes some other
                // question model.
                newSlide._question = (TWHotSpotQuestionModel)TWQuestionModel.LoadQuestionXML(slide.Tags[QUESTION_DATA_TAG]);
                return newSlide;
            }
            return null;
        }

        public static HotSpotSlide CreateSlide(TWHotSpotQuestionModel question)
        {
            // Without an active presentation nothing is added and null is returned.
            Presentation activePresentation = ControlModule.powerPointApp.ActivePresentation;
            if (activePresentation != null)
            {
                // Inserts right after the slide PresentationModule reports as current; with an
                // empty presentation that index is 0, so the slide becomes slide 1.
                Slide slide = activePresentation.Slides.Add(PresentationModule.CurrentSlideIndex() + 1, PpSlideLayout.ppLayoutText);
                // In the text layout, shape 1 is the title that holds the question and shape 2 is
                // the body placeholder, which is deleted below.
                Shape shape = slide.Shapes[1];
                shape.Name = QUESTION_SHAPE;

                // default question
                if (question == null)
                {
                    question = new TWHotSpotQuestionModel();
                    question.questiontext = Translations.EnterQuestionText;
                    // A new default question starts with a correct value of 1 and the localized
                    // placeholder text.
                    question.correctvalue = 1;
                }

                shape.TextFrame.TextRange.Text = question.questiontext;
                slide.Shapes[2].Delete();
                slide.Tags.Add(SLIDE_TYPE_TAG, TPSlideType.HotSpot.SaveValue());
                // The type and question tags are what LoadSlide and later loads read back to
                // rebuild this object.
                slide.Tags.Add(QUESTION_DATA_TAG, question.SaveQuestionXML());

                // Inserts the staged image as an embedded, not linked, picture at the top-left
                // corner, keeping its native size for now.
                var pic = slide.Shapes.AddPicture(
                    stagedImage,
                    Microsoft.Office.Core.MsoTriState.msoFalse,
                    Microsoft.Office.Core.MsoTriState.msoTrue,
                    0, 0);

                var w = pic.Width;
                var h = pic.Height;

                // Fits the picture into 90% of the master width and 75% of its height, keeping the
                // aspect ratio. For example, on a 720x540 master a 1000x500 image first becomes
                // 648x324; 324 is within 405, so no second shrink is needed.
                if (w > slide.Master.Width * 0.9f)
                {
                    h *= slide.Master.Width * 0.9f / w;
                    w = slide.Master.Width * 0.9f;
                }
                if (h > slide.Master.Height * 0.75f)
                {
                    w *= slide.Master.Height * 0.75f / h;
                    h = slide.Master.Height * 0.75f;
                }

                pic.Width = w;
                pic.Height = h;

                // center - slide.Master Dimensions could be slightly different than actual presentation settings
                // it doesn't include slides widescreen setting
                pic.Left = (slide.Master.Width - w) / 2;
                // Places the picture in the band that starts 20% down the slide and is 75% tall.
                // For the 648x324 example this gives Left 36 and Top 108 + (405 - 324) / 2 =
                // 148.5.
                pic.Top = slide.Master.Height * 0.2f + (slide.Master.Height * 0.75f - h) / 2;

                // PostCreateSlide looks the picture up by this name.
                pic.Name = "TWHotSpotImageShape";

                // Rebuilds the object from the tags just written, so the returned slide holds a
                // fresh copy of the question parsed from XML.
                return LoadSlide(slide);
            }
            return null;
        }

        /// <summary>
        /// Runs after a new slide exists. It turns on live charting and records that in a tag,
        /// wraps the named picture as a HotSpotImage, and draws the empty results. It adds a
        /// countdown timer only if the user setting asks for one, and reports the insertion to
        /// analytics.
        /// </summary>
        protected override void PostCreateSlide()

        {
            liveCharting = true;
            _slide.Tags.Add(LIVE_CHARTING_TAG, liveCharting.ToString());
            var shape = FindShape("TWHotSpotImageShape");
            QualeNo.SlideObjects.HotSpotImage.Create(this, shape);

            RefreshResults();
            if (UserSettings.ShowCountdownTimer == true)
            {
                CircleCountDown.Create(this, null);
            }

            AnalyticsModule.SlideInserted(SlideType);


        }



        public override bool CanTransitionResults
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Reapplies animations to the image and to every indicator shape before the base
        /// conversion runs.
        /// </summary>
        public override void ConvertMacSlide()
        {
            QualeNo.SlideObjects.HotSpotImage hotSpotImage = QualeNo.SlideObjects.HotSpotImage.Load(this);
            if (hotSpotImage != null)
            {
                hotSpotImage.SetAnimations();
            }
            foreach (var shape in PPSlide.FindAllShapeStartsWith("TWHSIShape_"))
            {
                HotSpotIndicator.Load(this, shape).SetAnimations();
            }
            base.ConvertMacSlide();
        }

        /// <summary>
        /// Placeholder results with two entries, Correct and Incorrect, flagged as defaults; each
        /// read builds a new instance.
        /// </summary>
        internal override TWResults DefaultResults
        {
            get
            {
                return new TWResults()
                {
                    responseCount = 2,
                    results = { 
                        new TWResults.TWResult("Correct"),
                        new TWResults.TWResult("Incorrect")},
                    Defaults = true
                };
            }
        }

        /// <summary>
        /// Reading this property changes state. It reloads hotSpotImage and replaces the question's
        /// answer areas with one group built from the indicators currently on the slide.
        /// </summary>
        internal override TWQuestionModel Question
        {
            get
            {
                // preserve the original question and only update certain pieces of it
                Shape hotSpot = FindShape("TWHotSpotShape");
                hotSpotImage = QualeNo.SlideObjects.HotSpotImage.Load(this);
                var indicators = this.PPSlide.FindAllShapeStartsWith("TWHSIShape_");

                // When there is no hot spot shape or no indicator, the question ends up with no
                // area groups.
                _question.areas.group.Clear();
                if (hotSpot != null && indicators.Count > 0)
                {
                    _question.areas.group.Add(new TWHotSpotQuestionModel.HotSpotGroup());
                    foreach (var indicator in indicators)
                    {

                        // Each rectangle is stored relative to the hot spot shape, as fractions of
                        // its size. For example, a hot spot at Left 100 with Width 400 and an
                        // indicator at Left 200 with Width 100 give X 0.25 and width 0.25.
                        var r = new TWHotSpotQuestionModel.HotSpotRectangle(new RectangleF((
                                            indicator.Left - hotSpot.Left) / hotSpot.Width,
                                            (indicator.Top - hotSpot.Top) / hotSpot.Height,
                                            indicator.Width / hotSpot.Width,
                                            indicator.Height / hotSpot.Height));
                        _question.areas.group[0].Add(r);
                    }
                }
                return _question;
            }
        }

        /// <summary>
        /// For each selected indicator, its animation is created if it has none, or moved to the
        /// start of the sequence if it has one; the base handler then runs as usual.
        /// </summary>
        public override void HandleWindowSelectionChange(Selection sel)
        {
            if (sel != null)
            {
                if (sel.Type == PpSelectionType.ppSelectionShapes)
                {	// will always be a range
                    if (sel.ShapeRange != null)
                    {
                        foreach (Shape shape in sel.ShapeRange)
                        {
                            // if a single hotspot indicator was selected, bring it forward and show it
                            if (shape.Name.StartsWith("TWHSIShape_"))
                            {
                                var hotSpotIndicator = HotSpotIndicator.Load(this, shape);
                                // A null effect means the indicator has no animation yet, so
                                // SetAnimations creates one.
                                var effect = hotSpotIndicator.FindEffectForShape(Microsoft.Office.Core.MsoTriState.msoFalse, false);
                                if (effect == null)
                                {
                                    hotSpotIndicator.SetAnimations();
                                }
                                else
                                {
                                    // bring animation to the front
                                    effect.MoveTo(1);
                                }
                            }
                        }
                    }
                }
            }
            base.HandleWindowSelectionChange(sel);
        }

        /// <summary>
        /// For mac support, hot spot question answer choices must be actual shapes.
        /// </summary>
        /// <param name="lastSelected"></param>
        /// <param name="selectionChanged"></param>
        public override void ProcessLastSelectionData(ControlModule.LastSelectionData lastSelected, bool selectionChanged)
        {
            // ValidateSlide can demote the slide, after which none of the hot spot handling
            // applies.
            if (!ValidateSlide())
            {
                // slide valid tags were deleted
                return;
            }
            InternalProcessLastSelectionData(lastSelected, selectionChanged);
            bool saveSave = false;
            if (lastSelected != null)
            {
                        // Only the first selected shape name is checked.
                        if (lastSelected.ShapeNames[0].StartsWith("TWHSIShape_"))
                        {	// may have been moved/resized in respect to TWHotSpotShape
                            var shape = FindShape(lastSelected.ShapeNames[0]);
                            if (shape != null)
                            {
                                // Indicators are forced back to unrotated rectangles because the
                                // Question getter records them as axis-aligned rectangles from
                                // Left, Top, Width and Height alone.
                                if (shape.Rotation != 0)
                                {
                                    shape.Rotation = 0;
                                }
                                if (shape.AutoShapeType != Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle)
                                {
                                    shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle;
                                }
                            }
                        }
                        if (lastSelected.ShapeNames[0] == "TWHotSpotShape")
                        {	// may have been moved/resized
                            var shape = FindShape(lastSelected.ShapeNames[0]);
                            if (shape != null)
                            {
                                if (shape.Rotation != 0)
                                {
                                    shape.Rotation = 0;
                                }
                                // Indicators are adjusted only when the hot spot's position or
                                // size differs from what was stored when it was selected.
                                if (lastSelected.ShapeLocation != new PointF(shape.Left, shape.Top) ||
                                    lastSelected.ShapeSize != new PointF(shape.Width, shape.Height))
                                {
                                    AdjustHotSpotIndicators(shape, lastSelected);
                                }
                            }
                        }
                // Saves only when the slide is marked dirty.
                if (saveSave || _isDirty)
                {
                    Save();
                }
            }
        }

        /// <summary>
        /// Moves and scales every indicator so it keeps its place relative to the hot spot shape,
        /// using the geometry stored in lastSelected as the old frame. For example, an old frame at
        /// (100,100) sized 200x100 and a new one at (150,100) sized 400x100 take an indicator at
        /// (120,110) sized 20x10 to (190,110) sized 40x10.
        /// </summary>
        private void AdjustHotSpotIndicators(Shape hsShape, ControlModule.LastSelectionData lastSelected)
        {
            foreach (var indicatorShape in this.PPSlide.FindAllShapeStartsWith("TWHSIShape_"))
            {
                // Offset of the indicator from the old hot spot corner, taken before any change;
                // the final Left and Top are computed from it.
                var coord = new PointF(
                            indicatorShape.Left - lastSelected.ShapeLocation.X,
                            indicatorShape.Top - lastSelected.ShapeLocation.Y);

                // move it to the topleft corner
                indicatorShape.Left += hsShape.Left - lastSelected.ShapeLocation.X;
                indicatorShape.Top += hsShape.Top - lastSelected.ShapeLocation.Y;
                // scale its size
                indicatorShape.Width *= hsShape.Width / lastSelected.ShapeSize.X;
                // move it into the correct place
                indicatorShape.Left = hsShape.Left + coord.X * hsShape.Width / lastSelected.ShapeSize.X;
                // scale its size
                indicatorShape.Height *= hsShape.Height / lastSelected.ShapeSize.Y;
                // move it into the correct place
                indicatorShape.Top = hsShape.Top + coord.Y * hsShape.Height / lastSelected.ShapeSize.Y;
            }
            // save the new data
            lastSelected.ShapeLocation.X = hsShape.Left;
            lastSelected.ShapeLocation.Y = hsShape.Top;
            lastSelected.ShapeSize.X = hsShape.Width;
            lastSelected.ShapeSize.Y = hsShape.Height;
        }

        internal override void HandlePollingOpened()

        {
            // The image wrapper may never have loaded if Question was not read on this slide
            // object.
            if (hotSpotImage == null)
            {   // fix a slide that never loaded its image
                var shape = FindShape("TWHotSpotShape");
                hotSpotImage = QualeNo.SlideObjects.HotSpotImage.Load(this);
            }
            if (hotSpotImage != null)
            {
                // The image data travels with the question so that polling carries the picture.
                _question.imageData = hotSpotImage.FetchImageData();
            }
            // Polling starts with the question as it is now; results are cleared only after the
            // call returns.
            ControlModule.StartPolling(this, _question);
            ClearResults();
        }

        override protected void InternalShowResults(TWResults results)
        {
            if (hotSpotImage != null)
            {
                // Results are drawn as plots on the image; there is nothing to draw until the
                // wrapper is loaded.
                hotSpotImage.ShowPlots(results, _question);
            }
        }

        internal override void HandleNextSlide()
        {
            // Results stored under the slide ID that are still active are kept, so moving to the
            // slide again shows them. Otherwise results, indicators and chart are reset.
            var dataset = ValvoTia.Results.ResultStorage.FindResults(this.PPSlide.SlideID);
            if (dataset != null && dataset.isActive)
            {
                lastResults = dataset.results;
            }
            else
            {
                lastResults = null;
                DefaultResults.Clear();
                // hide or show any hot spot indicator shapes
                if (hotSpotImage != null)
                {
                    hotSpotImage.Clear();
                }
                if (chart != null)
                {
                    chart.Clear();
                }
            }

            if (Countdown != null)
            {
                // Resets the timer to its configured duration each time the slide is reached.
                Countdown.SetCountdownTime(Countdown.countdownTime);
            }
        }

        public override int LivePollingInterval
        {
            get
            {
                return 2000; // update live results every 2s
            }
        }

        internal bool ShowCorrectAreas
        {
            get
            {
                // Converts between the question's stored flag format and bool in both directions.
                return _question.showCorrectAnswerAreas.ToBoolean();
            }
            set
            {
                _question.showCorrectAnswerAreas = value.ToLorvoniaBoolean();
            }
        }

        internal void AddIndicator()
        {
            // Indicator creation, including its "TWHSIShape_" name, is delegated to
            // HotSpotIndicator.
            HotSpotIndicator.Create(this);
        }

        internal void ClearIndicators()
        {
            // Deletes every indicator shape, so the next Question read yields no answer areas.
            foreach (var indicator in _slide.FindAllShapeStartsWith("TWHSIShape_"))
            {
                indicator.Delete();
            }
        }

        public override bool ValidateSlide()
        {
            if (base.ValidateSlide())
            {
                // A slide whose hot spot shape was deleted is demoted and reported as invalid.
                if (FindShape("TWHotSpotShape") == null)
                {
                    DemoteSlide();
                    return false;
                }
                return true;
            }
            return false;
        }
    }
}
