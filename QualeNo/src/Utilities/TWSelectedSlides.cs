/*
 * Tracks the current selection of polling slides, sorted into per-type lists, a combined list and
 * a lookup keyed by PowerPoint SlideID. Each shared setting is exposed as a nullable value: the
 * getter returns the value all relevant slides share, or null when they disagree or none apply. A
 * non-null setter writes the value to every relevant slide. Setters wrap their writes in
 * SuppressUpdate and ReleaseUpdate, so the Update event relayed from the first added slide fires
 * at most once per batch. AddSlide fills the collections, LoadSlide and LoadPollingSlide reuse
 * cached slide objects by SlideID, and ClearSlides empties everything and unhooks the relay.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using QualeNo.TWCharts;
using QualeNo.Slides;
using PelvoZo;
using ValvoTia;
using System.Drawing;

namespace QualeNo.Utilities
{
    class TWSelectedSlides
    {
        #region Slide collections
        /// <summary>
        /// True when the selection is non-empty and no type list holds every slide. For example,
        /// two multiple-choice slides and one short-answer slide give 3 against 2 and 1, so the
        /// result is true. Only counts are compared, so a single slide whose polling type matches
        /// no list also gives true.
        /// </summary>
        public bool MultipleSlideTypes
        {
            get
            {
                return this.allSlides.Count > 0 && this.allSlides.Count != this.multipleChoiceSlides.Count && this.allSlides.Count != this.shortAnswerSlides.Count &&
                    this.allSlides.Count != this.numericResponseSlides.Count && this.allSlides.Count != this.wordCloudSlides.Count && this.allSlides.Count != this.hotSpotSlides.Count;
            }
        }

        /// <summary>
        /// Empty when nothing is selected, the slide's own type text for a single slide, and the
        /// translated multiple-slide caption otherwise.
        /// </summary>
        public string Title
        {
            get
            {
                string title = Translations.MultipleSlideSettings;
                if (this.allSlides.Count == 0)
                {
                    title = "";
                }
                else if (this.allSlides.Count == 1)
                {
                    title = this.allSlides[0].SlideTypeText;
                }
                return title;
            }
        }

        /// <summary>
        /// AddSlide fills these lists according to PollingType. pollingSlides and allSlides receive
        /// every added slide in the same order, and the type lists receive only matching ones.
        /// </summary>
        internal List<MultipleChoiceSlide> multipleChoiceSlides = new List<MultipleChoiceSlide>();
        internal List<ShortAnswerSlide> shortAnswerSlides = new List<ShortAnswerSlide>();
        internal List<WordCloudSlide> wordCloudSlides = new List<WordCloudSlide>();
        internal List<NumericResponseSlide> numericResponseSlides = new List<NumericResponseSlide>();
        internal List<HotSpotSlide> hotSpotSlides = new List<HotSpotSlide>();
        internal List<TWASlide> allSlides = new List<TWASlide>();
        /// <summary>
        /// Maps SlideID to slide object and doubles as a cache. LoadPollingSlide can add entries
        /// here without adding them to any list, and AddSlide skips any ID already present,
        /// including those entries.
        /// </summary>
        internal SortedList<int, PollingSlide> pollingSlideLookup = new SortedList<int, PollingSlide>();
        internal List<PollingSlide> pollingSlides = new List<PollingSlide>();
        #endregion

        #region multi slide properties
        /// <summary>
        /// The getters below share one pattern: the first slide seeds the result and any later
        /// mismatch returns null, and an empty list also gives null. Points of 10, 10, 5 give null,
        /// while 10, 10 gives 10.
        /// </summary>
        public double? CorrectPoints
        {
            get
            {
                double? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (result == null)
                    {
                        // first pass
                        result = slide.CorrectPoints;
                    }
                    else if (result != slide.CorrectPoints)
                    {
                        // not all slides use the same setting
                        return null;
                    }
                }

                return result;
            }
            set
            {
                // A null value stands for mixed and is ignored, so every slide keeps its own
                // setting.
                if (value != null)
                {
                    // Update notifications raised by the individual writes are held back here and
                    // become at most one event after the loop.
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        slide.CorrectPoints = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        public bool? UseCountdownTimer
        {
            get
            {
                bool? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (result == null)
                    {
                        result = slide.UseCountdownTimer;
                    }
                    else if (result != slide.UseCountdownTimer)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        slide.UseCountdownTimer = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// Reads and writes only multiple-choice slides; other polling types do not take part.
        /// </summary>
        public bool? UseCorrectAnswerIndicators
        {
            get
            {
                bool? result = null;
                foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                {
                    if (result == null)
                    {
                        result = slide.UseCorrectAnswerIndicators;
                    }
                    else if (result != slide.UseCorrectAnswerIndicators)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                    {
                        slide.UseCorrectAnswerIndicators = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// Limited to hotspot slides.
        /// </summary>
        public bool? ShowCorrectAreas
        {
            get
            {
                bool? result = null;
                foreach (HotSpotSlide slide in this.hotSpotSlides)
                {
                    if (result == null)
                    {
                        result = slide.ShowCorrectAreas;
                    }
                    else if (result != slide.ShowCorrectAreas)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (HotSpotSlide slide in this.hotSpotSlides)
                    {
                        slide.ShowCorrectAreas = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }

        }

        public bool? IsMultipleResponse
        {
            get
            {
                bool? result = null;
                foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                {
                    if (result == null)
                    {
                        result = slide.IsMultipleResponse;
                    }
                    else if (result != slide.IsMultipleResponse)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                    {
                        slide.IsMultipleResponse = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// Covers every polling slide, whatever its type.
        /// </summary>
        public bool? Anonymous
        {
            get
            {
                bool? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (result == null)
                    {
                        result = slide.Anonymous;
                    }
                    else if (result != slide.Anonymous)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        slide.Anonymous = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        public bool? UseBulletsOnChart
        {
            get
            {
                bool? result = null;
                foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                {
                    // Only slides that already have a chart take part, so a selection without
                    // charts gives null. The setter still writes every multiple-choice slide.
                    if (slide.chart != null)
                    {
                        if (result == null)
                        {
                            result = slide.UseBulletsOnChart;
                        }
                        else if (result != slide.UseBulletsOnChart)
                        {
                            return null;
                        }
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                    {
                        slide.UseBulletsOnChart = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// Reads short-answer slides only; word cloud slides have a separate setting in
        /// WordCloudCaseSensitive.
        /// </summary>
        public bool? CaseSensitive
        {
            get
            {
                bool? result = null;
                foreach (ShortAnswerSlide slide in this.shortAnswerSlides)
                {
                    if (result == null)
                    {
                        result = slide.CaseSensitive;
                    }
                    else if (result != slide.CaseSensitive)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (ShortAnswerSlide slide in this.shortAnswerSlides)
                    {
                        slide.CaseSensitive = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        public bool? WordCloudCaseSensitive
        {
            get
            {
                bool? result = null;
                foreach (WordCloudSlide slide in this.wordCloudSlides)
                {
                    if (result == null)
                    {
                        result = slide.CaseSensitive;
                    }
                    else if (result != slide.CaseSensitive)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (WordCloudSlide slide in this.wordCloudSlides)
                    {
                        slide.CaseSensitive = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// Values of 30, 30 give 30, and 30, 60 give null; an empty selection also gives null.
        /// </summary>
        public int? CountdownTime
        {
            get
            {
                int? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (result == null)
                    {
                        result = slide.CountdownTime;
                    }
                    else if (result != slide.CountdownTime)
                    {
                        return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        slide.CountdownTime = value.GetValueOrDefault();
                    }
                    ReleaseUpdate();
                }
            }

        }

        public bool? AutoStartCountdown
        {
            get
            {
                bool? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    // Slides without a Countdown object are skipped here and in the setter.
                    if (slide.Countdown != null)
                    {
                        if (result == null)
                        {
                            result = slide.Countdown.AutoStart;
                        }
                        else if (result != slide.Countdown.AutoStart)
                        {
                            return null;
                        }
                    }
                }
                // Null at this point means no slide has a countdown, because a mismatch has
                // already returned. The user's default setting is returned in that case instead of
                // null.
                if (result == null)
                {
                    result = UserSettings.AutoStartCountdown;
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        if (slide.Countdown != null)
                        {
                            slide.Countdown.AutoStart = value.GetValueOrDefault();
                        }
                    }
                    ReleaseUpdate();
                }
            }

        }

        /// <summary>
        /// Applies to every polling slide and follows the shared pattern.
        /// </summary>
        public TWResultDisplay? ResultDisplay
        {
            get
            {
                TWResultDisplay? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (result == null)
                        result = slide.ResultDisplay;
                    else if (result != slide.ResultDisplay)
                        return null;
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                        slide.ResultDisplay = value.GetValueOrDefault();
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// Adds a default chart only to slides that have none: WordCloudSlideV2 slides get a word
        /// cloud and all others get a vertical chart. Existing charts are left as they are.
        /// </summary>
        public void InsertChart()
        {
            SuppressUpdate();
            foreach (PollingSlide slide in this.pollingSlides)
            {
                if (slide.chart == null)
                {
                    // Use default chart type
                    if (slide.SlideType == TPSlideType.WordCloudSlideV2)
                        TWChart.AddChart(slide, TWChartType.WORDCLOUD);
                    else
                        TWChart.AddChart(slide, TWChartType.VERTICAL);
                }
            }
            ReleaseUpdate();

        }

        public TWChartType? ChartType
        {
            get
            {
                TWChartType? result = null;
                // Only multiple-choice slides with a chart count.
                foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                {
                    if (slide.chart != null)
                    {
                        if (result == null)
                            result = slide.ChartType;
                        else if (result != slide.ChartType)
                            return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (MultipleChoiceSlide slide in this.multipleChoiceSlides)
                    {
                        // AddChart is called only when the type actually changes. Slides without a
                        // chart are not given one here; InsertChart does that.
                        if (slide.chart != null && slide.ChartType != value.GetValueOrDefault())
                        {
                            TWChart.AddChart(slide, value.GetValueOrDefault());
                        }
                    }
                    ReleaseUpdate();
                }
            }
        }

        public ChartValueFormat? ChartValue
        {
            get
            {
                ChartValueFormat? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    // Word cloud slides and slides without a chart are excluded from the getter.
                    if (slide.chart != null && slide.PollingType != TWAPollingType.WORDCLOUD)
                    {
                        if (result == null)
                            result = slide.ChartValue;
                        else if (result != slide.ChartValue)
                            return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    // Unlike the getter, the setter writes every polling slide whose value
                    // differs, including uncharted slides and word clouds.
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        if (slide.ChartValue != value.GetValueOrDefault())
                        {
                            slide.ChartValue = value.GetValueOrDefault();
                        }
                    }
                    ReleaseUpdate();
                }
            }
        }

        public TWColorType? ChartColors
        {
            get
            {
                TWColorType? result = null;
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    // Only charted slides decide the shared value, but the setter below changes
                    // every polling slide.
                    if (slide.chart != null)
                    {
                        if (result == null)
                            result = slide.ChartColorType;
                        else if (result != slide.ChartColorType)
                            return null;
                    }
                }

                return result;
            }
            set
            {
                if (value != null)
                {
                    SuppressUpdate();
                    foreach (PollingSlide slide in this.pollingSlides)
                    {
                        if (slide.ChartColorType != value.GetValueOrDefault())
                        {
                            slide.ChartColorType = value.GetValueOrDefault();
                        }
                    }
                    ReleaseUpdate();
                }
            }
        }

        /// <summary>
        /// True if any selected slide, charted or not, uses DEFINED colors.
        /// </summary>
        public bool HasDefinedColors
        {
            get
            {
                foreach (PollingSlide slide in this.pollingSlides)
                    if (slide.ChartColorType == TWColorType.DEFINED)
                        return true;
                return false;
            }
        }

        /// <summary>
        /// True as soon as any charted slide's chart is not answer-aligned.
        /// </summary>
        public bool HasChartLabels
        {
            get
            {
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (slide.chart != null && !slide.chart.IsAnswerAligned)
                        return true;
                }
                return false;
            }
        }

        public List<Color?> DefinedColors
        {
            get
            {
                List<Color?> result = new List<Color?>();

                // the first slide's colors are kept, any color another slide disagrees on is cleared
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (slide.chart != null)
                    {
                        // Each chart contributes exactly 11 slots, and a slot cleared to null
                        // stays null. If three slides have Red, Red and Blue in one slot, that
                        // slot becomes null. With no charted slide the list is empty.
                        for (int i = 0; i < 11; i++)
                        {
                            Color color = slide.chart.DefinedColors[i];
                            if (result.Count <= i)
                                result.Add(color);
                            else if (result[i].HasValue && result[i] != color)
                                result[i] = null;
                        }
                    }
                }
                
                return result;
            }
            set
            {
                // value must hold at least 11 entries, and a null entry leaves that slot
                // unchanged. This setter does not suppress Update.
                foreach (PollingSlide slide in this.pollingSlides)
                {
                    if (slide.chart != null)
                    {
                        for (int i = 0; i < 11; i++)
                        {
                            if (value[i] != null)
                                slide.chart.DefinedColors[i] = (Color)value[i];
                        }

                        // Each charted slide's chart is saved, and then every polling slide
                        // refreshes its results, even without a chart.
                        slide.chart.Save();
                    }
                    slide.RefreshResults();
                }
            }
        
        }

        public MultipleChoiceSlide SoloMultipleChoiceSlide
        {
            get
            {
                MultipleChoiceSlide soloSlide = null;
                // Returns the slide only when the whole selection is that one slide, otherwise
                // null. The sibling properties below follow the same rule.
                if (this.allSlides.Count == 1 && this.multipleChoiceSlides.Count == 1)
                    soloSlide = multipleChoiceSlides[0];
                return soloSlide;
            }
        }

        public ShortAnswerSlide SoloShortAnswerSlide
        {
            get
            {
                ShortAnswerSlide soloSlide = null;
                if (this.allSlides.Count == 1 && this.shortAnswerSlides.Count == 1)
                    soloSlide = shortAnswerSlides[0];
                return soloSlide;
            }
        }

        public ShortAnswerSlide SoloWordCloudSlide
        {
            get
            {
                ShortAnswerSlide soloSlide = null;
                // The word cloud entry is returned through a ShortAnswerSlide-typed result.
                if (this.allSlides.Count == 1 && this.wordCloudSlides.Count == 1)
                    soloSlide = wordCloudSlides[0];
                return soloSlide;
            }
        }

        public NumericResponseSlide SoloNumericResponseSlide
        {
            get
            {
                NumericResponseSlide soloSlide = null;
                if (this.allSlides.Count == 1 && this.numericResponseSlides.Count == 1)
                    soloSlide = numericResponseSlides[0];
                return soloSlide;
            }
        }

        public HotSpotSlide SoloHotSpotSlide
        {
            get
            {
                HotSpotSlide soloSlide = null;
                if (this.allSlides.Count == 1 && this.hotSpotSlides.Count == 1)
                    soloSlide = hotSpotSlides[0];
                return soloSlide;
            }
        }
        #endregion

        internal void AddSlide(TWASlide slide)
        {
            // Null slides and types that are not supported polling types are ignored. A SlideID
            // already in the lookup is also ignored, which keeps each slide from being added
            // twice.
            if (slide != null && slide.SlideType.IsSupportedPolling())
            {
                // The cast relies on every supported polling type being a PollingSlide.
                PollingSlide pollingSlide = (PollingSlide)slide;
                if (!this.pollingSlideLookup.ContainsKey(pollingSlide.PPSlide.SlideID))
                {
                    // A polling type that matches no case still goes into the combined lists and
                    // the lookup below, just into no type list.
                    switch (pollingSlide.PollingType)
                    {
                        case TWAPollingType.MULTIPLE_CHOICE:
                            this.multipleChoiceSlides.Add((MultipleChoiceSlide)pollingSlide);
                            break;
                        case TWAPollingType.SHORT_ANSWER:
                            this.shortAnswerSlides.Add((ShortAnswerSlide)pollingSlide);
                            break;
                        case TWAPollingType.WORDCLOUD:
                            this.wordCloudSlides.Add((WordCloudSlide)pollingSlide);
                            break;
                        case TWAPollingType.NUMERIC_RESPONSE:
                            this.numericResponseSlides.Add((NumericResponseSlide)pollingSlide);
                            break;
                        case TWAPollingType.HOTSPOT:
                            this.hotSpotSlides.Add((HotSpotSlide)pollingSlide);
                            break;
                    }
                    this.pollingSlides.Add(pollingSlide);
                    this.allSlides.Add(slide);
                    this.pollingSlideLookup.Add(pollingSlide.PPSlide.SlideID, pollingSlide);
                }
            }

            // Only the first slide's Update is relayed. Removing the handler before adding it
            // stops repeated calls from attaching it twice, since this check also runs when
            // nothing was added.
            if (this.allSlides.Count == 1)
            {
                this.allSlides[0].Update -= TWSelectedSlides_Update;
                this.allSlides[0].Update += TWSelectedSlides_Update;
            }
        }


        /// <summary>
        /// suppressUpdate holds back the relay, and caughtUpdate records that a notification
        /// arrived while it was held.
        /// </summary>
        internal bool suppressUpdate;
        internal bool caughtUpdate;
        internal event EventHandler Update;

        /// <summary>
        /// Passes this as the sender and a null EventArgs, both now and when ReleaseUpdate fires
        /// later.
        /// </summary>
        void TWSelectedSlides_Update(object sender, EventArgs e)
        {
            if (!this.suppressUpdate)
            {
                if (Update != null)
                    Update(this, null);
            }
            else
                this.caughtUpdate = true;
        }

        /// <summary>
        /// Resets the caught flag so that only notifications from this batch count.
        /// </summary>
        private void SuppressUpdate()
        {
            this.caughtUpdate = false;
            this.suppressUpdate = true;
        }

        /// <summary>
        /// Fires Update once if anything was caught. caughtUpdate is left set here and reset by the
        /// next SuppressUpdate.
        /// </summary>
        private void ReleaseUpdate()
        {

            this.suppressUpdate = false;
            if (caughtUpdate)
            {
                if (Update != null)
                    Update(this, null);
            }
        }

        /// <summary>
        /// Returns null for an unknown ID. The lookup can include slides cached by LoadPollingSlide
        /// that are in no selection list.
        /// </summary>
        internal TWASlide getSlide(int id)
        {
            TWASlide result = null;
            if (this.pollingSlideLookup.ContainsKey(id))
            {
                result = this.pollingSlideLookup[id];
            }
            return result;
        }

        public TWASlide LoadSlide(Microsoft.Office.Interop.PowerPoint.Slide slide, QualeNo.Slides.TPSlideType[] types)
        {
            TWASlide result = null;
            // ConditionalLoadSlide decides whether the slide loads at all for the given types.
            // Results without a PollingSlide are returned without the lookup check.
            result = TWASlide.ConditionalLoadSlide(slide, types);
            if (result != null && result.PollingSlide != null)
            {
                if (this.pollingSlideLookup.ContainsKey(result.PPSlide.SlideID))
                {
                    // is this the same slide we added earlier?
                    if (result.PPSlide.SlideIndex != this.pollingSlideLookup[result.PPSlide.SlideID].PPSlide.SlideIndex)
                    {
                        // this is a copy/paste, gotta change the LorvoniaQuestionId
                        result.LorvoniaQuestionID = ValvoTia.TWQuestion.Models.TWQuestionModel.ShowGuid(System.Guid.NewGuid());
                    }
                    else
                    {
                        // gotta return the one we already have instead of making a new one
                        result = this.pollingSlideLookup[result.PPSlide.SlideID];
                    }
                }
            }

            return result;
        }

        public PollingSlide LoadPollingSlide(Microsoft.Office.Interop.PowerPoint.Slide slide)
        {
            // Checks the cache first, so a known SlideID always returns the stored object. A load
            // that returns null is not cached and is tried again on the next call.
            PollingSlide result = null;
            if (this.pollingSlideLookup.ContainsKey(slide.SlideID))
            {
                return this.pollingSlideLookup[slide.SlideID];
            }
            else
            {
                result = PollingSlide.LoadSlide(slide);

                if (result != null)
                {
                    // The slide is cached only in the lookup, not in the selection lists.
                    this.pollingSlideLookup.Add(slide.SlideID, result);
                }
            }

            return result;
        }

        public void ClearSlides()
        {
            if (this.allSlides.Count > 0)
            {
                // Unhooks the relay from the first slide before the lists are emptied, so it stops
                // forwarding after the clear. Subscribers to this class's Update stay attached.
                this.allSlides[0].Update -= TWSelectedSlides_Update;
            }

            this.multipleChoiceSlides.Clear();
            this.shortAnswerSlides.Clear();
            this.wordCloudSlides.Clear();
            this.numericResponseSlides.Clear();
            this.hotSpotSlides.Clear();
            this.allSlides.Clear();
            this.pollingSlides.Clear();
            // Clearing the cache means later loads create fresh slide objects.
            this.pollingSlideLookup.Clear();
        }
    }
}
