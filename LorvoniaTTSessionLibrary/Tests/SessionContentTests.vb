Imports System.Drawing
Imports System.IO
Imports Lorvonia.TTSessionLibrary
Imports Lorvonia.TTSessionLibrary.TTEvents
Imports Microsoft.VisualStudio.TestTools.UnitTesting

''' <summary>
''' Covers saving and loading question lists and sessions, each question type, hot-spot images, HTML
''' output, versions, attendance, events, feedback and history.
''' </summary>
<TestClass>
Public Class SessionContentTests

    ''' <summary>
    ''' Round-trips a session through Save into a new session built with no type. The stream is
    ''' rewound first, and a failed Load fails the test here.
    ''' </summary>
    Private Shared Function Reload(session As TTSession) As TTSession
        Dim file As MemoryStream = session.Save()
        file.Position = 0
        Dim loaded As New TTSession()
        Assert.IsTrue(loaded.Load(file))
        Return loaded
    End Function

    ''' <summary>
    ''' Fails the test if it runs longer than 60 seconds.
    ''' </summary>
    <TestMethod, Timeout(60000)>
    Public Sub QuestionList_SavesAndLoads_AndTheXmlStringHoldsTheSession()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        question.Text = "Capital of France?"
        question.AddAnswer("Paris", TTValueType.Correct)
        question.AddAnswer("Rome", TTValueType.Incorrect)
        Dim essay As EssayQuestion = session.AddQuestion(TTQuestionType.Essay)
        essay.Text = "Describe a river"

        ' The question list is a separate format from the session file, and LoadQuestionList
        ' rejects a full session file.
        Dim list As MemoryStream = session.SaveQuestionList()
        list.Position = 0
        Dim other As New TTSession(TTSessionType.DraleZa)
        Assert.IsTrue(other.LoadQuestionList(list))
        Assert.AreEqual(2, other.QuestionCount)
        Assert.AreEqual("Paris", CType(other.Question(0), MultiChoiceQuestion).Answers(0).Text)
        Assert.AreEqual(TTQuestionType.Essay, other.Question(1).TPQuestionType)
        Dim sessionFile As MemoryStream = session.Save()
        sessionFile.Position = 0
        Assert.IsFalse(New TTSession(TTSessionType.DraleZa).LoadQuestionList(sessionFile), "a session file has no question list at its top")

        ' CStr is needed because the test treats the GetXMLString result as not already a String.
        StringAssert.Contains(CStr(session.GetXMLString()), "Capital of France?")

        Dim directory As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(directory)
        ' The extracted session keeps both questions, and its first question has no responses.
        Dim extracted As TTSession = session.ExtractQuestionList(directory)
        Assert.AreEqual(2, extracted.QuestionCount)
        Assert.AreEqual(0, extracted.Question(0).ResponseCount)
    End Sub

    <TestMethod>
    Public Sub EachQuestionType_IsAuthored_AndSurvivesTheFile()
        Dim session As New TTSession(TTSessionType.DraleZa)
        ' The TrueFalse template gives a choice question with two answers and the TrueFalse flag
        ' set.
        Dim trueFalse As MultiChoiceQuestion = session.AddQuestionFromTemplate(TTQuestionListTemplate.TTExternalQuestionType.TrueFalse)
        Assert.IsTrue(trueFalse.TrueFalse)
        Assert.AreEqual(2, trueFalse.AnswerCount)
        Dim matching As MatchingQuestion = session.AddQuestion(TTQuestionType.Matching)
        matching.AddAnswer("Dog", TTValueType.NoValue)
        matching.AddAnswer("Cat", TTValueType.NoValue)
        matching.ResponseLimit = 2
        ' Each match pairs a position and text with one of the question's answers; the second
        ' string is left empty.
        matching.SetMatch(0, "Bark", "", matching.Answers(0))
        matching.SetMatch(1, "Meow", "", matching.Answers(1))
        Dim ranking As PriorityRankingQuestion = session.AddQuestion(TTQuestionType.PriorityRanking)
        ranking.AddAnswer("Cost", TTValueType.NoValue)
        ranking.AddAnswer("Speed", TTValueType.NoValue)
        Dim numeric As NumericResponseQuestion = session.AddQuestion(TTQuestionType.Numeric)
        numeric.NumericValueType = NumericResponseValueType.RangeOnly
        numeric.MinimumValue = 1.5
        numeric.MaximumValue = 2.5
        ' After reload, the M2M question is recognised through BaseQuestionType, and its "Turn"
        ' tag keeps period 3.
        Dim m2m As M2MQuestion = session.AddQuestion(TTQuestionType.M2M)
        m2m.AddTag("Turn", 3)
        Dim essay As TTQuestion = session.AddQuestion(TTQuestionType.Essay)
        essay.TextRationale = "Because"
        essay.HTMLRationale = "<p>Because</p>"
        ' The backslash path comes back as "images/a.png", listed with the rationale files and not
        ' the question files.
        essay.AddRationaleFile("images\a.png")

        ' Questions reload in the order they were added, so the indices below follow the authoring
        ' order.
        Dim loaded = Reload(session)
        Assert.AreEqual(6, loaded.QuestionCount)
        Assert.IsTrue(CType(loaded.Question(0), MultiChoiceQuestion).TrueFalse)
        Assert.AreEqual(TTQuestionType.Matching, loaded.Question(1).TPQuestionType)
        Assert.AreEqual("Meow", CType(loaded.Question(1), MatchingQuestion).Match(1).Text)
        Assert.AreEqual(TTQuestionType.PriorityRanking, loaded.Question(2).TPQuestionType)
        Assert.AreEqual(2.5, CType(loaded.Question(3), NumericResponseQuestion).MaximumValue)
        Assert.AreEqual(TTQuestionType.M2M, loaded.Question(4).BaseQuestionType)
        Assert.AreEqual(3, CType(loaded.Question(4), M2MQuestion).FindTag("Turn").Period)
        Assert.AreEqual(TTQuestionType.Essay, loaded.Question(5).TPQuestionType)
        Assert.AreEqual("Because", loaded.Question(5).TextRationale)
        Assert.AreEqual("<p>Because</p>", loaded.Question(5).HTMLRationale)
        Assert.AreEqual("images/a.png", loaded.Question(5).FilesRational.Single())
        Assert.AreEqual(0, loaded.Question(5).Files.Count())
    End Sub

    <TestMethod>
    Public Sub HotSpot_KeepsItsImageWithinTheLimits_AndScoresPointsByArea()
        Dim session As New TTSession(TTSessionType.DraleZa)
        ' The folder is created before any image is saved into the working directory.
        session.WorkingDirectory = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(session.WorkingDirectory)
        Dim question As HotSpotQuestion = session.AddQuestion(TTQuestionType.HotSpot)
        ' The 2560 × 1000 bitmap comes back as 1280 × 500, halved with its aspect ratio kept.
        question.SaveHotSpotImage(New Bitmap(2560, 1000))
        Dim image As Image = question.LoadHotSpotImage()
        Assert.AreEqual(1280, image.Width)
        Assert.AreEqual(500, image.Height)

        Dim area As New HotSpotGroup()
        ' Coordinates are fractions, so this rectangle is the top-left quarter. Point (0.25, 0.25)
        ' falls inside and is correct, while (0.75, 0.75) falls outside and counts as incorrect.
        area.Shapes.Add(New HotSpotRectangle(0, 0, 0.5F, 0.5F))
        question.Areas.Add(area)
        question.ScoringInfo.Correct = 2
        Dim inside = question.AddPointResponse("1", 0.25F, 0.25F, Now)
        question.AddPointResponse("2", 0.75F, 0.75F, Now)
        question.Score()
        Assert.AreEqual(TTValueType.Correct, inside.State)
        Dim results = question.GetResults()
        Assert.AreEqual(1.0, CDbl(results.Results.First(Function(r) r.ValueType = TTValueType.Correct).Count))
        Assert.AreEqual(1.0, CDbl(results.Results.First(Function(r) r.ValueType = TTValueType.Incorrect).Count))
    End Sub

    <TestMethod>
    Public Sub QuestionHtml_ShowsTextAnswersAndTheCorrectMark()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        question.Text = "Largest planet?"
        question.AddAnswer("Jupiter", TTValueType.Correct)
        question.AddAnswer("Mars", TTValueType.Incorrect)
        ' Built with True, the question HTML includes the text and the correct answer.
        ' Presentation HTML built with False still lists Mars.
        Dim html As String = question.GetQuestionHTML(True)
        StringAssert.Contains(html, "Largest planet?")
        StringAssert.Contains(html, "Jupiter")
        StringAssert.Contains(question.GetPresentationHTML(False), "Mars")
        StringAssert.Contains(question.GetResponseWareQuestionHTML(False), "Largest planet?")
    End Sub

    <TestMethod>
    Public Sub Versions_OrderTheirQuestions_AndAreKeptInTheFile()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim first As TTQuestion = session.AddQuestion(TTQuestionType.Essay)
        Dim second As TTQuestion = session.AddQuestion(TTQuestionType.ShortAnswer)
        ' The version holds second before first. An integer index gives position, so 0 is second,
        ' and the question's Key gives first.
        Dim version As TTVersion = session.AddVersion("B")
        version.AddQuestion(second)
        version.AddQuestion(first)
        Assert.AreSame(second, version(0).Base)
        Assert.AreSame(first, version(first.Key).Base)
        Assert.IsTrue(session.RenameVersion(version, "C"))

        ' After reload the version keeps its code "C" and its question order.
        Dim loaded = Reload(session)
        Dim loadedVersion As TTVersion = loaded.Versions.Single()
        Assert.AreEqual("C", loadedVersion.Code)
        Assert.AreEqual(second.Key, loadedVersion(0).Key)
        Assert.IsTrue(loaded.RemoveVersion(loadedVersion))
        Assert.AreEqual(0, loaded.Versions.Count())
        Dim lower As TTVersion = loaded.AddVersion("d")
        ' Adding code "d" again returns the existing version rather than a second one.
        Assert.AreSame(lower, loaded.AddVersion("d"))
        Assert.IsTrue(loaded.RenameVersion(lower, "e"))
    End Sub

    <TestMethod>
    Public Sub Attendance_EventsMessagesAndFeedback_AreRecorded()
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim attendance As TTAttendance = session.AddAttendance()
        ' The first attendance gets the name "Attendance 1".
        Assert.AreEqual("Attendance 1", attendance.Name)
        Assert.AreEqual(1, session.AttendanceCount())

        ' The count is taken first so that the later check does not depend on how many events a
        ' new session starts with.
        Dim events As Integer = session.TTSessionEvents.Count
        ' A slide-show-started event with parameter "Deck" is described as "Slide show Deck
        ' started", both before and after reload.
        session.AddEvent(TTSessionEvent.Create(TTSessionEvent.SessionEventType.SLIDESHOW_STARTED, New List(Of String) From {"Deck"}, Now))
        Assert.AreEqual("Slide show Deck started", session.TTSessionEvents.Last().GetDescription())

        session.AddFeedback(New TTMessage(TTMessage.MessageType.INDIVIDUAL_TO_PRESENTER, "Too fast", "42", ""))
        Assert.AreEqual(1, session.UserSubmittedFeedbackCount)
        StringAssert.Contains(session.UserFeedBack.Single().GetDescription(), "Too fast")

        Dim loaded = Reload(session)
        Assert.AreEqual(1, loaded.AttendanceCount())
        Assert.AreEqual(events + 1, loaded.TTSessionEvents.Count)
        Assert.AreEqual("Slide show Deck started", loaded.TTSessionEvents.Last().GetDescription())
        Assert.AreEqual("Too fast", loaded.UserFeedBack.Single().Text)
    End Sub

    <TestMethod>
    Public Sub History_RecordsTheProgramVersion()
        Dim history As New History()
        ' Each history event records its type and the library assembly's version as a string.
        Dim created = history.Add(History.EventType.CREATED)
        Assert.AreEqual(History.EventType.CREATED, created.eventType)
        Assert.AreEqual(GetType(TTSession).Assembly.GetName().Version.ToString(), created.version)
        Assert.AreEqual(1, history.events.Count)
    End Sub

End Class

''' <summary>
''' Covers the rules for how values are written to files: culture-independent numbers, GUID format
''' and trimmed device IDs.
''' </summary>
<TestClass>
Public Class SessionXmlRuleTests

    <TestMethod>
    Public Sub Files_AreWrittenInOneCulture_AndTheUsersCultureComesBack()
        ' Saved and restored in Finally so that the German culture cannot leak into other tests.
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes a comma as the decimal separator. The file still holds "2.25" and reads
        ' back as 2.25, and the thread keeps de-DE after every call.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' A document whose root is not a session makes Load return False.
            Assert.IsFalse(New TTSession().Load(New MemoryStream(System.Text.Encoding.UTF8.GetBytes("<other/>"))))
            Assert.AreEqual("de-DE", Threading.Thread.CurrentThread.CurrentCulture.Name, "after a file with no session")
            Dim session As New TTSession(TTSessionType.DraleZa)
            Assert.IsTrue(session.MakeAnonymous(), "its list is saved with the anonymous flag alone")
            Dim numeric As NumericResponseQuestion = session.AddQuestion(TTQuestionType.Numeric)
            numeric.NumericValueType = NumericResponseValueType.RangeOnly
            numeric.MinimumValue = 1.5
            numeric.MaximumValue = 2.25
            Dim xml As String = CStr(session.GetXMLString())
            StringAssert.Contains(xml, "2.25")
            Assert.AreEqual("de-DE", Threading.Thread.CurrentThread.CurrentCulture.Name)

            Dim file As IO.MemoryStream = session.Save()
            file.Position = 0
            Dim loaded As New TTSession()
            loaded.Load(file)
            Assert.AreEqual(2.25, CType(loaded.Question(0), NumericResponseQuestion).MaximumValue)
            Assert.AreEqual("de-DE", Threading.Thread.CurrentThread.CurrentCulture.Name)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Sub

    <TestMethod>
    Public Sub Guids_AreWrittenAsThirtyTwoUpperCaseDigits_AndDeviceIdsWithoutLeadingZeros()
        Dim id As New Guid("0a1b2c3d-4e5f-6071-8293-a4b5c6d7e8f9")
        ' 32 uppercase hex digits with no hyphens, keeping the leading zero.
        Assert.AreEqual("0A1B2C3D4E5F60718293A4B5C6D7E8F9", ShowGUID(id))
        Assert.AreEqual("7", LTrimZeros("007"))
        ' An all-zero ID keeps one "0" instead of becoming empty, and zeros after the first other
        ' character stay.
        Assert.AreEqual("0", LTrimZeros("000"))
        Assert.AreEqual("A0", LTrimZeros("0A0"))
    End Sub

End Class
