/*
 * Runs a live polling session against the in-process CloudServer and checks the events the client
 * raises. Class setup creates the server and one account once. Per-test setup signs in, attaches
 * every handler and generates a session on the shared rw instance. Each handler turns its callback
 * into a short text line in one blocking queue, so a test reads events in arrival order through
 * Next. Cleanup detaches the handlers and destroys the session if it is still connected.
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
	public class LiveSessionTests
	{
		/// <summary>
		/// Shared by all tests in the class: created in ClassInitialize and disposed in
		/// ClassCleanup.
		/// </summary>
		private static CloudServer.CloudServer server;
		private static readonly ResponseWareServer rw = ResponseWareServer.GetInstance();
		/// <summary>
		/// MSTest creates a new class instance per test, so each test gets its own queue, filled by
		/// the instance-method handlers it attached.
		/// </summary>
		private readonly BlockingCollection<string> events = new BlockingCollection<string>();

		[ClassInitialize]
		public static void StartServices(TestContext context)
		{
			server = new CloudServer.CloudServer();
			// StartSession signs in with these credentials before every test.
			server.AddAccount("live@example.org", "pw", "Lee", "Live", "Example College", "K12");
		}

		[ClassCleanup]
		public static void StopServices()
		{
			server.Dispose();
		}

		// Signs in at the stand-in's account service; its session cookies are the login data
		internal static List<Cookie> SignInCookies(string baseUrl, string email, string password)
		{
			var login = (HttpWebRequest)WebRequest.Create(baseUrl + "/account/authenticateApi/login");
			login.Method = "POST";
			// HttpWebResponse.Cookies is filled only when the request has a CookieContainer.
			login.CookieContainer = new CookieContainer();
			byte[] body = Encoding.UTF8.GetBytes("{\"email\":\"" + email + "\",\"password\":\"" + password + "\"}");
			using (var stream = login.GetRequestStream()) stream.Write(body, 0, body.Length);
			// GetResponse throws a WebException on an error status, so a refused login fails the
			// caller instead of returning an empty list.
			using (var response = (HttpWebResponse)login.GetResponse()) return response.Cookies.Cast<Cookie>().ToList();
		}

		/// <summary>
		/// The text lines are what the tests compare: two answers "1" and "3" from D1 arrive as
		/// "response D1 13".
		/// </summary>
		private void OnResponse(string deviceId, string response, DateTime time) { events.Add("response " + deviceId + " " + response); }
		private void OnPoint(string deviceId, RWPoint point, DateTime time) { events.Add("point " + deviceId + " " + point.x + "," + point.y); }
		private void OnClear(string deviceId, DateTime time) { events.Add("clear " + deviceId); }
		private void OnConnected(ParticipantConnectedMessage message) { events.Add("connected " + message.deviceId + " " + message.GetValue(ParticipantConnectedMessage.FIRST_NAME)); }
		private void OnParticipantEvent(RWParticipantEventInfo info) { events.Add("event " + info.EventType + " " + info.DeviceId); }
		/// <summary>
		/// Declining the retry lets the client release the lost session, which the
		/// dropped-connection test waits for.
		/// </summary>
		private void OnLost(string reason, out bool retry) { retry = false; events.Add("lost"); }
		private void OnEnded(string reason) { events.Add("ended"); }

		[TestInitialize]
		public void StartSession()
		{
			// The URL is set before Authenticate and GenerateSession because both go to this
			// address.
			rw.SetURL(server.BaseUrl + "/responseware", null);
			rw.Authenticate(SignInCookies(server.BaseUrl, "live@example.org", "pw"));
			// Handlers are attached before the session is generated so events raised while it
			// starts are not missed.
			rw.ResponseReceived += OnResponse;
			rw.PointResponseReceived += OnPoint;
			rw.ClearResponseReceived += OnClear;
			rw.ParticipantConnected += OnConnected;
			rw.ParticipantEventReceived += OnParticipantEvent;
			rw.ConnectionLost += OnLost;
			rw.SessionEnded += OnEnded;
			Assert.IsTrue(rw.GenerateSession(null, null, null, false, false).Success);
		}

		[TestCleanup]
		public void EndSession()
		{
			// rw outlives this test instance; handlers left attached would keep feeding this queue
			// from later tests.
			rw.ResponseReceived -= OnResponse;
			rw.PointResponseReceived -= OnPoint;
			rw.ClearResponseReceived -= OnClear;
			rw.ParticipantConnected -= OnConnected;
			rw.ParticipantEventReceived -= OnParticipantEvent;
			rw.ConnectionLost -= OnLost;
			rw.SessionEnded -= OnEnded;
			// A test may have dropped or ended the session itself, so destroying it is attempted
			// only when still connected.
			if (rw.IsConnected) rw.DestroySession(null);
		}

		private string Next()
		{
			string next;
			// Waits up to 10 s; if no event arrives, TryTake returns false and the assertion
			// fails.
			Assert.IsTrue(events.TryTake(out next, 10000), "an event");
			return next;
		}

		[TestMethod]
		public void Participants_JoinAndLeave_AndAreCounted()
		{
			// Each join raises two events in this order: the connected message, then a
			// JOINED_SESSION participant event.
			server.ParticipantJoins(rw.SessionId, "D1", "Ada");
			Assert.AreEqual("connected D1 Ada", Next());
			Assert.AreEqual("event JOINED_SESSION D1", Next());
			server.ParticipantJoins(rw.SessionId, "D2");
			// Consumes D2's connected and joined lines without checking them.
			Next(); Next();
			Assert.AreEqual(2, rw.ParticipantCount);

			server.ParticipantLeaves(rw.SessionId, "D1");
			Assert.AreEqual("event LEFT_SESSION D1", Next());
			Assert.AreEqual(1, rw.ParticipantCount);
		}

		[TestMethod]
		public void Responses_OfEachKind_ArriveWithTheirDevice_AndTheirBundlesAreAcknowledged()
		{
			server.ParticipantAnswers(rw.SessionId, "D1", "1", "3");
			Assert.AreEqual("response D1 13", Next());
			server.ParticipantAnswers(rw.SessionId, "D2", "photosynthesis");
			Assert.AreEqual("response D2 photosynthesis", Next());
			server.ParticipantPoints(rw.SessionId, "D3", 0.25, 0.75);
			Assert.AreEqual("point D3 0.25,0.75", Next());
			server.ParticipantClears(rw.SessionId, "D1");
			Assert.AreEqual("clear D1", Next());

			// The server's session records what the client sent back. The client acknowledges each
			// delivered bundle, so four deliveries should produce four ACKs with numberOfMessages
			// 1.
			var received = server.Session(rw.SessionId).received;
			// ACKs can arrive after the events were raised, so the test polls, locking because the
			// server thread appends. If the count never reaches four, the assertion below fails.
			SpinWait.SpinUntil(() => { lock (received) return received.Count == 4; }, 5000);
			lock (received)
			{
				Assert.AreEqual(4, received.Count);
				Assert.IsTrue(received.All(ack => (string)JObject.Parse(ack)["type"] == "ACK" && (int)JObject.Parse(ack)["numberOfMessages"] == 1));
			}
		}

		[TestMethod]
		public void DroppedConnection_RaisesConnectionLost_AReconnectCountsTheJoined_AndTheServiceEndingTheSessionRaisesSessionEnded()
		{
			// Kept because SessionId becomes null once the lost session is released.
			string id = rw.SessionId;
			server.ParticipantJoins(id, "D1");
			server.ParticipantJoins(id, "D2");
			// Two events per device: connected and joined.
			Next(); Next(); Next(); Next();
			server.DropConnection(id);
			Assert.AreEqual("lost", Next());
			Assert.IsFalse(rw.IsConnected);
			// OnLost set retry to false, after which the client clears SessionId.
			Assert.IsTrue(SpinWait.SpinUntil(() => rw.SessionId == null, 10000), "the lost session let go once the user declined");

			// Reconnecting by the saved id restores the participant count from the service.
			Assert.IsTrue(rw.ReconnectSession(id).Success);
			Assert.AreEqual(2, rw.ParticipantCount, "the devices still joined");
			server.EndSession(id);
			Assert.AreEqual("ended", Next());
			Assert.IsNull(rw.SessionId);
		}

		[TestMethod]
		public void Framing_SeveralMessagesInOneFrame_AndOneMessageOverTwoFrames()
		{
			// Frames are a length, "|" and the JSON. Here each message is 40 characters, so the
			// frame reads "40|{…A…}40|{…B…}" and the client must split it into two messages by
			// those lengths.
			string first = "{\"type\":\"RESPONSE_CLEAR\",\"deviceId\":\"A\"}";
			string second = "{\"type\":\"RESPONSE_CLEAR\",\"deviceId\":\"B\"}";
			server.SendRaw(rw.SessionId, first.Length + "|" + first + second.Length + "|" + second);
			Assert.AreEqual("clear A", Next());
			Assert.AreEqual("clear B", Next());

			string split = "{\"type\":\"RESPONSE_CLEAR\",\"deviceId\":\"C\"}";
			// Sends "40|" and only the first 10 characters. The client must hold them until the
			// remaining 30 arrive; the sleep makes the two parts arrive separately.
			server.SendRaw(rw.SessionId, split.Length + "|" + split.Substring(0, 10));
			Thread.Sleep(100);
			server.SendRaw(rw.SessionId, split.Substring(10));
			Assert.AreEqual("clear C", Next());
		}

		[TestMethod]
		public void Handshake_IsNotAnEvent_AndTheSessionWaitsForTheServicesAnswer()
		{
			// Setup's GenerateSession returned only after the connection was accepted.
			Assert.IsTrue(rw.IsConnected, "SOCKET_OPEN after the handshake accepted the connection");
			string none;
			// 300 ms with an empty queue shows that no handshake message surfaced as an event.
			Assert.IsFalse(events.TryTake(out none, 300), "the handshake raised " + none);
		}
	}
}
