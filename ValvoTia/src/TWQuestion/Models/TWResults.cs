/*
 * Carries the tallied answers for a question, together with summary labels and counts, and
 * produces sorted, trimmed and paged copies of that data. Sort orders options by descending count
 * and records the top count. Trim and Offset build new result sets that share the option objects
 * and summary lists with the original.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace ValvoTia.TWQuestion.Models {
    public class TWResults {

        public class TWResult : IComparable {
            public string name = "";
            public string bullet;
            public int count;
            public bool isCorrect;
            public string guid;
            public TWResult() {

            }
            public TWResult(string Name, string Bullet = null, int responseValue = 0) {
                this.name = Name;
                this.bullet = Bullet;
                this.count = responseValue;
            }

            /// <summary>
            /// Orders by descending count, so a higher count sorts first. Equal counts compare as
            /// equal.
            /// </summary>
            public int CompareTo(Object obj) {
                TWResult c = (TWResult)obj;
                if (this.count > c.count) { return -1; }
                if (this.count < c.count) { return 1; }
                return 0;
            }
        }
        public int responseCount = 0;
        public int responderCount = 0;
        public int offset = 0;
        public int setSize = 0;
        public int highest = 0;

        public string correctLabel;
        public string correctText;
        public string correctCountLabel;
        public string correctCountText;
        public int correctCount;

        public bool hasCorrect;
        public bool Defaults = false;
        public bool FinalResults = false;

        public List<string> responses;

        public List<PointF> correctPoints;
        public List<PointF> incorrectPoints;
        public List<PointF> otherPoints;

        public List<TWResult> results = new List<TWResult>();
        /// <summary>
        /// Zeros responseCount and every option count, but keeps responderCount and the options
        /// themselves.
        /// </summary>
        public void Clear() {
            this.responseCount = 0;
            foreach(TWResult r in results) {
                r.count = 0;
            }
        }
        /// <summary>
        /// Copies the summary fields. The response and point lists are assigned by reference, and
        /// the option list, offset, setSize and correctCount are left for the caller to set.
        /// </summary>
        public void CopyTo(TWResults newResult) {
            newResult.Defaults = this.Defaults;
            newResult.FinalResults = this.FinalResults;
            newResult.responderCount = this.responderCount;
            newResult.responseCount = this.responseCount;
            newResult.correctLabel = this.correctLabel;
            newResult.correctCountLabel = this.correctCountLabel;
            newResult.correctText = this.correctText;
            newResult.correctCountText = this.correctCountText;
            newResult.highest = this.highest;
            newResult.hasCorrect = this.hasCorrect;
            newResult.responses = this.responses;
            newResult.otherPoints = this.otherPoints;
            newResult.correctPoints = this.correctPoints;
            newResult.incorrectPoints = this.incorrectPoints;
        }

        /// <summary>
        /// Takes the window that starts at offset. With 12 options, offset 10 and max 5, the copy
        /// holds options 10 and 11, and those shared options get bullets "11" and "12". setSize is
        /// min(max, total), which is 5 here, whatever the offset.
        /// </summary>
        public TWResults Offset(int offset, int max) {
            TWResults result = new TWResults();
            this.CopyTo(result);
            result.offset = offset;
            int resultMax = (max + offset) < this.results.Count ? (max + offset) : this.results.Count;
            for (int i = offset; i < resultMax; i++) {
                result.results.Add(this.results[i]);
                this.results[i].bullet = (i + 1).ToString();
            }
            result.setSize = (max < this.results.Count) ? max : this.results.Count;
            return result;
        }

        /// <summary>
        /// Keeps the first max options, or all of them when there are fewer. Call Sort first to
        /// keep the largest.
        /// </summary>
        public TWResults Trim(int max) {
            TWResults result = new TWResults();
            this.CopyTo(result);
            max = (max < this.results.Count) ? max : this.results.Count;
            for (int i = 0; i < max; i++) {
                result.results.Add(this.results[i]);
            }
            return result;
        }

        /// <summary>
        /// highest becomes the first option's count after sorting, or 0 when there are no options.
        /// </summary>
        public void Sort() {
            this.results.Sort();
            if (results.Count > 0) {
                this.highest = this.results[0].count;
            }
            else {
                this.highest = 0;
            }
        }
    }
}
