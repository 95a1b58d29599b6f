/*
 * Draws the results as a horizontal bar chart on an image from the generator. It fits the font to
 * the row height and measures the widest label and value. It then scales every bar against the
 * largest count and records each row's band on its result as answerBox.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace TTChartEngine.ChartEngines
{
    // One bar per answer, top to bottom in answer order; the rows leave three quarters of a row above and below,
    // so that they line up with the answers' lines beside the chart
    internal sealed class TTHorizontalChartEngine : iTTChartEngine
    {
        private int _marginThickness = 15;

        private TTChartResults _data;
        private Font _displayFont;
        private Brush _textBrush;
        private Bitmap _image;
        private Graphics _graphic;

        public Image GenerateImage(TTChartGenerator chartData)
        {
            this._data = chartData.mainDataSet;
            this._textBrush = new SolidBrush(chartData.ForeColor);
            Color[] colors = chartData.ChartColors();

            this._image = chartData.NewImage(out this._graphic);

            // Rows plus 1.5 rows of margin: a 200-pixel image with 3 answers gives rows of 200 /
            // 4.5 ≈ 44.4. With no answers, nothing is drawn.
            float rowHeight = this._image.Height / (this._data.results.Count + 1.5f);
            this._displayFont = chartData.baseFont;
            // A font taller than 80% of a row is scaled so its height becomes that 80%; a smaller
            // font is kept as it is.
            if (this._displayFont.GetHeight(this._graphic) > rowHeight * 0.8f)
            {
                this._displayFont = new Font(this._displayFont.FontFamily, this._displayFont.Size * rowHeight * 0.8f / this._displayFont.GetHeight(this._graphic), this._displayFont.Style);
            }

            float labelWidth = 0;
            float valueWidth = 0;
            // Starts at 1, so counts that are all zero give zero-length bars instead of dividing
            // by zero.
            int highest = 1;
            foreach (TTChartResults.TTChartResult result in this._data.results)
            {
                labelWidth = Math.Max(labelWidth, this._graphic.MeasureString(chartData.UseBullets ? result.bullet : result.name, this._displayFont).Width);
                valueWidth = Math.Max(valueWidth, this._graphic.MeasureString(chartData.ValueLabel(result), this._displayFont).Width);
                highest = Math.Max(highest, result.count);
            }

            float barX = this._marginThickness + labelWidth + this._marginThickness;
            // The room left for bars after the label column, the value column and two margins,
            // floored at zero on narrow images.
            float barSpace = Math.Max(0, this._image.Width - barX - valueWidth - 2 * this._marginThickness);

            StringFormat format = new StringFormat();
            format.LineAlignment = StringAlignment.Center;
            format.Trimming = StringTrimming.EllipsisCharacter;

            int row = 0;
            foreach (TTChartResults.TTChartResult result in this._data.results)
            {
                float rowTop = rowHeight * (row + 0.75f);
                // The largest count fills barSpace: with 300 pixels, counts of 4 and 2 give bars
                // of 300 and 150.
                float barLength = barSpace * result.count / highest;
                // The bar fills the middle 60% of its row, leaving 20% above and below.
                RectangleF bar = new RectangleF(barX, rowTop + rowHeight * 0.2f, barLength, rowHeight * 0.6f);

                this._graphic.DrawString(chartData.UseBullets ? result.bullet : result.name, this._displayFont, this._textBrush,
                                         new RectangleF(this._marginThickness, rowTop, labelWidth + 1, rowHeight), format);
                if (barLength > 0)
                {
                    // Colours repeat when there are more answers than colours.
                    Color color = colors[row % colors.Length];
                    this._graphic.FillRectangle(new LinearGradientBrush(bar, color, TTChartGenerator.DarkenColor(color, 30), LinearGradientMode.Vertical), bar);
                    this._graphic.DrawRectangle(new Pen(TTChartGenerator.DarkenColor(color, 60)), bar.X, bar.Y, bar.Width, bar.Height);
                }
                // The value starts half a margin past the bar's end (7 pixels, by integer
                // division), so it follows short bars.
                this._graphic.DrawString(chartData.ValueLabel(result), this._displayFont, this._textBrush,
                                         new RectangleF(bar.Right + this._marginThickness / 2, rowTop, valueWidth + this._marginThickness, rowHeight), format);

                // Stored as fractions of the image height, spanning the full width: row 0 of the
                // 200-pixel example runs from 0.167 to 0.389.
                result.answerBox = new RectangleF(0, rowTop / this._image.Height, 1, rowHeight / this._image.Height);
                row++;
            }

            this._graphic.Flush();
            return this._image;
        }
    }
}
