/*
 * Fetches the list of regions from a server and looks them up by id; each region carries a set of
 * typed URLs. Initialize and Terminate manage one shared instance. LoadRegions must succeed before
 * GetRegion can find anything, because it fills the public Regions list. SelectedRegion is static
 * and is not touched by Terminate or LoadRegions.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using NLog;
using Newtonsoft.Json;

namespace BelviTroApi.Servers
{
    public class RegionsServer
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        static private RegionsServer _instance;
        private const string GET_REGIONS = "/api/region";
        private string _url;
        private IRequestHandler requestHandler;

        public List<RegionData> Regions;
        public static RegionData SelectedRegion;

        public static RegionsServer Instance
        {
            get { return _instance; }
        }

        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the RosterServer");
            }

            _instance = new RegionsServer(url, requestHandler);
        }

        public static void Terminate()
        {
            _instance = null;
        }

        private RegionsServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }

        /// <summary>
        /// Logs any failure and returns false, including a reply whose JSON is null. Regions is
        /// replaced only after a successful parse, so a failed reload keeps the earlier list.
        /// </summary>
        public bool LoadRegions()
        {
            bool bStatus = false;
            try
            {
                RegionResponse response = JsonConvert.DeserializeObject<RegionResponse>(requestHandler.Request(_url + GET_REGIONS, "GET", "05", null, ApiRequestHandler.DEFAULT_TIMEOUT, ApiRequestHandler.APPLICATION_KEY, false));
                Regions = response.regions;
                bStatus = true;
            }
            catch (Exception e)
            {
                logger.Error(e, "Failed to ReadSettings from server");
            }

            return bStatus;
        }

        /// <summary>
        /// Does a linear scan with case-sensitive ordinal string equality. Returns the first match,
        /// or null when nothing is loaded or no id matches.
        /// </summary>
        public RegionData GetRegion(string id)
        {
            if (Regions != null)
            {
                foreach (RegionData regionData in Regions)
                {
                    if (regionData.id == id)
                    {
                        return regionData;
                    }
                }
            }

            return null;
        }

        #region Json Model Classes
        private class RegionResponse
        {
            public List<RegionData> regions;
        }

        public class RegionData
        {
            public string id;
            public string displayName;
            public List<UrlData> urls;

            /// <summary>
            /// JsonIgnore keeps these read-only wrappers out of serialization, so only the
            /// lower-case fields map to the JSON.
            /// </summary>
            [JsonIgnore]
            public string DisplayName { get { return displayName; } }

            [JsonIgnore]
            public string Id { get { return id; } }


            /// <summary>
            /// Returns the url of the first entry whose type equals serverName exactly, or null if
            /// none does.
            /// </summary>
            public string GetUrl(string serverName)
            {
                foreach (UrlData urlData in urls)
                {
                    if (urlData.type == serverName)
                    {
                        return urlData.url;
                    }
                }

                return null;
            }
        }


        public class UrlData
        {
            public string type;
            public string url;
        }
        #endregion
    }
}
