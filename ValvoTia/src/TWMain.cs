using System.Drawing.Drawing2D;

namespace ValvoTia
{
    #region Enums
    public enum TWChartType
    {
        NONE = -1,
        VERTICAL = 0,
        HORIZONTAL = 1,
        OFFSET = 2,
        PIE = 3,
        DISTRIBUTEDPIE = 4,
        DOUGHNUT = 5,
        RESPONSESONLY = 9,
        M2M = 10,
        WORDCLOUD = 50,
        HOTSPOT = 51,
        // A cloud drawn by the chart engine, kept by older slides (shown as vertical bars)
        CLOUD = 52,
        // A line chart of older presentations
        LINE = 53
    };

    public enum TWColorType
    {
        SCHEME,
        DEFINED,
        CORRECTINCORRECT,
        // The scheme's colours for low contrast and for colour-blind viewers
        LOW_CONTRAST,
        COLOR_BLIND
    };

    public enum TWDataValueFormat
    {
        NONE = -1,
        PER_0_DEC = 0,
        PER_1_DEC = 1,
        PER_2_DEC = 2,
        ABS_COUNT = 3
    };

    /// <summary>
    /// When should the results of a question be displayed:
    /// AFTER_POLLING - after all responses are in
    /// DURING_POLLING - while responses are filling in
    /// HIDE - show nothing until the polling is over.
    /// </summary>
    public enum TWResultDisplay
    {
        AFTER_POLLING,
        DURING_POLLING,
        HIDE,
        // What the results show: the chart, the text, or both
        CHARTONLY,
        TEXTONLY,
        CHARTANDTEXT
    }

    public enum TWLabelFormat
    {
        TEXT,
        BULLETS
    }

    #endregion

}
