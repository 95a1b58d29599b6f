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
        HOTSPOT = 51
    };

    public enum TWColorType
    {
        SCHEME,
        DEFINED,
        CORRECTINCORRECT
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
        HIDE
    }

    public enum TWLabelFormat
    {
        TEXT,
        BULLETS
    }

    #endregion

}
