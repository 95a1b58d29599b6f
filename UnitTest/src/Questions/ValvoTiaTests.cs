using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using ResponseWare;
using ValvoTia;
using ValvoTia.Results;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;

namespace UnitTest.Questions
{
	[TestClass]
	public class ValvoTiaTests
	{
		private static string List(string question)
		{
			return "<questionlist><questions>" + question + "</questions></questionlist>";
		}

		private const string Colours = "<multichoice><questiontext>Warm colour?</questiontext><correctvalue>5</correctvalue><responselimit>1</responselimit><answers>"
			+ "<answer><answertext>Blue</answertext><valuetype>-1</valuetype></answer><answer><answertext>Red</answertext><valuetype>1</valuetype></answer>"
			+ "<answer><answertext>Green</answertext><valuetype>-1</valuetype></answer></answers><futureoption>kept</futureoption></multichoice>";
		private const string Range = "<numeric><questiontext>How many?</questiontext><minvalue>1</minvalue><maxvalue>3</maxvalue></numeric>";
		private const string Exact = "<numeric><questiontext>Legs on a cat?</questiontext><acceptablevalue>4</acceptablevalue></numeric>";
		private const string Gas = "<shortanswer><questiontext>Name a gas</questiontext><keywords><keyword>oxygen</keyword></keywords><wordcloud>True</wordcloud></shortanswer>";
		private const string Spot = "<hotspot><questiontext>Where?</questiontext><imageFileId>file-7</imageFileId><areas><group><name>left</name><valuetype>1</valuetype>"
			+ "<shapes><rectangle left=\"0\" top=\"0\" right=\"0.5\" bottom=\"0.5\" /></shapes></group></areas></hotspot>";

		private class Source : IResultSource
		{
			public int PageSize { get; set; } = 10;
			public ValvoTia.ChartValueFormat ChartValue { get; set; } = ValvoTia.ChartValueFormat.PERCENT;
			public List<Color> ChartColors(TWResults results) { return new List<Color> { Color.Red, Color.Blue }; }
		}

		[TestMethod]
		public void QuestionXml_OfEachKind_RoundTrips_KeepingUnknownElements()
		{
			var kinds = new Dictionary<string, Type>
			{
				[Colours] = typeof(TWMultipleChoiceQuestionModel), [Range] = typeof(TWNumericResponseQuestionModel), [Gas] = typeof(TWShortAnswerQuestionModel),
				[Spot] = typeof(TWHotSpotQuestionModel), [Colours.Replace("multichoice", "priorityranking")] = typeof(TWMultipleChoiceQuestionModel),
			};
			foreach (var kind in kinds)
			{
				TWQuestionModel model = TWQuestionModel.LoadQuestionXML(List(kind.Key));
				Assert.IsInstanceOfType(model, kind.Value);
				string saved = model.SaveQuestionXML();
				TWQuestionModel again = TWQuestionModel.LoadQuestionXML(saved);
				Assert.AreEqual(model.questiontext, again.questiontext);
				Assert.AreEqual(model.guid, again.guid);
			}
			string colours = TWQuestionModel.LoadQuestionXML(List(Colours)).SaveQuestionXML();
			StringAssert.Contains(colours, "<futureoption>kept</futureoption>");
			var reloaded = (TWMultipleChoiceQuestionModel)TWQuestionModel.LoadQuestionXML(colours);
			Assert.AreEqual(TWQuestionModel.TTValueType.Correct, reloaded.answers.answer[1].valuetype);
			Assert.AreEqual(5.0, reloaded.correctvalue);
			var spot = (TWHotSpotQuestionModel)TWQuestionModel.LoadQuestionXML(TWQuestionModel.LoadQuestionXML(List(Spot)).SaveQuestionXML());
			Assert.AreEqual(new RectangleF(0, 0, 0.5f, 0.5f), spot.areas.group[0].shapes[0].RawRectangle);
			Assert.AreEqual(true, ((TWShortAnswerQuestionModel)TWQuestionModel.LoadQuestionXML(List(Gas))).wordcloud.ToLowerInvariant() == "true");
		}

		[TestMethod]
		public void MultipleChoice_TakesDigits_TalliesResults_AndBuildsItsPayloads()
		{
			var question = (TWMultipleChoiceQuestion)TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Colours)));
			question.AddResponse("d1", "2");
			question.AddResponse("d2", "2");
			question.AddResponse("d3", "1");
			question.AddResponse("d4", "7");
			question.AddResponse("d5", "3");
			question.ClearResponse("d5");
			Assert.AreEqual(3, question.ResponderCount, "a key beyond the answers is no response; a cleared one is gone");

			TWResults results = question.FinalResults;
			CollectionAssert.AreEqual(new[] { 1, 2, 0 }, results.results.Select(r => r.count).ToArray());
			CollectionAssert.AreEqual(new[] { false, true, false }, results.results.Select(r => r.isCorrect).ToArray());

			var payload = (RWMultipleChoiceQuestion)question.ResponseWareQuestion;
			CollectionAssert.AreEqual(new[] { "A", "B", "C" }, payload.answers.Select(a => a.displayValue).ToArray());
			CollectionAssert.AreEqual(new[] { "1", "2", "3" }, payload.answers.Select(a => a.transmitValue).ToArray());
			Assert.IsTrue(payload.answers[1].correctAnswer);

			RWResults chart = question.BuildResponseWareResults(new Source(), true);
			Assert.AreEqual("B", chart.Values[1].Label);
			Assert.AreEqual(2.0 / 3.0, chart.Values[1].Percent, 1e-9);
			CollectionAssert.AreEqual(new[] { 0, 0, 255 }, chart.Values[1].Color);
			CollectionAssert.AreEqual(new[] { "B" }, question.BuildResponseWareCorrectAnswerInfo().CorrectAnswerList);
		}

		[TestMethod]
		public void ChartPercentages_WithNoResponses_AreZero()
		{
			var question = TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Colours)));
			RWResults chart = question.BuildResponseWareResults(new Source(), false);
			Assert.IsTrue(chart.Values.All(v => v.Percent == 0), string.Join(",", chart.Values.Select(v => v.Percent)));
		}

		[TestMethod]
		public void TextAndNumbers_AreTallied_WithTheirCorrectLabels()
		{
			var gas = (TWShortAnswerQuestion)TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Gas)));
			gas.AddResponse("d1", "Oxygen");
			gas.AddResponse("d2", "helium");
			TWResults words = gas.FinalResults;
			Assert.AreEqual(2, words.results.Sum(r => r.count));
			Assert.AreEqual("Keywords: ", words.correctLabel);
			Assert.AreEqual(RWTextQuestion.ALPHA_NUMERIC, ((RWTextQuestion)gas.ResponseWareQuestion).responseType);

			var range = (TWNumericResponseQuestion)TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Range)));
			range.AddResponse("d1", "2");
			range.AddResponse("d2", "2");
			range.AddResponse("d3", "9");
			range.AddResponse("d4", "lots");
			TWResults numbers = range.FinalResults;
			Assert.AreEqual(2, numbers.results.Single(r => r.name == "2").count);
			Assert.IsTrue(numbers.results.Single(r => r.name == "2").isCorrect, "inside the range");
			Assert.IsFalse(numbers.results.Single(r => r.name == "9").isCorrect);
			Assert.IsFalse(numbers.results.Any(r => r.name == "lots"), "not a number");
			Assert.AreEqual("1 to 3", numbers.correctText);
			Assert.AreEqual(1.0, ((RWTextQuestion)range.ResponseWareQuestion).correctValue.min);
			RWCorrectAnswerInfo rangeInfo = range.BuildResponseWareCorrectAnswerInfo();
			Assert.AreEqual("1", rangeInfo.RangeMin);
			Assert.AreEqual("3", rangeInfo.RangeMax);
		}

		[TestMethod]
		public void NumericWithOnlyAnAcceptableValue_SendsThatValueAsTheCorrectAnswer()
		{
			var exact = (TWNumericResponseQuestion)TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Exact)));
			Assert.AreEqual(4.0, ((RWTextQuestion)exact.ResponseWareQuestion).correctValue.max);
			RWCorrectAnswerInfo info = exact.BuildResponseWareCorrectAnswerInfo();
			Assert.IsNotNull(info);
			CollectionAssert.AreEqual(new[] { "4" }, info.CorrectAnswerList);
		}

		[TestMethod]
		public void HotSpot_PointsFallInsideOrOutside_AndThePayloadCarriesTheImageAndAreas()
		{
			var spot = (TWHotSpotQuestion)TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Spot)));
			spot.AddPointResponse("d1", new RWPoint(0.25f, 0.25f));
			spot.AddResponse("d2", "75,75");
			spot.AddResponse("d3", "150,10");
			TWResults results = spot.FinalResults;
			Assert.AreEqual(1, results.correctPoints.Count);
			Assert.AreEqual(new PointF(0.75f, 0.75f), results.incorrectPoints.Single());
			Assert.AreEqual(1, results.results.Single(r => r.name == "Correct").count, "a point beyond the picture is no response");
			Assert.AreEqual(1, results.results.Single(r => r.name == "Incorrect").count);

			var payload = (RWHotSpotQuestion)spot.ResponseWareQuestion;
			Assert.AreEqual("file-7", payload.hotspotFileId);
			Assert.AreEqual(0.5f, payload.correctAnswerRectangles.Single().bottomRight.x);
		}

		[TestMethod]
		public void HotSpotImage_IsTurnedUpright_AndShrunkToTheLimits()
		{
			string wide = System.IO.Path.GetTempFileName() + ".png";
			new Bitmap(2560, 1000).Save(wide, ImageFormat.Png);
			using (var shrunk = new Bitmap(TWHotSpotQuestion.ValidateImage(wide)))
				Assert.AreEqual(new Size(1280, 500), shrunk.Size);
			Assert.IsNull(TWHotSpotQuestion.ValidateImage(wide + ".missing"));
		}

		[TestMethod]
		public void Results_AreStoredPerSlide_AndFoundByQuestion()
		{
			var question = TWBaseQuestion.CreateQuestion(TWQuestionModel.LoadQuestionXML(List(Colours)));
			TWResults results = question.FinalResults;
			ResultStorage.AddResult(4711, results, question);
			Assert.AreSame(results, ResultStorage.FindResults(4711).results);
			Assert.AreSame(question, ResultStorage.FindResultsByQuestionId(question.baseModel.guid).question);
			Assert.IsNull(ResultStorage.FindResults(4712));
			ResultStorage.Deactivate();
			Assert.IsFalse(ResultStorage.FindResults(4711).isActive);
		}

		[TestMethod]
		public void ResultPages_OffsetAndTrim()
		{
			var results = new TWResults();
			for (int i = 0; i < 5; i++) results.results.Add(new TWResults.TWResult("r" + i, null, i));
			TWResults page = results.Offset(2, 2);
			CollectionAssert.AreEqual(new[] { "r2", "r3" }, page.results.Select(r => r.name).ToArray());
			CollectionAssert.AreEqual(new[] { "r0", "r1", "r2" }, results.Trim(3).results.Select(r => r.name).ToArray());
		}
	}
}
