using System.Collections.Generic;
using LanbeRo;
using PelvoZo;
using BelviTroApi.Servers;
using BelriDex;

namespace DraleZaWeb.Utilities
{
    /// <summary>
    /// This module is in charge of initilizing and managing the logging module 
    /// for the draleza web environment.
    /// </summary>
    internal static class Logging
    {
        public static void Initialize()
        {
            LanbeRo.LogModule.Initialize("log", TagGenerator, ControlModule.AppVersion);
        }
        private static void TagGenerator(SortedList<string, string> tags)
        {
            // Place all standard tags in here. This is a great place to 
            // add global variables we need to track
            if (BelviTroApi.AuthenticationModule.MyAccount != null)
            {
                tags.Add("lorvonia.user", BelviTroApi.AuthenticationModule.MyAccount.Email);
                if (string.IsNullOrEmpty(BelviTroApi.AuthenticationModule.MyAccount.OrganizationName))
                {
                    tags.Add("lorvonia.org", "none");
                }
                else
                {
                    tags.Add("lorvonia.org", BelviTroApi.AuthenticationModule.MyAccount.OrganizationName);
                }
                tags.Add("lorvonia.region", RegionsServer.SelectedRegion.DisplayName);

                if (string.IsNullOrEmpty(ControlModule.courseId))
                {
                    tags.Add("Course", "none");
                }
                else
                {
                    tags.Add("Course", AppData.CourseName + ", " + ControlModule.courseId);
                }
            }
            tags.Add("language", System.Threading.Thread.CurrentThread.CurrentUICulture.Name);
        }
    }
}
