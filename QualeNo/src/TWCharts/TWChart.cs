/*
 * Abstract base for charts that show polling results in a named rectangle ("TPChart") on a slide.
 * It keeps label, number and color formats in fields and saves them as tags on that shape.
 * AddChart goes through InternalAddChart, which keeps or rebuilds the shape depending on its type
 * tag and hands it to the matching subclass's CreateChart; the chart is then saved and the slide
 * refreshed. LoadChart reads the type tag to pick a subclass and calls Load to restore the fields.
 * The class also places the chart's animations relative to the polling effect and any ranking
 * table, clears the picture, and builds the color lists that subclasses draw with.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using QualeNo.Utilities;
using ValvoTia;
using Microsoft.Office.Interop.PowerPoint;
using PPPresentation = Microsoft.Office.Interop.PowerPoint.Presentation;
using TWQuestionModels = ValvoTia.TWQuestion.Models;
using QualeNo.Slides;
using QualeNo.SlideObjects.RankingTables;

namespace QualeNo.TWCharts
{
    /// <summary>
    /// A chart display of polling results.
    /// </summary>
    /// <remarks>
    /// Tags:
    /// 	LabelFormat			- Bullets or Numbered
    /// 	NumberFormat		- Value, Percentage
    /// 	ColorType			- Accent or Defined
    /// 	RGBColors			- if <see cref="ColorType"/> is Defined define colors
    /// </remarks>
    abstract class TWChart : SlideObjects.TWSlideObject
    {
        protected static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Name to store the chart format (chart or SmartArt object)
        /// </summary>
        public static string ChartForamtTag = "ChartFormat";
        /// <summary>
        /// Name to store the number format (percent, scalar, none).
        /// </summary>
        public static string NumberFormatTag = "NumberFormat";
        /// <summary>
        /// Name to store the labeling convention for charts (i.e. Bullets, Numbered)
        /// </summary>
        public static string LabelFormatTag = "LabelFormat";
        /// <summary>
        /// Name to store the coloring convention for charts( i.e Accent, Defined).
        /// </summary>
        public static string ColorTypeTag = "ColorType";
        /// <summary>
        /// Name to store a defined set of colors for charts.
        /// </summary>
        public static string DefinedColorsTag = "DefinedColors";
        /// <summary>
        /// Name to store the RGB color of defined colors.
        /// </summary>
        public static string RGBColorsTag = "RGBColors";
        /// <summary>
        /// Name of custom text color
        /// </summary>
        public static string TextColorTag = "TextColor";
        /// <summary>
        /// Name of the type of chart
        /// </summary>
        public static string TWChartTypeTag = "Type";

        protected ValvoTia.TWLabelFormat _labelFormat = ValvoTia.TWLabelFormat.BULLETS;
        protected ValvoTia.TWDataValueFormat _dataValueFormat = ValvoTia.TWDataValueFormat.ABS_COUNT;
        protected ValvoTia.TWColorType _colorType;
        /// <summary>
        /// The List constructor copies the user's default colors, so changes to this chart's list
        /// leave the settings list unchanged.
        /// </summary>
        protected List<Color> _definedColors = new List<Color>(PelvoZo.UserSettings.DefaultChartColors);

        /// <summary>
        /// Top position in points used by InsertNewChartShape when neither the results-slide layout
        /// nor a custom position applies.
        /// </summary>
        public static float DEFAULT_CHART_TOP = 126f;

        protected TWChart() { }

        /// <summary>
        /// Indexes the user's default color list directly, so index must be within that list's
        /// range.
        /// </summary>
        public static Color DefaultColor(int index)
        {
            return PelvoZo.UserSettings.DefaultChartColors[index];
        }

        public abstract ValvoTia.TWChartType ChartType { get; }

        public List<Color> DefinedColors
        {
            get { return _definedColors; }
        }

        /// <summary>
        /// Unlike LabelFormat and DataValueFormat, this setter saves every time, even when the
        /// value is unchanged.
        /// </summary>
        public ValvoTia.TWColorType ChartColorType
        {
            get { return _colorType; }
            set
            {
                _colorType = value;
                Save();
            }
        }

        public ValvoTia.TWLabelFormat LabelFormat
        {
            get { return _labelFormat; }
            set
            {
                if (_labelFormat != value)
                {
                    _labelFormat = value;
                    Save();
                }
            }
        }

        public ValvoTia.TWDataValueFormat DataValueFormat
        {
            get { return _dataValueFormat; }
            set
            {
                if (_dataValueFormat != value)
                {
                    _dataValueFormat = value;
                    Save();
                }
            }
        }

        public virtual bool IsAnswerAligned { get { return false; } }

        /// <summary>
        /// Displays the polling results in the chart shape
        /// </summary>
        public abstract void ShowResults(ValvoTia.TWQuestion.Models.TWResults results);

        /// <summary>
        /// Called by Slide when the slide is built to recreate the chart, e.g. when a question is changed.
        /// </summary>
        internal void Recreate()
        {
            // The old shape is renamed before the new one is inserted, so the new shape is the
            // only one named "TPChart" while both exist.
            Shape oldShape = myShape;
            oldShape.Name = "OldChartShape";

            myShape = InsertNewChartShape(parent);
            // Only the type tag is copied; the format fields stay in memory and reach the new
            // shape's tags only when Save is next called.
            myShape.Tags.Add(TWChartTypeTag, oldShape.Tags[TWChartTypeTag]);
            myShape.Left = oldShape.Left;
            myShape.Width = oldShape.Width;
            myShape.Top = oldShape.Top;
            myShape.Height = oldShape.Height;

            oldShape.Delete();
            // The old shape's animations were removed along with it, so they are rebuilt for the
            // new shape.
            SetAnimations();
        }


        /// <summary>
        /// Add a new chart to a slide.
        /// </summary>
        /// <param name="pollingSlide">The <see cref="TWASlide"/> to update and add the chart to</param>
        /// <param name="newChartType"><see cref="ValvoTia.TWChartType"/> The type of chart to use</param>
        /// <remarks>This method sets the <see cref="PollingSlide.chart"/> property</remarks>
        internal static TWChart AddChart(PollingSlide pollingSlide, ValvoTia.TWChartType newChartType)
        {
            // A polling slide is both the slide that gets the chart and the source of the
            // questions and settings.
            TWChart chart = InternalAddChart(pollingSlide, pollingSlide, newChartType);
            if (chart != null)
            {
                pollingSlide.chart = chart;
                // ResultDisplay is set before SetAnimations runs below, because SetAnimations and
                // PositionAnimationEffect decide from it whether the chart appears or stays
                // hidden.
                pollingSlide.ResultDisplay = PelvoZo.UserSettings.ResultsDisplay;
                chart.Save();
            }
            // RefreshResults runs even when no chart was created, such as for the NONE and CLOUD
            // types.
            pollingSlide.RefreshResults();
            if (chart != null)
            {
                chart.SetAnimations();
            }
            return chart;
        }

        private static TWChart InternalAddChart(TWASlide slide, PollingSlide source, ValvoTia.TWChartType newChartType)
        {
            Shape chartShape = slide.FindShape("TPChart");
            TWChart chart = null;
            // ValidateChartType may replace the requested type, so the value checked and created
            // below is the one the source slide accepts.
            newChartType = source.ValidateChartType(newChartType);

            SortedList<string, string> tagList = new SortedList<string, string>();

            if (chartShape != null)
            {
                // Check to see if we need to recreate the chart
                ValvoTia.TWChartType oldChartType;
                // An existing shape is kept only when its type tag parses to the same type;
                // otherwise all its tags (PowerPoint numbers them from 1) are copied into tagList
                // and the shape is deleted.
                if (!ValvoTia.TWChartType.TryParse(chartShape.Tags[TWChartTypeTag], out oldChartType) || oldChartType != newChartType)
                {
                    for (int i = 1; i <= chartShape.Tags.Count; i++)
                    {
                        tagList.Add(chartShape.Tags.Name(i), chartShape.Tags.Value(i));
                    }
                    chartShape.Delete();
                    chartShape = null;
                }
            }
            // Results slides always use text labels and a number format taken from the source's
            // ChartValue, overriding any copied tags.
            if (slide is Slides.MultipleChoiceResultSlide)
            {
                tagList[LabelFormatTag] = ValvoTia.TWLabelFormat.TEXT.SaveValue();
                tagList[NumberFormatTag] = (source.ChartValue == ValvoTia.ChartValueFormat.COUNT ? ValvoTia.TWDataValueFormat.ABS_COUNT : ValvoTia.TWDataValueFormat.PER_0_DEC).SaveValue();
            }
            // tagList is applied only to a newly inserted shape, so a kept shape keeps its own
            // tags; the type tag is skipped because each CreateChart writes its own.
            if (chartShape == null)
            {
                chartShape = InsertNewChartShape(slide);
                foreach (string key in tagList.Keys)
                {
                    if (key != TWChartTypeTag)
                    {
                        chartShape.Tags.Add(key, tagList[key]);
                    }
                }
            }
            // NONE and CLOUD create no chart and return null, which both AddChart overloads check
            // before saving.
            switch (newChartType)
            {
                case ValvoTia.TWChartType.RESPONSESONLY:
                    chart = ResponsesOnlyChart.CreateChart(source, chartShape);
                    break;
                case ValvoTia.TWChartType.HORIZONTAL:
                    chart = HorizontalChart.CreateChart(source, chartShape);
                    break;
                case ValvoTia.TWChartType.VERTICAL:
                    chart = VariableChart.CreateChart(source, chartShape, ValvoTia.TWChartType.VERTICAL);
                    break;
                case ValvoTia.TWChartType.PIE:
                    chart = VariableChart.CreateChart(source, chartShape, ValvoTia.TWChartType.PIE);
                    break;
                case ValvoTia.TWChartType.OFFSET:
                    chart = VariableChart.CreateChart(source, chartShape, ValvoTia.TWChartType.OFFSET);
                    break;
                case ValvoTia.TWChartType.WORDCLOUD:
                    chart = WordCloudChart.CreateChart(source, chartShape);
                    break;
                case ValvoTia.TWChartType.NONE:
                case ValvoTia.TWChartType.CLOUD:
                    break;
            }
            return chart;
        }

        internal static TWChart AddChart(Slides.ResultsSlide slide, PollingSlide source, ValvoTia.TWChartType newChartType)
        {

            // Unlike the polling-slide overload, this one leaves ResultDisplay and animations
            // alone and always shows the source's DefaultResults, even when no chart was created.
            TWChart chart = InternalAddChart(slide, source, newChartType);

            if (chart != null)
            {
                slide.chart = chart;
                chart.Save();
            }
            slide.ShowResults(source.DefaultResults);
            return chart;
        }

        /// <summary>
        /// Loads a chart from a <see cref="TWASlide"/>.
        /// </summary>
        /// <param name="pollingSlide">The parent slide.</param>
        /// <returns>The loaded chart (or <code>null></code> if no chart found</returns>
        internal static TWChart LoadChart(TWASlide pollingSlide)
        {
            TWChart chart = null;
            // Returns null when the slide has no "TPChart" shape or its type tag does not parse.
            Shape chartShape = pollingSlide.FindShape("TPChart");

            if ((chartShape != null))
            {
                ValvoTia.TWChartType chartType;
                if (ValvoTia.TWChartType.TryParse(chartShape.Tags[TWChartTypeTag], out chartType))
                {
                    switch (chartType)
                    {
                        case ValvoTia.TWChartType.VERTICAL:
                            chart = VariableChart.LoadChart(pollingSlide, chartShape);
                            break;
                        case ValvoTia.TWChartType.HORIZONTAL:
                            chart = HorizontalChart.LoadChart(pollingSlide, chartShape);
                            break;
                        // A NONE tag also loads as a ResponsesOnlyChart, and types without a case
                        // here, such as PIE, OFFSET and CLOUD, load as a VariableChart.
                        case ValvoTia.TWChartType.RESPONSESONLY:
                        case ValvoTia.TWChartType.NONE:
                            chart = ResponsesOnlyChart.LoadChart(pollingSlide, chartShape);
                            break;
                        case ValvoTia.TWChartType.WORDCLOUD:
                            chart = WordCloudChart.LoadChart(pollingSlide, chartShape);
                            break;
                        default:
                            chart = VariableChart.LoadChart(pollingSlide, chartShape);
                            break;
                    }
                }
                if (chart != null)
                {
                    // The subclass constructors set only parent and shape (plus the type in
                    // VariableChart), so Load is what restores the formats and colors from the
                    // tags.
                    chart.Load();
                }
            }
            return chart;
        }

        /// <summary>
        /// Saves chart parameters to chart shape
        /// </summary>
        public void Save()
        {
            // Writes the same four tags that Load reads back.
            myShape.Tags.Add(LabelFormatTag, _labelFormat.SaveValue());
            myShape.Tags.Add(NumberFormatTag, _dataValueFormat.SaveValue());
            myShape.Tags.Add(ColorTypeTag, _colorType.SaveValue());
            myShape.Tags.Add(RGBColorsTag, _definedColors.SaveValue());
        }

        /// <summary>
        /// Loads chart paramaters from the chart shape
        /// </summary>
        private void Load()
        {
            ValvoTia.TWLabelFormat.TryParse(myShape.Tags[LabelFormatTag], out _labelFormat);
            ValvoTia.TWDataValueFormat.TryParse(myShape.Tags[NumberFormatTag], out _dataValueFormat);
            ValvoTia.TWColorType.TryParse(myShape.Tags[ColorTypeTag], out _colorType);
            // The list filled from user defaults at construction is replaced, so only colors
            // stored in the RGBColors tag remain.
            _definedColors = new List<Color>();
            _definedColors.LoadValue(myShape.Tags[RGBColorsTag]);
        }

        /// <summary>
        /// Not Used.
        /// </summary>
        private bool Populate()
        {
            return true;
        }

        /// <summary>
        /// Not used.
        /// </summary>
        private bool Reset()
        {
            return true;
        }

        /// <summary>
        /// Clear the plotted chart.
        /// </summary>
        internal bool Clear()
        {
            // The blank image uses the same doubled pixel size as the rendered charts, then
            // follows the same temporary PNG and picture-fill steps.
            Image blankImage = TTChartEngine.TTChartGenerator.GenerateBlankImage(new System.Drawing.Size((int)myShape.Width * 2, (int)myShape.Height * 2));
            // Save as .png to to make it easier to add transparency
            string tempName = Common.GetTempFileName("png");
            blankImage.Save(tempName, ImageFormat.Png);

            myShape.Fill.UserPicture(tempName);
            System.IO.File.Delete(tempName);
            return true;
        }

        /// <summary>
        /// Internal function to create a shape for the chart to be plotted.
        /// </summary>
        /// <returns></returns>
        private static Shape InsertNewChartShape(TWASlide slide)
        {
            // Defaults: on a 960 by 540 slide the chart starts at left 475, width 480, height 405
            // and top 126.
            float myChartLeft = (ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth / 2) - 5;
            float myChartWidth = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth / 2;
            float myChartHeight = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideHeight * (3 / 4f);
            float myChartTop = DEFAULT_CHART_TOP;
            if (slide.SlideType == TPSlideType.MultiChoiceResultSlide)
            {
                // Multiple-choice results slides use fractions of the master: on a 960 by 540
                // master this gives left 96, top 162, width 768 and height 432.
                myChartLeft = slide.PPSlide.Master.Width * 0.1f;
                myChartTop = slide.PPSlide.Master.Height * 0.3f;
                myChartWidth = slide.PPSlide.Master.Width * 0.8f;
                myChartHeight = slide.PPSlide.Master.Height * 0.6f;
            }
            else
            {
                // A stored custom position holds fractions of the master size, which replace the
                // defaults when present.
                PelvoZo.UserSettings.SizePosition myChartSize = PelvoZo.UserSettings.GetCustomSizePosition("TPChart");
                if (myChartSize != null)
                {
                    myChartLeft = slide.PPSlide.Master.Width * (float)myChartSize.left;
                    myChartTop = slide.PPSlide.Master.Height * (float)myChartSize.top;
                    myChartWidth = slide.PPSlide.Master.Width * (float)myChartSize.width;
                    myChartHeight = slide.PPSlide.Master.Height * (float)myChartSize.height;
                }
            }
            Shape retShape = slide.PPSlide.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, myChartLeft,
                (float)myChartTop, myChartWidth, myChartHeight);
            // The rectangle has no outline, is named "TPChart" so FindShape and LoadChart can
            // locate it, and is sent behind the slide's other shapes.
            retShape.Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            retShape.Name = "TPChart";
            retShape.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoSendToBack);
            return retShape;
        }

        /// <summary>
        /// Set up animations to display the chart.
        /// </summary>
        public override void SetAnimations()
        {
            // Existing animations are cleared first so repeated calls do not stack effects; the
            // parent must be a PollingSlide for the cast below.
            ClearAnimations();
            if (((PollingSlide)parent).ResultDisplay != TWResultDisplay.HIDE)
            {
                AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
            }
            else
            {
                this.AddHideAnimation();
            }
        }

        /// <summary>
        /// Position the effect's animation with respect to the chart animation.
        /// </summary>
        /// <param name="myEffect"></param>
        public override void PositionAnimationEffect(Microsoft.Office.Interop.PowerPoint.Effect myEffect)
        {
            PollingSlide myPollingSlide = (PollingSlide)this.parent;
            // Hidden results move the effect to the first position; after-polling display places
            // it after the "TPPolling" effect with a 0.5 second delay; any other mode places it
            // after the effect found with the other arguments, and neither move happens if no
            // effect is found.
            if (myPollingSlide.ResultDisplay == TWResultDisplay.HIDE)
            {
                myEffect.MoveTo(1);
            }
            else if (myPollingSlide.ResultDisplay == TWResultDisplay.AFTER_POLLING)
            {
                var delayEffect = FindEffect("TPPolling", Microsoft.Office.Core.MsoTriState.msoFalse, false);
                myEffect.Timing.TriggerDelayTime = 0.5f;
                if (delayEffect != null) myEffect.MoveAfter(delayEffect);
            }
            else
            {
                var delayEffect = FindEffect("TPPolling", Microsoft.Office.Core.MsoTriState.msoTrue, true);
                if (delayEffect != null) myEffect.MoveAfter(delayEffect);
            }
            // An animated ranking table has its animation rebuilt to match the chart: hidden when
            // results are hidden, otherwise appearing.
            var ranking = RankingTable.Load(myPollingSlide);
            if (ranking != null && ranking.IsAnimated)
            {
                ranking.ClearAnimations();
                if (myPollingSlide.ResultDisplay == TWResultDisplay.HIDE)
                {
                    ranking.AddHideAnimation();
                }
                else
                {
                    ranking.AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
                }
            }
        }

        internal System.Collections.Generic.List<Color> ChartColors(ValvoTia.TWQuestion.Models.TWResults results)
        {
            List<Color> colors = new List<Color>();
            // Correct/incorrect coloring gives one color per result: all blue when the question
            // has no correct answer, otherwise green for correct and red for incorrect.
            if (this._colorType == ValvoTia.TWColorType.CORRECTINCORRECT)
            {
                foreach (ValvoTia.TWQuestion.Models.TWResults.TWResult result in results.results)
                {
                    if (!results.hasCorrect)
                    {
                        colors.Add(Color.Blue);
                    }
                    else if (result.isCorrect)
                    {
                        colors.Add(Color.Green);
                    }
                    else
                    {
                        colors.Add(Color.Red);
                    }
                }
            }
            else if (this._colorType == ValvoTia.TWColorType.DEFINED)
            {
                // The field itself is returned, not a copy, so a caller that changes this list
                // changes the chart's defined colors.
                colors = _definedColors;
            }
            else
            {
                // Otherwise the six theme accent colors of the slide are used, in order from
                // Accent1 to Accent6.
                colors.Add(Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent1).RGB)));
                colors.Add(Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent2).RGB)));
                colors.Add(Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent3).RGB)));
                colors.Add(Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent4).RGB)));
                colors.Add(Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent5).RGB)));
                colors.Add(Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent6).RGB)));
            }
            return colors;
        }
    }
}
