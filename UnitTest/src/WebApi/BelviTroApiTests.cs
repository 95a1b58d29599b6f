using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Net;
using BelviTroApi;
using BelviTroApi.Account;
using BelviTroApi.Models.QuestionModels;
using BelviTroApi.Servers;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;

namespace UnitTest.WebApi
{
	[TestClass]
	public class BelviTroApiTests
	{
		private static CloudServer.CloudServer server;

		[ClassInitialize]
		public static void StartServices(TestContext context)
		{
			// DoLogin starts BaseDirectory + "LanbeRoin.exe"; the test host's BaseDirectory has no closing separator under Mono
			string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
			if (!baseDirectory.EndsWith("/"))
				System.IO.File.Copy(System.IO.Path.Combine(baseDirectory, "LanbeRoin.exe"), baseDirectory + "LanbeRoin.exe", true);
			server = new CloudServer.CloudServer();
			server.AddAccount("teacher@example.org", "s3cret", "Terry", "Teacher", "Example College", "HIGHER_EDUCATION");
			Environment.SetEnvironmentVariable("LANBEROIN_USER", "teacher@example.org");
			Environment.SetEnvironmentVariable("LANBEROIN_PASSWORD", "s3cret");
			RegionsServer.Initialize(server.BaseUrl, ApiRequestHandler.CleanInstance);
			Assert.IsTrue(RegionsServer.Instance.LoadRegions());
			RegionsServer.SelectedRegion = RegionsServer.Instance.GetRegion("local");
		}

		[ClassCleanup]
		public static void StopServices()
		{
			server.Dispose();
			RegionsServer.SelectedRegion = null;
		}

		// Signs in as the add-in does after the sign-in program answers, and points the servers at the gateway
		private static void SignIn()
		{
			string credentials;
			AuthenticationModule.DoLogin(null, out credentials);
			Assert.IsTrue(AuthenticationModule.AffirmCredentials(credentials), "credentials: " + credentials+ " " + AuthenticationModule.loginException);
			ApiRequestHandler.Initialize(BelviTroAccount.AuthCookie, BelviTroAccount.IdentCookie, BelviTroAccount.GatewayServer);
		}

		[TestMethod]
		public void SignIn_ReadsTheAccount_AndSignOutForgetsIt()
		{
			SignIn();
			IAccount account = AuthenticationModule.MyAccount;
			Assert.AreEqual("teacher@example.org", account.Email);
			Assert.AreEqual("Terry", account.FirstName);
			Assert.AreEqual("Teacher", account.LastName);
			Assert.AreEqual("Example College", account.OrganizationName);
			Assert.AreEqual("HIGHER_EDUCATION", account.MarketType);
			Assert.AreEqual(0, account.SeatCount, "the stand-in grants no licence");
			StringAssert.Contains(BelviTroAccount.LoginData, "A_T=");

			Assert.IsTrue(AuthenticationModule.Logout());
			Assert.IsNull(AuthenticationModule.MyAccount);
		}

		[TestMethod]
		public void SignIn_Refused_WithWrongPassword_OrUnknownSession()
		{
			Environment.SetEnvironmentVariable("LANBEROIN_PASSWORD", "wrong");
			try
			{
				string credentials;
				AuthenticationModule.DoLogin(null, out credentials);
				Assert.IsTrue(string.IsNullOrEmpty(credentials));
				Assert.IsFalse(AuthenticationModule.AffirmCredentials(credentials));
				Assert.IsFalse(AuthenticationModule.AffirmCredentials("A_T=unknown; I_T=nobody"), "401 from the account server");
			}
			finally
			{
				Environment.SetEnvironmentVariable("LANBEROIN_PASSWORD", "s3cret");
			}
		}

		[TestMethod]
		public void Regions_LoadAndSelect_AndAFailedLoadSaysSo()
		{
			RegionsServer.RegionData region = RegionsServer.Instance.GetRegion("local");
			Assert.AreEqual("This machine", region.DisplayName);
			Assert.AreEqual(server.BaseUrl + "/api", region.GetUrl("GLOBAL_JALRATIX"));
			Assert.IsNull(RegionsServer.Instance.GetRegion("elsewhere"));
			Assert.AreEqual(server.BaseUrl + "/account", BelviTroAccount.AccountServer);

			RegionsServer.Initialize("http://127.0.0.1:1", ApiRequestHandler.CleanInstance);
			try
			{
				Assert.IsFalse(RegionsServer.Instance.LoadRegions());
			}
			finally
			{
				RegionsServer.Initialize(server.BaseUrl, ApiRequestHandler.CleanInstance);
				RegionsServer.Instance.LoadRegions();
			}
		}

		[TestMethod]
		public void WebAppUrl_IsSigned_OrLeftAsItIs()
		{
			string page = BelviTroAccount.InstructorServer + "#/courseId/c1/results";
			AccountServer.Terminate();
			Assert.AreEqual(page, AccountServer.RequestUrl(page), "not initialized");

			SignIn();
			AccountServer.Initialize(BelviTroAccount.AccountServer, ApiRequestHandler.Instance);
			string signed = AccountServer.RequestUrl(page);
			StringAssert.StartsWith(signed, server.BaseUrl + "/account/authenticateApi/redirect?token=");
			StringAssert.EndsWith(signed, "&callback=" + Uri.EscapeDataString(page));

			AccountServer.Initialize(BelviTroAccount.AccountServer, ApiRequestHandler.CleanInstance);
			Assert.AreEqual(page, AccountServer.RequestUrl(page), "refused without the session");
		}

		[TestMethod]
		public void UploadImage_ReturnsItsIdOrUrl_AndTheBytesAreThere()
		{
			SignIn();
			ContentServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
			byte[] image = Enumerable.Range(0, 5000).Select(i => (byte)(i * 7)).ToArray();

			string url = ContentServer.Instance.UploadImage("shot.jpg", image, true);
			CollectionAssert.AreEqual(image, new WebClient().DownloadData(url));
			string fileId = ContentServer.Instance.UploadImage("shot.jpg", image);
			CollectionAssert.AreEqual(image, new WebClient().DownloadData(BelviTroAccount.GatewayServer + "/content/files/" + fileId));
		}

		[TestMethod]
		public void ResultQuestions_ReadAndEditTheirCorrectAnswers()
		{
			SignIn();
			ResultsServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
			server.AddResultQuestion("rs1", JObject.Parse("{id:'q1',type:'multipleChoice',answers:[{id:'a',text:'Red',isCorrect:false},{id:'b',text:'Blue',isCorrect:false}]}"));
			server.AddResultQuestion("rs1", JObject.Parse("{id:'q2',type:'numeric'}"));
			server.AddResultQuestion("rs1", JObject.Parse("{id:'q3',type:'shortAnswer'}"));
			server.AddResultQuestion("rs1", JObject.Parse("{id:'q4',type:'hotspot'}"));

			BaseQuestion mc = ResultsServer.Instance.GetSessionQuestion("rs1", "q1");
			Assert.AreEqual("Blue", mc.MultipleChoice.answers[1].text);
			mc.MultipleChoice.answers[1].isCorrect = true;
			mc.SetPoints(2);
			ResultsServer.Instance.EditMultipleChoiceQuestion("rs1", mc.MultipleChoice);
			Assert.AreEqual(true, (bool)server.ResultQuestion("rs1", "q1")["answers"][1]["isCorrect"]);
			Assert.AreEqual(2.0, (double)server.ResultQuestion("rs1", "q1")["points"]);

			NumericQuestion numeric = ResultsServer.Instance.GetSessionQuestion("rs1", "q2").Numeric;
			numeric.correctValue = new NumericCorrectValue { min = 9, max = 3 };
			numeric.adjustCorrectValues();
			ResultsServer.Instance.EditNumericResponseQuestion("rs1", numeric);
			Assert.AreEqual(3.0, (double)server.ResultQuestion("rs1", "q2")["minimumValue"]);
			Assert.AreEqual(9.0, (double)server.ResultQuestion("rs1", "q2")["correctValue"]["max"]);

			ShortAnswerQuestion shortAnswer = ResultsServer.Instance.GetSessionQuestion("rs1", "q3").ShortAnswer;
			shortAnswer.keywords = new List<string> { "photosynthesis" };
			ResultsServer.Instance.EditShortAnswerQuestion("rs1", shortAnswer);
			Assert.AreEqual("photosynthesis", (string)server.ResultQuestion("rs1", "q3")["keywords"][0]);

			HotSpotQuestion hotSpot = ResultsServer.Instance.GetSessionQuestion("rs1", "q4").HotSpot;
			hotSpot.correctAnswerRectangles = new List<CorrectAnswerRectangles> { new CorrectAnswerRectangles { topLeft = new HotSpotPoint(new PointF(0.1f, 0.2f)), bottomRight = new HotSpotPoint(new PointF(0.5f, 0.6f)) } };
			ResultsServer.Instance.EditHotSpotQuestion("rs1", hotSpot);
			Assert.AreEqual(0.5, (double)server.ResultQuestion("rs1", "q4")["correctAnswerRectangles"][0]["bottomRight"]["x"], 1e-6);

			Assert.AreEqual("q4", ResultsServer.Instance.GetSessionLastQuestion("rs1").id);
			Assert.ThrowsException<WebException>(() => ResultsServer.Instance.GetSessionQuestion("rs1", "missing"));
		}

		[TestMethod]
		public void NumericCorrectValues_OneBoundIsExact_NoneClearsTheRange()
		{
			var numeric = new NumericQuestion { correctValue = new NumericCorrectValue { max = 4 } };
			numeric.adjustCorrectValues();
			Assert.AreEqual(4.0, numeric.minimumValue);
			Assert.AreEqual(4.0, numeric.maximumValue);

			numeric.correctValue = new NumericCorrectValue();
			numeric.adjustCorrectValues();
			Assert.IsNull(numeric.correctValue);
			Assert.IsNull(numeric.minimumValue);
		}

		[TestMethod, Timeout(60000)]
		public void Roster_ListsCoursesPageByPage_AndKeepsResultsSessions()
		{
			SignIn();
			RosterServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
			int changes = 0;
			EventHandler onChange = (s, e) => changes++;
			RosterServer.CourseChangedEvent += onChange;
			server.CoursePageSize = 2;
			try
			{
				var before = RosterServer.Instance.DownloadCourses().Count;
				string id = RosterServer.Instance.CreateManualCourse("Biology 101");
				RosterServer.Instance.CreateManualCourse("Chemistry 201");
				RosterServer.Instance.CreateManualCourse("Physics 301");
				var courses = RosterServer.Instance.DownloadCourses();
				Assert.AreEqual(before + 3, courses.Count, "all pages fetched");
				Assert.AreEqual(courses.Count, RosterServer.Instance.Courses.Count);
				Assert.AreEqual("Biology 101", courses.Single(c => c.id == id).name);
				Assert.IsTrue(changes >= 2);
			}
			finally
			{
				server.CoursePageSize = 25;
				RosterServer.CourseChangedEvent -= onChange;
			}

			string sessionName;
			string sessionId = RosterServer.Instance.GetResultsSession(out sessionName);
			Assert.IsNotNull(sessionId);
			Assert.AreEqual(DateTime.Now.ToString("MM-dd-yyyy"), sessionName.Substring(0, 10));
			RosterServer.Instance.RenameResultsSession(sessionId, "Week 1");
			RosterServer.Instance.DeleteResultsSession(sessionId);
			RosterServer.Instance.DeleteResultsSession(sessionId);

			RosterServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.CleanInstance);
			Assert.IsNull(RosterServer.Instance.GetResultsSession(out sessionName), "refused without the session");
			Assert.AreEqual(0, RosterServer.Instance.DownloadCourses().Count);

			// A total that counts courses no longer there: the listing ends with those that came
			RosterServer.Initialize(BelviTroAccount.GatewayServer, new ShortPages());
			Assert.AreEqual(1, RosterServer.Instance.DownloadCourses().Count);
		}

		private class ShortPages : IRequestHandler
		{
			public string Request(string uri, string method, string version, string body, int timeout, string appKey, bool useGzip)
			{
				string courses = uri.EndsWith("?offset=1") ? "" : "{\"id\":\"c1\",\"name\":\"Biology\"}";
				return "{\"courses\":[" + courses + "],\"paginginfo\":{\"maxResults\":3}}";
			}
		}
	}
}
