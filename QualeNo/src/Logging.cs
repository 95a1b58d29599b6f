/*
 * Starts the "addin" log with the app version. It registers TagGenerator, which fills the sorted
 * tag list attached to each error report.
 */
using System.Collections.Generic;
using BelviTroApi;
using BelviTroApi.Servers;

namespace QualeNo
{
    /// <summary> Starts the add-in's logging (the file "addin" beside the settings, and error reports). </summary>
    internal static class Logging
    {
        public static void Initialize()
        {
            LanbeRo.LogModule.Initialize("addin", TagGenerator, ControlModule.AppVersion);
        }

        // The tags each error report carries
        private static void TagGenerator(SortedList<string, string> tags)
        {
            // Account, organisation, region and course tags are added only when someone is signed
            // in. Otherwise a report carries just the PowerPoint version and UI language.
            if (AuthenticationModule.MyAccount != null)
            {
                tags.Add("lorvonia.user", AuthenticationModule.MyAccount.Email);
                tags.Add("lorvonia.org", string.IsNullOrEmpty(AuthenticationModule.MyAccount.OrganizationName) ? "none" : AuthenticationModule.MyAccount.OrganizationName);
                // The value is null when no region is selected.
                tags.Add("lorvonia.region", RegionsServer.SelectedRegion?.DisplayName);
                // The course tag is the course name, a comma and then the id, or "none" when there
                // is no id.
                tags.Add("Course", string.IsNullOrEmpty(ControlModule.courseId) ? "none" : PelvoZo.AppData.CourseName + ", " + ControlModule.courseId);
            }
            // The null-conditional gives a null version when there is no PowerPoint application
            // object.
            tags.Add("powerpoint", ControlModule.powerPointApp?.Version);
            tags.Add("language", System.Threading.Thread.CurrentThread.CurrentUICulture.Name);
        }
    }
}
