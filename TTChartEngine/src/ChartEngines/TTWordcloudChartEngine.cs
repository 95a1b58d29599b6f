/*
 * Draws each result's name as a word cloud on a new picture taken from the generator.
 * GenerateImage sorts the results by count and sizes each word from its count against the top
 * count. It then asks FindPlace for a spot, shrinking the font until a spot turns up or the size
 * drops below the minimum. FindPlace walks an elliptical spiral out from the centre and checks
 * each candidate against _placed, the boxes of words already drawn in this call. Each placed
 * word's box is written back to its result as shares of the picture.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace TTChartEngine.ChartEngines
{
    // Each answer's text once, its font size growing with its count; the largest first, each placed on a spiral out
    // from the middle where it overlaps no other word, and made smaller until it fits inside the picture
    internal sealed class TTWordcloudChartEngine : iTTChartEngine
    {
        private const float _minimumFontSize = 6;

        /// <summary>
        /// Boxes of words drawn so far, in pixels. The list is cleared at the start of each call,
        /// so an engine kept by the generator never avoids words from an earlier chart.
        /// </summary>
        private List<RectangleF> _placed = new List<RectangleF>();
        private Bitmap _image;
        private Graphics _graphic;

        public Image GenerateImage(TTChartGenerator chartData)
        {
            this._placed.Clear();
            Color[] colors = chartData.ChartColors();

            this._image = chartData.NewImage(out this._graphic);

            List<TTChartResults.TTChartResult> words = chartData.mainDataSet.results.OrderByDescending(result => result.count).ToList();
            int highest = words.Count == 0 ? 1 : Math.Max(1, words[0].count);
            // Top font size in pixels is a sixth of the picture height, at least 12; a 600-pixel
            // picture gives 100.
            float largest = Math.Max(_minimumFontSize * 2, this._image.Height / 6f);

            int word = 0;
            foreach (TTChartResults.TTChartResult result in words)
            {
                // Runs from a third of largest at count 0 up to largest at the top count; with
                // largest 100, a count of 2 against a top of 6 gives 33.3 + 66.7 × 2 / 6 ≈ 55.6.
                float size = largest / 3 + (largest * 2 / 3) * result.count / highest;
                RectangleF? box = null;
                Font font = null;
                // Each failed try shrinks the size by a fifth; once it is below the minimum the
                // loop ends with box null, and the word is left out with its answerBox unchanged.
                while (box == null && size >= _minimumFontSize)
                {
                    font = new Font(chartData.baseFont.FontFamily, size, chartData.baseFont.Style, GraphicsUnit.Pixel);
                    box = this.FindPlace(this._graphic.MeasureString(result.name, font, PointF.Empty, StringFormat.GenericTypographic));
                    size *= 0.8f;
                }

                if (box.HasValue)
                {
                    this._placed.Add(box.Value);
                    // The color goes by the word's rank among all results, skipped words included.
                    this._graphic.DrawString(result.name, font, new SolidBrush(colors[word % colors.Length]), box.Value.Location, StringFormat.GenericTypographic);
                    result.answerBox = new RectangleF(box.Value.X / this._image.Width, box.Value.Y / this._image.Height,
                                                      box.Value.Width / this._image.Width, box.Value.Height / this._image.Height);
                }
                word++;
            }

            this._graphic.Flush();
            return this._image;
        }

        // The first place on the spiral where the word lies inside the picture and over no word placed before
        private RectangleF? FindPlace(SizeF size)
        {
            RectangleF picture = new RectangleF(0, 0, this._image.Width, this._image.Height);
            // Stretches the vertical step by height over width so the spiral follows the picture's
            // shape; a width of 0 is treated as 1.
            float ratio = (float)this._image.Height / Math.Max(1, this._image.Width);
            // Steps of 0.1 radians, with the radius growing 2 pixels per radian; the width check
            // usually ends the walk first, at 390 radians for a 780-pixel width.
            for (double angle = 0; angle < 200 * Math.PI; angle += 0.1)
            {
                double radius = 2 * angle;
                if (radius > this._image.Width)
                {
                    break;
                }
                RectangleF box = new RectangleF((float)(this._image.Width / 2.0 + radius * Math.Cos(angle) - size.Width / 2),
                                                (float)(this._image.Height / 2.0 + radius * ratio * Math.Sin(angle) - size.Height / 2),
                                                size.Width, size.Height);
                // The first candidate, at angle 0, centres the word; a candidate is rejected if it
                // reaches outside the picture or overlaps any earlier box.
                if (picture.Contains(box) && !this._placed.Any(other => other.IntersectsWith(box)))
                {
                    return box;
                }
            }
            return null;
        }
    }
}
