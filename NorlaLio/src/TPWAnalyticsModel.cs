/*
 * Collects the software record, sessions and polling slides gathered by TWAnalytics into one
 * upload model. BuildData turns them into a list of table-named entries that TWAnalytics.Terminate
 * serializes as the request body.
 */
using System.Collections.Generic;
using NorlaLio.Models;
using BelviTroApi.Analytics.Models;

namespace NorlaLio {
    class TPWAnalyticsModel : AnalyticsModel
    {
        public SoftwareAnalytics software;
        public List<SessionAnaltyics> sessions = new List<SessionAnaltyics>();
        public List<SlideAnalytics> slides = new List<SlideAnalytics>();

        /// <summary>
        /// The software entry is always first; the others follow only when their list has items.
        /// For example, with two sessions and no logins or slides, the list holds software, then
        /// sessions.
        /// </summary>
        public override List<AnalyticData> BuildData {
            get {
                List<AnalyticData> analyticDataList = new List<AnalyticData>();

                analyticDataList.Add(new AnalyticData(SoftwareAnalytics.TABLE_NAME, software));

                // logins comes from the AnalyticsModel base and is filled by TWAnalytics.LoggedIn.
                if (logins.Count > 0) {
                    analyticDataList.Add(new AnalyticData("user_sign_in", logins));
                }
                if (sessions.Count > 0) {
                    analyticDataList.Add(new AnalyticData(SessionAnaltyics.TABLE_NAME, sessions));
                }
                if (slides.Count > 0) {
                    analyticDataList.Add(new AnalyticData(SlideAnalytics.TABLE_NAME, slides));
                }

                return analyticDataList;
            }
        }
    }
}
