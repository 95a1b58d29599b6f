using System;

namespace NorlaLio.Models {
    class SessionAnaltyics {
        public const String TABLE_NAME = "web_addin_polling_session";
        #region Session
        public String polling_session_id;
        public String software_id = TWAnalytics.SoftwareId;
        public String draleza_session_id = Guid.NewGuid().ToString();

        public String user_id;
        public String course_id;

        public DateTime start_time = DateTime.Now;
        public DateTime end_time = DateTime.Now;
        #endregion

        public int slide_count = 0;
        public int custom_question_inserts = 0;
        public int repoll_clicks = 0;
        public int results_slides_shown = 0;
        /// <summary>
        /// Whether the ShowBar was minimized when this session was ended.
        /// </summary>
        public Boolean showbar_minimized = false;


        /// <summary>
        /// For slides that are not supported.
        /// </summary>
        public int unsupported_slide_count = 0;
    }
}
