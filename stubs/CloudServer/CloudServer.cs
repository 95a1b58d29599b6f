// Stand-in for the web services the program calls, on one loopback port with in-memory state: the regions list, the
// account service (sign-in for the LanbeRoin stand-in, session, user, signed URLs), the gateway (content upload,
// results, roster, user settings) and analytics. It checks the headers the client sends (Api-Version, Application-Id,
// the date-salted Application-Secret) and gzip bodies against their hash. It grants no licence.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudServer
{
    public partial class CloudServer : HttpHost
    {
        public class Account
        {
            public string id = Guid.NewGuid().ToString();
            public string email;
            public string password;
            public string firstName;
            public string lastName;
            public string organization;
            public string marketType;
            public string role = "INSTRUCTOR";
            public bool hasSSO;
            public string settings;
            public string defaultSession;
            public JArray lmses = new JArray();
            public Dictionary<string, JObject> lmsParticipants = new Dictionary<string, JObject>();
            public List<JObject> participantLists = new List<JObject>();
            public Dictionary<string, JObject> keySets = new Dictionary<string, JObject>();
            public string originalKeySet;
            public string defaultKeySet;
            public List<JObject> courses = new List<JObject>();
            public Dictionary<string, JObject> resultsSessions = new Dictionary<string, JObject>();
        }

        private class UploadedFile
        {
            public string hash;
            public int contentLength;
            public byte[] data;
        }

        private readonly object sync = new object();
        private readonly List<Account> accounts = new List<Account>();
        private readonly Dictionary<string, Account> sessions = new Dictionary<string, Account>();
        private readonly Dictionary<string, UploadedFile> files = new Dictionary<string, UploadedFile>();
        // Polled questions of each results session, as the results service keeps them
        private readonly Dictionary<string, List<JObject>> resultQuestions = new Dictionary<string, List<JObject>>();

        public List<JToken> Analytics { get; } = new List<JToken>();
        public int CoursePageSize = 25;

        public CloudServer(int port = 0) : base(port) { }

        public static void Main(string[] args)
        {
            using (var server = new CloudServer(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                server.AddAccount(args.Length > 2 ? args[1] : "teacher@example.org", args.Length > 2 ? args[2] : "password", "Terry", "Teacher", "Example College", "HIGHER_EDUCATION");
                Console.WriteLine("CloudServer listening on " + server.BaseUrl);
                Console.WriteLine("regions: " + server.BaseUrl + "   account: " + server.BaseUrl + "/account");
                Console.WriteLine("participants: join|answer|point|clear|leave SESSION DEVICE [answers | x y], drop|end SESSION");
                string line;
                while ((line = Console.ReadLine()) != null)
                {
                    string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                    try
                    {
                        switch (words.Length > 1 ? words[0] : "")
                        {
                            case "join": server.ParticipantJoins(words[1], words[2]); break;
                            case "answer": server.ParticipantAnswers(words[1], words[2], words.Skip(3).ToArray()); break;
                            case "point": server.ParticipantPoints(words[1], words[2], double.Parse(words[3]), double.Parse(words[4])); break;
                            case "clear": server.ParticipantClears(words[1], words[2]); break;
                            case "leave": server.ParticipantLeaves(words[1], words[2]); break;
                            case "drop": server.DropConnection(words[1]); break;
                            case "end": server.EndSession(words[1]); break;
                            default: Console.WriteLine("?"); break;
                        }
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine(e.Message);
                    }
                }
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public Account AddAccount(string email, string password, string firstName, string lastName, string organization, string marketType)
        {
            var account = new Account { email = email, password = password, firstName = firstName, lastName = lastName, organization = organization, marketType = marketType };
            account.originalKeySet = AddKeySet(account);
            account.defaultKeySet = AddKeySet(account);
            lock (sync) accounts.Add(account);
            return account;
        }

        public string AddKeySet(Account account)
        {
            var keySet = new JObject { ["id"] = Guid.NewGuid(), ["key"] = Guid.NewGuid(), ["vector"] = Guid.NewGuid() };
            lock (sync) account.keySets[(string)keySet["id"]] = keySet;
            return (string)keySet["id"];
        }

        public void AddResultQuestion(string resultsSessionId, JObject question)
        {
            lock (sync)
            {
                if (!resultQuestions.ContainsKey(resultsSessionId)) resultQuestions[resultsSessionId] = new List<JObject>();
                resultQuestions[resultsSessionId].Add(question);
            }
        }

        public JObject ResultQuestion(string resultsSessionId, string questionId)
        {
            lock (sync) return resultQuestions.TryGetValue(resultsSessionId, out var list) ? list.FirstOrDefault(q => (string)q["id"] == questionId) : null;
        }

        private static string Sha256(byte[] data)
        {
            return string.Concat(SHA256.Create().ComputeHash(data).Select(b => b.ToString("x2")));
        }

        // The application headers every ApiRequestHandler request carries; returns the body, unzipped, or an error
        private static Response CheckClient(Request request, out string body)
        {
            body = null;
            string appId = request.Header("Application-Id");
            if (request.Header("Api-Version") == null || appId == null)
            {
                return Response.Error(400, "Api-Version and Application-Id are required");
            }
            if (request.Header("Application-Secret") != Sha256(Encoding.UTF8.GetBytes(appId + DateTime.Now.ToString("MM\\-dd\\-yyyy"))))
            {
                return Response.Error(401, "Application-Secret does not match");
            }
            byte[] raw = request.Body;
            if (string.Equals(request.Header("Content-Encoding"), "gzip", StringComparison.OrdinalIgnoreCase))
            {
                // ResponseWare's client sends no hash of its bodies
                if (!request.Path.StartsWith("/responseware/") && request.Header("hash") != Sha256(raw))
                {
                    return Response.Error(400, "hash does not match the body");
                }
                using (var unzip = new GZipStream(new MemoryStream(raw), CompressionMode.Decompress))
                using (var plain = new MemoryStream())
                {
                    unzip.CopyTo(plain);
                    raw = plain.ToArray();
                }
            }
            body = Encoding.UTF8.GetString(raw);
            return null;
        }

        private Account SignedIn(Request request)
        {
            string token = request.Cookie("A_T");
            lock (sync) return token != null && sessions.TryGetValue(token, out var account) ? account : null;
        }

        protected override Response Handle(Request request)
        {
            string path = request.Path;
            string body = null;
            Response refused;

            // Upload targets are plain PUTs (no application headers), like a storage service's signed URL
            Match file = Regex.Match(path, "^/api/content/files/([^/]+)(/data)?$");
            if (file.Success && path != "/api/content/files/upload")
            {
                return HandleFile(request, file.Groups[1].Value, file.Groups[2].Success);
            }
            if (path == "/account/authenticateApi/login" && request.Method == "POST")
            {
                return Login(JObject.Parse(Encoding.UTF8.GetString(request.Body)));
            }
            // The content address serves the files of the folder cdn/ beside the stand-in, as a plain web server
            if (path.StartsWith("/cdn/") && request.Method == "GET")
            {
                string content = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cdn", path.Substring(5));
                return !path.Contains("..") && File.Exists(content)
                    ? new Response { ContentType = "application/octet-stream", Body = File.ReadAllBytes(content) } : Response.Error(404, "no such file");
            }
            Match presenter = Regex.Match(path, "^/responseware/legacy/pollingPresenter/([^/]+)$");
            if (presenter.Success)
            {
                return UpgradePresenter(request, presenter.Groups[1].Value);
            }
            if ((refused = CheckClient(request, out body)) != null)
            {
                return refused;
            }
            if (path == "/api/region" && request.Method == "GET")
            {
                return Regions();
            }
            if (path == "/analytics" && request.Method == "POST")
            {
                lock (sync) Analytics.Add(JToken.Parse(body));
                return Response.Json("{}");
            }

            Account account = SignedIn(request);
            if (account == null)
            {
                return Response.Error(401, "not signed in");
            }
            lock (sync)
            {
                return HandleAccount(request, account, path, body) ?? HandleGateway(request, account, path, body) ?? HandleResponseWare(request, account, path, body)
                    ?? Response.Error(404, "no such route: " + request.Method + " " + path);
            }
        }

        private Response Regions()
        {
            var urls = new JArray();
            foreach (var url in new Dictionary<string, string>
            {
                ["LORVONIA_ACCOUNT"] = "/account", ["ROSTER"] = "/account", ["RESPONSEWARE"] = "/responseware", ["ANALYTICS"] = "/analytics",
                ["GRADEBOOK"] = "/gradebook", ["GLOBAL_JALRATIX"] = "/api", ["POLLING"] = "/instructor/", ["POLLING_SERVER"] = "/polling/", ["CDN_CONTENT"] = "/cdn/"
            })
            {
                urls.Add(new JObject { ["type"] = url.Key, ["url"] = BaseUrl + url.Value });
            }
            var region = new JObject { ["id"] = "local", ["displayName"] = "This machine", ["urls"] = urls };
            return Response.Json(new JObject { ["regions"] = new JArray(region) }.ToString());
        }

        private Response Login(JObject credentials)
        {
            Account account;
            lock (sync) account = accounts.FirstOrDefault(a => a.email == (string)credentials["email"] && a.password == (string)credentials["password"]);
            if (account == null)
            {
                return Response.Error(401, "wrong email or password");
            }
            string token = Guid.NewGuid().ToString("N");
            lock (sync) sessions[token] = account;
            var response = Response.Json(new JObject { ["id"] = account.id }.ToString());
            response.Cookies.Add("A_T=" + token + "; Path=/");
            response.Cookies.Add("I_T=" + account.id + "; Path=/");
            return response;
        }

        private Response HandleAccount(Request request, Account account, string path, string body)
        {
            switch (request.Method + " " + path)
            {
                case "POST /account/authenticateApi/continueSession":
                    return Response.Json("{}");
                case "GET /account/users/":
                    return Response.Json(new JObject
                    {
                        ["id"] = account.id, ["email"] = account.email, ["firstName"] = account.firstName, ["lastName"] = account.lastName,
                        ["marketType"] = account.marketType, ["role"] = account.role, ["lmses"] = new JArray(),
                        ["organization"] = new JObject { ["id"] = "org-1", ["name"] = account.organization, ["hasSSO"] = account.hasSSO },
                        ["licenses"] = new JArray()
                    }.ToString());
                case "GET /account/organizations/org-1/lmses":
                    return Response.Json(new JObject { ["lmses"] = account.lmses }.ToString());
                case "GET /account/users/secret/":
                    return Response.Json(account.keySets[request.Query.ContainsKey("requireOriginal") ? account.originalKeySet : account.defaultKeySet].ToString());
                case "POST /account/participantListApi/list":
                    return Response.Json(new JObject { ["participantLists"] = new JArray(account.participantLists.Select(l => new JObject { ["id"] = l["id"], ["name"] = l["name"] })) }.ToString());
                case "POST /account/participantApi/list":
                    JObject list = account.participantLists.FirstOrDefault(l => (string)l["id"] == (string)JObject.Parse(body)["participantListId"]);
                    if (list == null) return Response.Error(404, "no such participant list");
                    return Response.Json(request.Header("Api-Version") == "02" ? list.ToString() : new JObject { ["participants"] = list["participants"] }.ToString());
                case "POST /account/userApi/getLms":
                    var wanted = JObject.Parse(body)["ids"].Select(id => (string)id);
                    return Response.Json(new JObject { ["participants"] = new JArray(wanted.Where(account.lmsParticipants.ContainsKey).Select(id => account.lmsParticipants[id])) }.ToString());
                case "POST /account/authenticateApi/request":
                    string callback = (string)JObject.Parse(body)["callback"];
                    return Response.Json(new JObject { ["callback"] = BaseUrl + "/account/authenticateApi/redirect?token=" + Guid.NewGuid().ToString("N") + "&callback=" + Uri.EscapeDataString(callback) }.ToString());
            }
            Match keySet = Regex.Match(path, "^/account/users/secret/([0-9a-fA-F-]+)$");
            if (request.Method == "GET" && keySet.Success)
            {
                string id = Guid.Parse(keySet.Groups[1].Value).ToString();
                return account.keySets.ContainsKey(id) ? Response.Json(account.keySets[id].ToString()) : Response.Error(404, "no such key set");
            }
            return null;
        }

        private Response HandleGateway(Request request, Account account, string path, string body)
        {
            Match match;
            if (request.Method == "POST" && path == "/api/content/files/upload")
            {
                JObject upload = JObject.Parse(body);
                string id = Guid.NewGuid().ToString("N");
                files[id] = new UploadedFile { hash = (string)upload["hash"], contentLength = (int)upload["contentLength"] };
                return Response.Json(new JObject { ["fileId"] = id, ["downloadUrl"] = BaseUrl + "/api/content/files/" + id, ["uploadUrl"] = BaseUrl + "/api/content/files/" + id + "/data" }.ToString());
            }
            if (request.Method == "GET" && (match = Regex.Match(path, "^/api/results/sessions/([^/]+)/questions$")).Success)
            {
                JObject question = ResultQuestion(match.Groups[1].Value, request.Query.TryGetValue("questionId", out var qid) ? qid : null);
                return question == null ? Response.Error(404, "no such question") : Response.Json(new JObject { ["questions"] = new JArray(question) }.ToString());
            }
            if (request.Method == "GET" && (match = Regex.Match(path, "^/api/results/sessions/([^/]+)/reports/responses$")).Success)
            {
                return resultQuestions.TryGetValue(match.Groups[1].Value, out var all) ? Response.Json(new JObject { ["questions"] = new JArray(all) }.ToString()) : Response.Error(404, "no such session");
            }
            if (request.Method == "PUT" && (match = Regex.Match(path, "^/api/results/sessions/([^/]+)/questions/(multipleChoice|numeric|shortAnswer|hotspot)/([^/]+)$")).Success)
            {
                JObject stored = ResultQuestion(match.Groups[1].Value, match.Groups[3].Value);
                JObject edited = JObject.Parse(body);
                if (stored == null || (string)stored["type"] != match.Groups[2].Value || (string)edited["id"] != match.Groups[3].Value)
                {
                    return Response.Error(404, "no such " + match.Groups[2].Value + " question");
                }
                resultQuestions[match.Groups[1].Value][resultQuestions[match.Groups[1].Value].IndexOf(stored)] = edited;
                return Response.Json("{}");
            }
            if (path == "/api/results/sessions" && request.Method == "POST")
            {
                var session = new JObject { ["id"] = Guid.NewGuid().ToString("N"), ["name"] = JObject.Parse(body)["name"] };
                account.resultsSessions[(string)session["id"]] = session;
                return Response.Json(session.ToString());
            }
            if ((match = Regex.Match(path, "^/api/results/sessions/([^/]+)$")).Success && (request.Method == "PUT" || request.Method == "DELETE"))
            {
                if (!account.resultsSessions.ContainsKey(match.Groups[1].Value))
                {
                    return Response.Error(404, "no such results session");
                }
                if (request.Method == "DELETE")
                    account.resultsSessions.Remove(match.Groups[1].Value);
                else
                    account.resultsSessions[match.Groups[1].Value]["name"] = JObject.Parse(body)["name"];
                return Response.Json("{}");
            }
            if (path == "/api/roster/courses" && request.Method == "GET")
            {
                int offset = request.Query.TryGetValue("offset", out var o) ? int.Parse(o) : 0;
                return Response.Json(new JObject
                {
                    ["courses"] = new JArray(account.courses.Skip(offset).Take(CoursePageSize)),
                    ["paginginfo"] = new JObject { ["maxResults"] = account.courses.Count }
                }.ToString());
            }
            if (path == "/api/roster/courses" && request.Method == "POST")
            {
                var course = new JObject { ["id"] = Guid.NewGuid().ToString("N"), ["name"] = JObject.Parse(body)["name"] };
                account.courses.Add(course);
                return Response.Json(course.ToString());
            }
            if (path == "/api/settings/user" && request.Method == "GET")
            {
                return account.settings == null ? Response.Error(404, "no settings saved") : Response.Json(account.settings);
            }
            if (path == "/api/settings/user" && request.Method == "PUT")
            {
                JToken.Parse(body);
                account.settings = body;
                return Response.Json("{}");
            }
            return null;
        }

        private Response HandleFile(Request request, string id, bool data)
        {
            lock (sync)
            {
                if (!files.TryGetValue(id, out UploadedFile file))
                {
                    return Response.Error(404, "no such file");
                }
                if (data && request.Method == "PUT")
                {
                    if (request.Body.Length != file.contentLength || Sha256(request.Body) != file.hash)
                    {
                        return Response.Error(400, "the bytes do not match the announced hash and length");
                    }
                    file.data = request.Body;
                    return Response.Json("{}");
                }
                if (!data && request.Method == "GET" && file.data != null)
                {
                    return new Response { ContentType = "image/jpeg", Body = file.data };
                }
                return Response.Error(404, "no such file");
            }
        }
    }
}
