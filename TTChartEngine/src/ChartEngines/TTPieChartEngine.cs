/*
 * Draws the results as a pie chart on an image from the generator. The circle is centred inside
 * the margins, and each slice is sized by its answer's share of the total count. A label with the
 * answer and its value sits inside each slice; with no counts, only the outline is drawn.
 */
using System;
using System.Drawing;

namespace TTChartEngine.ChartEngines
{
    // One slice per answer, clockwise from the top, its angle proportional to its count; each slice is labelled
    // with its answer and its value
    internal sealed class TTPieChartEngine : iTTChartEngine
    {
        private int _marginThickness = 15;

        private TTChartResults _data;
        private Brush _textBrush;
        private Bitmap _image;
        private Graphics _graphic;

        public Image GenerateImage(TTChartGenerator chartData)
        {
            this._data = chartData.mainDataSet;
            this._textBrush = new SolidBrush(chartData.ForeColor);
            Color[] colors = chartData.ChartColors();

            this._image = chartData.NewImage(out this._graphic);

            // The smaller side minus two 15-pixel margins, and at least 1: a 200 by 150 image
            // gives a diameter of 120, placed at (40, 15).
            int diameter = Math.Max(1, Math.Min(this._image.Width, this._image.Height) - 2 * this._marginThickness);
            Rectangle pie = new Rectangle((this._image.Width - diameter) / 2, (this._image.Height - diameter) / 2, diameter, diameter);

            int total = 0;
            foreach (TTChartResults.TTChartResult result in this._data.results)
            {
                total += result.count;
            }
            // A zero total would divide by zero below, so only the outline is drawn before
            // returning.
            if (total == 0)
            {
                this._graphic.DrawEllipse(new Pen(chartData.ForeColor), pie);
                return this._image;
            }

            StringFormat format = new StringFormat();
            format.Alignment = StringAlignment.Center;
            format.LineAlignment = StringAlignment.Center;

            // GDI+ angles run clockwise from the positive x axis, so -90 is the top.
            float startAngle = -90;
            int slice = 0;
            foreach (TTChartResults.TTChartResult result in this._data.results)
            {
                // The share of the full circle: 3 of 12 responses give 90 degrees.
                float sweepAngle = 360f * result.count / total;
                // Zero-count answers draw nothing but still use up their colour index, so each
                // colour stays tied to its answer's position.
                if (sweepAngle > 0)
                {
                    Color color = colors[slice % colors.Length];
                    this._graphic.FillPie(new SolidBrush(color), pie, startAngle, sweepAngle);
                    this._graphic.DrawPie(new Pen(TTChartGenerator.DarkenColor(color, 60)), pie, startAngle, sweepAngle);

                    double middle = (startAngle + sweepAngle / 2) * Math.PI / 180;
                    // Labels sit 30% of the diameter (60% of the radius) out from the centre,
                    // along the slice's middle angle; a first slice of 90 degrees has its label at
                    // -45 degrees.
                    float labelX = pie.X + diameter / 2f + (float)(Math.Cos(middle) * diameter * 0.3);
                    float labelY = pie.Y + diameter / 2f + (float)(Math.Sin(middle) * diameter * 0.3);
                    string label = (chartData.UseBullets ? result.bullet : result.name) + Environment.NewLine + chartData.ValueLabel(result);
                    // The label uses the base font at its original size; the font is not fitted to
                    // the slice.
                    this._graphic.DrawString(label, chartData.baseFont, this._textBrush, labelX, labelY, format);
                }
                startAngle += sweepAngle;
                slice++;
            }

            this._graphic.Flush();
            return this._image;
        }
    }
}
