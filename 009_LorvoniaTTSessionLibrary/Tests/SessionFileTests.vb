Imports System.IO
Imports Lorvonia.TTSessionLibrary
Imports Microsoft.VisualStudio.TestTools.UnitTesting

<TestClass>
Public Class SessionFileTests

    <TestMethod>
    Public Sub SavedSession_LoadsBackWithItsQuestions()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim colours As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        colours.Text = "Which colour is warm?"
        colours.AddAnswer("Blue", TTValueType.Incorrect)
        colours.AddAnswer("Red", TTValueType.Correct)
        Dim keyword As ShortAnswerQuestion = session.AddQuestion(TTQuestionType.ShortAnswer)
        keyword.Text = "Name a gas"
        keyword.AddKeyword("oxygen")

        Dim file As MemoryStream = session.Save()
        file.Position = 0
        Dim loaded As New TTSession()
        Assert.IsTrue(loaded.Load(file))

        Assert.AreEqual(2, loaded.QuestionCount)
        Dim loadedColours As MultiChoiceQuestion = loaded.Question(0)
        Assert.AreEqual("Which colour is warm?", loadedColours.Text)
        Assert.AreEqual(2, loadedColours.AnswerCount)
        Assert.AreEqual("Red", loadedColours.Answers(1).Text)
        Assert.AreEqual(TTValueType.Correct, loadedColours.Answers(1).ValueType)
        Assert.AreEqual(colours.GUID, loadedColours.GUID)
        Dim loadedKeyword As ShortAnswerQuestion = loaded.Question(1)
        Assert.AreEqual("oxygen", loadedKeyword.Keywords(0))
    End Sub

End Class
