/*
 * Rows collected for an analytics upload, with each table's rows paired with the name of the table
 * they go to.
 */
using System;
using System.Collections.Generic;

namespace BelviTroApi.Analytics.Models
{
    /// <summary> The rows of one analytics upload, by table. </summary>
    public abstract class AnalyticsModel
    {
        public List<LoginAnalytics> logins = new List<LoginAnalytics>();

        /// <summary>
        /// Builds a new list on each read; subclasses can override it to add tables beside the
        /// user_sign_in logins.
        /// </summary>
        public virtual List<AnalyticData> BuildData
        {
            get { return new List<AnalyticData> { new AnalyticData("user_sign_in", logins) }; }
        }
    }

    public class AnalyticData
    {
        public string table;
        public object data;

        public AnalyticData(string table, object data)
        {
            this.table = table;
            this.data = data;
        }
    }

    public class LoginAnalytics
    {
        public string software_id;
        public string user_id;
        public bool default_course_set;
        public bool was_remembered;
        public DateTime start_time;
        public DateTime end_time;

        public LoginAnalytics(string softwareId)
        {
            software_id = softwareId;
        }
    }
}
