/*
 * Draws charts with each engine onto real bitmaps and checks them by pixel color. ThreeAnswers
 * gives counts of 6, 2 and 0. The test generator's three colors stay undarkened as the first three
 * of ChartColors' ten, and the tests expect red, blue and green for answers 0, 1 and 2. The boxes
 * written back to answerBox locate each bar or word. Pixel-by-pixel comparison with a fresh
 * generator shows that a reused one keeps nothing from its last chart.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using TTChartEngine;

namespace UnitTest.ChartEngine
{
	[TestClass]
	public class TTChartGeneratorTests
	{
		private static TTChartResults ThreeAnswers()
		{
			// 6, 2 and 0 of 8 responses; in 2-D the zero count must give a bar with no pixels.
			var data = new TTChartResults { responseCount = 8, highest = 6 };
			data.results.Add(new TTChartResults.TTChartResult("Apples", "A", 6, true, "g1"));
			data.results.Add(new TTChartResults.TTChartResult("Pears", "B", 2, false, "g2"));
			data.results.Add(new TTChartResults.TTChartResult("Plums", "C", 0, false, "g3"));
			return data;
		}

		private static TTChartGenerator Generator(bool threeD, ChartValueFormat format)
		{
			return new TTChartGenerator
			{
				UsingScale = false,
				ThreeDimensional = threeD,
				ShowCorrectIndicators = true,
				ValueFormat = format,
				baseFont = new Font("DejaVu Sans", 18),
				Colors = new[] { Color.Red, Color.Blue, Color.Green }
			};
		}

		// Pixels of a bar's own hue in the column through the middle of its hit box
		private static int BarHeight(Bitmap image, TTChartResults.TTChartResult result, Func<Color, bool> hue)
		{
			// The middle of the box as a share, scaled to pixels; a box from 0.1 to 0.3 on an
			// 800-pixel image gives column 160.
			int x = (int)((result.answerBox.Value.Left + result.answerBox.Value.Width / 2) * image.Width);
			int count = 0;
			for (int y = 0; y < image.Height; y++)
			{
				if (hue(image.GetPixel(x, y))) count++;
			}
			return count;
		}

		/// <summary>
		/// A pixel matches a hue when it is mostly opaque and that channel beats both others by
		/// over 60. Pure red, blue or green and their repeats darkened up to 75% pass; white, black
		/// and grey do not.
		/// </summary>
		private static bool Reddish(Color c) { return c.A > 128 && c.R > c.G + 60 && c.R > c.B + 60; }
		private static bool Bluish(Color c) { return c.A > 128 && c.B > c.R + 60 && c.B > c.G + 60; }
		private static bool Greenish(Color c) { return c.A > 128 && c.G > c.R + 60 && c.G > c.B + 60; }

		[TestMethod]
		public void VerticalBars_2DAnd3D_HeightsFollowTheCounts()
		{
			foreach (bool threeD in new[] { false, true })
			{
				var data = ThreeAnswers();
				var image = (Bitmap)Generator(threeD, ChartValueFormat.PERCENT_1).GenerateImage(data, new Size(800, 600), TTChartGenerator.TTChartEngineType.VerticalBar);

				Assert.AreEqual(new Size(800, 600), image.Size);
				int apples = BarHeight(image, data.results[0], Reddish);
				int pears = BarHeight(image, data.results[1], Bluish);
				Assert.IsTrue(pears > 10, "2-D: " + !threeD + ", pears bar " + pears);
				Assert.IsTrue(apples > 2 * pears, "apples " + apples + " against pears " + pears);
				// In 3-D the zero bar may show some green, but less than half the pears column.
				Assert.IsTrue(BarHeight(image, data.results[2], Greenish) < pears / 2);
				if (!threeD)
				{
					// 6 votes against 2: three times as high
					Assert.IsTrue(Math.Abs(apples - 3 * pears) <= 4, "2-D apples " + apples + " against pears " + pears);
					Assert.AreEqual(0, BarHeight(image, data.results[2], Greenish));
				}
			}
		}

		[TestMethod]
		public void FindResultAtPoint_ReturnsTheBarUnderThePoint()
		{
			var generator = Generator(true, ChartValueFormat.COUNT);
			// A new generator has no data set, so the lookup returns null.
			Assert.IsNull(generator.FindResultAtPoint(new PointF(0.5f, 0.5f)), "nothing drawn yet");

			var data = ThreeAnswers();
			generator.GenerateImage(data, new Size(600, 400), TTChartGenerator.TTChartEngineType.VerticalBar);

			foreach (var result in data.results)
			{
				RectangleF box = result.answerBox.Value;
				// The test expects every box, the zero bar's included, to span the middle height.
				Assert.AreSame(result, generator.FindResultAtPoint(new PointF(box.Left + box.Width / 2, 0.5f)));
			}
			Assert.IsTrue(data.results[0].answerBox.Value.Right <= data.results[1].answerBox.Value.Left);
			// A point just inside the right edge is expected to lie past the last bar.
			Assert.IsNull(generator.FindResultAtPoint(new PointF(0.999f, 0.5f)));
		}

		[TestMethod]
		public void ReusedGenerator_DrawsOnlyTheNewChart()
		{
			var generator = Generator(false, ChartValueFormat.COUNT);
			generator.GenerateImage(ThreeAnswers(), new Size(800, 600), TTChartGenerator.TTChartEngineType.VerticalBar);

			var two = new TTChartResults { responseCount = 4, highest = 3 };
			two.results.Add(new TTChartResults.TTChartResult("Yes", "A", 3, false, null));
			two.results.Add(new TTChartResults.TTChartResult("No", "B", 1, false, null));
			var image = (Bitmap)generator.GenerateImage(two, new Size(800, 600), TTChartGenerator.TTChartEngineType.VerticalBar);
			var fresh = (Bitmap)Generator(false, ChartValueFormat.COUNT).GenerateImage(two, new Size(800, 600), TTChartGenerator.TTChartEngineType.VerticalBar);

			// Every second pixel in each direction must match a chart drawn by a generator with no
			// earlier chart.
			for (int y = 0; y < image.Height; y += 2)
				for (int x = 0; x < image.Width; x += 2)
					Assert.AreEqual(fresh.GetPixel(x, y), image.GetPixel(x, y), "pixel " + x + "," + y);
		}

		[TestMethod]
		public void BlankImage_IsTransparentOfTheRequestedSize()
		{
			var image = (Bitmap)TTChartGenerator.GenerateBlankImage(new Size(40, 30));
			Assert.AreEqual(new Size(40, 30), image.Size);
			for (int y = 0; y < 30; y++)
				for (int x = 0; x < 40; x++)
					Assert.AreEqual(0, image.GetPixel(x, y).A);
		}

		[TestMethod]
		public void HotSpot_PointsAndCorrectAreas_AreDrawnOntoThePicture()
		{
			var picture = new Bitmap(200, 100);
			using (var g = Graphics.FromImage(picture)) g.Clear(Color.White);
			var generator = new TTChartGenerator
			{
				correctAreas = new List<RectangleF> { new RectangleF(0.5f, 0f, 0.5f, 1f) },
				otherPoints = new List<PointF> { new PointF(0.25f, 0.5f) }
			};

			// No data set is needed for a hot spot overlay. The overlay is 400 × 200, twice the
			// picture, so the dot at shares (0.25, 0.5) sits at (100, 100) there and at (50, 50)
			// after merging.
			var overlay = generator.GenerateImage(null, new Size(400, 200), TTChartGenerator.TTChartEngineType.HotSpot);
			var merged = (Bitmap)generator.MergeImages(picture, overlay);

			Assert.AreEqual(picture.Size, merged.Size);
			Assert.IsTrue(Bluish(merged.GetPixel(50, 50)), "the point");
			Color area = merged.GetPixel(150, 20);
			// Green (0, 128, 0) at alpha 96 over white gives about (159, 207, 159), well past the
			// 30 margin.
			Assert.IsTrue(area.G > area.R + 30 && area.G > area.B + 30, "the correct area " + area);
			Assert.AreEqual(Color.White.ToArgb(), merged.GetPixel(20, 10).ToArgb(), "the rest of the picture");
		}

		[TestMethod]
		public void HorizontalBars_TopToBottom_LengthsFollowTheCounts()
		{
			var data = ThreeAnswers();
			var image = (Bitmap)Generator(false, ChartValueFormat.COUNT).GenerateImage(data, new Size(800, 300), TTChartGenerator.TTChartEngineType.HorizontalBar);

			Func<int, Func<Color, bool>, int> length = (index, hue) =>
			{
				RectangleF box = data.results[index].answerBox.Value;
				int y = (int)((box.Top + box.Height / 2) * image.Height);
				int count = 0;
				for (int x = 0; x < image.Width; x++)
					if (hue(image.GetPixel(x, y))) count++;
				return count;
			};
			// The 0.001 slack allows for float rounding where neighbouring boxes meet.
			Assert.IsTrue(data.results[0].answerBox.Value.Bottom <= data.results[1].answerBox.Value.Top + 0.001f, "answer order");
			int apples = length(0, Reddish), pears = length(1, Bluish);
			Assert.IsTrue(pears > 20, "pears bar " + pears);
			// 6 votes against 2 again, so apples must be three times pears within 6 pixels.
			Assert.IsTrue(Math.Abs(apples - 3 * pears) <= 6, "apples " + apples + " against pears " + pears);
			Assert.AreEqual(0, length(2, Greenish));
		}

		[TestMethod]
		public void Pie_SlicesTakeTheirShareClockwiseFromTheTop()
		{
			var data = ThreeAnswers();
			data.results[2].count = 4; // 6, 2 and 4 of 12: a half, a sixth, a third
			var image = (Bitmap)Generator(false, ChartValueFormat.PERCENT_0).GenerateImage(data, new Size(400, 400), TTChartGenerator.TTChartEngineType.Pie);

			Func<double, Color> at = degrees =>
			{
				// Turns a clock angle, 0 at the top and growing clockwise, into a screen angle
				// from the +x axis; because y points down, 10° maps to −80°, just right of the
				// top.
				double angle = (degrees - 90) * Math.PI / 180;
				return image.GetPixel((int)(200 + 150 * Math.Cos(angle)), (int)(200 + 150 * Math.Sin(angle)));
			};
			// Apples take 180°, pears 60° and plums 120°, so each pair of samples sits inside one
			// slice.
			Assert.IsTrue(Reddish(at(10)) && Reddish(at(170)), "apples: 0 to 180 degrees");
			Assert.IsTrue(Bluish(at(190)) && Bluish(at(230)), "pears: 180 to 240 degrees");
			Assert.IsTrue(Greenish(at(250)) && Greenish(at(350)), "plums: 240 to 360 degrees");
		}

		[TestMethod]
		public void Wordcloud_LargerCountsLarger_AllInsideAndTheSameAfterAnotherChart()
		{
			var words = new TTChartResults { responseCount = 9, highest = 5 };
			// Counts: photosynthesis 13, light 1, water 1, sun 2.
			foreach (var word in new[] { "photosynthesis", "light", "water", "sun" })
				words.results.Add(new TTChartResults.TTChartResult(word, null, word.Length == 5 ? 1 : word.Length - 1, false, null));

			var generator = Generator(true, ChartValueFormat.COUNT);
			generator.UseBullets = true;
			// A bar chart comes first, with bullets and 3-D set, yet the cloud must match one from
			// a fresh default generator drawn through the Cloud type.
			generator.GenerateImage(ThreeAnswers(), new Size(780, 580), TTChartGenerator.TTChartEngineType.VerticalBar);
			var image = (Bitmap)generator.GenerateImage(words, new Size(780, 580), TTChartGenerator.TTChartEngineType.Wordcloud);

			var boxes = words.results.ConvertAll(result => result.answerBox.Value);
			Assert.IsTrue(boxes[0].Height > boxes[3].Height && boxes[3].Height > boxes[1].Height, "13 > 2 > 1 responses");
			for (int i = 0; i < boxes.Count; i++)
			{
				// Boxes are shares, so lying inside means lying within the unit square.
				Assert.IsTrue(new RectangleF(0, 0, 1, 1).Contains(boxes[i]), words.results[i].name + " inside");
				for (int j = i + 1; j < boxes.Count; j++)
					Assert.IsFalse(boxes[i].IntersectsWith(boxes[j]), words.results[i].name + " over " + words.results[j].name);
			}

			var fresh = (Bitmap)new TTChartGenerator { baseFont = new Font("DejaVu Sans", 18), Colors = new[] { Color.Red, Color.Blue, Color.Green } }
				.GenerateImage(words, new Size(780, 580), TTChartGenerator.TTChartEngineType.Cloud);
			for (int y = 0; y < image.Height; y += 3)
				for (int x = 0; x < image.Width; x += 3)
					Assert.AreEqual(fresh.GetPixel(x, y), image.GetPixel(x, y), "pixel " + x + "," + y);
		}
	}
}
