/*
 * Contract for chart renderers that turn a generator's data into an image.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

namespace TTChartEngine.ChartEngines
{
    internal interface iTTChartEngine
    {
        Image GenerateImage(TTChartGenerator chartData);
    }
}
