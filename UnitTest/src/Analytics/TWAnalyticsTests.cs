/*
 * Tests the analytics recorder against a local cloud server started once per class, whose
 * Analytics collection gathers each upload as JSON tables. Before each test the recorder's static
 * state is reset and files go to memory. Stored uploads go to a fresh temp directory, old uploads
 * are cleared, and the "local" region is selected before Initialize. After each test the region is
 * cleared and the directory is deleted. Each test drives recorder calls, then checks the uploaded
 * tables or the stored file.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using BelviTroApi;
using BelviTroApi.Servers;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using NorlaLio;
using PelvoZo;
using UnitTest.Settings;

namespace UnitTest.Analytics
{
	[TestClass]
	public class TWAnalyticsTests
	{
		private static CloudServer.CloudServer server;
		private string storeDirectory;

		[ClassInitialize]
		public static void StartServices(TestContext context)
		{
			server = new CloudServer.CloudServer();
		}

		[ClassCleanup]
		public static void StopServices()
		{
			server.Dispose();
		}

		[TestInitialize]
		public void FreshAnalytics()
		{
			iFileAccess.SetActive(new UserSettingsTests.MemoryFiles());
			TWAnalytics.data = new TPWAnalyticsModel();
			TWAnalytics.currentLogin = null;
			TWAnalytics.currentSession = null;
			TWAnalytics.currentSlide = null;
			// A unique directory per test, so a stored upload from one test is never picked up by
			// another.
			storeDirectory = Path.Combine(Path.GetTempPath(), "analytics-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
			TWAnalytics.analyticsDirectory = storeDirectory;
			// Clearing here means Single() in each test sees only that test's upload.
			lock (server.Analytics) server.Analytics.Clear();
			SelectRegion();
			TWAnalytics.Initialize("3.1.0", "16.0");
		}

		[TestCleanup]
		public void ForgetRegion()
		{
			RegionsServer.SelectedRegion = null;
			if (Directory.Exists(storeDirectory))
				Directory.Delete(storeDirectory, true);
		}

		private static void SelectRegion()
		{
			RegionsServer.Initialize(server.BaseUrl, ApiRequestHandler.CleanInstance);
			Assert.IsTrue(RegionsServer.Instance.LoadRegions());
			RegionsServer.SelectedRegion = RegionsServer.Instance.GetRegion("local");
		}

		private static JToken Table(JToken upload, string name)
		{
			// Single throws unless the upload has exactly one table with that name, so a missing
			// or doubled table fails the test.
			return upload.Single(t => (string)t["table"] == name)["data"];
		}

		[TestMethod]
		public void Terminate_UploadsTheCountedEvents_SignInsSessionsAndPolledSlides()
		{
			TWAnalytics.OpenedPresentation();
			TWAnalytics.InsertedMultipleChoice();
			TWAnalytics.InsertedMultipleChoice();
			TWAnalytics.InsertedShortAnswer();
			TWAnalytics.LoggedIn("user-1");
			TWAnalytics.StartResponseWareSession("user-1", "course-1", "result-1");
			// The session row is expected to count a slide shown with false as one unsupported
			// slide.
			TWAnalytics.DisplayedSlide(false);
			TWAnalytics.PollingOpened("MultipleChoiceSlide", "question-1", "True", "VERTICAL", "PERCENT", 30, true);
			TWAnalytics.PollingClosed();
			TWAnalytics.EndSession(true);
			TWAnalytics.LoggedOut();

			TWAnalytics.Terminate();

			JToken upload = server.Analytics.Single();
			JToken software = Table(upload, "software");
			Assert.AreEqual("3.1.0", (string)software["software_version"]);
			Assert.AreEqual("16.0", (string)software["powerpoint_version"]);
			Assert.AreEqual(1, (int)software["presentations_opened"]);
			Assert.AreEqual(2, (int)software["multiple_choice_inserts"]);
			Assert.AreEqual(1, (int)software["short_answer_inserts"]);
			Assert.AreEqual("user-1", (string)Table(upload, "user_sign_in").Single()["user_id"]);
			JToken session = Table(upload, "web_addin_polling_session").Single();
			Assert.AreEqual("course-1", (string)session["course_id"]);
			Assert.AreEqual(1, (int)session["unsupported_slide_count"]);
			Assert.IsTrue((bool)session["showbar_minimized"]);
			JToken slide = Table(upload, "polled_slide").Single();
			// The polled slide links to its session through the same session id.
			Assert.AreEqual((string)session["draleza_session_id"], (string)slide["draleza_session_id"]);
			Assert.AreEqual(30, (int)slide["count_down_time"]);
		}

		[TestMethod]
		public void PolledSlide_KeepsItsCloseTime_WhenTheNextSlideOpens()
		{
			TWAnalytics.PollingOpened("MultipleChoiceSlide", "question-1", "True", "VERTICAL", "PERCENT");
			var first = TWAnalytics.currentSlide;
			// The sleeps keep start, close and the next open apart in time, so the comparisons
			// cannot pass on equal timestamps.
			Thread.Sleep(20);
			TWAnalytics.PollingClosed();
			DateTime closed = first.polling_end_time;
			Thread.Sleep(20);
			TWAnalytics.PollingOpened("WordCloudSlide", "question-2", "True", "CLOUD", "COUNT");

			Assert.IsTrue(closed > first.polling_start_time);
			Assert.AreEqual(closed, first.polling_end_time);
		}

		[TestMethod]
		public void FailedUpload_IsStoredToDisk_AndUploadedLater()
		{
			TWAnalytics.OpenedPresentation();
			// With no region the upload cannot reach the server, and it is expected to land in the
			// store directory as one .log file.
			RegionsServer.SelectedRegion = null;
			TWAnalytics.Terminate();
			Assert.AreEqual(0, server.Analytics.Count);
			string stored = Directory.GetFiles(storeDirectory, "*.log").Single();

			SelectRegion();
			TWAnalytics.StartStoredUpload();
			// The stored upload runs in the background, so the loop waits up to 500 × 10 ms for
			// the file to go.
			for (int i = 0; i < 500 && File.Exists(stored); i++)
				Thread.Sleep(10);
			Assert.IsFalse(File.Exists(stored));
			Assert.AreEqual(1, (int)Table(server.Analytics.Single(), "software")["presentations_opened"]);
		}
	}
}
