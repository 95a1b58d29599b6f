/*
 * Draws a vertical column chart of a TTChartGenerator's main data set into a bitmap, either as
 * flat rectangles or as shaded 3D cylinders. GenerateImage resets per-call state, copies the
 * generator's settings, then runs DpiAdjustments, DetermineDataLimits, DetermineLabelWidths,
 * DetermineBarWidth, DeterminePlotAreas and DrawChart in that order. These steps pass their
 * results to each other only through instance fields, so each relies on the ones before it having
 * run. Layout is measured on a first bitmap, and DrawChart then draws on a new bitmap whose width
 * may have grown to fit a minimum bar width. Each result also gets an answerBox, its horizontal
 * strip of the image given as fractions of the image width.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Collections.Generic;
using TTChartEngine.Properties;

namespace TTChartEngine.ChartEngines
{
    internal sealed class TTVerticalChartEngine : iTTChartEngine
    {
        /// <summary>
        /// Widths are multiplied by the horizontal scale so pixel sizes follow the resolution. Font
        /// sizes are in points, which already grow with dpi, so they are divided by the vertical
        /// scale to keep text about the same pixel size. Example at 144 dpi (scale 1.5): margin 15
        /// becomes 22, scale width 50 becomes 75, and a 24 pt font becomes 16 pt. GenerateImage
        /// resets these fields and fonts before calling this, so repeated calls do not compound the
        /// scaling.
        /// </summary>
        private void DpiAdjustments()
        {
            _miniumBarThickness *= dpiScale.Width;
            _marginThickness    =  (int)(_marginThickness * dpiScale.Width);
            _scalewidth         = (int)(_scalewidth      * dpiScale.Width);

            baseFont            = new Font(baseFont.FontFamily,     baseFont.Size     / dpiScale.Height);
            _displayFont        = new Font(_displayFont.FontFamily, _displayFont.Size / dpiScale.Height );
            _barLabelFont       = new Font(_barLabelFont.FontFamily,_barLabelFont.Size / dpiScale.Height );
        }

        /// <summary>
        /// Defaults only; GenerateImage replaces both from the generator's DesiredSize, and
        /// DetermineBarWidth may enlarge the width.
        /// </summary>
        private int _imageHeight = 600;
        private int _imageWidth  = 800;

        /// <summary>
        /// DetermineBarWidth never lets a bar be thinner than this; it widens the chart and image
        /// instead.
        /// </summary>
        private double      _miniumBarThickness = 10;
        private int         _marginThickness    = 15;
        private int         _scalewidth         = 50;
        private int         _labelHeight        = 50;

        private bool        _labelAtAngle       = true;
        private ChartValueFormat _valueFormat   = ChartValueFormat.PERCENT_0;

        private Font    baseFont   = new Font("Segoe UI", 24);
        private Font    _displayFont = new Font("Segoe UI", 24);
        private Font    _barLabelFont = new Font("Segoe UI", 24);

        private SizeF dpiScale = new SizeF(1, 1); 

        public TTVerticalChartEngine()
        {
            // With the defaults the plot area starts at 600 - 50 - 30 = 520 high and 800 - 50 - 30
            // = 720 wide; GenerateImage recomputes both.
            _chartHeight = _imageHeight - _labelHeight - (2 * _marginThickness);
			_chartWidth = _imageWidth - _scalewidth - (2 * _marginThickness);
        }


        private Color[] _colors;

        /// <summary>
        /// Used when the generator supplies no colors; a palette shorter than ten entries is padded
        /// by GenerateColors.
        /// </summary>
        internal static Color[] defaultColors ={
            Color.Blue,
            Color.Red,
            Color.Yellow,
            Color.Green,
            Color.Purple,
            Color.Orange,
            Color.Brown,
            Color.Gray,
            Color.White,
            Color.Black
        };
        private bool _using3D = true;
        private List<string> _sectionLabels = new List<string>();
        /// <summary>
        /// Only measured in DetermineLabelWidths to find the widest scale label.
        /// </summary>
        private string[] _scaleLabels = { "100%", "80%", "60%", "40%", "20%", "0%" };
        private TTChartResults _data;

        private Brush _textBrush;

        private Color _backgroundColor;
        private Bitmap _image;

        private Graphics _graphic;
        private int _scaleLabelWidth;
        private int _dataLabelWidth;
        private int _sectionLabelWidth;
        private int _marginTop;
        /// <summary>
        /// The value drawn at full chart height: a raw count in COUNT mode, otherwise a fraction of
        /// the response count.
        /// </summary>
        private double _maxResult = 0.0;
        private int _barCount = 0;
        private double _barThickness = 0;
        /// <summary>
        /// The gap between bars, kept at twice the bar thickness by DetermineBarWidth.
        /// </summary>
        private double _seperatorThickness = 0;
        private List<int> _sectionTotals = new List<int>();
        private int _scaleheight;
        private int _chartHeight;
        private int _chartWidth;
        private bool _showCorrectIndicators;
        private bool _useBullets;

        public Image GenerateImage(TTChartGenerator chartData)
        {
            // The same engine may render again, and DetermineDataLimits appends labels and
            // increments the bar count, so these must be cleared or they would grow from call to
            // call.
            this._maxResult = 0.0;
            this._barCount = 0;
            this._sectionTotals.Clear();
            this._sectionLabels.Clear();
            this._miniumBarThickness = 10;
            this._marginThickness = 15;
            this._scalewidth = 50;
            this._dataLabelWidth = 0;

            // All three fonts start from the generator's base font; DpiAdjustments then replaces
            // each with a separately scaled Font.
            baseFont            = chartData.baseFont;
            _displayFont        = chartData.baseFont;
            _barLabelFont       = chartData.baseFont;

            // The label row is 110% of the font's line height, and the top margin is whichever is
            // larger of that and the plain margin.
            _labelHeight        = (int)(_displayFont.Height * 1.1);
            _marginTop          = _labelHeight > _marginThickness ? _labelHeight : _marginThickness;

            this._textBrush         = new SolidBrush(chartData.ForeColor);
            this._backgroundColor   = chartData.BackgroundColor;
            this._data              = chartData.mainDataSet;
            this._useBullets        = chartData.UseBullets;
            this._imageHeight       = chartData.DesiredSize.Height;
            this._imageWidth        = chartData.DesiredSize.Width;
            this._using3D           = chartData.ThreeDimensional;
            this._valueFormat       = chartData.ValueFormat;
            this._colors            = chartData.Colors;
            this._showCorrectIndicators = chartData.ShowCorrectIndicators;
            

            if (this._colors == null || this._colors.Length == 0)
            {
                this._colors = defaultColors;
            }

            if (this._colors.Length < 10)
            {
                this._colors = TTChartGenerator.GenerateColors(this._colors, 10);
            }

            // This first bitmap is only used for its resolution and for measuring text; DrawChart
            // creates the final bitmap once the width is known.
            this._image = new Bitmap(this._imageWidth, this._imageHeight);

            this._graphic = Graphics.FromImage(this._image);

            // A new bitmap may report no resolution (Mono): take the default 96 dpi then
            dpiScale.Width = (_image.HorizontalResolution > 0 ? _image.HorizontalResolution : 96.0f) / 96.0f;
            dpiScale.Height = (_image.VerticalResolution > 0 ? _image.VerticalResolution : 96.0f) / 96.0f;

            // Must run before DetermineDataLimits, because the value labels are measured with the
            // scaled display font.
            DpiAdjustments();
            this.DetermineDataLimits();

            int majorWidth  = this._data.results.Count == 0 ? 1 : this._data.results.Count;
            // The first estimate ignores the scale column, which is unknown until the bar
            // thickness is.
            this._chartWidth = this._imageWidth - (2 * this._marginThickness);

            // The first division is between integers, so it truncates. Example: chart width 770, 4
            // bars, 4 results gives 770 / 12 = 64, then 64 / (4 / 4.033) is about 64.5.
            this._barThickness = (this._chartWidth) / (this._barCount + (majorWidth * 2))/(this._barCount/ (this._barCount + (.033f)));
            
            this._scalewidth = (int)(this._barThickness /3);


            // Label widths feed DeterminePlotAreas. DetermineBarWidth recomputes the thickness
            // from the current chart width and may widen the image before the plot areas are
            // fixed.
            this.DetermineLabelWidths();
            this.DetermineBarWidth();
            this.DeterminePlotAreas();

            this.DrawChart();

            // Tells the generator where the plot area starts: the margin plus the final scale
            // column, and the margin from the top.
            chartData._chartOffset = new Point(_marginThickness + _scalewidth, _marginThickness);

            return this._image;
        }

        /// <summary>
        /// Sets the scale ceiling, collects one label per result, counts the bars and finds the
        /// widest value label.
        /// </summary>
        private void DetermineDataLimits()
        {
            int barWidth = 0;

            if(this._valueFormat == ChartValueFormat.COUNT)
            {
                this._maxResult = this._data.highest;
            }
            else
            {
                // In percent modes the ceiling starts at the highest count over the response
                // count, e.g. 30 of 120 gives 0.25; with no responses it starts at 0.
                this._maxResult = this._data.responseCount > 0 ? (double)this._data.highest / (double)this._data.responseCount : 0;
            }

            foreach (TTChartResults.TTChartResult item in this._data.results)
            {
                // Every result adds a label and a bar even when there are no responses; only the
                // ceiling and label width depend on the response count.
                this._sectionLabels.Add(_useBullets ? item.bullet : item.name);
                this._barCount++;

                if (this._data.responseCount > 0)
                {
                    double checkResult = 0;

                    if(this._valueFormat == ChartValueFormat.COUNT)
                    {
                        checkResult = (double)item.count;
                        // The value text is measured with the display font so that
                        // DetermineBarWidth can widen the image by the widest value label.
                        barWidth = (int)this._graphic.MeasureString(checkResult.ToString(), this._displayFont).Width;
                    }
                    else
                    {
                        checkResult = (double)item.count / (double)this._data.responseCount;
                        barWidth = (int)this._graphic.MeasureString(FormatChartValue(this._valueFormat, checkResult), this._displayFont).Width;
                    }

                    if (checkResult > this._maxResult)
                    {
                        this._maxResult = checkResult;
                    }

                    if (barWidth > this._dataLabelWidth)
                    {
                        this._dataLabelWidth = barWidth;
                    }
                }
            }

            // When every value is zero the ceiling becomes 1, so dividing by it stays defined and
            // all bars get zero height.
            if (this._maxResult == 0)
                this._maxResult = 1.0;
        }

        private void DeterminePlotAreas()
        {
            if (this._using3D)
            {
                // The depth band under 3D bars is a third of the bar thickness, the same as the
                // ellipse height DrawColumn uses.
                this._scaleheight = (int)(((float)1 / (float)3) * this._barThickness);
            }

            this._scalewidth = (int)(this._barThickness / 3);
            // Starts from the scaled base font so that any shrinking below begins from full size.
            this._displayFont = this.baseFont;

            // Labels lie flat when two bar widths exceed the widest label by more than 10%, or
            // when the label is shorter than a line height. Example: bar 40, label 60 gives 80 /
            // 60 = 1.33, so flat; a 100-pixel label gives 0.8, so angled.
            if ((((this._barThickness*2) / this._sectionLabelWidth) > 1.1) || (this._sectionLabelWidth < this._displayFont.Height))
            {
                this._labelAtAngle = false;
                this._labelHeight = (int)(this._displayFont.Height * 1.1);
                this._chartWidth = this._imageWidth - (this._scalewidth + 2 * this._marginThickness);
            }
            else
            {
                this._labelAtAngle = true;
                // A label turned 45 degrees needs (width + line height) / √2 of vertical room,
                // e.g. (100 + 32) / 1.414 ≈ 93.
                this._labelHeight = (int)((this._sectionLabelWidth + (int)this._displayFont.Height) / Math.Sqrt(2));

                // The label band may take at most a third of the height inside the margins. Beyond
                // that the font shrinks by the overflow ratio, but never below 75% of its size.
                int maxLabelHeight = (this._imageHeight - (this._marginThickness*2))/3;
                if (this._labelHeight > maxLabelHeight)
                {
                    float labelHeightRatio = ((float)maxLabelHeight / (float)this._labelHeight);
                    if (labelHeightRatio < .75f)
                    {
                        labelHeightRatio = .75f;
                    }

                    this._displayFont = new Font(this._displayFont.FontFamily, (this._displayFont.Size * labelHeightRatio), this._displayFont.Style);
                    this._labelHeight = maxLabelHeight;
                }

                // Angled labels reach left past the first bar by about this much, so the scale
                // column must be wide enough to hold that overhang.
                int refScaleWidth = (int)(this._labelHeight - ((float)this._displayFont.Height * .7));

                // Widening the scale column narrows the chart, and DetermineBarWidth may then make
                // the bars thinner, so the test is repeated until 1.5 bar widths plus the scale
                // column cover the overhang.
                while (((this._barThickness * 1.5) + this._scalewidth) < refScaleWidth)
                {
                    this._scalewidth = (refScaleWidth - (int)(this._barThickness * 1.5)) + 1;
                    this._chartWidth = this._imageWidth - (this._scalewidth + 2 * this._marginThickness);

                    this.DetermineBarWidth();
                }
            }

            // The top margin follows the final display font, which may have been shrunk above.
            this._marginTop = ((int)this._displayFont.Height > this._marginThickness) ? (int)this._displayFont.Height : this._marginThickness;

            // Room for the 24-pixel check icons that DrawChart puts at the bottom of the image.
            int correctIndicatorOffset = this._showCorrectIndicators ? 30 : 0;

            this._chartWidth = this._imageWidth - (this._scalewidth + (2 * this._marginThickness));

            if (this._using3D)
            {
                // The plot height is what remains after the label band, the 3D depth band, the top
                // margin and the icon strip. Example: 600 - (93 + 20 + 32 + 30) = 425.
                this._chartHeight = this._imageHeight - (this._labelHeight + this._scaleheight + this._marginTop + correctIndicatorOffset);
            }
            else
            {
                this._chartHeight = this._imageHeight - (this._labelHeight + this._scaleheight + this._marginTop + correctIndicatorOffset);
            }
        }

        private void DetermineBarWidth()
        {
            // Sets how many slots the layout divides the width into: the set size when positive,
            // otherwise the result count, and at least 1.
            int majorWidth  = this._data.results.Count == 0 ? 1 : this._data.results.Count;

            if (this._data.setsize > 0)
            {
                majorWidth = this._data.setsize;
            }
            // Integer division, so it truncates. Because the gap is twice the bar, equal bar and
            // result counts give three units per bar: 720 / (4 + 8) = 60, and 4 × (60 + 120) =
            // 720.
            this._barThickness = (this._chartWidth) / (this._barCount + (majorWidth * 2));

            // Too many bars for the width: the bar is clamped to the minimum and the image grows
            // to fit. Example: 50 bars in 720 gives 4, which becomes 10, so the chart becomes 1500
            // wide and the image 1500 plus the scale column, both margins and the widest value
            // label.
            if (this._barThickness < this._miniumBarThickness)
            {
                this._barThickness = this._miniumBarThickness;
                this._seperatorThickness = this._miniumBarThickness * 2;
                this._chartWidth = (int)(this._barThickness * (this._barCount + (majorWidth * 2)));
                this._imageWidth = this._scalewidth + this._chartWidth + (2 * this._marginThickness) + (int)this._dataLabelWidth;
            }

            // A sample value is measured; if it is wider than 3.5 bars, the bar label font shrinks
            // by that ratio.
            SizeF tempsizef = _graphic.MeasureString(FormatChartValue(_valueFormat,23.4567), _barLabelFont);
            if (this._barThickness*3.5 < tempsizef.Width)
                _barLabelFont = new Font(_barLabelFont.FontFamily, (float)(_barLabelFont.Size * this._barThickness * 3.5 / tempsizef.Width), _barLabelFont.Style);

            // Always resets the gap to twice the final thickness, including after clamping.
            this._seperatorThickness = this._barThickness * 2;
        }

        /// <summary>
        /// Finds, in whole pixels with the current display font, the widest scale label and the
        /// widest section label; with no section labels that width is 0.
        /// </summary>
        private void DetermineLabelWidths()
        {
            double tempWidth = 0;
            this._scaleLabelWidth = 0;
            this._sectionLabelWidth = 0;

            foreach (string item in this._scaleLabels)
            {
                tempWidth = this._graphic.MeasureString(item, this._displayFont).Width;

                if (tempWidth > this._scaleLabelWidth)
                {
                    this._scaleLabelWidth = (int)tempWidth;
                }
            }

            if (this._sectionLabels != null && this._sectionLabels.Count > 0)
            {
                foreach (string item in this._sectionLabels)
                {
                    tempWidth = this._graphic.MeasureString(item, this._displayFont).Width;

                    if (tempWidth > this._sectionLabelWidth)
                    {
                        this._sectionLabelWidth = (int)tempWidth;
                    }
                }
            }
            else
            {
                this._sectionLabelWidth = 0;
            }
        }

        /// <summary>
        /// Rounds a step to a leading digit of 1, 2, 5, 8 or 10 times its power of ten. The scaled
        /// digit plus 0.99 is truncated to 1..10, then 1 stays 1, 2-4 become 2, 5 stays 5, 6-8
        /// become 8 and 9-10 become 10. Example: 37 gives 10^1, 3.7 + 0.99 = 4.69, truncated to 4,
        /// so the step is 20.
        /// </summary>
        private float CalcStepSize(float tempStep)
        {
            //set the significance
            float significance = Convert.ToSingle(Math.Floor(Math.Log10(tempStep)));

            //raise 10 to that power
            float tempValue = Convert.ToSingle(Math.Pow(10, significance));

            //scaling 
            float newValue = Convert.ToInt32(Math.Truncate(((tempStep / tempValue) + .99)));

            // round to a 'nice' number
            if (newValue > 8)
            {
                newValue = 10;
            }
            else if (newValue > 5)
            {
                newValue = 8;
            }
            else if (newValue > 4)
            {
                newValue = 5;
            }
            else if (newValue > 1)
            {
                newValue = 2;
            }

            //set the increment
            return (float)Math.Round((newValue * tempValue), 4);
        }

        private void DrawChart()
        {
            // The final bitmap uses the width DetermineBarWidth may have enlarged. Setting its
            // resolution keeps dpiScale consistent with the font scaling already applied.
            this._image = new Bitmap(this._imageWidth, this._imageHeight, PixelFormat.Format32bppArgb);
            _image.SetResolution(96.0f * dpiScale.Width, 96.0f * dpiScale.Height);

            // All drawing from here on uses the final bitmap, not the one used for measuring.
            this._graphic = Graphics.FromImage(this._image);
            
            _graphic.SmoothingMode      = SmoothingMode.AntiAlias;
			_graphic.TextRenderingHint  = TextRenderingHint.AntiAlias;

            this._graphic.Clear(this._backgroundColor);

            // The scale sits in the left column, and the labels start at the plot's left edge just
            // below the chart and its 3D depth band.
            this.DrawScale(this._marginThickness, 
                            this._marginTop, 
                            this._scalewidth, 
                            this._chartHeight);

            this.DrawLabels(this._marginThickness + this._scalewidth, 
                            this._marginTop + this._chartHeight + this._scaleheight, 
                            this._chartWidth, 
                            this._labelHeight);

            int section = 0;
            foreach (TTChartResults.TTChartResult result in this._data.results)
            {
                // Bar x is the margin, the scale column, whole slots of bar plus gap, and half a
                // gap. Example: 15 + 20 + 1 × (60 + 120) + 60 = 275 for the second bar; 3D drawing
                // moves it left by half a bar.
                int currentBarX = this._scalewidth + this._marginThickness + (int)((this._barThickness + this._seperatorThickness) * section + this._seperatorThickness / 2);
                int currentBarY = 0;
                string label = null;
                double barResult;

                if (this._valueFormat == ChartValueFormat.COUNT)
                {
                    barResult = result.count;
                }
                else
                {
                    barResult = this._data.responseCount > 0 ? (double)result.count / (double)this._data.responseCount : 0;
                }

                // The top is the chart bottom minus a height in proportion to value over ceiling,
                // moved down a third of the bar in 3D to leave room for the top ellipse. Example
                // flat: 32 + 400 - 400 × (0.25 / 0.5) = 232.
                currentBarY = this._marginTop + (this._using3D ? (int)(this._barThickness / 3) : 0) + this._chartHeight - (int)(this._chartHeight * (barResult / this._maxResult));

                int barWidth = (int)this._barThickness;
                // The height runs from the top down to the chart bottom, so in 3D it is shorter by
                // the ellipse shift.
                int barHeight = this._marginTop + this._chartHeight - currentBarY;

                if (this._valueFormat == ChartValueFormat.COUNT)
                {
                    label = barResult.ToString("F0");
                }
                else
                {
                    label = FormatChartValue(this._valueFormat, barResult);
                }

                // Colors cycle through the palette by position. The last argument is how empty the
                // bar is (0 for full, 1 for empty), which DrawColumn uses to curve the top.
                this.DrawColumn(currentBarX,
                                currentBarY,
                                barWidth,
                                barHeight,
                                this._colors[section % this._colors.Length],
                                (1.0 - (barResult / this._maxResult)));

                // The answer box runs from one bar thickness left of the bar x over 2.5 bar widths
                // and the full height, all as fractions of the image width. Example: x 275, bar
                // 60, image 800 gives left 0.269 and width 0.1875.
                result.answerBox = new RectangleF(
                        this._image.Width == 0 ? 0 : (float)(currentBarX - this._barThickness) / this._image.Width,
                        0,
                        this._image.Width == 0 ? 0 : (float)(barWidth * 1.5 + this._barThickness) / this._image.Width,
                        (float)1);

                if (this._using3D)
                {
                    // In 3D the label anchor moves left of the bar's right edge by width / √2, and
                    // DrawBarLabel shifts it again.
                    this.DrawBarLabel(currentBarX + barWidth - (int)(barWidth / Math.Sqrt(2)), currentBarY, barWidth, label);

                    if (result.isCorrect && this._showCorrectIndicators)
                    {

                        // The 3D cylinder spans 1.5 bar widths from half a bar left of x, so this
                        // puts the 24-pixel icon's center under the cylinder's middle at the image
                        // bottom.
                        this._graphic.DrawImage(Resources.check_circle,
                                                new RectangleF(
                                                    (currentBarX - (float)this._barThickness / 2) + (barWidth * .75f) - 12,
                                                    (this._image.Height - 24),
                                                    24,
                                                    24));
                    }
                }
                else
                {
                    this.DrawBarLabel(currentBarX, currentBarY, barWidth, label);

                    // If the current index is correct
                    if (result.isCorrect && this._showCorrectIndicators)
                    {
                        // Flat bars get the icon centered on their right edge.
                        this._graphic.DrawImage(Resources.check_circle, new RectangleF(currentBarX + barWidth - 12, (this._image.Height - 24), 24, 24));
                    }
                }

                section++;
            }

            this._graphic.Flush();
        }

        /// <summary>
        /// Draws text centered on x + width / 2, with its bottom at y so it sits above the bar top.
        /// In 3D it moves left half a bar and up a third of the width, past the top ellipse.
        /// </summary>
        private void DrawBarLabel(int x, int y, int width, string text)
        {
            StringFormat    format  = null;

            format = new StringFormat();
            format.Alignment        = StringAlignment.Center;
            format.LineAlignment    = StringAlignment.Far;

            if (this._using3D)
            {
                x += -(int)(this._barThickness / 2);
                y += -(int)(width / 3);
            }
            this._graphic.DrawString(text, this._displayFont, this._textBrush, x + (width / 2), y, format);
        }

        /// <summary>
        /// In 3D this draws a box. A top face skewed right by half the width and a third of the
        /// width deep comes first, then the front face and right side only when the height is
        /// positive. The outline is the fill color with each RGB channel divided by 5. Flat bars
        /// are a filled rectangle with a black outline.
        /// </summary>
        private void DrawBar(int x, int y, float width, int height, Color color)
        {
            if (this._using3D)
            {
                x = x - (int)(this._barThickness / 2);

                float   blur    = 0;
                float   height3 = 0;
                blur    = width / 2.0f;
                height3 = width / 3.0f;

                GraphicsPath    path    = null;
                path = new GraphicsPath();
                Pen pen = new Pen(Color.FromArgb(color.A, color.R / 5, color.G / 5, color.B / 5));
                path.AddLine(x + width + blur, y, x + blur, y);
                path.AddLine(x, y + height3, x + width, y + height3);
                path.CloseFigure();
                this._graphic.FillPath(new LinearGradientBrush(new Point(x, y), new Point((int)(x + width + blur), (int)(y + height3)), color, TTChartGenerator.DarkenColor(color, 50)), path);
                this._graphic.DrawPath(pen, path);
                path.Reset();

                if (height > 0)
                {
                    path.AddLine(x, (y + height + height3), (x + width), (y + height + height3));
                    path.AddLine((x + width), (y + height3), x, (y + height3));
                    path.CloseFigure();

                    this._graphic.FillPath(new LinearGradientBrush(new Point(x, y), new Point(x + (int)(width), y), color, TTChartGenerator.DarkenColor(color, 50)), path);
                    this._graphic.DrawPath(pen, path);
                    path.Reset();
                    path.AddLine((x + width), y + height + height3, x + width + blur, (y + height));
                    path.AddLine(x + width + blur, y, x + width, (y + height3));
                    path.CloseFigure();
                    this._graphic.FillPath(new SolidBrush(TTChartGenerator.DarkenColor(color, 60)), path);
                    this._graphic.DrawPath(pen, path);
                }
            }
            else
            {
                this._graphic.FillRectangle(new SolidBrush(color), new Rectangle(x, y, (int)width, height));
                this._graphic.DrawRectangle(Pens.Black, new Rectangle(x, y, (int)width, height));
            }
        }


        /// <summary>
        /// In 3D the column is a cylinder 1.5 widths across. The bottom is the lower half of an
        /// ellipse a third of the width high. The top edge curves by height3 × cos(ratio × π): up
        /// for bars above half the ceiling, and down for those below it.
        /// </summary>
        private void DrawColumn(int x, int y, float width, int height, Color color, double ratio)
        {
            if (this._using3D)
            {
                x = x - (int)(this._barThickness / 2);

                float   blur        = 0;
                float   height3     = 0;
                blur    = width / 2.0f;
                height3 = width / 3.0f;

                float   offset  = 0;
                // Example: width 60 gives height3 20. A full bar (ratio 0) gives offset 20, ratio
                // 0.25 about 14, and an empty bar −20.
                offset  = height3 * (float)Math.Cos(ratio * Math.PI);

                // A zero-high arc rectangle cannot be drawn, so an offset that truncates to 0
                // becomes 1.
                if ((int)offset == 0)
                    offset = 1;

                Pen     tempPen     = new Pen(TTChartGenerator.DarkenColor(color, 60));

                GraphicsPath    path    = null;
                if (height > 0)
                {
                    path    = new GraphicsPath();
                    path.AddArc(new Rectangle(x, (y + height), (int)(width + blur), (int)height3), 180, -180);

                    if (offset < 0)
                    {
                        path.AddArc(new Rectangle(x, (int)(y + offset), (int)(width + blur), Math.Abs((int)offset)), 0, 180);
                    }
                    else
                    {
                        path.AddArc(new Rectangle(x, (int)(y - offset), (int)(width + blur), (int)offset), 0, -180);
                    }

                    path.CloseFigure();

                    LinearGradientBrush br  = new LinearGradientBrush(new Point(x, y), new Point((int) (x + width + blur), y), color, color);
                    ColorBlend          cb  = new ColorBlend();
                    // Shades from darkest at the left to the plain color at the middle, then
                    // darker again to the right, so the surface looks round.
                    cb.Positions    = new[] { 0.0f, .125f, .25f, .375f, 0.5f, .75f, 1.0f };

                    cb.Colors = new[] { TTChartGenerator.DarkenColor(color, 70), TTChartGenerator.DarkenColor(color, 50), TTChartGenerator.DarkenColor(color, 20), TTChartGenerator.DarkenColor(color, 10),
                                        color,  TTChartGenerator.DarkenColor(color, 10), TTChartGenerator.DarkenColor(color, 25)};

                    br.InterpolationColors               = cb;
                    path.CloseFigure();
                    this._graphic.FillPath(br, path);
                    path.Reset();
                }
                // When the top curves down, a filled ellipse draws the visible top face. This also
                // happens when the height is zero, so an empty bar still shows a disc.
                if (offset < 0)
                {
                    this._graphic.FillEllipse(new SolidBrush(color), new Rectangle(x, (int)(y + offset), (int)(width + blur), Math.Abs((int)offset)));
                }
            }
            else
            {
                this.DrawBar(x, y, width, height, color);
            }
        }

        /// <summary>
        /// Only in 3D does this draw anything: a gray floor under the bars. Its back edge is at the
        /// chart bottom, and its front edge is a third of a bar thickness lower and farther left,
        /// both spanning the chart width.
        /// </summary>
        private void DrawScale(int x, int y, int width, int height)
        {
            int     offset1     = 0;
            int     offset2     = 0;

            int x1TextOffset    = x + width - (int)(this._barThickness / 3);
            StringFormat    format  = new StringFormat();
            format.Alignment        = StringAlignment.Far;
            format.LineAlignment    = StringAlignment.Center;

            GraphicsPath    path = null;
            path = new GraphicsPath();

            if (this._using3D)
            {
                int currentBarWidth = (int)(this._barThickness / 3);
                offset1 = y + height + currentBarWidth;
                offset2 = Convert.ToInt32(offset1 - currentBarWidth);

                path.Reset();
                path.AddLine(x1TextOffset + this._chartWidth, offset1, x1TextOffset, offset1);
                path.AddLine(x1TextOffset, offset1, x + width, offset2);

                path.AddLine(x + width, offset2, x + width + this._chartWidth, offset2);
                path.CloseFigure();

                this._graphic.DrawPath(Pens.Gray, path);
            }
        }

        private void DrawLabels(int x, int y, int width, int height)
        {
            StringFormat    format  = null;

            format = new StringFormat();
            format.Alignment        = StringAlignment.Center;
            format.LineAlignment    = StringAlignment.Center;
            format.Trimming         = StringTrimming.EllipsisCharacter;

            // The angled width is the diagonal of the label band minus 0.7 of a line height; flat
            // labels get two bar widths.
            int     textWidth   = this._labelAtAngle ? ((int)((height * (Math.Sqrt(2))) - (this._displayFont.Height * .7f))) : (int)(this._barThickness * 2);

            double  phi         = Math.PI / 4;
            double  drawY       = 0;
            double  drawX       = 0;
            double  rotX        = 0;
            int     count       = 0;

            if (this._labelAtAngle)
            {
                // Rotating the whole canvas affects all later drawing, so the transform is reset
                // at the end, before DrawChart draws the bars.
                this._graphic.RotateTransform(-45f);
            }

            if (this._sectionLabels != null && this._sectionLabels.Count > 0)
            {
                int maxWidth = this._data.results.Count;

                if (this._data.setsize > 0)
                {
                    maxWidth = this._data.setsize;
                }

                foreach (string label in this._sectionLabels)
                {
                    if (this._labelAtAngle)
                    {
                        format.Alignment = StringAlignment.Far;

                        // Each label is anchored near the middle of its slot, using width /
                        // maxWidth slots (integer division), moved left by half a line height.
                        double ofx = x + (((width / maxWidth) * (double)(count + .5)) - (this._displayFont.Height * .5));
                        double ofy = y - (5 * dpiScale.Height);

                        // Rotates the anchor by 45 degrees into the rotated coordinate space, so
                        // that text drawn there lands at the anchor. Far alignment ends the text
                        // at the anchor, so it extends up and to the left.
                        rotX = (ofx * Math.Cos(phi)) - (ofy * Math.Sin(phi));
                        drawY = (ofx * Math.Sin(phi)) + (ofy * Math.Cos(phi));
                        this._graphic.DrawString(label, this._displayFont, this._textBrush, new RectangleF((int)rotX - textWidth, (int)drawY + (this._displayFont.Height * .3f), textWidth, this._displayFont.Height), format);
                    }
                    else
                    {
                        // Flat labels use the same x as their bar plus a quarter bar, centered in
                        // a box two bars wide and net 3 scaled pixels below y.
                        drawX = x + (int)((this._barThickness + this._seperatorThickness) * count + this._seperatorThickness / 2 + (this._barThickness / 4));
                        drawY = y - (5 * dpiScale.Height);
                        this._graphic.DrawString(label, this._displayFont, this._textBrush, new RectangleF((int)drawX - textWidth / 2, (int)drawY + (8 * dpiScale.Height), textWidth, this._displayFont.Height), format);
                    }

                    count++;
                }
            }

            if (this._labelAtAngle)
            {
                this._graphic.ResetTransform();
            }
        }

        /// <summary>
        /// Percent formats use the "%" custom specifier, which multiplies by 100: 0.256 gives
        /// "26%", "25.6%" or "25.60%" in the current culture. COUNT uses the plain ToString, and
        /// any other value gives an empty string.
        /// </summary>
        internal static string FormatChartValue(ChartValueFormat format, double value)
        {
            string returnValue = string.Empty;

            switch (format)
            {
                case ChartValueFormat.COUNT:
                    returnValue = value.ToString();
                    break;
                case ChartValueFormat.PERCENT_0:
                    returnValue = value.ToString("0%");
                    break;
                case ChartValueFormat.PERCENT_1:
                    returnValue = value.ToString("0.0%");
                    break;
                case ChartValueFormat.PERCENT_2:
                    returnValue = value.ToString("0.00%");
                    break;
            }

            return returnValue;
        }
    }
}
