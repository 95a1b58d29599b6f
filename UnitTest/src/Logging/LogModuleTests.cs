using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Web.Script.Serialization;
using LanbeRo;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using NLog;
using QualeNo.Utilities.Logging;

namespace UnitTest.Logging
{
	[TestClass]
	public class LogModuleTests
	{
		private static HttpListener listener;
		private static readonly BlockingCollection<Tuple<string, string, Dictionary<string, object>>> reports = new BlockingCollection<Tuple<string, string, Dictionary<string, object>>>();
		private static readonly Logger logger = LogManager.GetLogger("LogModuleTests");

		[ClassInitialize]
		public static void StartReportServer(TestContext context)
		{
			var probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			listener = new HttpListener();
			listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
			listener.Start();
			listener.BeginGetContext(OnReport, null);
			// The code's DSN is a placeholder: the error-report stand-in takes this one instead
			Environment.SetEnvironmentVariable("SENTRY_DSN", "http://publickey:secret@127.0.0.1:" + port + "/42");

			LogModule.Initialize("unittest", tags => tags.Add("lorvonia.user", "teacher@example.org"), new Version(8, 5, 1, 99));
		}

		private static void OnReport(IAsyncResult result)
		{
			HttpListenerContext context;
			try { context = listener.EndGetContext(result); } catch (Exception) { return; }
			listener.BeginGetContext(OnReport, null);
			string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
			reports.Add(Tuple.Create(context.Request.Url.AbsolutePath, context.Request.Headers["X-Sentry-Auth"], new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(body)));
			context.Response.StatusCode = 200;
			context.Response.Close();
		}

		[ClassCleanup]
		public static void StopReportServer()
		{
			listener.Close();
			LogManager.Configuration = null;
		}

		private static void Drain()
		{
			Tuple<string, string, Dictionary<string, object>> ignored;
			while (reports.TryTake(out ignored)) { }
		}

		[TestMethod]
		public void Initialize_WritesTheNamedLogFile()
		{
			string marker = "file entry " + Guid.NewGuid();
			logger.Info(marker);
			LogManager.Flush();

			string file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BelviTroAddin", "unittest.txt");
			using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
			{
				string text = reader.ReadToEnd();
				StringAssert.Contains(text, " Info ");
				StringAssert.Contains(text, marker);
			}
		}

		[TestMethod]
		public void ErrorWithException_IsReportedWithTagsReleaseAndBreadcrumbs()
		{
			Drain();
			logger.Info("before the error");
			logger.Error(new InvalidOperationException("slide not found"), "Could not move to the slide");

			Tuple<string, string, Dictionary<string, object>> report;
			Assert.IsTrue(reports.TryTake(out report, 5000), "a report arrives");
			Assert.AreEqual("/api/42/store/", report.Item1);
			StringAssert.Contains(report.Item2, "sentry_key=publickey");
			var body = report.Item3;
			Assert.AreEqual("Could not move to the slide", body["message"]);
			Assert.AreEqual("8.5.1", body["release"]);
			Assert.AreEqual("teacher@example.org", ((Dictionary<string, object>)body["tags"])["lorvonia.user"]);
			var exception = (Dictionary<string, object>)((System.Collections.IList)body["exception"])[0];
			Assert.AreEqual("System.InvalidOperationException", exception["type"]);
			var crumbs = ((System.Collections.IList)body["breadcrumbs"]).Cast<Dictionary<string, object>>().ToList();
			StringAssert.Contains((string)crumbs[crumbs.Count - 2]["message"], "before the error");
			Assert.AreEqual("Error", crumbs.Last()["category"]);
		}

		[TestMethod]
		public void Reports_OnlyErrorsWithException_OnceEach_WithTheLastTenBreadcrumbs()
		{
			Drain();
			logger.Error("no exception");
			logger.Warn(new Exception("only a warning"), "warned");
			var repeated = new Exception("twice");
			for (int i = 0; i < 12; i++) logger.Info("step " + i);
			logger.Error(repeated, "first");
			logger.Error(repeated, "second");

			Tuple<string, string, Dictionary<string, object>> report;
			Assert.IsTrue(reports.TryTake(out report, 5000));
			Assert.AreEqual("first", report.Item3["message"]);
			var crumbs = ((System.Collections.IList)report.Item3["breadcrumbs"]).Cast<Dictionary<string, object>>().ToList();
			Assert.AreEqual(10, crumbs.Count);
			StringAssert.Contains((string)crumbs[0]["message"], "step 3");
			Assert.IsFalse(reports.TryTake(out report, 500), "no other report");
		}

		[TestMethod]
		public void DebugWindow_GetsEachEntry()
		{
			var seen = new List<string>();
			DebugWindowTarget.NewLogEntryDelegate onEntry = entry => seen.Add(entry);
			DebugWindowTarget.NewLogEntry += onEntry;
			try
			{
				logger.Warn("for the debug window");
				Assert.IsTrue(DebugWindowTarget.LogQueue.Last().Contains("for the debug window"));
				Assert.AreEqual(1, seen.Count(entry => entry.Contains("for the debug window")));
			}
			finally
			{
				DebugWindowTarget.NewLogEntry -= onEntry;
			}
		}

		[TestMethod]
		public void LogOnReoccurrance_WarnsEachTime_AndErrsAtTheLimit()
		{
			var levels = new List<string>();
			DebugWindowTarget.NewLogEntryDelegate onEntry = entry => { if (entry.Contains("selection lost")) levels.Add(entry.Split(' ')[3]); };
			DebugWindowTarget.NewLogEntry += onEntry;
			try
			{
				for (int i = 0; i < 4; i++)
					LogModule.LogOnReoccurrance(logger, LogModule.ReoccuranceWatch.SelectionMoveTimer_ObjectNotFound, 3, new Exception("gone " + i), "selection lost");
				CollectionAssert.AreEqual(new[] { "Warn", "Warn", "Error", "Warn" }, levels);
			}
			finally
			{
				DebugWindowTarget.NewLogEntry -= onEntry;
			}
		}
	}
}
