/*
 * Bundles one slide's results with the question that produced them, plus a flag for whether they
 * are still current.
 */
using ValvoTia.Results.Models;
using ValvoTia.TWQuestion.Models;
using ValvoTia.TWQuestion;

namespace ValvoTia.Results {
	public class ResultDataset {
		public int slideId;
		public TWResults results;
		public TWBaseQuestion question;
        public bool isActive = true;

        public ResultDataset() { }
	}
}
