/*
 * Abstract base for slide converters that also serve as an ISettingsOverride supplying chart type,
 * value format, label format, color type and countdown settings. Assigning ActiveConverter stores
 * the converter in a static field and also hands it to UserSettings.Override, so both stay in
 * step.
 */
using ValvoTia;
using PelvoZo;

namespace QualeNo.Utilities.Conversion
{
    abstract class ITPSlideConverter : ISettingsOverride
    {
        private static ITPSlideConverter _activeConverter;
        internal static ITPSlideConverter ActiveConverter
        {
            get
            {
                return _activeConverter;
            }
            set
            {
                // Assigning null clears UserSettings.Override as well, because the same value is
                // passed on unchanged.
                _activeConverter = value;
                UserSettings.Override = value;
            }
        }

        #region ISettingsOverride members

        public abstract TWChartType ChartType { get; }
        public abstract ChartValueFormat ChartValueFormat { get; }
        public abstract TWLabelFormat ChartLabelFormat { get; }
        public abstract TWColorType ChartColorType { get; }

        public abstract bool ShowCountdownTimer { get; }
        public abstract int CountdownTime { get; }

        #endregion ISettingsOverride members
    }
}
