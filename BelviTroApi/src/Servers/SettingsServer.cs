/*
 * Reads and writes the user's settings document through the gateway, using a single instance that
 * Initialize creates and Terminate drops. A read that gets a not-found reply means the user has no
 * settings. Other read failures reach the caller, and so do all write failures.
 */
using System;
using System.Net;
using NLog;

namespace BelviTroApi.Servers
{
    /// <summary> The user's settings, kept by the web services as one JSON document. </summary>
    public class SettingsServer
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        static private SettingsServer _instance;
        private const string USER_SETTINGS = "/settings/user";
        private string _url;
        private IRequestHandler requestHandler;

        public static SettingsServer Instance
        {
            get { return _instance; }
        }

        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the SettingsServer");
            }

            _instance = new SettingsServer(url, requestHandler);
        }

        /// <summary>
        /// After this, Instance is null until Initialize runs again.
        /// </summary>
        public static void Terminate()
        {
            _instance = null;
        }

        private SettingsServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }

        /// <summary> The saved settings, or null when the user has none yet. </summary>
        public string ReadUserSettings()
        {
            try
            {
                return requestHandler.Request(ApiRequestHandler.ConstructUri(_url, USER_SETTINGS), "GET", "01", null);
            }
            catch (WebException e) when ((e.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.NotFound)
            {
                return null;
            }
        }

        /// <summary>
        /// The JSON string is sent unchanged as the PUT body, and failures are not caught here.
        /// </summary>
        public void WriteUserSettings(string json)
        {
            requestHandler.Request(ApiRequestHandler.ConstructUri(_url, USER_SETTINGS), "PUT", "01", json);
        }
    }
}
