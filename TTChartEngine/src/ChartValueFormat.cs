/*
 * Chooses how chart values appear: raw counts or percentages with 0-2 decimals.
 */
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

namespace TTChartEngine
{
    public enum ChartValueFormat
    {
        COUNT,
        PERCENT_0,
        PERCENT_1,
        PERCENT_2
    }
}
