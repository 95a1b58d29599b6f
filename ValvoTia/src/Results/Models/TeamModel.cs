/*
 * Groups participants into a named team and derives team figures from their scores: the per-member
 * average of score, the per-member average of lastScore, and the top scorer.
 */
using System;
using System.Collections.Generic;

namespace ValvoTia.Results.Models {
    class TeamModel {
        public String name;
        public List<ParticipantModel> participants = new List<ParticipantModel>();
        public double TotalScore {
            get {
                double score = 0;
                foreach(ParticipantModel p in this.participants) {
                    score += p.score;
                }
                // Divides by the member count, so the total is an average: members with 4 and 8
                // give 6.
                score = score / this.participants.Count;
                return score;
            }
        }

        public double LastScore {
            get {
                double score = 0;
                foreach (ParticipantModel p in this.participants) {
                    score += p.lastScore;
                }
                score = score / this.participants.Count;
                return score;
            }
        }
        /// <summary>
        /// The strict less-than keeps the earlier participant on a tie. Returns null when the team
        /// has no members.
        /// </summary>
        public ParticipantModel TeamMVP {
            get {
                ParticipantModel mvp = null;
                foreach (ParticipantModel p in this.participants) {
                    if (mvp == null || mvp.score < p.score) {
                        mvp = p;
                    }
                }
                return mvp;
            }
        }
    }
}
