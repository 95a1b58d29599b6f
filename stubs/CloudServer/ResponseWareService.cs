// Stand-in for the ResponseWare service: live sessions, reserved session ids, polling and the display messages over
// HTTP under /responseware, and each session's presenter websocket (Atmosphere framing "<length>|<payload>"), with
// the calls a test or a person uses to make participants join, answer, clear and leave, and to end a session.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace CloudServer
{
    public partial class CloudServer
    {
        public const int ReservedSessionLimit = 10;

        public class LiveSession
        {
            public string id;
            public Account owner;
            public string courseId;
            public string pollingSessionId;
            public string state = "WAITING";
            public JObject question;
            public List<JObject> displays = new List<JObject>();
            public List<string> received = new List<string>();
            public Dictionary<string, JObject> participants = new Dictionary<string, JObject>();
            internal PresenterSocket socket;
        }

        private readonly Dictionary<string, LiveSession> liveSessions = new Dictionary<string, LiveSession>();
        private readonly Dictionary<string, Account> reservedIds = new Dictionary<string, Account>();
        private readonly Random random = new Random();

        public LiveSession Session(string id)
        {
            lock (sync) return liveSessions.TryGetValue(id, out var session) ? session : null;
        }

        private static Response RwError(string type)
        {
            return Response.Json(new JObject { ["type"] = type }.ToString(), 400);
        }

        private Response HandleResponseWare(Request request, Account account, string path, string body)
        {
            Match match;
            JObject json = string.IsNullOrEmpty(body) ? new JObject() : JObject.Parse(body);
            string id = (string)json["id"];
            switch (request.Method + " " + path)
            {
                case "POST /responseware/legacy/continueSession":
                    return Response.Json("{}");
                case "POST /responseware/legacy/sessionApi/create":
                    string name = (string)json["sessionName"];
                    if (name == null)
                    {
                        do name = random.Next(100000, 999999).ToString(); while (liveSessions.ContainsKey(name) || reservedIds.ContainsKey(name));
                    }
                    else if (!reservedIds.TryGetValue(name, out Account holder) || holder != account)
                    {
                        return RwError("SESSION_NOT_AVAILABLE");
                    }
                    if (liveSessions.ContainsKey(name))
                    {
                        return RwError("SESSION_IN_USE");
                    }
                    liveSessions[name] = new LiveSession { id = name, owner = account, courseId = (string)json["courseId"], pollingSessionId = (string)json["pollingSessionId"] };
                    return Response.Json(new JObject { ["sessionName"] = name, ["websocketUrl"] = BaseUrl + "/responseware/legacy/pollingPresenter/" + name }.ToString());
                case "POST /responseware/legacy/sessionApi/getParticipants":
                    LiveSession joined = OwnSession(id, account);
                    return joined == null ? RwError("SESSION_NOT_FOUND") : Response.Json(new JObject { ["participants"] = new JArray(joined.participants.Values) }.ToString());
                case "POST /responseware/legacy/sessionApi/end":
                    if (!liveSessions.TryGetValue(id ?? "", out LiveSession ended) || ended.owner != account)
                    {
                        return RwError("SESSION_NOT_FOUND");
                    }
                    liveSessions.Remove(id);
                    ended.socket?.Close();
                    return Response.Json("{}");
                case "GET /responseware/legacy/sessionApi/activeList":
                    return Response.Json(new JObject
                    {
                        ["sessions"] = new JArray(liveSessions.Values.Where(s => s.owner == account).Select(s => new JObject
                        {
                            ["id"] = s.id, ["currentState"] = s.state, ["isOrphaned"] = s.socket == null, ["cleanUpTime"] = DateTime.Now.AddHours(2),
                            ["apiVersion"] = "01", ["pollingSessionId"] = s.pollingSessionId
                        }))
                    }.ToString());
                case "GET /responseware/legacy/sessionOptions":
                    return Response.Json(new JObject { ["enforceRoster"] = false, ["displayQuestion"] = true, ["requireLogin"] = false, ["messagingMode"] = "DISABLED" }.ToString());
                case "GET /responseware/legacy/participantApi/reservedSessionIds":
                    return Response.Json(new JObject { ["ids"] = new JArray(reservedIds.Where(r => r.Value == account).Select(r => r.Key)) }.ToString());
                case "POST /responseware/legacy/participantApi/createReservedSessionId":
                    if (reservedIds.ContainsKey(id) || liveSessions.ContainsKey(id))
                    {
                        return RwError("SESSION_IN_USE");
                    }
                    if (reservedIds.Count(r => r.Value == account) >= ReservedSessionLimit)
                    {
                        return RwError("OVER_LIMIT_ERROR");
                    }
                    reservedIds[id] = account;
                    return Response.Json("{}");
                case "POST /responseware/legacy/participantApi/removeReservedSessionId":
                    if (!reservedIds.TryGetValue(id, out Account owner) || owner != account)
                    {
                        return RwError("SESSION_NOT_FOUND");
                    }
                    reservedIds.Remove(id);
                    if (account.defaultSession == id) account.defaultSession = null;
                    return Response.Json("{}");
                case "GET /responseware/legacy/participantApi/getDefaultReservedSession":
                    return Response.Json(new JObject { ["id"] = account.defaultSession }.ToString());
                case "POST /responseware/legacy/participantApi/setDefaultReservedSession":
                    if (!reservedIds.TryGetValue(id, out Account reserver) || reserver != account)
                    {
                        return RwError("SESSION_NOT_FOUND");
                    }
                    account.defaultSession = id;
                    return Response.Json("{}");
                case "POST /responseware/legacy/participantApi/clearDefaultReservedSession":
                    account.defaultSession = null;
                    return Response.Json("{}");
            }

            if ((match = Regex.Match(path, "^/responseware/instructor-polling/session/([^/]+)/presentation/polling$")).Success)
            {
                LiveSession session = OwnSession(match.Groups[1].Value, account);
                if (session == null)
                {
                    return RwError("SESSION_NOT_FOUND");
                }
                if (request.Method == "GET")
                {
                    return Response.Json(new JObject { ["id"] = session.question?["id"] }.ToString());
                }
                if (request.Method == "PUT")
                {
                    session.question = (JObject)json["question"];
                    session.state = (string)session.question["type"] == "INFO_SLIDE" ? "PRESENTING" : "POLLING";
                    if (session.state == "POLLING" && session.pollingSessionId != null)
                    {
                        KeepResultQuestion(session.pollingSessionId, session.question);
                    }
                    return Response.Json("{}");
                }
            }
            if ((match = Regex.Match(path, "^/responseware/legacy/(sessionApi|messageApi)/([A-Za-z]+)$")).Success && request.Method == "POST")
            {
                LiveSession session = OwnSession(id, account);
                if (session == null)
                {
                    return RwError("SESSION_NOT_FOUND");
                }
                string action = match.Groups[2].Value;
                if ((action == "review" || action == "pollingClosed") && session.state != "POLLING")
                {
                    return RwError("POLLING_CLOSED");
                }
                if (action == "review" || action == "pollingClosed") session.state = "REVIEW";
                if (action == "waiting" || action == "reset" || action == "pollingClosed") session.state = "WAITING";
                json["action"] = action;
                session.displays.Add(json);
                return Response.Json("{}");
            }
            return null;
        }

        // The service keeps each polled question in the results session the live session was created with, in the
        // results service's form; polled again, it takes the place of the one kept before
        private void KeepResultQuestion(string resultsSessionId, JObject polled)
        {
            var kept = new JObject { ["id"] = polled["id"], ["points"] = polled["points"] };
            switch ((string)polled["type"])
            {
                case "MULTIPLE_CHOICE":
                    kept["type"] = "multipleChoice";
                    kept["answers"] = new JArray(polled["answers"].Select((answer, i) => new JObject { ["id"] = i.ToString(), ["text"] = answer["text"], ["isCorrect"] = answer["correctAnswer"] }));
                    break;
                case "HOT_SPOT":
                    kept["type"] = "hotspot";
                    kept["correctAnswerRectangles"] = polled["correctAnswerRectangles"];
                    break;
                default:
                    bool numeric = (string)polled["responseType"] == "NUMERIC";
                    kept["type"] = numeric ? "numeric" : "shortAnswer";
                    kept[numeric ? "correctValue" : "keywords"] = polled[numeric ? "correctValue" : "keywords"];
                    break;
            }
            resultQuestions.TryGetValue(resultsSessionId, out List<JObject> questions);
            questions?.RemoveAll(question => (string)question["id"] == (string)kept["id"]);
            AddResultQuestion(resultsSessionId, kept);
        }

        private LiveSession OwnSession(string id, Account account)
        {
            return id != null && liveSessions.TryGetValue(id, out var session) && session.owner == account ? session : null;
        }

        // The presenter's websocket: upgraded by hand, as the framework's listener can't
        private Response UpgradePresenter(Request request, string sessionId)
        {
            Account account = SignedIn(request);
            LiveSession session;
            lock (sync) session = OwnSession(sessionId, account);
            if (session == null || request.Header("Sec-WebSocket-Key") == null)
            {
                return Response.Error(account == null ? 401 : 404, "no such session");
            }
            string accept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(request.Header("Sec-WebSocket-Key") + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
            byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
            request.Stream.Write(head, 0, head.Length);
            var socket = new PresenterSocket(request.Stream, session);
            lock (sync)
            {
                session.socket?.Close();
                session.socket = socket;
            }
            // The Atmosphere handshake (tracking id, heartbeat interval), then the session's answer
            socket.SendFramed(Guid.NewGuid() + "|60000|X|", new JObject { ["type"] = "SOCKET_OPEN" }.ToString());
            return new Response { Upgraded = true };
        }

        #region What participants and the service do

        private void SendEvents(string sessionId, params JObject[] events)
        {
            LiveSession session = Session(sessionId);
            if (session?.socket == null)
            {
                throw new InvalidOperationException("session " + sessionId + " has no presenter connected");
            }
            session.socket.SendFramed(events.Select(e => e.ToString(Newtonsoft.Json.Formatting.None)).ToArray());
        }

        public void ParticipantJoins(string sessionId, string deviceId, string firstName = null, string lastName = null)
        {
            var fields = new JArray();
            if (firstName != null) fields.Add(new JObject { ["name"] = "FIRST_NAME", ["value"] = firstName });
            if (lastName != null) fields.Add(new JObject { ["name"] = "LAST_NAME", ["value"] = lastName });
            var connected = new JObject
            {
                ["type"] = "PARTICIPANT_CONNECTED_TO_SESSION", ["deviceId"] = deviceId, ["timeStamp"] = DateTime.Now,
                ["deviceType"] = "WEB", ["deviceOsVersion"] = "1", ["appVersion"] = "1", ["fields"] = fields
            };
            lock (sync) Session(sessionId).participants[deviceId] = connected;
            SendEvents(sessionId, connected);
        }

        // Responses come as a bundle that the presenter acknowledges
        public void ParticipantAnswers(string sessionId, string deviceId, params string[] responses)
        {
            SendBundle(sessionId, new JObject { ["type"] = "RESPONSE", ["deviceId"] = deviceId, ["elapsedTime"] = 1.5, ["responses"] = new JArray(responses) });
        }

        public void ParticipantPoints(string sessionId, string deviceId, double x, double y)
        {
            SendBundle(sessionId, new JObject { ["type"] = "RESPONSE", ["deviceId"] = deviceId, ["elapsedTime"] = 1.5, ["pointResponse"] = new JObject { ["x"] = x, ["y"] = y } });
        }

        public void ParticipantClears(string sessionId, string deviceId)
        {
            SendBundle(sessionId, new JObject { ["type"] = "RESPONSE_CLEAR", ["deviceId"] = deviceId, ["elapsedTime"] = 2.0 });
        }

        public void ParticipantLeaves(string sessionId, string deviceId)
        {
            lock (sync) Session(sessionId).participants.Remove(deviceId);
            SendEvents(sessionId, new JObject { ["type"] = "PARTICIPANT_LEFT_SESSION", ["deviceId"] = deviceId, ["timeStamp"] = DateTime.Now });
        }

        private void SendBundle(string sessionId, JObject message)
        {
            SendEvents(sessionId, message, new JObject { ["type"] = "ACK", ["id"] = Guid.NewGuid().ToString("N"), ["numberOfMessages"] = 1 });
        }

        // Text as it is, in one websocket frame (the Atmosphere framing is the caller's)
        public void SendRaw(string sessionId, string text)
        {
            Session(sessionId).socket.SendFrame(0x1, Encoding.UTF8.GetBytes(text));
        }

        // The connection drops; the session stays and can be reclaimed
        public void DropConnection(string sessionId)
        {
            Session(sessionId)?.socket?.Close();
        }

        // The service ends the session
        public void EndSession(string sessionId)
        {
            LiveSession session;
            lock (sync)
            {
                if (!liveSessions.TryGetValue(sessionId, out session)) return;
                liveSessions.Remove(sessionId);
            }
            session.socket?.Close();
        }

        #endregion

        internal class PresenterSocket
        {
            private readonly Stream stream;
            private readonly LiveSession session;
            private readonly object writeLock = new object();
            private bool closed;

            public PresenterSocket(Stream stream, LiveSession session)
            {
                this.stream = stream;
                this.session = session;
                new System.Threading.Thread(Read) { IsBackground = true }.Start();
            }

            // Several Atmosphere messages in one websocket frame
            public void SendFramed(params string[] messages)
            {
                SendFrame(0x1, Encoding.UTF8.GetBytes(string.Concat(messages.Select(m => m.Length + "|" + m))));
            }

            public void SendFrame(byte opcode, byte[] payload)
            {
                var frame = new MemoryStream();
                frame.WriteByte((byte)(0x80 | opcode));
                if (payload.Length < 126)
                {
                    frame.WriteByte((byte)payload.Length);
                }
                else if (payload.Length <= ushort.MaxValue)
                {
                    frame.WriteByte(126);
                    frame.WriteByte((byte)(payload.Length >> 8));
                    frame.WriteByte((byte)payload.Length);
                }
                else
                {
                    frame.WriteByte(127);
                    for (int shift = 56; shift >= 0; shift -= 8) frame.WriteByte((byte)((long)payload.Length >> shift));
                }
                frame.Write(payload, 0, payload.Length);
                lock (writeLock)
                {
                    if (closed) return;
                    stream.Write(frame.ToArray(), 0, (int)frame.Length);
                }
            }

            public void Close()
            {
                try
                {
                    SendFrame(0x8, new byte[0]);
                }
                catch (Exception)
                {
                }
                lock (writeLock) closed = true;
                stream.Close();
                // The session is orphaned until a presenter connects again
                if (session.socket == this) session.socket = null;
            }

            private void Read()
            {
                try
                {
                    while (true)
                    {
                        int first = stream.ReadByte(), second = stream.ReadByte();
                        if (first < 0 || second < 0) break;
                        long length = second & 0x7f;
                        if (length == 126) length = (stream.ReadByte() << 8) | stream.ReadByte();
                        else if (length == 127) { length = 0; for (int i = 0; i < 8; i++) length = (length << 8) | (uint)stream.ReadByte(); }
                        byte[] mask = new byte[4];
                        if ((second & 0x80) != 0) ReadExactly(mask);
                        byte[] payload = new byte[length];
                        ReadExactly(payload);
                        for (int i = 0; i < payload.Length; i++) payload[i] ^= mask[i % 4];
                        // Frames are taken one at a time, so a continuation frame (opcode 0x0) is
                        // dropped and a fragmented text message keeps only its first part, unlike
                        // an RFC 6455 endpoint, which joins the fragments into one message.
                        switch (first & 0x0f)
                        {
                            case 0x1:
                                lock (session.received) session.received.Add(Encoding.UTF8.GetString(payload));
                                break;
                            case 0x8:
                                Close();
                                return;
                            case 0x9:
                                SendFrame(0xA, payload);
                                break;
                        }
                    }
                }
                catch (Exception)
                {
                }
                lock (writeLock) closed = true;
                if (session.socket == this) session.socket = null;
            }

            private void ReadExactly(byte[] buffer)
            {
                for (int read = 0; read < buffer.Length;)
                {
                    int n = stream.Read(buffer, read, buffer.Length - read);
                    if (n == 0) throw new EndOfStreamException();
                    read += n;
                }
            }
        }
    }
}
