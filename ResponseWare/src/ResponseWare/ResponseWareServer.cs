/*
 * One shared instance, from GetInstance, holds the address, cookies, current session and
 * participant set. Instructor requests go through Call, which wraps them in an ApiCall and passes
 * them to Send, as live commands are. Socket messages arrive in Atmosphere_ReceivedMessage, which
 * keeps the participant set and raises events through Raise on the chosen synchronization context.
 * CurrentState changes only when a command succeeds. A failed command that asks for it drops the
 * socket and runs the same handling as a lost connection. SetURL and Authenticate supply the
 * address and cookies that later calls and connects use.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using NLog;
using QualeNo.ResponseSource.ResponseWare;

namespace ResponseWare
{
    /// <summary>
    /// The link to the ResponseWare service: sessions and their reserved ids over HTTP (sent through
    /// RWRequestObject), and the live session's participant events over the Atmosphere websocket.
    /// </summary>
    public class ResponseWareServer
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Created by the first GetInstance call. The constructor is private, so every caller
        /// shares one session, one cookie list and one participant set.
        /// </summary>
        private static ResponseWareServer _instance;
        /// <summary>
        /// Static, so it applies to the single instance's events; Raise reads it on every event.
        /// </summary>
        private static SynchronizationContext _synchronizationContext;

        public const string API_VERSION = "01";
        public const int DEFAULT_TIMEOUT = 10000;
        private const string APPLICATION_ID = "YOUR-APPLICATION-ID";

        /// <summary>
        /// Set by Connect, DestroySession, the polling calls and lost-connection handling; each
        /// polling call changes it only after its message succeeded.
        /// </summary>
        public enum ResponseWareState
        {
            Not_Connected,
            /// <summary>
            /// The socket is open and the devices show no slide, as after Connect, EndPolling with
            /// clear, or ClearDisplay.
            /// </summary>
            Connected_no_slide,
            // A slide is on the devices that takes no responses
            Polling,
            /// <summary>
            /// A question is on the devices and is taking responses.
            /// </summary>
            Polling_Open,
            /// <summary>
            /// The question stays on the devices, but polling is closed.
            /// </summary>
            Polling_Closed
        }

        public delegate void ResponseReceivedEventHandler(string deviceId, string response, DateTime timeStamp);
        public delegate void PointResponseReceivedEventHandler(string deviceId, RWPoint response, DateTime timeStamp);
        public delegate void ClearResponseReceivedEventHandler(string deviceId, DateTime timeStamp);
        public delegate void ParticipantConnectedEventHandler(ParticipantConnectedMessage message);
        public delegate void ParticipantEventReceivedEventHandler(RWParticipantEventInfo participantEvent);
        /// <summary>
        /// The handler sets userRetry to ask for a reconnect; with several subscribers, the value
        /// read is the one left by the last handler invoked.
        /// </summary>
        public delegate void ConnectionLostEventHandler(string reason, out bool userRetry);
        public delegate void SessionEndedEventHandler(string reason);

        public event ResponseReceivedEventHandler ResponseReceived;
        public event PointResponseReceivedEventHandler PointResponseReceived;
        public event ClearResponseReceivedEventHandler ClearResponseReceived;
        public event ParticipantConnectedEventHandler ParticipantConnected;
        public event ParticipantEventReceivedEventHandler ParticipantEventReceived;
        public event ConnectionLostEventHandler ConnectionLost;
        public event SessionEndedEventHandler SessionEnded;

        /// <summary>
        /// SetURL trims trailing slashes from it; ReconnectSession appends the presenter path and
        /// the session id to it.
        /// </summary>
        internal string _baseUrl;
        internal string _instructorLegacyUrl;
        internal string _oldUrl;
        internal IWebProxy _proxy = WebRequest.DefaultWebProxy;
        /// <summary>
        /// Null until Authenticate and again after Logout; in that case Connect gives the socket an
        /// empty list.
        /// </summary>
        internal List<Cookie> _cookies;
        /// <summary>
        /// CurrentQuestionId reads it after sending GetCurrentQuestionMessage.
        /// </summary>
        internal string _currentQuestionId;
        /// <summary>
        /// Cleared when the socket reports QUEUE_CLEAR.
        /// </summary>
        internal bool _waitingForQueueClear;

        internal readonly JsonConverter responsewareJsonConverter = new LorvoniaJSONConverter();
        internal readonly JsonConverter jsonDateConverter = new IsoDateTimeConverter();
        /// <summary>
        /// ApiCall uses these settings, so request fields left null are omitted from the JSON body.
        /// </summary>
        internal readonly JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

        private readonly Atmosphere _atmosphere = new Atmosphere();
        /// <summary>
        /// Device ids in the live session. Because it is a set, a device that reports joining twice
        /// is counted once. Every access takes a lock, because socket messages change it while
        /// other callers may read ParticipantCount.
        /// </summary>
        private readonly HashSet<string> _participants = new HashSet<string>();

        public string SessionId { get; private set; }
        public string CourseId { get; private set; }
        public ResponseWareState CurrentState { get; private set; } = ResponseWareState.Not_Connected;
        public List<ActiveSessionInfo> ActiveSessions { get; private set; }
        public List<string> ReservedSessions { get; private set; }
        public string DefaultSession { get; private set; }
        public SessionOptions SessionOptions { get; private set; } = new SessionOptions();

        private ResponseWareServer()
        {
            _atmosphere.ReceivedMessage += Atmosphere_ReceivedMessage;
            _atmosphere.LostConnection += Atmosphere_LostConnection;
        }

        public static ResponseWareServer GetInstance()
        {
            if (_instance == null)
            {
                _instance = new ResponseWareServer();
            }
            return _instance;
        }

        // The thread on which the events are raised (the UI's); without one they come on the socket's thread
        public static void SetSynchronizationContext(SynchronizationContext context)
        {
            _synchronizationContext = context;
        }

        // The date-salted secret of the application id that every request carries
        public static string GetSecret()
        {
            // The local date, as month-day-year with literal dashes, is appended to the id before
            // hashing, so the secret changes at local midnight.
            byte[] hash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(APPLICATION_ID + DateTime.Now.ToString("MM\\-dd\\-yyyy")));
            // The 32-byte SHA-256 hash as hex, with the dashes removed and in lower case: 64
            // characters.
            return BitConverter.ToString(hash).Replace("-", "").ToLower();
        }

        /// <summary>
        /// Returns the cookie-style domain of a host. An IP address, or a host with no dot, comes
        /// back as it is; otherwise the result runs from the first dot on, so a.b.c gives .b.c.
        /// </summary>
        internal string ExtractDomainFromURL(Uri uri)
        {
            if (IPAddress.TryParse(uri.Host, out IPAddress address) || !uri.Host.Contains("."))
            {
                return uri.Host;
            }
            return uri.Host.Substring(uri.Host.IndexOf("."));
        }

        public bool IsConnected
        {
            // A session id alone is not enough; the socket must be up as well.
            get { return SessionId != null && _atmosphere.IsConnected; }
        }

        public int ParticipantCount
        {
            get { lock (_participants) return _participants.Count; }
        }

        // The id of the question the service has open, as it reports it
        public string CurrentQuestionId
        {
            get
            {
                // Every read sends a request before returning the field, so each read costs a
                // round trip.
                Send(new GetCurrentQuestionMessage(SessionId));
                return _currentQuestionId;
            }
        }

        /// <summary>
        /// The service's address; the instructor API lives under its "/legacy" path. The old
        /// server, where a region still has one, serves the Websocket4Net connection.
        /// </summary>
        public void SetURL(string responseWareServer, string oldResponseWareServer)
        {
            _baseUrl = responseWareServer?.TrimEnd('/');
            // A null address leaves _baseUrl null and this field as the bare path, because
            // concatenating null adds nothing.
            _instructorLegacyUrl = _baseUrl + "/legacy";
            _oldUrl = oldResponseWareServer?.TrimEnd('/');
        }

        /// <summary> Keeps the portal's session cookies for every request and checks them with the service. </summary>
        public ResponseWareResult Authenticate(List<Cookie> cookies)
        {
            _cookies = cookies;
            // Returns the result of the token refresh; the response body is not used.
            return Call(MethodUris.RefreshToken, "POST", null, out string body);
        }

        public void Logout()
        {
            // The live session is destroyed before _cookies is cleared, so that call still goes
            // out with them.
            if (IsConnected)
            {
                DestroySession(null);
            }
            _cookies = null;
        }

        #region Sessions

        public ResponseWareResult GenerateSession(string sessionId, string resultsSessionId, string courseId, bool enforceRoster, bool requireLogin)
        {
            var request = new GenerateSessionRequest { sessionName = sessionId, courseId = courseId, pollingSessionId = resultsSessionId };
            request.options.enforceRoster = enforceRoster;
            request.options.requireLogin = requireLogin;
            ResponseWareResult result = Call(MethodUris.GenerateSession, "POST", request, out string body);
            // On failure, CourseId and any existing connection are left as they were.
            if (!result.Success)
            {
                return result;
            }
            var session = JsonConvert.DeserializeObject<GenerateSessionResponse>(body);
            CourseId = courseId;
            // The reply names the session and its websocket address. CourseId is set before
            // connecting, so it stays set even if Connect fails.
            return Connect(session.sessionName, new Uri(session.websocketUrl));
        }

        // Takes an orphaned session back: its devices stay joined, and are counted again as the service lists them
        public ResponseWareResult ReconnectSession(string sessionId)
        {
            // Unlike GenerateSession, the socket address is built from _baseUrl, the presenter
            // path and the session id.
            ResponseWareResult result = Connect(sessionId, new Uri(_baseUrl + MethodUris.AtmospherePresenterService + sessionId));
            // Connect empties the participant set, so the listed devices are merged in only after
            // a successful connect. If the listing call fails, the connect result is still
            // returned.
            if (result.Success && Call(MethodUris.GetParticipants, "POST", new GenericSessionRequest { id = sessionId }, out string body).Success)
            {
                lock (_participants) _participants.UnionWith(JsonConvert.DeserializeObject<GetParticipantsResponse>(body).participants.Select(p => p.deviceId));
            }
            return result;
        }

        private ResponseWareResult Connect(string sessionId, Uri websocketUrl)
        {
            // SessionId is set before connecting and reset to null on failure, so a rejected
            // connect leaves no session.
            SessionId = sessionId;
            lock (_participants) _participants.Clear();
            if (!_atmosphere.Connect(websocketUrl, _cookies ?? new List<Cookie>()))
            {
                SessionId = null;
                CurrentState = ResponseWareState.Not_Connected;
                // ConnectionRejected separates a refusal (UNAUTHORIZED) from any other failure to
                // connect.
                return ResponseWareResult.CreateFailure(_atmosphere.ConnectionRejected ? ErrorCodes.UNAUTHORIZED : ErrorCodes.NOT_RESPONSE_WARE_SERVER, null);
            }
            CurrentState = ResponseWareState.Connected_no_slide;
            return ResponseWareResult.CreateSuccess();
        }

        public ResponseWareResult DestroySession(string sessionId)
        {
            // A null id means the current session.
            string ending = sessionId ?? SessionId;
            if (ending == SessionId)
            {
                // Forgotten first, so the socket the service closes is no lost connection
                SessionId = null;
                CurrentState = ResponseWareState.Not_Connected;
            }
            // The call goes out whether or not the session is the current one, and its result is
            // returned unchanged.
            ResponseWareResult result = Call(MethodUris.DestorySession, "POST", new GenericSessionRequest { id = ending }, out string body);
            // The socket is closed whenever no session is current afterwards, including when some
            // other session was ended while none was live.
            if (SessionId == null)
            {
                _atmosphere.Disconnect();
            }
            return result;
        }

        public ResponseWareResult GetActiveSessions()
        {
            ResponseWareResult result = Call(MethodUris.GetActiveSessions, "GET", null, out string body);
            // On failure the list becomes empty rather than null, so Atmosphere_LostConnection can
            // always search it.
            ActiveSessions = result.Success ? JsonConvert.DeserializeObject<GetActiveSessionsResponse>(body, jsonDateConverter).sessions : new List<ActiveSessionInfo>();
            return result;
        }

        public ResponseWareResult GetSessionOptions()
        {
            ResponseWareResult result = Call(MethodUris.GetSessionOptions, "GET", null, out string body);
            if (result.Success)
            {
                // SessionOptions keeps its previous value when the call fails.
                SessionOptions = JsonConvert.DeserializeObject<SessionOptions>(body);
            }
            return result;
        }

        #endregion

        #region Reserved session ids

        public ResponseWareResult GetReservedSessions()
        {
            ResponseWareResult result = Call(MethodUris.GetReservedSessions, "GET", null, out string body);
            // On failure the list becomes empty rather than null.
            ReservedSessions = result.Success ? JsonConvert.DeserializeObject<GetReservedSessionsResponse>(body).ids : new List<string>();
            // The default is requested only after the list arrived. If this second call fails,
            // DefaultSession keeps its old value, and the returned result is still that of the
            // first call.
            if (result.Success && Call(MethodUris.GetDefaultSession, "GET", null, out body).Success)
            {
                DefaultSession = JsonConvert.DeserializeObject<GenericSessionRequest>(body).id;
            }
            return result;
        }

        public ResponseWareResult CreateReservedSession(string sessionId)
        {
            return Call(MethodUris.CreateReservedSession, "POST", new GenericSessionRequest { id = sessionId }, out string body);
        }

        public ResponseWareResult DeleteReservedSession(string sessionId)
        {
            return Call(MethodUris.DeleteReservedSession, "POST", new GenericSessionRequest { id = sessionId }, out string body);
        }

        public ResponseWareResult SetDefaultSession(string sessionId)
        {
            ResponseWareResult result = Call(MethodUris.SetDefaultSession, "POST", new GenericSessionRequest { id = sessionId }, out string body);
            if (result.Success)
            {
                // The cached default changes only when the service accepted it.
                DefaultSession = sessionId;
            }
            return result;
        }

        public ResponseWareResult ClearDefaultSession()
        {
            ResponseWareResult result = Call(MethodUris.ClearDefaultSession, "POST", null, out string body);
            if (result.Success)
            {
                // Cleared locally only when the service accepted the change.
                DefaultSession = null;
            }
            return result;
        }

        #endregion

        #region Polling

        // Puts a question (open for responses) or an info slide on the devices
        public ResponseWareResult StartPolling(RWBaseSlide slide)
        {
            ResponseWareResult result = Send(new StartQuestionPollingMessage(SessionId, slide));
            if (result.Success)
            {
                // Any slide that is not an RWBaseQuestion counts as Polling, which takes no
                // responses.
                CurrentState = slide is RWBaseQuestion ? ResponseWareState.Polling_Open : ResponseWareState.Polling;
            }
            return result;
        }

        // Closes polling: the devices keep the question and their answers, or are cleared
        public ResponseWareResult EndPolling(bool clear)
        {
            // Clearing sends presentation mode with no slide instead of closing polling.
            ResponseWareResult result = clear ? Send(new PresentationModeMessage(SessionId, null)) : Send(new ClosePollingMessage(SessionId));
            if (result.Success)
            {
                CurrentState = clear ? ResponseWareState.Connected_no_slide : ResponseWareState.Polling_Closed;
            }
            return result;
        }

        public ResponseWareResult ShowResults(RWResults results)
        {
            var message = new ShowResultsMessage(SessionId);
            foreach (RWChartDataValue value in results.Values)
            {
                // Each value carries either its count or its percent, never both, depending on
                // PercentBased.
                message.values.Add(new ShowResultsMessage.ChartDataValue
                {
                    count = value.PercentBased ? (int?)null : value.Count,
                    percent = value.PercentBased ? value.Percent : (double?)null,
                    color = value.Color,
                    label = value.Label
                });
            }
            return Send(message);
        }

        public ResponseWareResult ShowCorrectAnswer(RWCorrectAnswerInfo correctAnswer)
        {
            return Send(ShowCorrectAnswerMessage.Create(SessionId, correctAnswer));
        }

        // Leaves the devices waiting, with the text
        public ResponseWareResult ClearDisplay(string message)
        {
            ResponseWareResult result = Send(new WaitingStateMessage(SessionId, message));
            if (result.Success)
            {
                CurrentState = ResponseWareState.Connected_no_slide;
            }
            return result;
        }

        #endregion

        #region Requests

        private ResponseWareResult Send(LorvoniaCommMessage message)
        {
            // HandleMessage returns the failure, if there was one. Success is judged only from
            // message.Result, so a message that got no Result counts as failed even without an
            // exception.
            ResponseWareException failure = new RWRequestObject(this).HandleMessage(message);
            if (message.Result != null && message.Result.Success)
            {
                return message.Result;
            }
            // Messages that ask for it drop a live socket on failure and then go through
            // lost-connection handling. That handling may end the session or ask the user whether
            // to reconnect.
            if (message.DisconnectOnFailure && IsConnected)
            {
                _atmosphere.Disconnect();
                Atmosphere_LostConnection();
            }
            // When there is no exception to read a code from, the failure code is UNKNOWN_ERROR.
            return ResponseWareResult.CreateFailure(failure?.FailureCode ?? ErrorCodes.UNKNOWN_ERROR, failure);
        }

        // A call of the instructor API; its answer comes back in body
        private ResponseWareResult Call(string uri, string method, object request, out string body)
        {
            var call = new ApiCall(uri, method, request);
            ResponseWareResult result = Send(call);
            // By now HandleBody has stored the reply; body stays null if it was never called.
            body = call.ResponseBody;
            return result;
        }

        /// <summary>
        /// Wraps one instructor API request so that it goes through the same Send path as socket
        /// messages; both type and Uri are the request path.
        /// </summary>
        private class ApiCall : LorvoniaCommMessage
        {
            private readonly string _uri;
            private readonly string _method;
            private readonly object _request;

            public string ResponseBody;

            public ApiCall(string uri, string method, object request) : base(null)
            {
                _uri = uri;
                _method = method;
                _request = request;
            }

            public override string type { get { return _uri; } }
            public override string Uri { get { return _uri; } }
            public override string Method { get { return _method; } }
            public override bool CanHandleBody { get { return true; } }

            public override string GetMessageBody()
            {
                // No request means no body. Otherwise the request is serialized with the shared
                // instance's settings, which omit null fields.
                return _request == null ? null : JsonConvert.SerializeObject(_request, Formatting.None, GetInstance().jsonSettings);
            }

            public override void HandleBody(string body)
            {
                ResponseBody = body;
            }
        }

        #endregion

        #region Live session

        private void Atmosphere_ReceivedMessage(string data)
        {
            LorvoniaCommEvent message;
            try
            {
                message = JsonConvert.DeserializeObject<LorvoniaCommEvent>(data, responsewareJsonConverter, jsonDateConverter);
            }
            catch (Exception e)
            {
                // An unreadable message is logged with its text and dropped, so one bad message
                // does not stop handling of the ones after it.
                logger.Error(e, "Unreadable ResponseWare message: " + data);
                return;
            }
            // A JSON null deserializes to null and is ignored.
            if (message == null)
            {
                return;
            }

            switch (message.type)
            {
                // SOCKET_OPEN and SOCKET_DENIED tell the socket object whether it was accepted.
                case LorvoniaCommEvent.SOCKET_OPEN:
                    _atmosphere.SetConnectionResult(true);
                    break;
                case LorvoniaCommEvent.SOCKET_DENIED:
                    _atmosphere.SetConnectionResult(false);
                    break;
                case LorvoniaCommEvent.QUEUE_CLEAR:
                    _waitingForQueueClear = false;
                    break;
                case LorvoniaCommEvent.ACK:
                    // Each bundle is acknowledged by sending back its id and message count.
                    var bundle = (BundleAckEvent)message;
                    _atmosphere.SendMessage(JsonConvert.SerializeObject(new BundleAckMessage(bundle.id, bundle.numberOfMessages)));
                    break;
                case LorvoniaCommEvent.PARTICIPANT_CONNECTED:
                    var connected = (ParticipantConnectedMessage)message;
                    // The device is counted before the events are raised, so the handlers already
                    // see the new ParticipantCount.
                    lock (_participants) _participants.Add(connected.deviceId);
                    Raise(() => ParticipantConnected?.Invoke(connected));
                    // A first connection is also raised as a JOINED_SESSION participant event,
                    // carrying the device details that the other participant events lack.
                    Raise(() => ParticipantEventReceived?.Invoke(new RWParticipantEventInfo(RWParticipantEventInfo.JOINED_SESSION, connected.deviceId, connected.deviceType, connected.appVersion, connected.deviceOsVersion)));
                    break;
                case LorvoniaCommEvent.PARTICIPANT_JOIN_SESSION:
                case LorvoniaCommEvent.PARTICIPANT_LEFT_SESSION:
                case LorvoniaCommEvent.PARTICIPANT_DISCONNECT:
                case LorvoniaCommEvent.PARTICIPANT_LOST_FOCUS:
                case LorvoniaCommEvent.PARTICIPANT_GAINED_FOCUS:
                case LorvoniaCommEvent.PARTICIPANT_RECOVERY:
                    HandleParticipantEvent((ParticipantEventMessage)message);
                    break;
                case LorvoniaCommEvent.PARTICIPANT_RESPONSE:
                    var response = (ParticipantResponse)message;
                    // A point response takes precedence over text. Otherwise the texts are joined
                    // with no separator, so A and C give AC, and a missing list gives an empty
                    // string. Timestamps are the local time the message was received.
                    if (response.pointResponse != null)
                        Raise(() => PointResponseReceived?.Invoke(response.deviceId, response.pointResponse, DateTime.Now));
                    else
                        Raise(() => ResponseReceived?.Invoke(response.deviceId, string.Concat(response.responses ?? new List<string>()), DateTime.Now));
                    break;
                case LorvoniaCommEvent.PARTICIPANT_CLEAR_RESPONSE:
                    var clear = (ParticipantClearResponse)message;
                    Raise(() => ClearResponseReceived?.Invoke(clear.deviceId, DateTime.Now));
                    break;
            }
        }

        private void HandleParticipantEvent(ParticipantEventMessage message)
        {
            string eventType;
            switch (message.type)
            {
                case LorvoniaCommEvent.PARTICIPANT_JOIN_SESSION: eventType = RWParticipantEventInfo.REJOINED_SESSION; break;
                case LorvoniaCommEvent.PARTICIPANT_LOST_FOCUS: eventType = RWParticipantEventInfo.EXITED_APPLICATION; break;
                case LorvoniaCommEvent.PARTICIPANT_GAINED_FOCUS: eventType = RWParticipantEventInfo.REENTERED_APPLICATION; break;
                case LorvoniaCommEvent.PARTICIPANT_RECOVERY: eventType = RWParticipantEventInfo.RECOVERED_TEST; break;
                // PARTICIPANT_LEFT_SESSION and PARTICIPANT_DISCONNECT both end up here.
                default: eventType = RWParticipantEventInfo.LEFT_SESSION; break;
            }
            lock (_participants)
            {
                // Every other event adds the device, so a device missed after a reconnect is
                // counted again the next time it reports.
                if (eventType == RWParticipantEventInfo.LEFT_SESSION)
                    _participants.Remove(message.deviceId);
                else
                    _participants.Add(message.deviceId);
            }
            Raise(() => ParticipantEventReceived?.Invoke(new RWParticipantEventInfo(eventType, message.deviceId)));
        }

        /// <summary>
        /// A lost websocket is the end of the session when the service no longer lists it;
        /// otherwise the user is asked, and may reconnect.
        /// </summary>
        private void Atmosphere_LostConnection()
        {
            // A null id means the session was ended on purpose, so a socket that closes afterwards
            // is ignored.
            string sessionId = SessionId;
            if (sessionId == null)
            {
                return;
            }
            CurrentState = ResponseWareState.Not_Connected;
            // If the list cannot be fetched, the session is treated as ended.
            bool stillActive = GetActiveSessions().Success && ActiveSessions.Any(s => s.id == sessionId);
            if (!stillActive)
            {
                SessionId = null;
                Raise(() => SessionEnded?.Invoke(Translations.RWPollingClosedMessage));
                return;
            }

            bool retry = false;
            // Raised with wait, so the handler has set retry before it is read here.
            Raise(() => ConnectionLost?.Invoke(Translations.ResponseWareDisconnectMessage, out retry), wait: true);
            if (retry)
            {
                // The reconnect result is not checked; a failed reconnect leaves SessionId null
                // and the state Not_Connected.
                ReconnectSession(sessionId);
            }
            else
            {
                SessionId = null;
            }
        }

        private static void Raise(Action raise, bool wait = false)
        {
            // Without a context, handlers run on the caller's thread. With one, Send blocks until
            // the handler has run, and Post returns at once.
            if (_synchronizationContext == null)
                raise();
            else if (wait)
                _synchronizationContext.Send(_ => raise(), null);
            else
                _synchronizationContext.Post(_ => raise(), null);
        }

        #endregion
    }
}
