using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Drawing;

using TWQ = ValvoTia.TWQuestion;
using ValvoTia.Results;
using ValvoTia.TWQuestion;
using ValvoTia.Utilities;

namespace ValvoTia {
    public enum TWAPollingType {
        /// <summary>
        /// Single response multiple choice question.
        /// </summary>
        MULTIPLE_CHOICE = 0,
        /// <summary>
        /// Single response free text question.
        /// </summary>
        SHORT_ANSWER = 1,
        /// <summary>
        /// Single response numeric question.
        /// </summary>
        NUMERIC_RESPONSE = 2,
        /// <summary>
        /// Single response free text multiple submission question.
        /// </summary>
        WORDCLOUD = 3,
        /// <summary>
        /// Graphical polling with hot spot areas.
        /// </summary>
        HOTSPOT = 4
    }

    public enum ChartValueFormat {
        PERCENT,
        COUNT
    }

    public interface IResultSource {

        /// <summary>
        /// This value is the number of data elements the test result should have.
        /// </summary>
        int PageSize { get; }

        /// <summary>
        /// The value to produce when piping to a chart.
        /// </summary>
        ChartValueFormat ChartValue { get; }

        List<Color> ChartColors(TWQ.Models.TWResults results);
    }

    public enum CAIType {
        CHECKMARK = 1,
        BLINKING_RECTANGLE = 5

    }
}
