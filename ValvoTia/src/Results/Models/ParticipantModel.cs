/*
 * Holds one participant's identity and running score, and works out a name to show for them. The
 * score is kept as a total plus the points added last, so AddScore can replace a participant's
 * latest award instead of stacking it.
 */
using System;
using System.Collections.Generic;

namespace ValvoTia.Results.Models {
    class ParticipantModel {
        public string id;
        public string firstName;
        public string lastName;
        public string email;
        public string isLicensed;
        public string responseWareId;
        public List<string> responseCards;
        public double score;
        public double lastScore;

        public ParticipantModel() { }
        public ParticipantModel(String device, String first, String last, String email) {
            this.responseWareId = device;
            this.firstName = first;
            this.lastName = last;
            this.email = email;
        }

        /// <summary>
        /// Swaps the previous award for the new one. With score 10 and lastScore 0, AddScore(3)
        /// gives 13. A following AddScore(5) gives 13 + 5 - 3 = 15 and leaves lastScore at 5.
        /// </summary>
        public void AddScore(double points) {
            this.score = this.score + points - this.lastScore;
            this.lastScore = points;
        }

        /// <summary>
        /// Prefers last and first name together, formatted through Translations.NameDisplay with
        /// the last name as {0} and the first as {1}. Otherwise it uses whichever name exists, and
        /// then the device id.
        /// </summary>
        public string DisplayName {
            get {
                String displayName = String.Empty;
                if (!String.IsNullOrEmpty(this.lastName)) {
                    if (!String.IsNullOrEmpty(this.firstName)) {
                        displayName = string.Format(Translations.NameDisplay, this.lastName, this.firstName);
                    }
                    else {
                        displayName = this.lastName;
                    }
                }
                else if(!String.IsNullOrEmpty(this.firstName)) {
                    displayName = this.firstName;
                }
                else {
                    displayName = this.responseWareId;
                }
                return displayName;
            }
        }
    }
}
