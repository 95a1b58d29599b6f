/*
 * Checks the client's service calls against the in-process CloudServer: refused sign-in, starting
 * and ending sessions, polling each question kind through results and clearing, reserved and
 * orphaned sessions, and session options. Sign-in cookies are fetched once per class and passed to
 * Authenticate before every test. A second class points the client at a ScriptedHost, which
 * records each request and answers it from a queue of scripted responses, or with an empty JSON
 * object when the queue is empty. With it, tests check request headers, cookies and gzip bodies,
 * how error answers map to ErrorCodes, and how often a 502 is retried.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using ResponseWare;

namespace UnitTest.ResponseWare
{
	[TestClass]
	public class ResponseWareServerTests
	{
		private static CloudServer.CloudServer server;
		/// <summary>
		/// Taken once at class setup; every test authenticates rw with these same cookies.
		/// </summary>
		private static List<Cookie> cookies;
		private static ResponseWareServer rw = ResponseWareServer.GetInstance();

		[ClassInitialize]
		public static void StartServices(TestContext context)
		{
			server = new CloudServer.CloudServer();
			server.AddAccount("presenter@example.org", "pw", "Pat", "Presenter", "Example College", "HIGHER_EDUCATION");
			var login = (HttpWebRequest)WebRequest.Create(server.BaseUrl + "/account/authenticateApi/login");
			login.Method = "POST";
			// Needed so the login response's cookies are collected.
			login.CookieContainer = new CookieContainer();
			byte[] body = Encoding.UTF8.GetBytes("{\"email\":\"presenter@example.org\",\"password\":\"pw\"}");
			using (var stream = login.GetRequestStream()) stream.Write(body, 0, body.Length);
			// A failed login throws here, failing the whole class setup.
			using (var response = (HttpWebResponse)login.GetResponse()) cookies = response.Cookies.Cast<Cookie>().ToList();
		}

		[ClassCleanup]
		public static void StopServices()
		{
			server.Dispose();
		}

		[TestInitialize]
		public void SignIn()
		{
			rw.SetURL(server.BaseUrl + "/responseware", null);
			Assert.IsTrue(rw.Authenticate(cookies).Success);
		}

		[TestCleanup]
		public void EndSession()
		{
			// Tests that log out or lose the connection leave nothing to destroy.
			if (rw.IsConnected) rw.DestroySession(null);
		}

		/// <summary>
		/// Polls every 20 ms until the condition holds or 10 s pass; Assert.Fail throws, which ends
		/// the loop.
		/// </summary>
		private static void WaitFor(Func<bool> condition, string what)
		{
			DateTime end = DateTime.Now.AddSeconds(10);
			while (!condition())
			{
				if (DateTime.Now > end) Assert.Fail("Timed out waiting for " + what);
				Thread.Sleep(20);
			}
		}

		[TestMethod]
		public void Authenticate_WithCookiesTheServiceRefuses_IsUnauthorized()
		{
			// The service does not know this cookie value, so Authenticate reports UNAUTHORIZED.
			// SignIn authenticates again before the next test.
			var refused = rw.Authenticate(new List<Cookie> { new Cookie("A_T", "stale") });
			Assert.IsFalse(refused.Success);
			Assert.AreEqual(ErrorCodes.UNAUTHORIZED, refused.Failure);
		}

		[TestMethod]
		public void Session_StartsForACourse_AndEndsWithLogout()
		{
			// The second and third arguments reach the server as the session's pollingSessionId
			// and courseId, as checked below.
			var generated = rw.GenerateSession(null, "results-1", "course-9", true, false);
			// On failure the message shows which error code came back.
			Assert.IsTrue(generated.Success, generated.Failure.ToString());
			Assert.IsTrue(rw.IsConnected);
			Assert.AreEqual("course-9", rw.CourseId);
			Assert.AreEqual(ResponseWareServer.ResponseWareState.Connected_no_slide, rw.CurrentState);
			var live = server.Session(rw.SessionId);
			Assert.AreEqual("course-9", live.courseId);
			Assert.AreEqual("results-1", live.pollingSessionId);

			string id = rw.SessionId;
			// Logging out ends the session on the service too, so the server no longer has it.
			rw.Logout();
			Assert.IsFalse(rw.IsConnected);
			Assert.IsNull(server.Session(id));
		}

		[TestMethod]
		public void Polling_EachKindOfQuestion_ThenResultsCorrectAnswerAndClear()
		{
			Assert.IsTrue(rw.GenerateSession(null, null, null, false, false).Success);
			var live = server.Session(rw.SessionId);
			// One slide of each question kind. Each StartPolling replaces the server's current
			// question, so after the loop the hotspot question is the one left, which the
			// hotspotFileId check relies on.
			var slides = new RWBaseSlide[]
			{
				new RWMultipleChoiceQuestion { id = "q-mc", text = "Pick", answers = { new RWAnswer { displayValue = "A", transmitValue = "1", text = "Red", correctAnswer = true } } },
				new RWTextQuestion { id = "q-text", text = "Word?", keywords = new List<string> { "sun" } },
				new RWTextQuestion { id = "q-num", text = "How many?", responseType = RWTextQuestion.NUMERIC, correctValue = new CorrectValue { min = 1, max = 3 } },
				new RWHotSpotQuestion { id = "q-spot", text = "Where?", hotspotFileId = "file-1" },
			};
			foreach (var slide in slides)
			{
				Assert.IsTrue(rw.StartPolling(slide).Success, slide.id);
				Assert.AreEqual(ResponseWareServer.ResponseWareState.Polling_Open, rw.CurrentState);
				// The slide's type string is what the question sent to the service carries.
				Assert.AreEqual(slide.type, (string)live.question["type"]);
				Assert.AreEqual(slide.id, rw.CurrentQuestionId);
			}
			Assert.AreEqual("file-1", (string)live.question["hotspotFileId"]);

			Assert.IsTrue(rw.EndPolling(false).Success);
			Assert.AreEqual(ResponseWareServer.ResponseWareState.Polling_Closed, rw.CurrentState);
			var results = new RWResults();
			// One count value and one percent value. The display keeps their order: count 4 at
			// index 0, percent 0.25 at index 1.
			results.Values.Add(RWChartDataValue.MakeCount(4, 255, 0, 0, "A"));
			results.Values.Add(RWChartDataValue.MakePercent(0.25, 0, 0, 255, "B"));
			Assert.IsTrue(rw.ShowResults(results).Success);
			Assert.IsTrue(rw.ShowCorrectAnswer(new RWCorrectAnswerInfo("A")).Success);
			// Clearing the display returns the state to Connected_no_slide.
			Assert.IsTrue(rw.ClearDisplay("Thanks").Success);
			Assert.AreEqual(ResponseWareServer.ResponseWareState.Connected_no_slide, rw.CurrentState);

			// live.displays gains one entry per call from EndPolling on: closing the poll, then
			// results, correct answer and the waiting message, in call order.
			CollectionAssert.AreEqual(new[] { "review", "reviewResults", "reviewCorrectAnswer", "waiting" }, live.displays.Select(d => (string)d["action"]).ToArray());
			var values = (JArray)live.displays[1]["values"];
			Assert.AreEqual(4, (int)values[0]["count"]);
			Assert.AreEqual(0.25, (double)values[1]["percent"]);
			Assert.AreEqual("A", (string)live.displays[2]["correctAnswerList"][0]);
			Assert.AreEqual("Thanks", (string)live.displays[3]["message"]);

			// A base slide asks no question, so the state is Polling rather than Polling_Open.
			Assert.IsTrue(rw.StartPolling(new RWBaseSlide { id = "info", text = "Break" }).Success);
			Assert.AreEqual(ResponseWareServer.ResponseWareState.Polling, rw.CurrentState);
			Assert.IsTrue(rw.EndPolling(true).Success, "closing an info slide, which takes no responses, still clears the devices");
		}

		[TestMethod]
		public void ReservedSessions_AreListedDefaultedAndDeleted_UpToTheLimit()
		{
			// GetReservedSessions refreshes both ReservedSessions and DefaultSession from the
			// service.
			Assert.IsTrue(rw.CreateReservedSession("ROOM101").Success);
			Assert.IsTrue(rw.SetDefaultSession("ROOM101").Success);
			rw.GetReservedSessions();
			CollectionAssert.Contains(rw.ReservedSessions, "ROOM101");
			Assert.AreEqual("ROOM101", rw.DefaultSession);

			// Generating with a reserved id uses that id as the session id.
			Assert.IsTrue(rw.GenerateSession("ROOM101", null, null, false, false).Success);
			Assert.AreEqual("ROOM101", rw.SessionId);
			rw.DestroySession(null);

			// Creating an id that already exists gives SESSION_IN_USE. Generating with an id this
			// account did not reserve gives SESSION_NOT_AVAILABLE.
			Assert.AreEqual(ErrorCodes.SESSION_IN_USE, rw.CreateReservedSession("ROOM101").Failure);
			Assert.AreEqual(ErrorCodes.SESSION_NOT_AVAILABLE, rw.GenerateSession("NOT-MINE", null, null, false, false).Failure);
			// Fills up from the current count, ROOM101 included, to the server's limit, so the
			// next create must fail with RESERVED_LIMIT_EXCEEDED.
			for (int i = rw.ReservedSessions.Count; i < CloudServer.CloudServer.ReservedSessionLimit; i++)
				Assert.IsTrue(rw.CreateReservedSession("EXTRA" + i).Success);
			Assert.AreEqual(ErrorCodes.RESERVED_LIMIT_EXCEEDED, rw.CreateReservedSession("ONE-TOO-MANY").Failure);

			Assert.IsTrue(rw.ClearDefaultSession().Success);
			Assert.IsNull(rw.DefaultSession);
			// Iterates a copy, so the loop does not depend on whether deleting changes
			// ReservedSessions.
			foreach (string id in rw.ReservedSessions.ToList()) rw.DeleteReservedSession(id);
			rw.GetReservedSessions();
			// Passes only when every id still listed starts with EXTRA. With three EXTRA ids left
			// it is 3 − 3 = 0; had ROOM101 survived it would be 4 − 3 = 1.
			Assert.AreEqual(0, rw.ReservedSessions.Count - rw.ReservedSessions.Count(id => id.StartsWith("EXTRA")));
		}

		[TestMethod]
		public void OrphanedSession_IsListed_AndReclaimed()
		{
			bool retry = true;
			// Declines the retry and clears the local flag, so WaitFor can tell when
			// ConnectionLost was raised.
			ResponseWareServer.ConnectionLostEventHandler onLost = (string reason, out bool userRetry) => userRetry = retry = false;
			rw.ConnectionLost += onLost;
			try
			{
				Assert.IsTrue(rw.GenerateSession(null, "results-7", null, false, false).Success);
				string id = rw.SessionId;
				server.DropConnection(id);
				WaitFor(() => !retry, "the lost connection");
				Assert.IsFalse(rw.IsConnected);

				// The dropped session stays on the service as orphaned and keeps the polling
				// session id given when it was generated.
				Assert.IsTrue(rw.GetActiveSessions().Success);
				var orphan = rw.ActiveSessions.Single(s => s.id == id);
				Assert.IsTrue(orphan.isOrphaned);
				Assert.AreEqual("results-7", orphan.pollingSessionId);

				// Reclaiming it reconnects under the same id.
				Assert.IsTrue(rw.ReconnectSession(id).Success);
				Assert.IsTrue(rw.IsConnected);
				Assert.AreEqual(id, rw.SessionId);
			}
			finally
			{
				// Detached even when an assertion fails, because rw is shared with the other
				// tests.
				rw.ConnectionLost -= onLost;
			}
		}

		[TestMethod]
		public void SessionOptions_AreRead()
		{
			Assert.IsTrue(rw.GetSessionOptions().Success);
			// The account created at class setup does not require participants to log in.
			Assert.IsFalse(rw.SessionOptions.requireLogin);
		}
	}
}

namespace UnitTest.ResponseWare
{
	[TestClass]
	public class ResponseWareRequestTests
	{
		// Answers each request with the next status (and body) it is given, keeping the requests
		private class ScriptedHost : CloudServer.HttpHost
		{
			/// <summary>
			/// Every request in arrival order, including the one Authenticate makes.
			/// </summary>
			public readonly ConcurrentQueue<CloudServer.Request> Requests = new ConcurrentQueue<CloudServer.Request>();
			/// <summary>
			/// One scripted answer is consumed per request.
			/// </summary>
			public readonly ConcurrentQueue<CloudServer.Response> Answers = new ConcurrentQueue<CloudServer.Response>();

			public ScriptedHost() : base(0) { }

			protected override CloudServer.Response Handle(CloudServer.Request request)
			{
				Requests.Enqueue(request);
				return Answers.TryDequeue(out var answer) ? answer : CloudServer.Response.Json("{}");
			}
		}

		/// <summary>
		/// Lowercase hex of the SHA-256 digest, used to rebuild the expected Application-Secret.
		/// </summary>
		private static string Sha256(byte[] data)
		{
			return string.Concat(System.Security.Cryptography.SHA256.Create().ComputeHash(data).Select(b => b.ToString("x2")));
		}

		[TestMethod]
		public void Requests_CarryTheHeadersCookiesAndAGzipBody()
		{
			using (var host = new ScriptedHost())
			{
				var rw = ResponseWareServer.GetInstance();
				// Calls append paths to this base, so "/rw/" plus "legacy/continueSession" gives
				// the path checked below.
				rw.SetURL(host.BaseUrl + "/rw/", null);
				rw.Authenticate(new List<Cookie> { new Cookie("A_T", "token-1") });
				Assert.IsTrue(rw.CreateReservedSession("ROOM7").Success);

				// Authenticate's request comes first and is answered with the default empty JSON.
				host.Requests.TryDequeue(out var refresh);
				Assert.AreEqual("/rw/legacy/continueSession", refresh.Path);
				host.Requests.TryDequeue(out var request);
				Assert.AreEqual("POST", request.Method);
				Assert.AreEqual("/rw/legacy/participantApi/createReservedSessionId", request.Path);
				Assert.AreEqual(ResponseWareServer.API_VERSION, request.Header("Api-Version"));
				Assert.AreEqual("YOUR-APPLICATION-ID", request.Header("Application-Id"));
				// The secret is the hash of the application id followed by today's local date as
				// MM-dd-yyyy.
				Assert.AreEqual(Sha256(Encoding.UTF8.GetBytes("YOUR-APPLICATION-ID" + DateTime.Now.ToString("MM-dd-yyyy"))), request.Header("Application-Secret"));
				Assert.AreEqual("token-1", request.Cookie("A_T"));
				Assert.AreEqual("gzip", request.Header("Content-Encoding"));
				// The body is gzip-compressed JSON whose id field is the requested reserved id.
				using (var unzip = new System.IO.StreamReader(new System.IO.Compression.GZipStream(new System.IO.MemoryStream(request.Body), System.IO.Compression.CompressionMode.Decompress)))
					Assert.AreEqual("ROOM7", (string)JObject.Parse(unzip.ReadToEnd())["id"]);
			}
		}

		[TestMethod]
		public void ErrorAnswers_MapToTheirCodes_And502IsRetriedOnlyAsOftenAsAllowed()
		{
			using (var host = new ScriptedHost())
			{
				var rw = ResponseWareServer.GetInstance();
				rw.SetURL(host.BaseUrl, null);
				// A 400 answer maps by its type field, and an unknown type gives UNKNOWN_ERROR. A
				// 401 maps to UNAUTHORIZED and a 500 to INTERNAL_ERROR.
				var expected = new Dictionary<CloudServer.Response, ErrorCodes>
				{
					[CloudServer.Response.Json("{\"type\":\"OVER_LIMIT_ERROR\"}", 400)] = ErrorCodes.RESERVED_LIMIT_EXCEEDED,
					[CloudServer.Response.Json("{\"type\":\"SESSION_IN_USE\"}", 400)] = ErrorCodes.SESSION_IN_USE,
					[CloudServer.Response.Json("{\"type\":\"SOMETHING_NEW\"}", 400)] = ErrorCodes.UNKNOWN_ERROR,
					[CloudServer.Response.Json("{}", 401)] = ErrorCodes.UNAUTHORIZED,
					[CloudServer.Response.Json("{}", 500)] = ErrorCodes.INTERNAL_ERROR,
				};
				// Each answer is queued just before the one call that consumes it.
				foreach (var answer in expected)
				{
					host.Answers.Enqueue(answer.Key);
					Assert.AreEqual(answer.Value, rw.CreateReservedSession("X").Failure);
				}

				// Empties the record so the count below covers only the 502 attempts.
				while (host.Requests.TryDequeue(out _)) { }
				// More 502s than the client will use; the request count shows exactly how many
				// attempts it made before returning BAD_GATEWAY.
				for (int i = 0; i < 5; i++) host.Answers.Enqueue(CloudServer.Response.Json("{}", 502));
				Assert.AreEqual(ErrorCodes.BAD_GATEWAY, rw.CreateReservedSession("X").Failure);
				Assert.AreEqual(LorvoniaCommMessage.DEFAULT_RETRY_COUNT, host.Requests.Count, "tried twice, then given up");
			}
		}
	}
}
