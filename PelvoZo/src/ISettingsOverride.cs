/*
 * Chart and countdown values that UserSettings getters return instead of the stored preferences
 * while an instance is set as Override.
 */
using ValvoTia;

namespace PelvoZo
{
    public interface ISettingsOverride
    {
        TWChartType ChartType { get; }
        TWLabelFormat ChartLabelFormat { get; }
        ChartValueFormat ChartValueFormat { get; }
        TWColorType ChartColorType { get; }
        bool ShowCountdownTimer { get; }
        int CountdownTime { get; }
    }
}
