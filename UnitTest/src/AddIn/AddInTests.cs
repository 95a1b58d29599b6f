using System;
using System.Linq;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using QualeNo;
using QualeNo.Slides;
using QualeNo.Utilities;
using QualeNo.Utilities.Conversion;
using ValvoTia.TWQuestion.Models;

namespace UnitTest.AddIn
{
	// The add-in's slide code on the PowerPoint stand-in. Under Mono the add-in's ControlModule can't load (its fields
	// are WPF types), so these are the jobs whose path does not go through it.
	[TestClass]
	public class AddInTests
	{
		private const string Choice = "<questionlist><questions><multichoice><questiontext>Colour?</questiontext><answers>"
			+ "<answer><answertext>Red</answertext></answer><answer><answertext>Blue</answertext></answer></answers></multichoice></questions></questionlist>";
		private const string Gas = "<questionlist><questions><shortanswer><questiontext>Name a gas</questiontext></shortanswer></questions></questionlist>";
		private const string Legs = "<questionlist><questions><numeric><questiontext>Legs?</questiontext><acceptablevalue>4</acceptablevalue></numeric></questions></questionlist>";

		private static Slide NewSlide(Presentation deck, string type, string question)
		{
			Slide slide = deck.Slides.Add(deck.Slides.Count + 1, PpSlideLayout.ppLayoutText);
			slide.Shapes[1].Name = PollingSlide.QUESTION_SHAPE;
			slide.Shapes[2].Name = PollingSlide.ANSWERS_SHAPE;
			slide.Tags.Add(TWASlide.SLIDE_TYPE_TAG, type);
			if (question != null)
				slide.Tags.Add(PollingSlide.QUESTION_DATA_TAG, question);
			return slide;
		}

		// The kinds the add-in writes load as their slides; older kinds as unsupported, plain slides as none
		[TestMethod]
		public void SlidesLoadByTheirTypeTag()
		{
			Presentation deck = new Application().CreatePresentation("Deck");
			Assert.IsInstanceOfType(TWASlide.LoadSlide(NewSlide(deck, "MultiChoiceSlide", Choice)), typeof(MultipleChoiceSlide));
			Assert.IsInstanceOfType(TWASlide.LoadSlide(NewSlide(deck, "ShortAnswerSlide", Gas)), typeof(ShortAnswerSlide));
			Assert.IsInstanceOfType(TWASlide.LoadSlide(NewSlide(deck, "NumericSlide", Legs)), typeof(NumericResponseSlide));
			Assert.IsInstanceOfType(TWASlide.LoadSlide(NewSlide(deck, "WordCloudSlideV2", Gas)), typeof(WordCloudSlide));
			TWASlide essay = TWASlide.LoadSlide(NewSlide(deck, "EssaySlide", null));
			Assert.IsInstanceOfType(essay, typeof(UnsupportedSlide));
			Assert.IsFalse(essay.SlideType.IsSupportedPolling());
			Assert.IsNull(TWASlide.LoadSlide(deck.Slides[1]));
			Assert.IsNull(TWASlide.ConditionalLoadSlide(deck.Slides[2], new[] { TPSlideType.MultiChoiceResultSlide }));
		}

		// A changed question is kept in the slide's tag in the form the slide is loaded from
		[TestMethod]
		public void ChangedQuestion_IsReadBackWhenTheSlideLoads()
		{
			Presentation deck = new Application().CreatePresentation("Deck");
			var shortAnswer = (ShortAnswerSlide)TWASlide.LoadSlide(NewSlide(deck, "ShortAnswerSlide", Gas));
			shortAnswer.SetQuestion(new TWShortAnswerQuestionModel { questiontext = "Name a metal" });
			Assert.AreEqual("Name a metal", ((ShortAnswerSlide)TWASlide.LoadSlide(shortAnswer.PPSlide)).Question.questiontext);
			var numeric = (NumericResponseSlide)TWASlide.LoadSlide(NewSlide(deck, "NumericSlide", Legs));
			numeric.SetQuestion(new TWNumericResponseQuestionModel { questiontext = "Wheels?" });
			Assert.AreEqual("Wheels?", ((NumericResponseSlide)TWASlide.LoadSlide(numeric.PPSlide)).Question.questiontext);

			// Answers typed on the slide are read once; a space at an end is no change the next time
			var choice = (MultipleChoiceSlide)TWASlide.LoadSlide(NewSlide(deck, "MultiChoiceSlide", Choice));
			choice.FindShape(PollingSlide.ANSWERS_SHAPE).TextFrame.TextRange.Text = "Green \rBlue";
			Assert.IsTrue(choice.HaveAnswersChanged(false));
			Assert.IsFalse(choice.HaveAnswersChanged(false));
		}

		// A poll's results are drawn into the chart shape of the slide
		[TestMethod]
		public void PollResults_AreDrawnIntoTheSlidesChart()
		{
			Presentation deck = new Application().CreatePresentation("Deck");
			Slide ppSlide = NewSlide(deck, "MultiChoiceSlide", Choice);
			Shape chartShape = ppSlide.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, 480, 120, 400, 300);
			chartShape.Name = "TPChart";
			chartShape.Tags.Add("Type", "VERTICAL");
			var slide = (MultipleChoiceSlide)TWASlide.LoadSlide(ppSlide);
			Assert.IsNotNull(slide.chart);

			var question = ValvoTia.TWQuestion.TWBaseQuestion.CreateQuestion(slide.Question);
			question.AddResponse("d1", "1");
			question.AddResponse("d2", "1");
			question.AddResponse("d3", "2");
			question.AddResponse("d4", "C");
			var results = question.FinalResults;
			Assert.AreEqual(3, results.responseCount);
			CollectionAssert.AreEqual(new[] { 2, 1 }, results.results.ConvertAll(r => r.count));
			slide.ShowResults(results);

			Assert.IsNotNull(chartShape.Fill.Picture, "the chart image fills the shape");
			using (var image = System.Drawing.Image.FromStream(new System.IO.MemoryStream(chartShape.Fill.Picture)))
				Assert.IsTrue(image.Width > 0 && image.Height > 0);
		}

		// An older deck is analysed slide by slide, each issue counted once per kind; its polling slides become
		// slides of the current kinds
		[TestMethod]
		public void OldDeck_IsAnalysedAndItsPollingSlidesConverted()
		{
			Presentation deck = new Application().CreatePresentation("Old deck");
			Slide number = NewSlide(deck, "NumberSlide", Choice);
			Slide range = NewSlide(deck, "RangeSlide", Legs);
			NewSlide(deck, "EssaySlide", null);
			NewSlide(deck, "EssaySlide", null);
			NewSlide(deck, "BestTeamSlide", null);

			var converter = new TPConverter();
			converter.AnalyzeAndRepair(deck);
			Assert.AreEqual(2, converter.Issues[ConversionText.Essay]);
			CollectionAssert.Contains(converter.MinorIssues, ConversionText.Essay);
			CollectionAssert.Contains(converter.MajorIssues, ConversionText.TeamMVP);

			Assert.AreEqual("MultiChoiceSlide", number.Tags[TWASlide.SLIDE_TYPE_TAG]);
			Assert.AreEqual("Colour?", ((MultipleChoiceSlide)TWASlide.LoadSlide(number)).Question.questiontext);
			Assert.AreEqual("NumericSlide", range.Tags[TWASlide.SLIDE_TYPE_TAG]);
			Assert.AreEqual("Legs?", ((NumericResponseSlide)TWASlide.LoadSlide(range)).Question.questiontext);
		}
	}
}
