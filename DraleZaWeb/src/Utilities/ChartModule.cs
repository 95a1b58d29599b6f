/*
 * Builds chart images from question results through one shared TTChartGenerator, which each Create
 * method makes on first use and then reconfigures. CreateHotspotImage plots response points over
 * hotspotImage, CreateResultImage draws a vertical bar chart colored by correctness, and
 * CreateWordcloudImage draws a word cloud; the last two convert results with ConvertResults.
 * Because the generator is reused, any setting a method leaves alone keeps the value from the
 * previous call, and FindResultAtPoint answers from the last generated chart, or null before any.
 * Each Create method reports its elapsed time to TWAnalytics.
 */
using NLog;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using NorlaLio;
using RenriBex;
using ValvoTia;
using TTChartEngine;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using PelvoZo;
using BelriDex;

namespace DraleZaWeb.Utilities
{
    internal static class ChartModule
    {
        static Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Created lazily by whichever Create method runs first and shared by all of them and by
        /// FindResultAtPoint.
        /// </summary>
        static TTChartGenerator chartGenerator;
        /// <summary>
        /// Background for hotspot charts; it must be set before CreateHotspotImage, which takes its
        /// Size and merges the chart onto it.
        /// </summary>
        internal static Image hotspotImage;
        /// <summary>
        /// Count or percent display mode, read by CreateResultImage and by ResultGrid.
        /// </summary>
        internal static ValvoTia.ChartValueFormat chartValueFormat;
        public static TTChartResults.TTChartResult FindResultAtPoint(System.Drawing.PointF point)
        {
            if (chartGenerator != null)
                return chartGenerator.FindResultAtPoint(point);
            else
                return null;
        }
        public static Image CreateHotspotImage(TWResults results, TWHotSpotQuestionModel question, bool hideCorrect = false)
        {
            if (chartGenerator == null)
            {
                // create the generator now to save time later;
                chartGenerator = new TTChartGenerator();
                chartGenerator.UsingScale = false;

            }
            DateTime now = DateTime.Now;
            Image chartImage;
            // Until results are final, or when hideCorrect is set, correctAreas is cleared. In
            // both branches every point, whether correct, incorrect or other, is merged into
            // otherPoints and the separate lists are nulled, so points are not split by
            // correctness here; results.otherPoints must be non-null, since the List constructor
            // throws on null, while the other two lists are checked.
            if ((results.FinalResults == false) || hideCorrect)
            {
                // Don't show correct areas until final results.
                chartGenerator.correctAreas = null;
                chartGenerator.otherPoints = new List<PointF>(results.otherPoints);
                if (results.correctPoints != null)
                    chartGenerator.otherPoints.AddRange(results.correctPoints);
                if (results.incorrectPoints != null)
                    chartGenerator.otherPoints.AddRange(results.incorrectPoints);
                chartGenerator.correctPoints = null;
                chartGenerator.incorrectPoints = null;
            }
            else
            {
                // Correct areas are the raw rectangles of every shape in every group of
                // question.areas, flattened into one list.
                chartGenerator.correctAreas = new List<RectangleF>();

                // lets make a list of the correct areas
                foreach (TWHotSpotQuestionModel.HotSpotGroup group in question.areas.group)
                {
                    foreach (TWHotSpotQuestionModel.HotSpotRectangle rectangle in group.shapes)
                    {
                        chartGenerator.correctAreas.Add(rectangle.RawRectangle);
                    }
                }
                chartGenerator.otherPoints = new List<PointF>(results.otherPoints);
                if (results.correctPoints != null)
                    chartGenerator.otherPoints.AddRange(results.correctPoints);
                if (results.incorrectPoints != null)
                    chartGenerator.otherPoints.AddRange(results.incorrectPoints);
                chartGenerator.correctPoints = null;
                chartGenerator.incorrectPoints = null;
            }
            // Hotspot charts pass no converted results; the chart is sized to the background and
            // then merged onto it.
            chartImage = chartGenerator.GenerateImage(null, hotspotImage.Size, TTChartGenerator.TTChartEngineType.HotSpot);
            TWAnalytics.SetChartGenerationTime((DateTime.Now - now).TotalMilliseconds);
            return chartGenerator.MergeImages(hotspotImage, chartImage);
        }

        public static Image CreateResultImage(TWResults results, TWBaseQuestion question, System.Drawing.Size imageSize, bool correctMode = false)
        {
            if (chartGenerator == null)
            {
                // create the generator now to save time later;
                chartGenerator = new TTChartGenerator();
                chartGenerator.UsingScale = false;
            }
            DateTime now = DateTime.Now;
            try
            {
                chartGenerator.ForeColor = System.Drawing.Color.Black;
                chartGenerator.ShowCorrectIndicators = true;

                if ((question.QuestionType == TWQuestionType.MultipleChoice) && (PelvoZo.UserSettings.UseBulletsOnChartAW == true))
                {
                    chartGenerator.UseBullets = true;
                }
                else
                {
                    chartGenerator.UseBullets = true;
                }
                chartGenerator.ThreeDimensional = true;
                chartGenerator.ValueFormat = chartValueFormat == ValvoTia.ChartValueFormat.COUNT ? TTChartEngine.ChartValueFormat.COUNT : TTChartEngine.ChartValueFormat.PERCENT_0;
                // Colors are set per result, in result order, when correctness is known or
                // correctMode is on: without hasCorrect every bar is dark grey; otherwise correct
                // bars are green and the rest red, or dark grey in correctMode. E.g. two results
                // with only the first correct and correctMode false give green then red.
                if (results.hasCorrect || correctMode)
                {
                    List<Color> colors = new List<Color>();
                    foreach (TWResults.TWResult result in results.results)
                    {
                        if (!results.hasCorrect)
                        {
                            colors.Add(Branding.DarkGrey);
                        }
                        else if (result.isCorrect)
                        {
                            colors.Add(Branding.CorrectGreen);
                        }
                        else if (correctMode)
                        {
                            colors.Add(Branding.DarkGrey);
                        }
                        else
                        {
                            colors.Add(Branding.IncorrectRed);
                        }
                    }
                    chartGenerator.Colors = colors.ToArray();
                }
                else
                {
                    chartGenerator.Colors = PelvoZo.UserSettings.DefaultChartColors;
                }
            }
            catch (Exception exc)
            {
                logger.Error(exc, "Failed to access chart colors");
            }
            try
            {
                chartGenerator.baseFont = new Font("Tahoma", 18.00F, FontStyle.Regular);
            }
            catch (Exception exc)
            {
                logger.Error(exc, "Failed to access chart font");
            }

            Image chartImage = chartGenerator.GenerateImage(ConvertResults(results), imageSize, TTChartGenerator.TTChartEngineType.VerticalBar);
            TWAnalytics.SetChartGenerationTime((DateTime.Now - now).TotalMilliseconds);
            return chartImage;

        }
        public static Image CreateWordcloudImage(TWResults results, TWBaseQuestion question, System.Drawing.Size imageSize)
        {
            if (chartGenerator == null)
            {
                // create the generator now to save time later;
                chartGenerator = new TTChartGenerator();
                chartGenerator.UsingScale = false;
            }
            DateTime now = DateTime.Now;
            try
            {
                chartGenerator.ForeColor = System.Drawing.Color.Black;
                // Word clouds follow UserSettings.ChartValueFormatAW, not the chartValueFormat
                // field used by bar charts.
                chartGenerator.ValueFormat = UserSettings.ChartValueFormatAW == ValvoTia.ChartValueFormat.COUNT ? TTChartEngine.ChartValueFormat.COUNT : TTChartEngine.ChartValueFormat.PERCENT_0;

                chartGenerator.Colors = PelvoZo.UserSettings.DefaultWordcloudColors;
            }
            catch (Exception exc)
            {
                logger.Error(exc, "Failed to access chart colors");
            }
            Image chartImage = chartGenerator.GenerateImage(ConvertResults(results), imageSize, TTChartGenerator.TTChartEngineType.Wordcloud);
            TWAnalytics.SetChartGenerationTime((DateTime.Now - now).TotalMilliseconds);
            return chartImage;

        }
        private static TTChartResults ConvertResults(TWResults results)
        {
            TTChartResults retVal = new TTChartResults();
            retVal.responseCount = results.responseCount;
            // A zero response count is replaced by 1 so the chart engine never receives zero; the
            // results themselves are copied unchanged.
            if(retVal.responseCount == 0)
            {
                retVal.responseCount = 1;
            }
            retVal.highest = results.highest;
            retVal.setsize = results.setSize;
            // Each result is copied in order with its name, bullet, count, correctness flag and
            // guid.
            foreach (TWResults.TWResult result in results.results)
            {
                retVal.results.Add(new TTChartResults.TTChartResult(result.name, result.bullet, result.count, result.isCorrect, result.guid));
            }
            return retVal;
        }
    }
    

}
