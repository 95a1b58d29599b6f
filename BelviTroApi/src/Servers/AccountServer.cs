/*
 * Holds an optional process-wide AccountServer that rewrites callback URLs through a remote
 * request. Initialize creates the instance from a base URL and an IRequestHandler, and Terminate
 * clears it. RequestUrl returns its argument untouched when no instance exists, or otherwise posts
 * it and returns the server's reply. Any failure in that round trip is logged, and the caller gets
 * back the URL it passed in.
 */
using NLog;
using System;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace BelviTroApi.Servers
{
    public class AccountServer
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        private static AccountServer _instance = null;

        private string _url;
        private IRequestHandler requestHandler;

        /// <summary>
        /// Appended to _url by plain string concatenation, with no handling of the separator
        /// between the two.
        /// </summary>
        private const string UrlRequestApi = "/authenticateApi/request";

        public static AccountServer Instance
        {
            get { return _instance; }
        }

        public static void Terminate()
        {
            _instance = null;
        }

        public static bool IsEnabled
        {
            get { return _instance != null; }
        }

        /// <summary>
        /// Each call replaces any earlier instance; only a null or empty url is rejected, and
        /// requestHandler is not checked.
        /// </summary>
        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the AccountServer");
            }

            _instance = new AccountServer(url, requestHandler);
        }

        private AccountServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }

        public static string RequestUrl(string requestedUrl)
        {
            if (_instance != null)
            {
                requestedUrl = _instance.InternalRequestUrl(requestedUrl);
            }

            return requestedUrl;
        }

        protected string InternalRequestUrl(string requestedUrl)
        {
            CallbackObject callbackObject = new CallbackObject();
            string body = null;

            callbackObject.callback = requestedUrl;

            try
            {
                // Sends {"callback": requestedUrl} and reads the same shape back. requestedUrl is
                // reassigned only after the reply has been parsed, so any exception leaves the
                // original value to be returned.
                body = JsonConvert.SerializeObject(callbackObject);
                body = requestHandler.Request(_url + UrlRequestApi, "POST", "01", body, 2000);

                requestedUrl = JsonConvert.DeserializeObject<CallbackObject>(body).callback;
            }
            catch (Exception e)
            {
                logger.Error(e, "Internal Request Error");
            }

            return requestedUrl;
        }//InternalRequestUrl()

        private class CallbackObject
        {
            public string callback;
        }
    }
}
