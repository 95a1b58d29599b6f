/*
 * Sends JSON requests to the service APIs and keeps the cookies that go with them. Each request
 * carries the API version, the application id and a date-based hash of that id, and asks for gzip
 * replies. A request with a body sends it gzip-compressed, with a hash header of the compressed
 * bytes. Cookies given to RegisterCookies are stored under the parent domain of the given URL and
 * added to every request whose URI contains that domain. Cookies set by responses are merged in
 * unless a registered cookie has the same name. A shared handler sits in Instance between
 * Initialize and Terminate, while NewInstance and CleanInstance give separate handlers.
 */
using NLog;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Converters;

namespace BelviTroApi
{
    [ExcludeFromCodeCoverage]
    public class ApiRequestHandler : IRequestHandler
    {
        /// <summary>
        /// Default Application-Id value; GetSecret hashes it together with the date to form the
        /// Application-Secret header.
        /// </summary>
        public const string APPLICATION_KEY = "YOUR-APPLICATION-KEY";
        public static readonly IsoDateTimeConverter jsonDateConverter = new IsoDateTimeConverter();
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Cookies sent with requests, each with the domain it is matched against; both registered
        /// cookies and cookies taken from responses land here.
        /// </summary>
        private List<Cookie> _cookies = new List<Cookie>();
        /// <summary>
        /// Registered cookies by name. A name found here makes AddLocalCookie ignore response
        /// cookies of that name, and neither SetAuthentication nor ClearAuthentication empties this
        /// list.
        /// </summary>
        private SortedList<string, Cookie> _domaincookies = new SortedList<string, Cookie>();
        /// <summary>
        /// Null until Initialize runs and again after Terminate.
        /// </summary>
        private static ApiRequestHandler _instance = null;

        /// <summary>
        /// Milliseconds, used for both the response timeout and the stream read/write timeout of a
        /// request.
        /// </summary>
        internal const int DEFAULT_TIMEOUT = 10000;

        public static ApiRequestHandler Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// Each read builds a new handler with no cookies.
        /// </summary>
        public static ApiRequestHandler CleanInstance {  get { return new ApiRequestHandler(); } }

        /// <summary>
        /// Replaces the shared handler, so the cookies the previous one held are no longer used
        /// through Instance.
        /// </summary>
        public static void Initialize(Cookie authCookie, Cookie identCookie, string url)
        {
            _instance = new ApiRequestHandler(authCookie, identCookie, url);
        }

        /// <summary>
        /// Drops every request cookie, including ones taken from responses, then registers the two
        /// given cookies.
        /// </summary>
        public void SetAuthentication(Cookie authCookie, Cookie identCookie, string url)
        {
            _cookies.Clear();
            RegisterCookies(authCookie, identCookie, url);
        }

        /// <summary>
        /// Removes all request cookies but keeps the registered names, so responses still cannot
        /// set cookies with those names.
        /// </summary>
        public void ClearAuthentication()
        {
            _cookies.Clear();
        }

        /// <summary>
        /// Instance reads give null until Initialize runs again.
        /// </summary>
        public static void Terminate()
        {
            _instance = null;
        }

        /// <summary>
        /// Returns a separate handler and leaves Instance unchanged.
        /// </summary>
        public static ApiRequestHandler NewInstance(Cookie authCookie, Cookie identCookie, string url)
        {
            return new ApiRequestHandler(authCookie, identCookie, url);
        }

        /// <summary>
        /// Appends path to primaryUri and replaces each {i} with args[i]: "/users/{0}/courses" with
        /// the argument "42" gives primaryUri + "/users/42/courses". A placeholder without a
        /// matching argument stays as written.
        /// </summary>
        internal static string ConstructUri(string primaryUri, string path, params string[] args)
        {
            string result = null;
            result = primaryUri + path;
            int i = 0;
            foreach (var arg in args)
            {
                result = result.Replace("{" + i + "}", arg);
                ++i;
            }
            return result;
        } //ConstructUri()

        /// <summary>
        /// Null cookies are skipped; each other cookie replaces any request cookie with its name.
        /// </summary>
        public void RegisterCookies(Cookie authCookie, Cookie identCookie, string url)
        {
            if (authCookie != null)
            {
                AddDomainCookie(authCookie, url);
            }

            if (identCookie != null)
            {
                AddDomainCookie(identCookie, url);
            }
        }


        private ApiRequestHandler(Cookie authCookie, Cookie identCookie, string url)
        {
            _cookies.Clear();
            RegisterCookies(authCookie, identCookie, url);
        }

        private ApiRequestHandler()
        {
            _cookies.Clear();
        }

        /// <summary>
        /// Issue a request to the ApiRequestHandler
        /// </summary>
        /// <param name="uri">The full URI, including account information, for this request</param>
        /// <param name="method">The HTTP method to be used for the request (GET, POST, PUT, DELETE)</param>
        /// <param name="version">The version of the API to which this request corresponds</param>
        /// <param name="body">The body of the request</param>
        /// <param name="appKey">The application ID</param>
        /// <param name="useGzip">Build a compressed request</param>
        /// <returns>The full body of the response</returns>
        public string Request(string uri, string method, string version, string body, int timeout = ApiRequestHandler.DEFAULT_TIMEOUT, string appKey = APPLICATION_KEY, bool useGzip = true)
        {
            HttpWebRequest webRequest = null;
            HttpWebResponse webResponse = null;
            string requestBody = body;

            webRequest = (HttpWebRequest)WebRequest.Create(uri);
            webRequest.Timeout = timeout;
            webRequest.ReadWriteTimeout = timeout;
            webRequest.Method = method;
            // Sends the current Windows user's credentials to servers that ask for them.
            webRequest.UseDefaultCredentials = true;
            webRequest.ContentType = "application/json";
            webRequest.Accept = "application/json";
            if (useGzip)
            {
            webRequest.Headers.Add("Accept-Encoding", "gzip");
            }
            // Every request carries the API version, the application id and that id's date hash
            // from GetSecret.
            webRequest.Headers.Add("Api-Version", version);
            webRequest.Headers.Add("Application-Id", appKey);
            webRequest.Headers.Add("Application-Secret", GetSecret(appKey));
            // Content-Encoding is set only for a non-empty body. WriteRequestStream reads this
            // header to decide whether to compress, so an empty body, or any body with useGzip
            // false, is sent as plain UTF-8.
            if (useGzip)
            {
                if (!string.IsNullOrEmpty(requestBody))
                {
                    webRequest.Headers.Add("Content-Encoding", "gzip");
                }
            }

            if (_cookies != null)
            {
                if (webRequest.CookieContainer == null)
                {
                    webRequest.CookieContainer = new CookieContainer();
                }
                foreach (Cookie cookie in _cookies)
                {
                    // A cookie goes only to URIs whose text contains its domain; for example,
                    // domain ".b.c" matches a request to host a.b.c. The cookie is rebuilt with
                    // path "/" so the container accepts it for the request URI, and a cookie the
                    // container refuses is logged and skipped.
                    if (uri.Contains(cookie.Domain))
                    {
                        try
                        {
                            webRequest.CookieContainer.Add(webRequest.RequestUri, new Cookie(cookie.Name, cookie.Value, "/", cookie.Domain));
                        }
                        catch (Exception e)
                        {
                            logger.Error(e, $"Error accessing cookie '{cookie.Name}' from request to '{uri}'");
                        }
                    }
                }
            }

            // With no body, ContentLength is set to 0; a body has to be written before GetResponse
            // is called.
            if (requestBody != null)
            {
                WriteRequestStream(webRequest, requestBody);
            }
            else
            {
                webRequest.ContentLength = 0;
            }

            try
            {
                // Cookies set by the response are kept for later requests made with this handler.
                webResponse = (HttpWebResponse)webRequest.GetResponse();
                if (webResponse.Cookies.Count > 0)
                {
                    foreach (Cookie rawCookie in webResponse.Cookies)
                    {
                        AddLocalCookie(rawCookie);
                    }
                }
            }
            catch (WebException webException)
            {
                // The error response, if there is one, is read only for logging, and the
                // WebException is then thrown on to the caller.
                webResponse = (HttpWebResponse)webException.Response;

                //Explicitly abort the request to get rid of one of the 'extra' handles
                webRequest.Abort();

                if (webResponse != null)
                {
                    body = ReadResponseStream(webResponse);
                    logger.Debug(body);

                    logger.Error(webException, "Common Server Request error: " + webResponse.StatusCode + "\n" + webRequest.RequestUri.ToString());
                }
                else
                {
                    logger.Error(webException, "Error communicating with: " + webRequest.RequestUri.ToString());
                }
                throw (webException);
            }

            body = ReadResponseStream(webResponse);

            return body;
        } //Request()

        /// <summary>
        /// Returns the lowercase hex SHA-256 of the application key followed by today's local date
        /// as MM-dd-yyyy, so the value changes from one local day to the next.
        /// </summary>
        private string GetSecret(string appKey = APPLICATION_KEY)
        {
            string result;
            string timestamp;

            timestamp = DateTime.Now.ToString("MM\\-dd\\-yyyy");

            result = appKey + timestamp;

            return BitConverter.ToString(new SHA256Cng().ComputeHash(System.Text.Encoding.UTF8.GetBytes(result))).Replace("-", "").ToLower();
        }

        /// <summary>
        /// Decompresses when the Content-Encoding header is gzip in any letter case; otherwise it
        /// reads the stream directly as text.
        /// </summary>
        private string ReadResponseStream(WebResponse webResponse)
        {
            string body = null;

            if (string.Compare(webResponse.Headers["Content-Encoding"], "gzip", true) == 0)
            {
                GZipStream gzipStream = new GZipStream(webResponse.GetResponseStream(), CompressionMode.Decompress);
                body = new StreamReader(gzipStream).ReadToEnd();

                gzipStream.Close();
                webResponse.GetResponseStream().Close();
            }
            else
            {
                body = new StreamReader(webResponse.GetResponseStream()).ReadToEnd();
                webResponse.GetResponseStream().Close();
            }

            return body;
        } //ReadResponseStream()

        /// <summary>
        /// Writes two uppercase hex digits per byte: bytes 0x0A and 0xFF give "0AFF", and the
        /// caller lowercases the result.
        /// </summary>
        private string GetHexString(byte[] data)
        {
            byte b = 0;
            StringBuilder builder = new StringBuilder();

            foreach (var item in data)
            {
                b = item;

                if (b < 16)
                {
                    builder.Append("0" + b.ToString("X"));
                }
                else
                {
                    builder.Append(b.ToString("X"));
                }
            }

            return builder.ToString();
        } //GetHexString()        

        private void WriteRequestStream(WebRequest webRequest, string body)
        {
            byte[] bytes = null;
            // Compresses only when Request set Content-Encoding to gzip. The hash header is the
            // lowercase hex SHA-256 of the compressed bytes, and it is added before
            // GetRequestStream, because HttpWebRequest does not allow header changes after that
            // call.
            if (webRequest.Headers["Content-Encoding"] == "gzip")
            {
                MemoryStream rawStream = new MemoryStream();

                bytes = Encoding.UTF8.GetBytes(body);
                GZipStream gzipStream = new GZipStream(rawStream, CompressionMode.Compress);
                gzipStream.Write(bytes, 0, bytes.Length);
                gzipStream.Close();

                byte[] compressedBytes = rawStream.ToArray();
                webRequest.Headers.Add("hash", GetHexString(SHA256.Create().ComputeHash(compressedBytes)).ToLower());

                webRequest.GetRequestStream().Write(compressedBytes, 0, compressedBytes.Length);
                webRequest.GetRequestStream().Close();
            }
            else
            {
                Stream stream = webRequest.GetRequestStream();
                bytes = Encoding.UTF8.GetBytes(body);
                stream.Write(bytes, 0, bytes.Length);
                stream.Close();
            }
        } //WriteRequestStream()

        /// <summary>
        /// Replaces every request cookie of this name with a copy scoped to the parent domain of
        /// url, then records the original under its name, which also keeps response cookies from
        /// overriding it.
        /// </summary>
        private void AddDomainCookie(Cookie cookie, string url)
        {
            RemoveCookie(cookie.Name);

            _cookies.Add(new Cookie(cookie.Name, cookie.Value, null, ExtractDomainFromURL(new Uri(url))));

            //add this cookie to the domain cookie list if it's not already there
            if (!_domaincookies.ContainsKey(cookie.Name))
            {
                _domaincookies.Add(cookie.Name, cookie);
            }
            else
            {
                _domaincookies[cookie.Name] = cookie;
            }
        }

        private void RemoveCookie(string name)
        {
            // The index advances only when nothing was removed, so consecutive cookies with the
            // same name are all removed.
            int i = 0;
            while (i < _cookies.Count)
            {
                if (string.Equals(_cookies[i].Name, name))
                {
                    _cookies.RemoveAt(i);
                }
                else
                {
                    ++i;
                }
            }
        }

        //because the domain returned from the Stacker is wrong, any cookies that we
        //apply to the _cookies collection that we were not able to retrieve from the
        //web server need to be overwritten with the values returned from the Stacker.
        //This allows us to use and update the domain cookies from a seperate source
        //other than a web browser
        private void AddLocalCookie(Cookie cookie)
        {
            // For a name not registered, this updates the value of the cookie with the same name
            // and domain, or appends the new cookie; the same name with a different domain adds a
            // second cookie.
            if (!_domaincookies.ContainsKey(cookie.Name))
            {
                foreach (Cookie _cookie in _cookies)
                {
                    if (_cookie.Name == cookie.Name && _cookie.Domain == cookie.Domain)
                    {
                        _cookie.Value = cookie.Value;
                        return;
                    }
                }

                _cookies.Add(cookie);
            }
        }

        /// <summary>
        /// Keeps the host from its first dot onward, so host a.b.c gives ".b.c" and the cookie also
        /// matches sibling hosts; an IP address, or a host without a dot such as localhost, is
        /// returned whole.
        /// </summary>
        private string ExtractDomainFromURL(Uri myUri)
        {
            //If it's an IP address, there's no domain to extract
            if (IPAddress.TryParse(myUri.Host, out IPAddress ipAddress))
            {
                return myUri.Host;
            }

            if (!myUri.Host.Contains("."))
            {
                return myUri.Host;
            }
            else
            {
                return myUri.Host.Substring(myUri.Host.IndexOf("."));
            }
        }


        #region PagingModel
        /// <summary>
        /// Base for paged list responses: paginginfo.maxResults is the total the server reports,
        /// and CurrentCount is how many records the subclass has loaded so far.
        /// </summary>
        public abstract class PagingModel
        {
            public class PagingInfoModel
            {
                public int maxResults;
            }

            public PagingInfoModel paginginfo;

            abstract public int CurrentCount { get; }
            /// <summary>
            /// Records still to fetch: maxResults 250 with 100 loaded gives 150. This needs
            /// paginginfo to have been loaded.
            /// </summary>
            public int AdditionalRecordCount
            {
                get {  return paginginfo.maxResults - CurrentCount; }
            }

            abstract public void Load(string additionalData);

            //NOTE:  This should only be called when the subclasses have already loaded from one requests
            //You must call Load() the first request, before calling this method
            internal void FetchRemainingData(IRequestHandler requestHandler, string uri, string method, string version, string body)
            {
                // Requests the next page at ?offset=CurrentCount until the total is reached. With
                // maxResults 250 and 100 loaded, it asks for offset 100, then offset 200, and
                // stops at 250. Load has to add to the loaded records rather than replace them, or
                // the count will not grow.
                while (AdditionalRecordCount > 0)
                {
                    int previousCount = CurrentCount;
                    var response = requestHandler.Request(uri + "?offset=" + CurrentCount, method, version, body);
                    Load(response);
                    // Stops when a page adds nothing, so a server that returns fewer records than
                    // maxResults cannot keep the loop running.
                    if (CurrentCount <= previousCount)
                    {
                        break;
                    }
                }
            }//FetchRemainingData()
        }
        #endregion
    }
}
