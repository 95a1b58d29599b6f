/*
 * Checks two desktop-app jobs. ChartModule draws final hot-spot results over the shared static
 * hotspotImage: the test draws twice and checks that drawing leaves the results' point count
 * unchanged. The question XML is read and written the same way under a comma-decimal culture.
 * RegisterAddIn blocks the add-in under DRALEZA6_PROGID by setting its LoadBehavior to 0, and
 * restores the first setting even when blocked twice.
 */
using System.Drawing;
using DraleZaWeb;
using DraleZaWeb.Utilities;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Microsoft.Win32;
using ResponseWare;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;

namespace UnitTest.DesktopApp
{
	[TestClass]
	public class DraleZaWebTests
	{
		/// <summary>
		/// One group, named left, holds a rectangle over the top-left quarter, given as fractions
		/// from 0 to 1.
		/// </summary>
		private const string Spot = "<questionlist><questions><hotspot><questiontext>Where?</questiontext><areas><group><name>left</name><valuetype>1</valuetype>"
			+ "<shapes><rectangle left=\"0\" top=\"0\" right=\"0.5\" bottom=\"0.5\" /></shapes></group></areas></hotspot></questions></questionlist>";

		// The Anywhere window redraws the final hot-spot results on each refresh: the points and the correct area
		[TestMethod]
		public void HotSpotChart_DrawsThePointsAndCorrectArea_AcrossRefreshes()
		{
			var spot = (TWHotSpotQuestion)TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(Spot));
			// The first point lies inside the area and the second outside it.
			spot.AddPointResponse("d1", new RWPoint(0.25f, 0.25f));
			spot.AddPointResponse("d2", new RWPoint(0.75f, 0.75f));
			var picture = new Bitmap(320, 180);
			using (Graphics g = Graphics.FromImage(picture)) g.Clear(Color.White);
			// ChartModule draws over this shared static image. It is set to plain white, so
			// untouched pixels can be compared with white.
			ChartModule.hotspotImage = picture;
			TWResults results = spot.FinalResults;
			// The count is recorded before drawing and checked again afterwards.
			int points = results.otherPoints.Count;

			// Only the second drawing is checked, to show that a repeated refresh still draws
			// everything.
			using (Image first = ChartModule.CreateHotspotImage(results, (TWHotSpotQuestionModel)spot.baseModel))
			using (Bitmap second = (Bitmap)ChartModule.CreateHotspotImage(results, (TWHotSpotQuestionModel)spot.baseModel))
			{
				Assert.AreEqual(new Size(320, 180), second.Size);
				// The fractions map to pixels: 0.25 × 320 = 80 and 0.25 × 180 = 45; 0.75 gives 240
				// and 135.
				foreach (Point mark in new[] { new Point(80, 45), new Point(240, 135) })
				{
					Color c = second.GetPixel(mark.X, mark.Y);
					Assert.IsTrue(c.B > c.R + 60 && c.B > c.G + 60, "a point's mark at " + mark + ": " + c);
				}
				// (140,10) lies inside the area (0 to 160 across, 0 to 90 down) and away from
				// either mark.
				Color area = second.GetPixel(140, 10);
				Assert.IsTrue(area.G > area.R + 30 && area.G > area.B + 30, "the correct area tinted: " + area);
				Assert.AreEqual(Color.White.ToArgb(), second.GetPixel(300, 10).ToArgb(), "the rest untouched");
			}
			Assert.AreEqual(points, spot.FinalResults.otherPoints.Count);

			// Where decimals are written with a comma, the areas are read and written as given
			var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
			// de-DE writes decimals with a comma, so a culture-dependent parse or format of "0.5"
			// would fail here.
			System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
			try
			{
				var model = (TWHotSpotQuestionModel)TWQuestionModel.LoadQuestionXML(Spot);
				Assert.AreEqual(new PointF(0.5f, 0.5f), model.areas.group[0].shapes[0].bottomRight);
				StringAssert.Contains(model.SaveQuestionXML(), "right=\"0.5\"");
			}
			finally
			{
				// The thread's culture is restored so later tests on this thread are unaffected.
				System.Threading.Thread.CurrentThread.CurrentCulture = culture;
			}
		}

		// Launching PowerPoint sets the older add-in aside and restores it after (Mono's registry stands in for Windows')
		[TestMethod]
		public void OlderAddIn_IsBlockedWhilePowerPointStarts_AndRestoredAfter()
		{
			const string older = @"Software\Microsoft\Office\PowerPoint\Addins\" + RegisterAddIn.DRALEZA6_PROGID;
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(older))
				key.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
			var register = new RegisterAddIn();
			try
			{
				register.BlockDraleZa6();
				// A second block must not overwrite the saved setting with the 0 the first block
				// wrote.
				register.BlockDraleZa6();
				using (RegistryKey key = Registry.CurrentUser.OpenSubKey(older))
					Assert.AreEqual(0, (int)key.GetValue("LoadBehavior"));
				register.RestoreDraleZa6();
				using (RegistryKey key = Registry.CurrentUser.OpenSubKey(older))
					Assert.AreEqual(3, (int)key.GetValue("LoadBehavior"), "blocking twice keeps the first setting");
			}
			finally
			{
				// Passing false makes the cleanup skip, rather than throw on, a key that is
				// already gone.
				Registry.CurrentUser.DeleteSubKeyTree(older, false);
			}
		}
	}
}
