/*
 * Round-trips each sample question file through the ValvoTia question model and checks that
 * nothing a TTSession reads from the file changes. Each test loads the sample XML and writes it
 * back out with LoadQuestionXML and SaveQuestionXML. It then loads the saved text and the
 * untouched sample into separate base-format sessions and passes both to CompareQuestionLists.
 * That method checks the settings common to all questions, then dispatches on question type to a
 * type-specific comparer. The sessions are passed in swapped order, so inside the comparers the
 * parameter named original holds the untouched sample and modified holds the round-tripped output.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Lorvonia.TTSessionLibrary;
using System.IO;
using System.Text;
using UnitTest.Utilities;
namespace UnitTest
{

	/// <summary>
	/// These tests verify that showquestion files are correctly read and written. The tests do the following:
	/// - Load the XML text from a sample question file and convert it to a TT XML Question Model
	/// - Write out a new XML file from the TT XML Question Model
	/// - Compare the contents of the two XML files.
	///
	/// This ensures that the file is not corrupted by passing it through the ValvoTia object model.
	/// </summary>
	[TestClass]
	public class TTQuestionModelTests
	{
		[TestMethod]
		public void MultipleChoice_ReadTest()
		{
			// GetFileContents returns an empty string when the resource is absent, so the sample
			// must be embedded as UnitTest.TestData.MultipleChoice.xml.
			string xmlText = FileMethods.GetFileContents( "MultipleChoice.xml" );
			// Parses the sample into the ValvoTia model and serializes it straight back; this
			// output is the text under test.
			string output = ValvoTia.TWQuestion.Models.TWQuestionModel.LoadQuestionXML( xmlText ).SaveQuestionXML();
			// Original Question
			TTSession originalSession = new TTSession( TTSessionType.BaseFormat );
			// Modified Question
			TTSession modifiedSession = new TTSession( TTSessionType.BaseFormat );

			// LoadQuestionList takes a stream, so each text is wrapped as UTF-8 bytes; despite its
			// name, originalSession receives the round-tripped output here.
			originalSession.LoadQuestionList( new System.IO.MemoryStream(Encoding.UTF8.GetBytes(output)), null, true );
			modifiedSession.LoadQuestionList( new MemoryStream( Encoding.UTF8.GetBytes( xmlText ) ), null, true );
			// modifiedSession holds the untouched sample and is passed as the first parameter,
			// original.
			CompareQuestionLists( modifiedSession, originalSession );
		}

		[TestMethod]
		public void ShortAnswer_ReadTest()
		{
			string xmlText = FileMethods.GetFileContents( "ShortAnswer.xml" );
			string output = ValvoTia.TWQuestion.Models.TWQuestionModel.LoadQuestionXML( xmlText ).SaveQuestionXML();
			// Original Question
			TTSession originalSession = new TTSession( TTSessionType.BaseFormat );
			// Modified Question
			TTSession modifiedSession = new TTSession( TTSessionType.BaseFormat );

			originalSession.LoadQuestionList( new System.IO.MemoryStream( Encoding.UTF8.GetBytes( output ) ), null, true );
			modifiedSession.LoadQuestionList( new MemoryStream( Encoding.UTF8.GetBytes( xmlText ) ), null, true );
			CompareQuestionLists( modifiedSession, originalSession );
		}

		[TestMethod]
		public void NumericResponse_ReadTest()
		{
			string xmlText = FileMethods.GetFileContents( "Numeric.xml" );
			string output = ValvoTia.TWQuestion.Models.TWQuestionModel.LoadQuestionXML( xmlText ).SaveQuestionXML();
			// Original Question
			TTSession originalSession = new TTSession( TTSessionType.BaseFormat );
			// Modified Question
			TTSession modifiedSession = new TTSession( TTSessionType.BaseFormat );

			originalSession.LoadQuestionList( new System.IO.MemoryStream( Encoding.UTF8.GetBytes( output ) ), null, true );
			modifiedSession.LoadQuestionList( new MemoryStream( Encoding.UTF8.GetBytes( xmlText ) ), null, true );
			CompareQuestionLists( modifiedSession, originalSession );
		}

		private void CompareQuestionLists( TTSession original, TTSession modified )
		{
			// Compares the session name first, then requires exactly one question on the
			// round-tripped side, because only index 0 is compared below.
			Assert.AreEqual( original.Name, modified.Name, "Name has changed" );
			Assert.AreEqual( 1, modified.QuestionCount, "Question count is wrong" );
			TTQuestion origq = original[0];
			TTQuestion modq = modified[0];

			// These settings belong to every question type, so they are compared before the type
			// switch.
			Assert.AreEqual( origq.TPQuestionType, modq.TPQuestionType, "Question Type has changed" );
			Assert.AreEqual( origq.Text, modq.Text, "Question Text has changed." );
			Assert.AreEqual( origq.ScoringInfo.Correct, modq.ScoringInfo.Correct, "Correct score has changed." );
			Assert.AreEqual( origq.ScoringInfo.Incorrect, modq.ScoringInfo.Incorrect, "Incorrect score has changed." );
			Assert.AreEqual( origq.Anonymous, modq.Anonymous, "Anonymous has changed." );
			Assert.AreEqual( origq.ShowResults, modq.ShowResults, "Show Results has changed." );
			Assert.AreEqual( origq.FirstResponseOnly, modq.FirstResponseOnly, "First Response Only has changed." );
			Assert.AreEqual( origq.ResponseGrid, modq.ResponseGrid, "Response Grid has changed." );
			Assert.AreEqual( origq.CountdownTimer, modq.CountdownTimer, "Countdown Timer has changed." );
			Assert.AreEqual( origq.CountdownTime, modq.CountdownTime, "Countdown time has changed." );
			Assert.AreEqual( origq.RepollGUID, modq.RepollGUID, "Repoll GUID has changed." );
			Assert.AreEqual( origq.SourceID, modq.SourceID, "Source Id changed." );
			Assert.AreEqual( origq.GroupAssignment, modq.GroupAssignment, "Demographic has changed." );
			Assert.AreEqual( origq.Team, modq.Team, "Team has changed." );

			// The switch uses the round-tripped question's base type, and types not listed get
			// only the common checks above. Both questions are cast to the same class, so if the
			// two types differ, the cast throws instead of an assert failing.
			switch( modified[0].BaseQuestionType )
			{
				case TTQuestionType.MultipleChoice:
					CompareMultiresponseQuestions( (MultiChoiceQuestion) origq, (MultiChoiceQuestion) modq );
					break;
				case TTQuestionType.ShortAnswer:
					CompareShortAnswerQuestions( (ShortAnswerQuestion) origq, (ShortAnswerQuestion) modq );
					break;
				case TTQuestionType.NumericResponse:
					CompareNumericResponseQuestions( (NumericResponseQuestion) origq, (NumericResponseQuestion) modq );
					break;
			}
		}

		private void CompareMultiresponseQuestions( MultiChoiceQuestion original, MultiChoiceQuestion modified )
		{
			// Compares multiple-choice settings first, then compares answers pairwise by index, so
			// a reordered answer list fails just as a changed answer does.
			Assert.AreEqual( original.ResponseLimit, modified.ResponseLimit, "Response Limit has changed." );
			Assert.AreEqual( original.AllowDuplicates, modified.AllowDuplicates, "Allow duplicates has changed." );
			Assert.AreEqual( original.AllOrNothingScoring, modified.AllOrNothingScoring, "All or nothing scoring has changed." );
			Assert.AreEqual( original.BulletStyle, modified.BulletStyle, "Bullet Style has changed." );
			Assert.AreEqual( original.GroupName, modified.GroupName, "Demographic name has changed." );
			Assert.AreEqual( original.AnswerCount, modified.AnswerCount, "Answer Count has changed." );

			// The loop bound comes from the original count, which the previous assert has already
			// matched to the modified count, so indexing modified.Answers stays in range.
			for( int n = 0; n < original.AnswerCount; n++ )
			{
				Assert.AreEqual( original.Answers[n].Text, modified.Answers[n].Text, "Answer text has changed" );
				Assert.AreEqual( original.Answers[n].ValueType, modified.Answers[n].ValueType, "Answer value type has changed" );
				Assert.AreEqual( original.Answers[n].IsOverriden, modified.Answers[n].IsOverriden, "Answer point override has changed" );
				Assert.AreEqual( original.Answers[n].Points, modified.Answers[n].Points, "Answer points have changed" );
			}
		}

		private void CompareShortAnswerQuestions( ShortAnswerQuestion original, ShortAnswerQuestion modified )
		{
			Assert.AreEqual( original.IsCaseSensitive, modified.IsCaseSensitive, "Casesensitive has changed." );
			// The count is asserted before the loop so that indexing modified.Keywords by the
			// original count stays in range; keywords are compared in order.
			Assert.AreEqual( original.KeywordCount, modified.KeywordCount, "Keyword Count has changed." );

			for( int n = 0; n < original.KeywordCount; n++ )
			{
				Assert.AreEqual( original.Keywords[n], modified.Keywords[n], "Keyword has changed." );
			}
		}

		private void CompareNumericResponseQuestions( NumericResponseQuestion original, NumericResponseQuestion modified )
		{
			// Numeric questions compare the evaluation type held in ScoringInfo, plus the
			// acceptable, minimum and maximum values.
			Assert.AreEqual( original.ScoringInfo.KeywordValueType, modified.ScoringInfo.KeywordValueType, "Numeric evaluation type has changed." );
			Assert.AreEqual( original.AcceptableValue, modified.AcceptableValue, "Acceptable value has changed." );
			Assert.AreEqual( original.MinimumValue, modified.MinimumValue, "Minimum value has changed." );
			Assert.AreEqual( original.MaximumValue, modified.MaximumValue, "Maximum value has changed." );
		}
	}
}
