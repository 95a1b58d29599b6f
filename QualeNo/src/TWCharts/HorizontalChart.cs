/*
 * Positions a horizontal bar chart shape on a polling slide so that it lines up with the slide's
 * answer text box, which is why IsAnswerAligned is true. CreateChart tags a new shape, takes
 * label, value and colour formats from user settings unless the shape already carries tags for
 * them, and then realigns it. LoadChart only wraps an existing shape. ShowResults realigns again
 * before drawing, but only while no slide show is running.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;
using ValvoTia.TWQuestion.Models;
using PelvoZo;

namespace QualeNo.TWCharts
{
	internal class HorizontalChart : VariableChart
	{
		#region Constructors
		private HorizontalChart(TWASlide myParent, Shape chart)
			: base(myParent, chart)
		{

		}
		#endregion

		#region Static Methods
		/// <summary>
		/// Defaults come from UserSettings first, then any non-empty format tag on the shape
		/// replaces them, so a shape that is already tagged keeps its own formats.
		/// </summary>
		public static HorizontalChart CreateChart(PollingSlide myParent, Shape chartShape)
		{
			chartShape.Fill.Solid();
			chartShape.Tags.Add(TWChart.TWChartTypeTag, ValvoTia.TWChartType.HORIZONTAL.ToString());
			HorizontalChart chart = new HorizontalChart(myParent, chartShape);
			chart._labelFormat = UserSettings.UseBulletsOnChart ? ValvoTia.TWLabelFormat.BULLETS : ValvoTia.TWLabelFormat.TEXT;
			chart._dataValueFormat = UserSettings.ChartValueFormat == ValvoTia.ChartValueFormat.PERCENT ? ValvoTia.TWDataValueFormat.PER_0_DEC : ValvoTia.TWDataValueFormat.ABS_COUNT;
			chart._colorType = UserSettings.ChartColorType;
			string format = chartShape.Tags[TWChart.LabelFormatTag];
			string numFormat = chartShape.Tags[TWChart.NumberFormatTag];
			string colorTypeStr = chartShape.Tags[TWChart.ColorTypeTag];
			if (!String.IsNullOrEmpty(format)) Enum.TryParse<ValvoTia.TWLabelFormat>(format, out chart._labelFormat);
			if (!String.IsNullOrEmpty(numFormat)) Enum.TryParse<ValvoTia.TWDataValueFormat>(numFormat, out chart._dataValueFormat);
			if (!String.IsNullOrEmpty(colorTypeStr)) Enum.TryParse<ValvoTia.TWColorType>(colorTypeStr, out chart._colorType);
			chart.RealignShape();
			return chart;
		}

		public static HorizontalChart LoadChart(TWASlide myParent, Shape chartShape)
		{
			// Unlike CreateChart, this neither tags the shape, reads settings nor moves the shape.
			return new HorizontalChart(myParent, chartShape);
		}
		#endregion


		public override bool IsAnswerAligned
		{
			get
			{
				return true;
			}
		}

		public override void ShowResults(ValvoTia.TWQuestion.Models.TWResults results)
		{
			if (ControlModule.powerPointApp.SlideShowWindows.Count == 0)
			{
				// Only realignShape if it is not already being presented.
				RealignShape();
			}

			base.ShowResults(results);
		}

		public override ValvoTia.TWChartType ChartType
		{
			get { return ValvoTia.TWChartType.HORIZONTAL; }
		}

		private void RealignShape()
		{
			Shape answers = null;
			answers = parent.FindShape("TPAnswers");
			if (answers != null)
			{
				int count = answers.TextFrame.TextRange.Paragraphs(-1, -1).Count;
				float oldHeight;
				if(count > 2)
				{
					oldHeight = Math.Abs(answers.TextFrame.TextRange.Paragraphs(3).BoundTop - answers.TextFrame.TextRange.Paragraphs(2).BoundTop);
					myShape.Height = oldHeight * count + oldHeight * 1.5f;
					myShape.Top = answers.TextFrame.TextRange.Paragraphs(1).BoundTop - oldHeight * 0.9f;
				}
				else
				{
					// With one or two lines there is no pitch to measure, so the taller of the
					// first and last line is used: two lines of 18 points give a height of 36+27 =
					// 63.
					oldHeight = answers.TextFrame.TextRange.Paragraphs(count).BoundHeight;
					float Height1 =  answers.TextFrame.TextRange.Paragraphs(1).BoundHeight;
					oldHeight = Height1 > oldHeight ? Height1:oldHeight;
					myShape.Height = oldHeight * count + 2 * (oldHeight * 0.75f);
					myShape.Top = answers.TextFrame.TextRange.Paragraphs(1).BoundTop - oldHeight * 0.8f;
				}
				
				// The left edge sits four font sizes left of the answers but never beyond -15
				// points, and the width then runs to 90 percent of the master width.
				myShape.Left = answers.Left - (float)answers.TextFrame.TextRange.Paragraphs(1).Font.Size * 4.0f;
				if (myShape.Left < -15f)
				{
					myShape.Left = -15f;
				}
				myShape.Width = (parent.PPSlide.Master.Width * 0.9f) - myShape.Left;
			}
		}
	}
}
