/*
 * Holds the per-install record that is uploaded under the "software" table name. It carries
 * identity, version and environment values, plus counters that TWAnalytics increments as
 * presentations are opened or created and questions are inserted. Field initializers run before
 * the constructor body, so the version fields copy TWAnalytics values at construction.
 * TWAnalytics.Initialize assigns appVersion and powerPointVersion before building this object.
 * Each version lookup that fails falls back to a fixed string and is logged.
 */
using System;

namespace NorlaLio.Models {
    class SoftwareAnalytics {
        public const String TABLE_NAME = "software";

        public String software_id = Guid.NewGuid().ToString();
        public String software_version = TWAnalytics.appVersion;
        public String platform = "WINDOWS";

        public String os_version;
        public String system_id = "";
        public String language = System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName;
        public String powerpoint_version = TWAnalytics.powerPointVersion;

        public DateTime start_time = DateTime.Now;
        public DateTime end_time = DateTime.Now;

        public int presentations_opened = 0;
        public int presentations_created = 0;

        public int multiple_choice_inserts = 0;
        public int short_answer_inserts = 0;
        public int word_cloud_inserts = 0;
        public int numeric_response_inserts = 0;

        /// <summary>
        /// Counter for all opened presentations that were created in DraleZa.
        /// </summary>
        public int draleza_presentations_opened = 0;

        /// <summary>
        /// Each lookup has its own try block, so a failure reading the software version still lets
        /// the OS version be filled in.
        /// </summary>
        public SoftwareAnalytics() {
            try {
                this.software_version = TWAnalytics.appVersion;
            } catch (Exception ex) {
                this.software_version = "0.1.1.1";
                TWAnalytics.logger.Error(ex, "Unable to obtain software version."); 
            }

            try {
                this.os_version = Environment.OSVersion.Version.ToString();   
            } catch (Exception ex) {
                this.os_version = "0.1.1.1";
                TWAnalytics.logger.Error(ex, "Unable to obtain OS version.");
            }
        }
    }
}
