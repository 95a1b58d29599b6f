Imports Lorvonia.TTSessionLibrary
Imports Microsoft.VisualStudio.TestTools.UnitTesting

''' <summary>
''' Covers scoring and result counts for choice, numeric and short-answer questions, and the effect
''' of seat counts on results.
''' </summary>
<TestClass>
Public Class ScoringAndResultsTests

    ''' <summary>
    ''' Adds a new question to the given session, so one session can hold several. Red, key 2, is
    ''' the only correct answer; correct scores 10 and incorrect scores -2.
    ''' </summary>
    Private Shared Function ColourQuestion(session As TTSession) As MultiChoiceQuestion
        Dim question As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        question.Text = "Which colour is warm?"
        question.ScoringInfo.Correct = 10
        question.ScoringInfo.Incorrect = -2
        question.AddAnswer("Blue", TTValueType.Incorrect)
        question.AddAnswer("Red", TTValueType.Correct)
        question.AddAnswer("Green", TTValueType.Incorrect)
        Return question
    End Function

    <TestMethod>
    Public Sub Responses_AreScored_AndCountedPerAnswer()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question = ColourQuestion(session)
        Assert.AreEqual(0.0, question.GetResults().Mean, "no answers yet")
        ' "007" and "7" turn out to be one device, and its later answer "3" replaces its earlier
        ' "2". Had the first answer stayed, Red would count 2 instead of 1.
        question.AddResponse("007", "2", Now)
        question.AddResponse("8", "1", Now)
        question.AddResponse("9", "2", Now)
        question.AddResponse("7", "3", Now)
        question.Score()

        Assert.AreEqual(3, question.ResponseCount, "007 and 7 are one device")
        Dim results As TTResults = question.GetResults()
        Assert.AreEqual(1, results(0).Count)
        Assert.AreEqual(1, results(1).Count)
        Assert.AreEqual(1, results(2).Count)
        Assert.AreEqual(1, results.TotalCorrect)
        Assert.AreEqual(1, question.TotalCorrect())
        ' Device 9 chose Red for +10 and device 8 chose Blue for -2.
        Assert.AreEqual(10.0, session.Participants.First(Function(p) p.AssignedDeviceID = "9").TotalPoints)
        Assert.AreEqual(-2.0, session.Participants.First(Function(p) p.AssignedDeviceID = "8").TotalPoints)

        ' A device ID in lower case is one responder on every question
        question.AddResponse("ab", "2", Now)
        ' Device "ab" answers both questions but counts as one responder, making four with 7, 8
        ' and 9.
        ColourQuestion(session).AddResponse("ab", "1", Now)
        Assert.AreEqual(4, session.Responders.Count())
    End Sub

    <TestMethod>
    Public Sub MultipleResponses_NeedEveryCorrectPick_UpToTheLimit()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question = ColourQuestion(session)
        ' Up to two picks, both Red and Green now correct, and only a full set of correct picks
        ' scores.
        question.ResponseLimit = 2
        question.Answers(2).ValueType = TTValueType.Correct
        question.AllOrNothingScoring = True

        ' Each digit in the response string is one pick: "23" is Red plus Green, earning the full
        ' 10. "2" has only one correct pick, and "21" adds Blue, so both are incorrect and "21"
        ' scores -2.
        Dim both = question.AddResponse("1", "23", Now)
        Dim one = question.AddResponse("2", "2", Now)
        Dim wrong = question.AddResponse("3", "21", Now)
        question.Score()

        Assert.AreEqual(TTValueType.Correct, both.State)
        Assert.AreEqual(10.0, both.Points)
        Assert.AreEqual(TTValueType.Incorrect, one.State, "one of two correct answers")
        Assert.AreEqual(TTValueType.Incorrect, wrong.State)
        Assert.AreEqual(-2.0, wrong.Points)
    End Sub

    <TestMethod>
    Public Sub SingleResponse_AllOrNothing_TakesTheFlatValue_AndOverriddenPointsOtherwise()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question = ColourQuestion(session)
        ' Red is given 4 points of its own. Without all-or-nothing it earns 4; with it, it earns
        ' the flat Correct value of 10.
        question.Answers(1).SetPoints(4)

        Dim red = question.AddResponse("1", "2", Now)
        ' Key 7 is beyond the three answers, so no response is created.
        Assert.IsNull(question.AddResponse("2", "7", Now), "a key beyond the answers is no response")
        question.Score()
        Assert.AreEqual(4.0, red.Points, "the answer's own points")
        Assert.AreEqual(TTValueType.Correct, red.State)

        question.AllOrNothingScoring = True
        question.Score()
        Assert.AreEqual(10.0, red.Points)
    End Sub

    <TestMethod>
    Public Sub SeatCount_LimitsResultsToLicensedParticipantsPlusTheSeats()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question = ColourQuestion(session)
        ' Five devices all pick Red, and only device 5 is licensed.
        For device = 1 To 5
            question.AddResponse(device.ToString(), "2", Now)
        Next
        session.Participants.First(Function(p) p.AssignedDeviceID = "5").IsParticipantLicensed = True

        Assert.AreEqual(5.0, CDbl(question.GetResults()(1).Count), "no seat data: nothing is restricted")

        ' Two seats plus licensed device 5 gives 3. Four unlicensed responders against two seats
        ' leaves 2 over the limit.
        session.RuntimeSeatCount = 2
        Assert.AreEqual(3.0, CDbl(question.GetResults()(1).Count), "two seats and the licensed participant")
        Assert.AreEqual(Of Integer)(2, question.ExceedsSeatCount(False))

        ' With 10 active seats all five count and none is over.
        session.ActiveSeatCount = 10
        Assert.AreEqual(5, question.GetResults()(1).Count)
        Assert.AreEqual(Of Integer)(0, question.ExceedsSeatCount(False))
    End Sub

    <TestMethod>
    Public Sub NumericAndShortAnswer_ScoreByRangeAndKeyword()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim numeric As NumericResponseQuestion = session.AddQuestion(TTQuestionType.Numeric)
        numeric.ScoringInfo.Correct = 5
        numeric.ScoringInfo.KeywordValueType = TTValueType.Correct
        ' Range-only scoring: 15 lies inside 10 to 20 and earns 5 points, while 25 lies outside.
        numeric.NumericValueType = NumericResponseValueType.RangeOnly
        numeric.MinimumValue = 10
        numeric.MaximumValue = 20
        Dim inside = numeric.AddResponse("1", "15", Now)
        Dim outside = numeric.AddResponse("2", "25", Now)
        numeric.Score()
        Assert.AreEqual(TTValueType.Correct, inside.State)
        Assert.AreEqual(5.0, inside.Points)
        Assert.AreNotEqual(TTValueType.Correct, outside.State)

        Dim text As ShortAnswerQuestion = session.AddQuestion(TTQuestionType.ShortAnswer)
        text.ScoringInfo.Correct = 3
        text.ScoringInfo.KeywordValueType = TTValueType.Correct
        ' A comma-separated string adds each keyword, and the test expects the capitalised
        ' "Nitrogen" to match.
        text.AddKeyword("oxygen, nitrogen")
        Assert.AreEqual(2, text.KeywordCount, "a separated list adds each keyword")
        Dim gas = text.AddResponse("1", "Nitrogen", Now)
        Dim other = text.AddResponse("2", "helium", Now)
        text.Score()
        Assert.AreEqual(TTValueType.Correct, gas.State)
        Assert.AreNotEqual(TTValueType.Correct, other.State)
        ' Both responses appear in the result counts, the matching one and the other.
        Assert.AreEqual(2, text.GetResults().Results.Sum(Function(r) r.Count))
    End Sub

End Class
