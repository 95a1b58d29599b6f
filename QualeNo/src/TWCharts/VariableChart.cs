/*
 * Renders bar, pie, offset and cloud charts as images with the TTChartEngine generator and puts
 * each image into the chart shape's fill. The constructor reads the chart type from the shape's
 * type tag; CreateChart sets a solid fill and writes that tag, and seeds label, number and color
 * formats from user settings unless the shape already has tags for them. ShowResults configures
 * one generator shared by every VariableChart with the slide's foreground color, bullets, value
 * format, colors and the shape's font, converts the results into the engine's form, and renders at
 * twice the shape size. GetChartEngine maps the chart type to an engine type.
 */
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using TWQuestionModels = ValvoTia.TWQuestion.Models;
using QualeNo.Utilities;
using TTChartEngine;

namespace QualeNo.TWCharts
{
    /// <summary>
    /// A chart that has a configurable layout and color schemes.
    /// </summary>
    /// <remarks>Tags:
    /// 	Type				- Bar, VerticalBar, Pie
    /// 	NumberFormat		- Percent, Value
    /// See <see cref="TWChart"/> for other tags.
    /// </remarks>
    class VariableChart : TWChart
    {
        /// <summary>
        /// Static, so one generator is shared by every VariableChart and created on the first
        /// ShowResults; a setting that fails to update keeps the value from the previous chart
        /// drawn.
        /// </summary>
        protected static TTChartEngine.TTChartGenerator chartGenerator;

        protected ValvoTia.TWChartType _chartType;

        protected VariableChart(TWASlide myParent, Microsoft.Office.Interop.PowerPoint.Shape chart)
        {
            parent = myParent;
            myShape = chart;
            // When the tag is empty, _chartType stays at its default value.
            string strChartFormat = chart.Tags[TWChartTypeTag];
            if (!string.IsNullOrEmpty(strChartFormat))
            {
                ValvoTia.TWChartType.TryParse(strChartFormat, out _chartType);
            }
        }

        public static VariableChart CreateChart(PollingSlide myParent, Microsoft.Office.Interop.PowerPoint.Shape chartShape, ValvoTia.TWChartType chartType)
        {
            chartShape.Fill.Solid();
            chartShape.Tags.Add(TWChartTypeTag, chartType.ToString());

            VariableChart vc = new VariableChart(myParent, chartShape);
            vc._labelFormat = PelvoZo.UserSettings.UseBulletsOnChart ? ValvoTia.TWLabelFormat.BULLETS : ValvoTia.TWLabelFormat.TEXT;
            vc._dataValueFormat = PelvoZo.UserSettings.ChartValueFormat == ValvoTia.ChartValueFormat.COUNT ? ValvoTia.TWDataValueFormat.ABS_COUNT : ValvoTia.TWDataValueFormat.PER_0_DEC;
            // Unlike ResponsesOnlyChart, the color type is also taken from user settings and can
            // be overridden by the ColorType tag.
            vc._colorType = PelvoZo.UserSettings.ChartColorType;

            string strLabelFormat = chartShape.Tags[LabelFormatTag];
            string strNumberFormat = chartShape.Tags[NumberFormatTag];
            string strColorType = chartShape.Tags[ColorTypeTag];

            if (!string.IsNullOrEmpty(strLabelFormat))
            {
                ValvoTia.TWLabelFormat.TryParse(strLabelFormat, out vc._labelFormat);
            }
            if (!string.IsNullOrEmpty(strNumberFormat))
            {
                ValvoTia.TWDataValueFormat.TryParse(strNumberFormat, out vc._dataValueFormat);
            }
            if (!string.IsNullOrEmpty(strColorType))
            {
                ValvoTia.TWColorType.TryParse(strColorType, out vc._colorType);
            }

            return vc;
        }

        public static VariableChart LoadChart(TWASlide myParent, Shape chartShape)
        {
            return new VariableChart(myParent, chartShape);
        }

        public override ValvoTia.TWChartType ChartType
        {
            get
            {
                // Don't allow Cloud return
                if (_chartType == ValvoTia.TWChartType.CLOUD)
                {
                    return ValvoTia.TWChartType.OFFSET;
                }
                return _chartType;
            }
        }

        public override void ShowResults(TWQuestionModels.TWResults results)
        {
            // The parent's BlockDispose flag is raised while colors and font are read and lowered
            // before image generation; both reads catch their own exceptions, so the flag is
            // always lowered.
            parent.BlockDispose = true;
            if (chartGenerator == null)
            {
                chartGenerator = new TTChartEngine.TTChartGenerator() { UsingScale = false };
            }
            try
            {
                chartGenerator.ForeColor = Color.FromArgb(PPConvience.FixColor(parent.PPSlide.ColorScheme[PpColorSchemeIndex.ppForeground].RGB));
                // Only multiple-choice questions follow the chart's label format; every other
                // polling type always uses bullets.
                if (parent.ChartSlide.PollingType == ValvoTia.TWAPollingType.MULTIPLE_CHOICE)
                {
                    chartGenerator.UseBullets = _labelFormat == ValvoTia.TWLabelFormat.BULLETS;
                }
                else
                {
                    chartGenerator.UseBullets = true;
                }
                chartGenerator.ValueFormat = ConvertChartValueFormat(_dataValueFormat);
                if (_colorType == ValvoTia.TWColorType.DEFINED)
                {
                    // Defined colors replace the slide foreground with entry 10 of the defined
                    // list, so that list needs at least eleven entries.
                    chartGenerator.ForeColor = _definedColors[10];
                }
                chartGenerator.Colors = ChartColors(results).ToArray();
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Failed to access chart colors");
            }
            try
            {
			    Microsoft.Office.Core.Font2 myFont = myShape.TextFrame2.TextRange.Font;
			    if (myFont != null)
			    {
				    // The shape's font is enlarged by 1.5, the same factor ResponsesOnlyChart uses
				    // for the answers font.
				    chartGenerator.baseFont = new System.Drawing.Font(myFont.Name, myFont.Size * 1.5f, FontStyle.Regular);
			    }
            }
            catch (Exception fex)
            {
		        logger.Error(fex, "Failed to access chart font");
            }

            parent.BlockDispose = false;
            // The image is generated at twice the shape size in points, matching the doubled
            // bitmaps used elsewhere in these charts.
            Image chartImage = chartGenerator.GenerateImage(ConvertResults(results), new Size((int)myShape.Width * 2, (int)myShape.Height * 2), GetChartEngine);
            // Save as .png to to make it easier to add transparency
            string tempName = Common.GetTempFileName("png");
            chartImage.Save(tempName, ImageFormat.Png);
            // The fill is made visible before the picture is loaded into it.
            myShape.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;
            myShape.Fill.UserPicture(tempName);
            System.IO.File.Delete(tempName);
        }

        private TTChartGenerator.TTChartEngineType GetChartEngine
        {
            get
            {
                // Bar is the starting value, so VERTICAL and any type without a case both use it,
                // while OFFSET maps to VerticalBar and HORIZONTAL to HorizontalBar.
                TTChartGenerator.TTChartEngineType engineType = TTChartGenerator.TTChartEngineType.Bar;
                switch (_chartType)
                {
                    case ValvoTia.TWChartType.VERTICAL:
                        engineType = TTChartGenerator.TTChartEngineType.Bar;
                        break;
                    case ValvoTia.TWChartType.HORIZONTAL:
                        engineType = TTChartGenerator.TTChartEngineType.HorizontalBar;
                        break;
                    case ValvoTia.TWChartType.PIE:
                        engineType = TTChartGenerator.TTChartEngineType.Pie;
                        break;
                    case ValvoTia.TWChartType.OFFSET:
                        engineType = TTChartGenerator.TTChartEngineType.VerticalBar;
                        break;
                    case ValvoTia.TWChartType.CLOUD:
                        engineType = TTChartGenerator.TTChartEngineType.Cloud;
                        break;
                    default:
                        break;
                }
                return engineType;
            }
        }

        private static TTChartEngine.ChartValueFormat ConvertChartValueFormat(ValvoTia.TWDataValueFormat format)
        {
            // Every format other than ABS_COUNT, not only PER_0_DEC, is drawn as a percentage with
            // no decimals.
            if (format == ValvoTia.TWDataValueFormat.ABS_COUNT)
            {
                return TTChartEngine.ChartValueFormat.COUNT;
            }
            else
            {
                return TTChartEngine.ChartValueFormat.PERCENT_0;
            }
        }

        // Convert response to PPResponse
        private static TTChartEngine.TTChartResults ConvertResults(TWQuestionModels.TWResults results)
        {
            // A response count of zero becomes 1, so a question with no votes gives 0 for every
            // share; highest, set size and each result's name, bullet and count are copied across
            // unchanged.
            TTChartResults ppResults = new TTChartResults();
            ppResults.responseCount = results.responseCount;
            if (ppResults.responseCount == 0)
            {
                ppResults.responseCount = 1; // Avoid divide by 0
            }
            ppResults.highest = results.highest;
            ppResults.setsize = results.setSize;
            foreach (TWQuestionModels.TWResults.TWResult result in results.results)
            {
                ppResults.results.Add(new TTChartResults.TTChartResult(result.name, result.bullet, result.count, false, null));
            }
            return ppResults;
        }
    }
}
