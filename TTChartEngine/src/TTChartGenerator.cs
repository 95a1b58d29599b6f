/*
 * Turns a set of answer results into a chart picture and answers hit tests on that picture.
 * GenerateImage stores the size and data on the generator, then hands the generator itself to one
 * engine. The engine reads fonts, colors and data back through NewImage, ChartColors and
 * ValueLabel. Hot spot pictures are drawn here instead of by an engine. Engines record each
 * result's drawn box in its answerBox, which FindResultAtPoint searches later; the engines live as
 * long as the generator, so one generator can draw many charts.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using TTChartEngine.ChartEngines;

namespace TTChartEngine
{
    public class TTChartGenerator
    {
        public enum TTChartEngineType
        {
            Bar,
            HorizontalBar,
            Pie,
            VerticalBar,
            Cloud,
            Wordcloud,
            HotSpot
        }

        /// <summary>
        /// The word cloud takes only this font's family and style and picks its own sizes.
        /// </summary>
        public Font baseFont = new Font("Segoe UI", 24);
        public Color ForeColor = Color.Black;
        public Color BackgroundColor = Color.Transparent;
        public bool UseBullets;
        public bool ThreeDimensional;
        public bool ShowCorrectIndicators;
        public bool UsingScale = true;
        public ChartValueFormat ValueFormat = ChartValueFormat.PERCENT_0;
        public Color[] Colors;
        public Size DesiredSize;
        public TTChartResults mainDataSet;
        public Point _chartOffset;

        // Hot spot plots: areas and points as shares (0..1) of the picture
        public List<RectangleF> correctAreas;
        public List<PointF> otherPoints;
        public List<PointF> correctPoints;
        public List<PointF> incorrectPoints;

        /// <summary>
        /// Bar, VerticalBar and any type not listed in the switch all go to this engine; Cloud and
        /// Wordcloud share the one cloud engine.
        /// </summary>
        private readonly iTTChartEngine barEngine = new TTVerticalChartEngine();
        private readonly iTTChartEngine horizontalEngine = new TTHorizontalChartEngine();
        private readonly iTTChartEngine pieEngine = new TTPieChartEngine();
        private readonly iTTChartEngine cloudEngine = new TTWordcloudChartEngine();

        public Image GenerateImage(TTChartResults data, Size size, TTChartEngineType type)
        {
            DesiredSize = size;
            // Engines read both values back from this object. The hot spot path uses only the
            // size, so data may be null there.
            mainDataSet = data;
            switch (type)
            {
                case TTChartEngineType.HotSpot:
                    return GenerateHotSpotImage();
                case TTChartEngineType.HorizontalBar:
                    return horizontalEngine.GenerateImage(this);
                case TTChartEngineType.Pie:
                    return pieEngine.GenerateImage(this);
                case TTChartEngineType.Cloud:
                case TTChartEngineType.Wordcloud:
                    return cloudEngine.GenerateImage(this);
                default:
                    return barEngine.GenerateImage(this);
            }
        }

        // A new picture of the desired size, cleared to the background color, with its graphic to draw on
        internal Bitmap NewImage(out Graphics graphic)
        {
            Bitmap image = new Bitmap(DesiredSize.Width, DesiredSize.Height, PixelFormat.Format32bppArgb);
            graphic = Graphics.FromImage(image);
            graphic.SmoothingMode = SmoothingMode.AntiAlias;
            graphic.TextRenderingHint = TextRenderingHint.AntiAlias;
            graphic.Clear(BackgroundColor);
            return image;
        }

        // The colors an engine draws with: the caller's, else the defaults, at least ten of them
        internal Color[] ChartColors()
        {
            // Pads the list to ten colors; with three caller colors, the first three stay as given
            // and seven darker repeats follow.
            Color[] colors = Colors == null || Colors.Length == 0 ? TTVerticalChartEngine.defaultColors : Colors;
            return colors.Length < 10 ? GenerateColors(colors, 10) : colors;
        }

        // A result's value as the value format says: its count, or its share of the responses
        internal string ValueLabel(TTChartResults.TTChartResult result)
        {
            if (ValueFormat == ChartValueFormat.COUNT)
            {
                return result.count.ToString();
            }
            // The share of responses: 6 of 8 passes 0.75 to the formatter. With no responses the
            // divisor is 1, so the raw count is passed.
            return TTVerticalChartEngine.FormatChartValue(ValueFormat, (double)result.count / Math.Max(1, mainDataSet.responseCount));
        }

        /// <summary>
        /// Draws correct areas as translucent green first, then blue, green and red dots, so later
        /// groups cover earlier ones. The background is BackgroundColor, and every coordinate is a
        /// share multiplied by the picture size.
        /// </summary>
        private Image GenerateHotSpotImage()
        {
            Graphics graphic;
            Bitmap image = NewImage(out graphic);
            using (graphic)
            {
                if (correctAreas != null)
                {
                    // An alpha of 96 out of 255 lets the picture underneath show through once the
                    // images are merged.
                    using (Brush areaBrush = new SolidBrush(Color.FromArgb(96, Color.Green)))
                    {
                        foreach (RectangleF area in correctAreas)
                        {
                            graphic.FillRectangle(areaBrush, area.X * image.Width, area.Y * image.Height, area.Width * image.Width, area.Height * image.Height);
                        }
                    }
                }
                DrawPoints(graphic, otherPoints, Color.Blue, image.Size);
                DrawPoints(graphic, correctPoints, Color.Green, image.Size);
                DrawPoints(graphic, incorrectPoints, Color.Red, image.Size);
            }
            return image;
        }

        private static void DrawPoints(Graphics graphic, List<PointF> points, Color color, Size size)
        {
            if (points == null)
            {
                return;
            }
            // The dot radius is an 80th of the shorter side, at least 3 pixels; a 400 × 200
            // picture gives 2.5, so 3.
            float radius = Math.Max(3, Math.Min(size.Width, size.Height) / 80f);
            // The outline is the fill color at half brightness, so pure blue gets a rim of (0, 0,
            // 127).
            using (Brush brush = new SolidBrush(color))
            using (Pen pen = new Pen(DarkenColor(color, 50)))
            {
                foreach (PointF point in points)
                {
                    RectangleF dot = new RectangleF(point.X * size.Width - radius, point.Y * size.Height - radius, radius * 2, radius * 2);
                    graphic.FillEllipse(brush, dot);
                    graphic.DrawEllipse(pen, dot);
                }
            }
        }

        // Draws the overlay onto a copy of the picture, stretched to the picture's size
        public Image MergeImages(Image picture, Image overlay)
        {
            Bitmap merged = new Bitmap(picture.Width, picture.Height, PixelFormat.Format32bppArgb);
            using (Graphics graphic = Graphics.FromImage(merged))
            {
                graphic.DrawImage(picture, 0, 0, picture.Width, picture.Height);
                // The overlay is scaled to the picture, so an overlay drawn at twice the picture's
                // size keeps its shares in the same places.
                graphic.DrawImage(overlay, 0, 0, picture.Width, picture.Height);
            }
            return merged;
        }

        // The result whose bar lies under the point (a share, 0..1, of the last chart drawn)
        public TTChartResults.TTChartResult FindResultAtPoint(PointF point)
        {
            // Before any chart is drawn mainDataSet is null and nothing is found. Otherwise the
            // first result in list order whose box holds the point wins.
            if (mainDataSet != null)
            {
                foreach (TTChartResults.TTChartResult result in mainDataSet.results)
                {
                    if (result.answerBox.HasValue && result.answerBox.Value.Contains(point))
                    {
                        return result;
                    }
                }
            }
            return null;
        }

        public static Image GenerateBlankImage(Size size)
        {
            Bitmap image = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
            using (Graphics graphic = Graphics.FromImage(image))
            {
                graphic.Clear(Color.Transparent);
            }
            return image;
        }

        // Repeats the colors up to count, each round darker than the one before
        public static Color[] GenerateColors(Color[] colors, int count)
        {
            Color[] generated = new Color[count];
            for (int i = 0; i < count; i++)
            {
                // Each full pass through the input darkens by another 25%, capped at 90%; with
                // three colors, indices 3–5 are 25% darker, 6–8 are 50% darker and 9 is 75%
                // darker.
                generated[i] = DarkenColor(colors[i % colors.Length], Math.Min(90, 25 * (i / colors.Length)));
            }
            return generated;
        }

        public static Color DarkenColor(Color color, int percent)
        {
            // Scales R, G and B by (100 − percent)%, truncating and keeping alpha; at 25%, an R of
            // 200 becomes 150.
            double factor = (100 - percent) / 100.0;
            return Color.FromArgb(color.A, (int)(color.R * factor), (int)(color.G * factor), (int)(color.B * factor));
        }
    }
}
