using System;

namespace NorlaLio.Models
{
    class SlideAnalytics
    {
        public const string TABLE_NAME = "polled_slide";
        public String draleza_question_id;
        public String draleza_session_id = TWAnalytics.ActiveSession.draleza_session_id;
        public String slide_type;

        public DateTime polling_start_time = DateTime.Now;
        public DateTime polling_end_time;

        /// <summary>
        /// Whether the countdown clock was manually modified by the user.
        /// </summary>
        public int countdown_modified = -1;

        /// <summary>
        /// Whether the presenter used paging during this slide's session.
        /// </summary>
        public int paging_used = -1;

        public String chart_type;
        public int chart_generation_time;
        public int count_down_time;

        public String show_chart;
        public String chart_value_type;
        public Boolean chart_use_bullets;

        public SlideAnalytics()
        {
            polling_end_time = polling_start_time;
        }
    }
}
