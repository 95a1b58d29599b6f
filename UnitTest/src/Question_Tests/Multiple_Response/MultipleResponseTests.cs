/*
 * Exercises how a multiple-response question tallies answers. Each test builds a fresh question
 * from the embedded MultipleResponse.xml sample, feeds it responses keyed by a respondent string,
 * then reads LiveResults to check the total response count and the per-choice counts. Each string
 * passed to AddResponse is that respondent's whole selection so far, written as choice digits, and
 * the expected counts show only newly added choices being tallied.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using System.Collections.Generic;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;

namespace UnitTest.Question_Tests.Multiple_Response
{
  [TestClass]
  public class MultipleResponseTests
  {
    #region Helper methods

    /// <summary>
    /// The factory result is cast to TWMultipleChoiceQuestion, so the sample must describe a
    /// question that CreateQuestion builds as that class, or the cast throws.
    /// </summary>
    TWMultipleChoiceQuestion LoadBasicQuestion()
    {
      TWMultipleChoiceQuestion question = (TWMultipleChoiceQuestion) TWBaseQuestion.CreateQuestion(
        TWQuestionModel.LoadQuestionXML( Utilities.FileMethods.GetFileContents( "MultipleResponse.xml" ) )
      );
      return question;
    }

    /// <summary>
    /// Expects one tally per given count, in choice order; for example, counts 1, 1, 0, 0 means
    /// four choices where only the first two were picked once.
    /// </summary>
    void VerifyResults( TWResults results, params int[] counts )
    {
      Assert.AreEqual( counts.Length, results.results.Count, "Result count is wrong" );
      for ( int n = 0; n < counts.Length; n++ )
        Assert.AreEqual( counts[n], results.results[n].count, "Results[" + n + "] is wrong" );
    }

    #endregion Helper methods

    #region Tests

    [TestMethod]
    public void MultipleResponse_AddResponse_Basic()
    {
      TWMultipleChoiceQuestion question = LoadBasicQuestion();
      question.AddResponse( "1234", "1" );
      question.AddResponse( "1234", "12" );

      TWResults results = question.LiveResults;
      Assert.AreEqual( 2, results.responseCount, "Response count is wrong" );
      VerifyResults( results, 1, 1, 0, 0 );
    }

    [TestMethod]
    public void MultipleResponse_AddResponse_NoDuplicates()
    {
      TWMultipleChoiceQuestion question = LoadBasicQuestion();
      question.AddResponse( "1234", "1" );
      // Repeating choice 1 in "11" adds no new choice, so the total stays at one.
      question.AddResponse( "1234", "11" );

      TWResults results = question.LiveResults;
      Assert.AreEqual( 1, results.responseCount, "Response count is wrong" );
      VerifyResults( results, 1, 0, 0, 0 );
    }

    [TestMethod]
    public void MultipleResponse_AddResponse_ResponseLimit()
    {
      TWMultipleChoiceQuestion question = LoadBasicQuestion();
      question.AddResponse( "1234", "1" );
      question.AddResponse( "1234", "12" );
      question.AddResponse( "1234", "123" );
      question.AddResponse( "1234", "1234" );

      TWResults results = question.LiveResults;
      Assert.AreEqual( 4, results.responseCount, "Response count is wrong" );
      VerifyResults( results, 1, 1, 1, 1 );
    }

    [TestMethod]
    public void MultipleResponse_AddResponse_StressTest()
    {
      TWMultipleChoiceQuestion question = LoadBasicQuestion();
      SortedList<string, string> responses = new SortedList<string, string>();

      for ( int n = 0; n < 100000; n++ )
      {
        // There are 25000 respondents, and each sends four cumulative selections; for example, n =
        // 30000 gives respondent "5000" and choice "2", which extends that respondent's selection
        // from "1" to "12".
        string pkt = ( n % 25000 ).ToString();
        string resp = ( n / 25000 + 1 ).ToString();
        if ( !responses.ContainsKey( pkt ) )
          responses.Add( pkt, resp );
        else
          responses[pkt] += resp;
        question.AddResponse( pkt, responses[pkt] );
      }

      TWResults results = question.LiveResults;
      // Each call adds exactly one new choice, so all 100000 calls count and each of the four
      // choices reaches 25000.
      Assert.AreEqual( 100000, results.responseCount, "Response count is wrong" );
      VerifyResults( results, 25000, 25000, 25000, 25000 );
    }

    [TestMethod]
    public void MultipleResponse_ClearResponse()
    {
      TWMultipleChoiceQuestion question = LoadBasicQuestion();
      question.AddResponse( "1234", "1" );
      question.AddResponse( "1234", "12" );
      // After the clear, the earlier choices 1 and 2 are gone from the tallies, and the new
      // selection "3" is the only response counted.
      question.ClearResponse( "1234" );
      question.AddResponse( "1234", "3" );

      TWResults results = question.LiveResults;
      Assert.AreEqual( 1, results.responseCount, "Response count is wrong" );
      VerifyResults( results, 0, 0, 1, 0 );
    }

    #endregion Tests
  }
}
