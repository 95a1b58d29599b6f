/*
 * Draws a count or percentage for each answer paragraph of the slide's "TPAnswers" shape onto a
 * transparent image and uses it as the fill of the chart shape, so each number sits level with its
 * answer line. CreateChart tags a new shape, places it beside the answers shape, and picks label
 * and number formats from user settings unless the shape already carries format tags. LoadChart
 * only wraps an existing shape; TWChart.LoadChart then restores its formats from the tags.
 * ShowResults looks up the answers shape each time and passes it to UpdatePercentageText, which
 * measures its paragraphs, draws one string per paragraph and replaces the picture fill.
 */
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Drawing;
using System.Linq;
using ValvoTia.TWQuestion.Models;
using QualeNo.Utilities;
using System.Drawing.Imaging;

namespace QualeNo.TWCharts
{
    /// <summary>
    /// A Chart containing only the text from from an <see cref="Answers"/>.
    /// </summary>
    class ResponsesOnlyChart : TWChart
    {
        /// <summary>
        /// ResponsesOnlyChart reuses objects that increase in number with the number of responses to the objects,
        /// it has the height of the ExpandedAnswers object.
        /// </summary>
        /// <param name="myParent">ResponsesOnlyChart's parent. Acces to text formatting.</param>
        /// <param name="chart">PowerPoint shape of the ResponsesOnlyChart.</param>
        private ResponsesOnlyChart(TWASlide myParent, Shape chart)
        {
            // Only parent and shape are set here; the format fields keep their TWChart defaults
            // until CreateChart or the base Load changes them.
            parent = myParent;
            myShape = chart;
        }

        public static ResponsesOnlyChart CreateChart(PollingSlide pollingSlide, Shape chartShape)
        {
            // The type tag is written first so that a later TWChart.LoadChart can parse it and
            // rebuild a ResponsesOnlyChart.
            chartShape.Tags.Add(TWChartTypeTag, ValvoTia.TWChartType.RESPONSESONLY.ToString());

            var answers = pollingSlide.FindShape("TPAnswers");
            // Top matches the answers shape so the first number lines up with the first answer;
            // left and width are fixed values in points.
            chartShape.Top = answers.Top;
            chartShape.Left = 540;
            chartShape.Width = 136;

            ResponsesOnlyChart chart = new ResponsesOnlyChart(pollingSlide, chartShape);
            // User settings give the starting formats; a non-empty tag read below replaces them,
            // so a shape that received tags copied over by InternalAddChart keeps its earlier
            // formats.
            chart._labelFormat = PelvoZo.UserSettings.UseBulletsOnChart ? ValvoTia.TWLabelFormat.BULLETS : ValvoTia.TWLabelFormat.TEXT;
            chart._dataValueFormat = PelvoZo.UserSettings.ChartValueFormat == ValvoTia.ChartValueFormat.COUNT ? ValvoTia.TWDataValueFormat.ABS_COUNT : ValvoTia.TWDataValueFormat.PER_0_DEC;

            string strLabelFormat = chartShape.Tags[LabelFormatTag];
            string strNumberFormat = chartShape.Tags[NumberFormatTag];

            if (!string.IsNullOrEmpty(strLabelFormat))
            {
                ValvoTia.TWLabelFormat.TryParse(strLabelFormat, out chart._labelFormat);
            }
            if (!string.IsNullOrEmpty(strNumberFormat))
            {
                ValvoTia.TWDataValueFormat.TryParse(strNumberFormat, out chart._dataValueFormat);
            }
            return chart;
        }

        /// <summary>
        /// Returns true, overriding the base value of false, because the numbers are placed
        /// paragraph by paragraph against the answers shape.
        /// </summary>
        public override bool IsAnswerAligned
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// No tags are read here; TWChart.LoadChart calls Load on the result to fill in the
        /// formats.
        /// </summary>
        public static ResponsesOnlyChart LoadChart(TWASlide myParent, Shape chartShape)
        {
            return new ResponsesOnlyChart(myParent, chartShape);
        }

        public override ValvoTia.TWChartType ChartType
        {
            get { return ValvoTia.TWChartType.RESPONSESONLY; }
        }

        /// <summary>
        /// Writess the text of the Answers object again but with new numbers into the ResponsesOnly Chart and pictures it.
        /// </summary>
        /// <param name="results">The response results to store in the ResponsesOnlyChart.</param>
        private void UpdatePercentageText(TWResults results, ref Shape answersShape)
        {
            var z = 0;
            double countResponses = 1;
            var numberParagraphs = answersShape.TextFrame.TextRange.Paragraphs().Count;
            // Height of the answer text block, measured from the answers shape's top to the bottom
            // of its last paragraph: a last paragraph at BoundTop 300 with BoundHeight 20 under a
            // shape at Top 150 gives 170.
            var boxHeight = (answersShape.TextFrame.TextRange.Paragraphs(numberParagraphs).BoundTop)
                            + answersShape.TextFrame.TextRange.Paragraphs(numberParagraphs).BoundHeight - answersShape.Top;
            // The shape is moved and resized only when no slide show is running, and its height
            // only ever grows to fit the text, never shrinks.
            if (ControlModule._runningPresentation == null)
            {
                myShape.Top = answersShape.Top;
                if (boxHeight > myShape.Height)
                {
                    myShape.Height = boxHeight;
                }
            }
            // The bitmap has twice the shape's size in points (a 136-point width gives 272
            // pixels), so every vertical position below is doubled to match.
            var myTempBitmap = new Bitmap((int)myShape.Width * 2, (int)myShape.Height * 2, PixelFormat.Format32bppArgb);
            myTempBitmap.SetResolution(96, 96);
            System.Drawing.Font myFont = null;
            // The answers font is enlarged by 1.5; with the bitmap at 96 dpi a 20-point answer
            // font becomes a 30-point GDI+ font, about 40 pixels tall.
            myFont = new System.Drawing.Font(answersShape.TextEffect.FontName, Convert.ToSingle(answersShape.TextEffect.FontSize * 1.5), FontStyle.Regular);

            // Save as .png to to make it easier to add transparency
            string tempName = Common.GetTempFileName("png");
            Graphics newGraphic = Graphics.FromImage(myTempBitmap);
            // Starting from a transparent background leaves only the drawn numbers visible once
            // the image becomes the shape fill.
            newGraphic.Clear(Color.Transparent);


            StringFormat format = new StringFormat();
            Color myColor = default(Color);
            myColor = Color.FromArgb(PPConvience.FixColor(answersShape.TextFrame.TextRange.Font.Color.RGB));
            // Far alignment right-aligns each number, and Center puts it in the vertical middle of
            // its paragraph's rectangle.
            format.Alignment = StringAlignment.Far;
            format.LineAlignment = StringAlignment.Center;

            newGraphic.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
            newGraphic.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            newGraphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            newGraphic.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;

            // Avoid divide by zero
            countResponses = results.responseCount;
            // With no responses, every count is zero, so the percentages become 0% rather than the
            // not-a-number value that 0/0 gives in double arithmetic.
            if (countResponses == 0) countResponses = 1;
            string countText = null;
            // PowerPoint paragraphs are numbered from 1 while results are indexed from 0, so
            // paragraph z uses results.results[z - 1]; the results list needs an entry for every
            // paragraph.
            for (z = 1; z <= answersShape.TextFrame.TextRange.Paragraphs().Count; z++)
            {
                // The choice between count and percentage follows the slide's ChartValue setting,
                // not this chart's _dataValueFormat.
                if (parent.ChartSlide.ChartValue == ValvoTia.ChartValueFormat.COUNT)
                {
                    countText = results.results[z - 1].count.ToString();
                }
                else
                {
                    // For example, 7 votes out of 28 responses give 100 * 7 / 28 = 25, which is
                    // formatted and followed by "%".
                    countText = PPConvience.MyFormatNumber(100 * results.results[z - 1].count / countResponses, 0) + "%";
                }
                // The rectangle spans the full bitmap width; its top is the paragraph's offset
                // from the answers shape doubled, and its height is BoundHeight divided by 0.75
                // and doubled, so a BoundHeight of 18 gives 48 pixels.
                System.Drawing.RectangleF myRectangle = new RectangleF(0, 2 * (answersShape.TextFrame.TextRange.Paragraphs(z).BoundTop - answersShape.Top), myTempBitmap.Width,
                    (2 * (answersShape.TextFrame.TextRange.Paragraphs(z).BoundHeight / 0.75f)));
                newGraphic.DrawString(countText, myFont, new SolidBrush(myColor), myRectangle, format);
            }
            newGraphic.Save();
            // The PNG is written to a temporary file, loaded as the shape's picture fill and then
            // deleted.
            myTempBitmap.Save(tempName, ImageFormat.Png);
            myShape.Fill.UserPicture(tempName);
            System.IO.File.Delete(tempName);
        }

        public override void ShowResults(TWResults results)
        {
            Shape answersShape = null;
            // The answers shape is looked up by its name on the parent slide on every call.
            answersShape = parent.FindShape("TPAnswers");
            UpdatePercentageText(results, ref answersShape);
        }
    }
}
