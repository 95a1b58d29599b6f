/*
 * Keeps results for slides in static, process-wide collections. One is a list of every dataset
 * ever added; the other is a lookup keyed by slideId that holds only the newest dataset for each
 * slide. AddResult writes to both, the Find methods read only the lookup, and Deactivate clears
 * the active flag on the lookup's datasets.
 */
using System.Collections.Generic;
using ValvoTia.TWQuestion;
using TWQ = ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using ValvoTia.Results.Models;

namespace ValvoTia.Results {
    public static class ResultStorage {
        /// <summary>
        /// Datasets stay here even after a newer one for the same slide replaces them in the
        /// lookup.
        /// </summary>
        static List<ResultDataset> resultsData = new List<ResultDataset>();
        static SortedList<int, ResultDataset> resultsLookup = new SortedList<int, ResultDataset>();
        static List<ParticipantModel> participants = new List<ParticipantModel>();
        static SortedList<string, ParticipantModel> participantLookup = new SortedList<string, ParticipantModel>();
        static List<TeamModel> teams = new List<TeamModel>();

        public static void Deactivate() {
            foreach(ResultDataset result in resultsLookup.Values) {
                result.isActive = false;
            }
        }

        /// <summary>
        /// A second call for the same slideId replaces the lookup entry, so later finds return the
        /// newest dataset.
        /// </summary>
        public static void AddResult(int slideId, TWResults results, TWBaseQuestion question) {
            ResultDataset dataset = new ResultDataset();
            dataset.slideId = slideId;
            dataset.results = results;
            dataset.question = question;
            dataset.isActive = true;
            resultsData.Add(dataset);
            if (resultsLookup.ContainsKey(slideId)) {
                resultsLookup[slideId] = dataset;
            }
            else {
                resultsLookup.Add(slideId, dataset);
            }
        }

        /// <summary>
        /// Returns null when no dataset was stored for the slide.
        /// </summary>
        public static ResultDataset FindResults(int slideId) {
            ResultDataset result = null;
            if (resultsLookup.ContainsKey(slideId)) {
                result = resultsLookup[slideId];
            }
            return result;
        }

        /// <summary>
        /// Matches the question model's guid text exactly. Returns the first hit in ascending
        /// slideId order, or null when nothing matches.
        /// </summary>
        public static ResultDataset FindResultsByQuestionId(string questionId) {
            ResultDataset result = null;
            foreach(ResultDataset dataset in resultsLookup.Values) {
                if(dataset.question.baseModel.guid.ToString() == questionId) {
                    result = dataset;
                    break;
                }
            }
            return result;
        }
    }
}
