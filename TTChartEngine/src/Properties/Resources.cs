using System.Drawing;

namespace TTChartEngine.Properties
{
    // The chart's images. The check-circle art is missing: a blank 24x24 placeholder stands in for it.
    internal static class Resources
    {
        internal static Bitmap check_circle
        {
            get { return new Bitmap(24, 24); }
        }
    }
}
