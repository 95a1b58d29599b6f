/*
 * Collects the user's courses across pages. Each Load parses one page of JSON, appends its courses
 * to the list and keeps that page's paging info. CurrentCount reports how many courses have been
 * gathered so far.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelviTroApi.Models
{
    /// <summary> One page of the user's courses; the paging fetches the others. </summary>
    public class GetCourseListResponse : ApiRequestHandler.PagingModel
    {
        public class CourseInfoModel
        {
            public string id;
            public string name;
        }

        public List<CourseInfoModel> courses = new List<CourseInfoModel>();

        public override int CurrentCount { get { return courses.Count; } }

        public override void Load(string additionalData)
        {
            GetCourseListResponse page = JsonConvert.DeserializeObject<GetCourseListResponse>(additionalData);
            courses.AddRange(page.courses);
            // Only the newest page's paging info is kept.
            paginginfo = page.paginginfo;
        }
    }
}
