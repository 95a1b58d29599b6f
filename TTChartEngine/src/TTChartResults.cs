/*
 * Holds one question's answer results for the chart engines: each result's name, count and
 * correctness, plus the total response count that ValueLabel divides by.
 */
using System.Collections.Generic;
using System.Drawing;

namespace TTChartEngine
{
    public class TTChartResults
    {
        /// <summary>
        /// The divisor for shares in ValueLabel, where zero is treated as one.
        /// </summary>
        public int responseCount;
        /// <summary>
        /// The word cloud works out its own top count from results and does not read this value.
        /// </summary>
        public int highest;
        public int setsize;
        public List<TTChartResult> results = new List<TTChartResult>();

        public class TTChartResult
        {
            public string name;
            public string bullet;
            public int count;
            public bool isCorrect;
            public string guid;

            // Where the bar was drawn, as a share (0..1) of the image; set when a chart is drawn
            public RectangleF? answerBox;

            public TTChartResult(string name, string bullet, int count, bool isCorrect, string guid)
            {
                this.name = name;
                this.bullet = bullet;
                this.count = count;
                this.isCorrect = isCorrect;
                this.guid = guid;
            }
        }
    }
}
