using ValvoTia;

namespace QualeNo
{
    /// <summary> A slide that holds a chart: what it polls and how the chart shows values. </summary>
    interface IChartSlide
    {
        TWAPollingType PollingType { get; }
        ChartValueFormat ChartValue { get; }
    }
}
