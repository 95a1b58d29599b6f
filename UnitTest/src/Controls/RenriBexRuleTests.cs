/*
 * Drives key handling in NumericTextBox and ScoreBox through their protected OnKeyPress, via small
 * subclasses and a shared Type helper. It then checks the values that setting Text directly
 * yields, and checks the image helpers in DrawingCommon.
 */
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using RenriBex;

namespace UnitTest.Controls
{
	[TestClass]
	public class RenriBexRuleTests
	{
		// Types a key at the end of the box as the control's own key handling lets it through
		private static bool Type(TextBox box, System.Action<KeyPressEventArgs> press, char key)
		{
			// The caret goes to the end, so an accepted key is appended, just as the next lines
			// do.
			box.SelectionStart = box.Text.Length;
			var e = new KeyPressEventArgs(key);
			press(e);
			// This copies TextBox's rule of inserting a character only when the handler leaves
			// Handled unset. A handler that rewrites Text itself and sets Handled gets no extra
			// character.
			if (!e.Handled) box.Text += key;
			return !e.Handled;
		}

		private class TypedNumber : NumericTextBox
		{
			/// <summary>
			/// OnKeyPress is protected, so each subclass passes it to the helper as a delegate.
			/// </summary>
			public bool Type(char key) { return RenriBexRuleTests.Type(this, OnKeyPress, key); }
		}

		private class TypedScore : ScoreBox
		{
			public bool Type(char key) { return RenriBexRuleTests.Type(this, OnKeyPress, key); }
		}

		[TestMethod]
		public void NumericTextBox_ClampsToItsRange_AndFiltersKeys()
		{
			var box = new TypedNumber();
			box.Text = "5";
			Assert.AreEqual(5.0, box.Value);
			// Setting Text directly skips key filtering, but the box still clamps the value: 20000
			// becomes 10000.
			box.Text = "20000";
			Assert.AreEqual("10000", box.Text);
			box.MinValue = 2;
			box.Text = "1";
			Assert.AreEqual("2", box.Text);

			box.Text = "12";
			Assert.IsFalse(box.Type('a'));
			// With no DecimalPlaces set, a point is refused.
			Assert.IsFalse(box.Type('.'), "no decimals allowed");
			Assert.IsTrue(box.Type('3'));
			Assert.AreEqual(123.0, box.Value);
			box.DecimalPlaces = 1;
			Assert.IsTrue(box.Type('.'));
			Assert.IsTrue(box.Type('5'));
			// With DecimalPlaces 1, a second digit after the point is refused.
			Assert.IsFalse(box.Type('5'), "one decimal at most");
			Assert.AreEqual("123.5", box.Text);

			box.MinValue = -50;
			box.Text = "";
			// With a negative MinValue, a lone '-' is accepted as the start of a number.
			Assert.IsTrue(box.Type('-'), "a negative number begins with its sign");
			Assert.IsTrue(box.Type('7'));
			Assert.AreEqual(-7.0, box.Value);
		}

		[TestMethod]
		public void ScoreBox_TogglesSign_TrimsDecimals_AndRejectsOtherKeys()
		{
			var score = new TypedScore();
			Assert.IsTrue(score.Type('5'));
			Assert.AreEqual(5.0, score.Value);
			// With MinValue 0, '-' is refused and the text stays 5.
			Assert.IsFalse(score.Type('-'));
			Assert.AreEqual("5", score.Text, "no negative scores while MinValue is 0");
			Assert.IsFalse(score.Type('x'));

			score.MinValue = -10;
			// The result is ignored because '-' toggles the sign by rewriting Text. That sets
			// Handled, so Type returns false even though the value flips.
			score.Type('-');
			Assert.AreEqual(-5.0, score.Value);
			score.Type('-');
			Assert.AreEqual(5.0, score.Value);

			score.DecimalPlaces = 1;
			score.Text = "";
			score.Type('.');
			// A point typed into an empty box is mended to "0.".
			Assert.AreEqual("0.", score.Text);
			score.Type('2');
			score.Type('7');
			// The 7 is refused as a second decimal digit, leaving "0.2".
			Assert.AreEqual("0.2", score.Text);
			score.MaxValue = 10;
			score.Text = "";
			score.Type('1');
			Assert.IsFalse(score.Type('1'), "11 is above MaxValue");
			score.Text = "12";
			// Text set directly may be out of range; the value is then null rather than clamped.
			Assert.IsNull(score.Value, "out of range is no value");
		}

		[TestMethod]
		public void ImageHelpers_ScaleDarkenAndFit()
		{
			// The left 100x100 square is opaque white, and the right half stays transparent.
			Image image = new Bitmap(200, 100);
			using (var g = Graphics.FromImage(image))
			{
				g.Clear(Color.Transparent);
				g.FillRectangle(Brushes.White, 0, 0, 100, 100);
			}

			// The original is kept because ScaleImage replaces the reference passed to it.
			Image original = image;
			Image scaled = DrawingCommon.ScaleImage(ref image, new SizeF(0.5f, 0.5f));
			Assert.AreSame(scaled, image);
			Assert.AreEqual(new Size(100, 50), scaled.Size);
			Assert.AreEqual(new Size(200, 100), original.Size);

			Bitmap dark = DrawingCommon.DarkenImage(original, Branding.Primary);
			Assert.AreEqual(Branding.Primary.ToArgb(), dark.GetPixel(50, 50).ToArgb());
			// Pixel 150 lies in the transparent half, so it keeps alpha 0 after darkening.
			Assert.AreEqual(0, dark.GetPixel(150, 50).A);

			// 200x100 fits into 32x32 as 32x16, drawn on rows 8 to 23. Row 2 is above it, (4,16)
			// falls in the white half, and (28,16) in the transparent half.
			var fitted = (Bitmap)DrawingCommon.FixImageSize(original, 32, 32);
			Assert.AreEqual(new Size(32, 32), fitted.Size);
			Assert.AreEqual(0, fitted.GetPixel(4, 2).A, "above the wide image");
			Assert.AreEqual(255, fitted.GetPixel(4, 16).A);
			Assert.AreEqual(0, fitted.GetPixel(28, 16).A);
		}
	}
}
