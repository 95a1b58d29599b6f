/*
 * Tests the static UserSettings store against an in-memory file system installed through
 * iFileAccess.SetActive. The tests cover reading the JSON with defaults, saving in the background
 * while keeping keys the store does not know, copying to and reloading from the cloud, the dialog
 * copy, custom questions, saved shape positions, the converter override and the answer-choice
 * range. FreshSettings runs before each test: it installs new files, clears UserSettings' private
 * cache by reflection so the next read loads the file again, stops SettingsServer and clears
 * Override. Saves are observed through the write counter, and two events let a test hold a write
 * open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using BelviTroApi;
using BelviTroApi.Account;
using BelviTroApi.Servers;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Newtonsoft.Json.Linq;
using PelvoZo;
using ValvoTia;
using ValvoTia.TWQuestion.Models;

namespace UnitTest.Settings
{
	[TestClass]
	public class UserSettingsTests
	{
		/// <summary>
		/// The key a save writes to, given that GetFolderPath answers "appdata".
		/// </summary>
		private const string SettingsFile = @"appdata\BelviTroAddin\settings.json";

		// The settings files in memory, through the file-access seam the settings read and write by
		internal class MemoryFiles : iFileAccess
		{
			/// <summary>
			/// Locked on access because saves write from a background thread.
			/// </summary>
			public readonly Dictionary<string, string> Files = new Dictionary<string, string>();
			/// <summary>
			/// Incremented inside the lock after the content is stored, so a count seen by
			/// SavedFile means that write's content is present.
			/// </summary>
			public int Writes;
			/// <summary>
			/// Open starts set so writes pass through. Resetting it blocks the next write until it
			/// is set again. Entered signals that a write has begun.
			/// </summary>
			public readonly ManualResetEventSlim Open = new ManualResetEventSlim(true), Entered = new ManualResetEventSlim();
			public override string GetFolderPath(Environment.SpecialFolder folder) { return "appdata"; }
			public override void CreateDirectory(string path) { }
			public override bool FileExists(string path) { lock (Files) return Files.ContainsKey(path); }
			public override string FileReadAllText(string path) { lock (Files) return Files[path]; }
			/// <summary>
			/// Entered is set before waiting on Open, so a test that waits on Entered knows the
			/// writer is held inside the write.
			/// </summary>
			public override void FileWriteAllText(string path, string content) { Entered.Set(); Open.Wait(); lock (Files) { Files[path] = content; Writes++; } }
		}

		private MemoryFiles files;

		[TestInitialize]
		public void FreshSettings()
		{
			files = new MemoryFiles();
			iFileAccess.SetActive(files);
			// Nulls the cached settings so the next property read loads the file again.
			typeof(UserSettings).GetField("settings", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
			// Stops any cloud copy left from an earlier test.
			SettingsServer.Terminate();
			UserSettings.Override = null;
		}

		// Saving runs in the background: wait until it has written
		private JObject SavedFile(int writes = 1)
		{
			// Waits up to 500 × 10 ms = 5 s for the count, plus 50 ms for a write that may follow.
			// It does not fail on timeout; it parses whatever the file holds.
			for (int i = 0; i < 500 && files.Writes < writes; i++)
				Thread.Sleep(10);
			Thread.Sleep(50);
			lock (files.Files) return JObject.Parse(files.Files[SettingsFile]);
		}

		[TestMethod]
		public void SettingsFile_IsRead_WithDefaults_AndAChangeIsSavedKeepingUnknownKeys()
		{
			// laterVersionKey is not a setting; the saved file must still carry it.
			files.Files[SettingsFile] = "{\"countdownTime\": 30, \"chartType\": \"HORIZONTAL\", \"laterVersionKey\": 7}";

			// Values missing from the file read as their defaults.
			Assert.AreEqual(30, UserSettings.CountdownTime);
			Assert.AreEqual(TWChartType.HORIZONTAL, UserSettings.ChartType);
			Assert.IsTrue(UserSettings.UseBulletsOnChart);
			Assert.AreEqual(ChartValueFormat.PERCENT, UserSettings.ChartValueFormat);
			Assert.IsTrue(UserSettings.SupportsClickers);

			UserSettings.SupportsClickers = false;
			JObject saved = SavedFile();
			Assert.IsFalse((bool)saved["supportsClickers"]);
			Assert.AreEqual("HORIZONTAL", (string)saved["chartType"]);
			Assert.AreEqual(7, (int)saved["laterVersionKey"]);

			// A change made while the save before it still writes is saved after that one
			files.Open.Reset();
			// Write 1 stored false. Write 2 (true) is held inside the write while the value
			// changes to false. After release, write 3 must store false.
			files.Entered.Reset();
			UserSettings.SupportsClickers = true;
			files.Entered.Wait(5000);
			UserSettings.SupportsClickers = false;
			files.Open.Set();
			Assert.IsFalse((bool)SavedFile(3)["supportsClickers"]);
		}

		[TestMethod]
		public void UnreadableSettingsFile_GivesTheDefaults()
		{
			// A file that does not parse gives the defaults, such as 60 and CHECKMARK.
			files.Files[SettingsFile] = "{ not json";
			Assert.AreEqual(60, UserSettings.CountdownTime);
			Assert.AreEqual(CAIType.CHECKMARK, UserSettings.CorrectAnswerIndicator);
		}

		[TestMethod]
		public void SignedIn_SavingCopiesToTheCloud_AndReloadReadsItBack()
		{
			using (var server = new CloudServer.CloudServer())
			{
				var account = server.AddAccount("settings@example.org", "pw", "Sam", "Settings", "Example College", "HIGHER_EDUCATION");
				RegionsServer.Initialize(server.BaseUrl, ApiRequestHandler.CleanInstance);
				Assert.IsTrue(RegionsServer.Instance.LoadRegions());
				RegionsServer.SelectedRegion = RegionsServer.Instance.GetRegion("local");
				try
				{
					// Signs in with the cookie string SignInData builds from the server's login.
					Assert.IsTrue(AuthenticationModule.AffirmCredentials(SignInData(server.BaseUrl, "settings@example.org", "pw")));
					ApiRequestHandler.Initialize(BelviTroAccount.AuthCookie, BelviTroAccount.IdentCookie, BelviTroAccount.GatewayServer);
					SettingsServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);

					// Nothing has been stored for the account yet, so the reload reports false.
					Assert.IsFalse(UserSettings.ReloadSettings(), "nothing in the cloud yet");
					UserSettings.DefaultCourse = "course-7";
					UserSettings.SaveSettings();
					// Waits only for the file write; the next line counts on the cloud copy being
					// stored by then.
					SavedFile();
					Assert.AreEqual("course-7", (string)JObject.Parse(account.settings)["defaultCourse"]);

					// Clears the settings and stops SettingsServer, which is then started again so
					// the reload can reach the cloud. DefaultCourse is null because the fresh
					// files are empty.
					FreshSettings();
					SettingsServer.Initialize(BelviTroAccount.GatewayServer, ApiRequestHandler.Instance);
					Assert.IsNull(UserSettings.DefaultCourse);
					Assert.IsTrue(UserSettings.ReloadSettings());
					Assert.AreEqual("course-7", UserSettings.DefaultCourse);
				}
				finally
				{
					// Undoes the sign-in, server and region so later tests start signed out.
					AuthenticationModule.Logout();
					SettingsServer.Terminate();
					RegionsServer.SelectedRegion = null;
				}
			}
		}

		// The login data the sign-in program hands over: the account service's session cookies
		internal static string SignInData(string baseUrl, string email, string password)
		{
			// Joins the cookies as "name=value; name=value".
			return string.Join("; ", UnitTest.ResponseWare.LiveSessionTests.SignInCookies(baseUrl, email, password).Select(c => c.Name + "=" + c.Value));
		}

		[TestMethod]
		public void SettingsDialogCopy_ResetsItsAddinSettingsOnly_AndApplyingItSaves()
		{
			UserSettings.CountdownTime = 20;
			UserSettings.CountdownTimeAW = 25;
			// The copy is separate: changing it leaves the live settings at their VERTICAL
			// default.
			UserSettings.InternalUserSettings edit = UserSettings.Copy();
			edit.chartType = TWChartType.PIE;
			Assert.AreEqual(TWChartType.VERTICAL, UserSettings.ChartType, "the copy is not the live settings");

			// Resets the chart type and countdownTime to 60 but leaves countdownTimeAW at 25;
			// ResetAWSettings resets that one.
			edit.ResetAddinSettings();
			Assert.AreEqual(TWChartType.VERTICAL, edit.chartType);
			Assert.AreEqual(60, edit.countdownTime);
			Assert.AreEqual(25, edit.countdownTimeAW);
			edit.ResetAWSettings();
			Assert.AreEqual(60, edit.countdownTimeAW);

			edit.sendNonPollingSlides = false;
			// Applying copies the edit back into the live settings and saves.
			UserSettings.ApplyUserSettings(edit);
			Assert.IsFalse(UserSettings.SendNonPollingSlides);
			Assert.IsFalse((bool)SavedFile()["sendNonPollingSlides"]);
		}

		[TestMethod]
		public void CustomQuestions_KeepTheFiveNewest_AndBuildTheirQuestion()
		{
			// Waiting for each save keeps the writes from overlapping. After six adds only the
			// five newest remain, newest first, and q1 is dropped.
			for (int i = 1; i <= 6; i++)
			{
				UserSettings.AddCustomQuestion(new UserSettings.CustomQuestion { name = "q" + i, questionText = "Question " + i, answers = new List<string> { "Yes", "No" } });
				SavedFile(i);
			}
			CollectionAssert.AreEqual(new[] { "q6", "q5", "q4", "q3", "q2" }, UserSettings.CustomQuestions.Select(q => q.name).ToArray());

			// The polling type picks the model: multiple choice carries the text and both answers,
			// and the other two types give their own models.
			var choice = (TWMultipleChoiceQuestionModel)UserSettings.CustomQuestions[0].BuildQuestion(TWAPollingType.MULTIPLE_CHOICE);
			Assert.AreEqual("Question 6", choice.questiontext);
			Assert.AreEqual(2, choice.answers.answer.Count);
			Assert.IsInstanceOfType(UserSettings.CustomQuestions[0].BuildQuestion(TWAPollingType.WORDCLOUD), typeof(TWShortAnswerQuestionModel));
			Assert.IsInstanceOfType(UserSettings.CustomQuestions[0].BuildQuestion(TWAPollingType.NUMERIC_RESPONSE), typeof(TWNumericResponseQuestionModel));
		}

		[TestMethod]
		public void ShapeSizePosition_IsSavedReplacedAndCleared()
		{
			UserSettings.SaveCustomSizePosition(new UserSettings.SizePosition("chart", 10, 20, 300, 200));
			SavedFile();
			// A second save under the same name replaces the entry, so the file holds a single one
			// with left 15.
			UserSettings.SaveCustomSizePosition(new UserSettings.SizePosition("chart", 15, 25, 320, 210));
			Assert.AreEqual(15, (float)SavedFile(2)["customSizePositions"].Single()["left"]);
			Assert.AreEqual(320f, UserSettings.GetCustomSizePosition("chart").width);

			UserSettings.ClearCustomSizePosition("chart");
			Assert.IsNull(UserSettings.GetCustomSizePosition("chart"));
		}

		// While an older deck's slides are converted, the converter's chart settings stand for the user's
		[TestMethod]
		public void ActiveConverter_StandsForTheChartSettings_WhileSet()
		{
			// The file sets HORIZONTAL and COUNT; while a converter is active it supplies VERTICAL
			// and PERCENT instead.
			files.Files[SettingsFile] = "{\"chartType\": \"HORIZONTAL\", \"chartValueFormat\": \"COUNT\"}";
			Assert.AreEqual(TWChartType.HORIZONTAL, UserSettings.ChartType);
			var beta = new QualeNo.Utilities.Conversion.TWBeta.TWBetaConverter(new Microsoft.Office.Interop.PowerPoint.Application().CreatePresentation("Beta"));

			QualeNo.Utilities.Conversion.ITPSlideConverter.ActiveConverter = beta;
			Assert.AreEqual(TWChartType.VERTICAL, UserSettings.ChartType);
			Assert.AreEqual(ChartValueFormat.PERCENT, UserSettings.ChartValueFormat);
			QualeNo.Utilities.Conversion.ITPSlideConverter.ActiveConverter = null;
			Assert.AreEqual(TWChartType.HORIZONTAL, UserSettings.ChartType);
			Assert.AreEqual(ChartValueFormat.COUNT, UserSettings.ChartValueFormat);
		}

		[TestMethod]
		public void DefaultAnswerChoices_OutsideTwoToTen_AreFour()
		{
			// Of the values checked, 11 and 1 read as 4 and 10 is kept.
			files.Files[SettingsFile] = "{\"defaultAnswerChoicesAW\": 11}";
			Assert.AreEqual(4, UserSettings.DefaultAnswerChoicesAW);
			UserSettings.DefaultAnswerChoicesAW = 10;
			Assert.AreEqual(10, UserSettings.DefaultAnswerChoicesAW);
			UserSettings.DefaultAnswerChoicesAW = 1;
			Assert.AreEqual(4, UserSettings.DefaultAnswerChoicesAW);
		}
	}
}
