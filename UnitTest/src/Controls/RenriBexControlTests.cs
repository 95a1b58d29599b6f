/*
 * Renders RenriBex controls with DrawToBitmap, without showing them, and compares sampled pixels
 * against the Branding colours. Middle samples the horizontal middle, 4 pixels below the top. A
 * subclass exposes the protected OnMouseEnter so hover can be tested without a mouse. The click
 * test is the only one that puts its control on a shown form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using RenriBex;

namespace UnitTest.Controls
{
	[TestClass]
	public class RenriBexControlTests
	{
		/// <summary>
		/// OnMouseEnter is protected, so a subclass is needed to call it.
		/// </summary>
		private class HoverButton : StandardButton
		{
			public void Hover() { OnMouseEnter(EventArgs.Empty); }
		}

		private static Bitmap Draw(Control control)
		{
			var bitmap = new Bitmap(control.Width, control.Height);
			control.DrawToBitmap(bitmap, new Rectangle(0, 0, control.Width, control.Height));
			return bitmap;
		}

		private static Color Middle(Control control)
		{
			return Draw(control).GetPixel(control.Width / 2, 4);
		}

		[TestMethod]
		public void StandardButton_DarkStyle_DeepensOnHover_AndOpensItsMenuInsteadOfClicking()
		{
			var button = new HoverButton { ButtonStyle = LorvoniaButtonStyle.Dark, Size = new Size(120, 40) };
			// The plain dark fill is Primary; after Hover() it must be DeepPrimary.
			Assert.AreEqual(Branding.Primary.ToArgb(), Middle(button).ToArgb());
			button.Hover();
			Assert.AreEqual(Branding.DeepPrimary.ToArgb(), Middle(button).ToArgb());

			// The button goes on a shown form before its clicks are tried.
			var form = new Form();
			form.Controls.Add(button);
			form.Show();
			int clicks = 0;
			button.Click += (s, e) => clicks++;
			button.PerformClick();
			Assert.AreEqual(1, clicks);
			// Once the button has a menu, the next click must show the menu and leave the count at
			// 1.
			button.ContextMenuStrip = new ContextMenuStrip();
			button.ContextMenuStrip.Items.Add("Item");
			button.PerformClick();
			Assert.AreEqual(1, clicks);
			Assert.IsTrue(button.ContextMenuStrip.Visible);
			form.Close();
		}

		[TestMethod]
		public void ToggleButton_ClickFlipsPressedState()
		{
			var toggle = new ToggleButton { ButtonStyle = LorvoniaButtonStyle.NoBorder, Text = "On", Size = new Size(120, 40) };
			// The colour is sampled before any click, to compare with later.
			Color unpressed = Middle(toggle);
			bool? reported = null;
			toggle.PressedStateChanged += (s, e) => reported = e.PressedState;

			toggle.PerformClick();
			Assert.IsTrue(toggle.Pressed);
			Assert.AreEqual(true, reported);
			Assert.AreEqual(Branding.Primary.ToArgb(), Middle(toggle).ToArgb());
			// This makes sure the pressed check is meaningful: the pressed colour must differ from
			// the unpressed one.
			Assert.AreNotEqual(unpressed.ToArgb(), Branding.Primary.ToArgb());

			toggle.PerformClick();
			// A second click flips the state back, reports false and restores the first colour.
			Assert.AreEqual(false, reported);
			Assert.AreEqual(unpressed.ToArgb(), Middle(toggle).ToArgb());
		}

		[TestMethod]
		public void StandardRadioButton_DarkStyle_FillsWhenChecked()
		{
			var radio = new StandardRadioButton { ButtonStyle = LorvoniaButtonStyle.Dark, Size = new Size(120, 40) };
			// The underscore is needed because unchecked is a C# keyword.
			Color unchecked_ = Middle(radio);
			radio.Checked = true;
			Assert.AreEqual(Branding.Primary.ToArgb(), Middle(radio).ToArgb());
			Assert.AreNotEqual(unchecked_.ToArgb(), Branding.Primary.ToArgb());
		}

		[TestMethod]
		public void StandardCheckBox_IndeterminateDrawsADash()
		{
			// Black on white makes the dash pixel exactly black.
			var box = new StandardCheckBox { Size = new Size(120, 30), ForeColor = Color.Black, BackColor = Color.White };
			box.CheckState = CheckState.Indeterminate;
			Bitmap image = Draw(box);
			// For a height of 30, this reads row 15, five pixels right of the left padding, where
			// a dash would cross.
			Assert.AreEqual(Color.Black.ToArgb(), image.GetPixel(box.Padding.Left + 5, box.Height / 2).ToArgb());
		}

		[TestMethod]
		public void AlertLabel_StylesPickTheirBrandingColours()
		{
			var label = new AlertLabel { Size = new Size(200, 40) };
			var expected = new[]
			{
				Tuple.Create(LorvoniaAlertStyle.Default, Branding.AlertDefaultBackground, Branding.AlertDefaultBorder),
				Tuple.Create(LorvoniaAlertStyle.Alert, Branding.AlertAlertBackground, Branding.AlertAlertBorder),
				Tuple.Create(LorvoniaAlertStyle.Caution, Branding.AlertCautionBackground, Branding.AlertCautionBorder),
				Tuple.Create(LorvoniaAlertStyle.Success, Branding.AlertSuccessBackground, Branding.AlertSuccessBorder),
			};
			// One label is reused; each style is set and the label drawn again.
			foreach (var style in expected)
			{
				label.AlertStyle = style.Item1;
				Bitmap image = Draw(label);
				Assert.AreEqual(style.Item2.ToArgb(), image.GetPixel(100, 20).ToArgb(), style.Item1 + " background");
				// The test reads (100,20), the centre of the 200x40 label, for the background, and
				// x=1 for the border.
				Assert.AreEqual(style.Item3.ToArgb(), image.GetPixel(1, 20).ToArgb(), style.Item1 + " border");
			}
		}
	}
}
