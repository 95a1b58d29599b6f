Imports System.IO
Imports System.Xml
Imports Lorvonia.TTSessionLibrary
Imports Microsoft.VisualStudio.TestTools.UnitTesting

''' <summary>
''' Covers participant lists, applying them to sessions, merge suggestions, the three session
''' merges, reports, gradebook seats and ranking data. Most tests build their data through Roster
''' and Quiz, so a change to either helper moves the expected counts here.
''' </summary>
<TestClass>
Public Class ParticipantsAndMergeTests

    ''' <summary>
    ''' Builds a new list on every call, so a test that edits the list it gets cannot affect another
    ''' test. Ada is u1 on device 11 and Alan is u2 on device 12.
    ''' </summary>
    Private Shared Function Roster() As TTParticipantList
        Dim list As New TTParticipantList()
        list.Name = "Biology"
        list.AddHeader("firstname")
        list.AddHeader("lastname")
        list.AddHeader("email")
        ' Each row is first name, last name, email, ID and device ID, and the loop reads them by
        ' position.
        For Each person In {({"Ada", "Lovelace", "ada@example.org", "u1", "11"}), ({"Alan", "Turing", "alan@example.org", "u2", "12"})}
            Dim participant As TTParticipant = list.AddParticipant()
            participant.FirstName = person(0)
            participant.LastName = person(1)
            participant.Email = person(2)
            participant.ID = person(3)
            participant.AssignDeviceID(person(4))
        Next
        Return list
    End Function

    ' Every quiz polls the same source question
    Private Shared ReadOnly SourceQuestion As Guid = Guid.NewGuid()

    ''' <summary>
    ''' The arguments come in pairs of device ID then answer key, so an odd count would read past
    ''' the end at responses(i + 1). Key "1" is Right and earns 1 point, and key "2" is Wrong. All
    ''' quizzes share SourceQuestion as their repoll GUID, and the merge-by-question test depends on
    ''' that to see questions from separate sessions as one.
    ''' </summary>
    Private Shared Function Quiz(ParamArray responses As String()) As TTSession
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        question.RepollGUID = SourceQuestion
        question.Text = "Pick one"
        question.ScoringInfo.Correct = 1
        question.AddAnswer("Right", TTValueType.Correct)
        question.AddAnswer("Wrong", TTValueType.Incorrect)
        ' ("11", "1", "12", "2") adds device 11 answering 1, then device 12 answering 2.
        For i = 0 To responses.Length - 1 Step 2
            question.AddResponse(responses(i), responses(i + 1), Now)
        Next
        ' Scored here so that participant points are already set when a test reads them, for
        ' example Ada's 1.0 in the next test.
        question.Score()
        Return session
    End Function

    <TestMethod>
    Public Sub ParticipantList_SavesLoadsAndFinds()
        ' XmlWriter.Create with default settings does not close the stream on dispose, so the
        ' stream is still usable after the Using block. Disposing the writer also flushes it
        ' before the stream is rewound and read.
        Dim file As New MemoryStream()
        Using writer As XmlWriter = XmlWriter.Create(file)
            Dim list = Roster()
            ' Marked before the save so that the final check shows the read-only flag comes back
            ' from the file.
            list.Header("deviceid").IsReadOnly = True
            list.Save(writer)
        End Using
        file.Position = 0
        Dim loaded As New TTParticipantList()
        Assert.IsTrue(loaded.Load(file))
        Assert.AreEqual("Biology", loaded.Name)
        Assert.AreEqual(2, loaded.Count)
        Assert.AreEqual("Turing", loaded.FindParticipantByEmail("alan@example.org").LastName)
        Assert.AreEqual("Ada", loaded.FindParticipantByID("u1").FirstName)
        Assert.AreEqual("12", loaded.FindParticipantByID("u2").AssignedDeviceID)
        ' An unknown email gives Nothing rather than an exception.
        Assert.IsNull(loaded.FindParticipantByEmail("nobody@example.org"))
        Assert.IsTrue(loaded.Header("deviceid").IsReadOnly)

        ' A list of no session
        Assert.IsFalse(loaded.HasDemographics)
        ' Expected to be True even though device 12 already belongs to Alan.
        Assert.IsTrue(loaded.CanAddParticipant("12"))
        Dim ada As TTParticipant = loaded.FindParticipantByID("u1")
        ' An empty initialpoints value reads back as 0 points.
        ada.Header("initialpoints") = ""
        Assert.AreEqual(0.0, ada.InitialPoints)
        ' The user ID is set before Clear, so the Nothing result comes from clearing and not from
        ' a missing ID.
        ada.Header("userid") = "ada"
        loaded.Clear()
        Assert.IsNull(loaded.FindParticipantByUserID("ada"), "a cleared list finds no one")
    End Sub

    <TestMethod>
    Public Sub ParticipantList_AppliedToASession_TakesTheResponses_AndAutoOrAnonymousListsReplaceIt()
        ' Devices 11 and 12 are on the roster and device 99 is not. Device 11 gives the correct
        ' answer, device 12 the wrong one.
        Dim session = Quiz("11", "1", "12", "2", "99", "1")
        Assert.IsTrue(session.ApplyParticipantList(Roster()))
        Dim ada As TTParticipant = session.ParticipantList.FindParticipantByID("u1")
        Assert.AreEqual(1.0, ada.TotalPoints)
        ' The count is three: the two roster people plus the device-99 responder.
        Assert.AreEqual(3, session.ParticipantList.Count, "the unknown device joins the list")

        Assert.IsTrue(session.MakeAnonymous())
        Assert.IsTrue(session.IsAnonymous)
        ' MakeAutoList returns False here because the anonymous list already has responses behind
        ' it.
        Assert.IsFalse(session.MakeAutoList(), "an anonymous list with responses stays")
        Dim fresh = Quiz("11", "1")
        ' One response from device 11 gives an auto list of one participant.
        Assert.IsTrue(fresh.MakeAutoList())
        Assert.AreEqual(1, fresh.ParticipantList.Count)
        Assert.IsNotNull(fresh.ParticipantList.CheckAddParticipant("31"))
        fresh.ParticipantList.Clear()
        ' The device can be added again after Clear, so clearing also forgets which devices were
        ' taken.
        Assert.IsNotNull(fresh.ParticipantList.CheckAddParticipant("31"), "a cleared list takes the device again")
    End Sub

    <TestMethod>
    Public Sub MergeSuggestions_PairADevicesRegisteredParticipantWithItsOtherDevice()
        ' Device 11 answers 1 first, then device 21 answers 2.
        Dim session = Quiz("11", "1", "21", "2")
        Dim list = Roster()
        ' Ada is registered with both devices through a comma-separated deviceid value.
        list.FindParticipantByID("u1").Header("deviceid") = "11,21"
        session.ApplyParticipantList(list)
        ' Each suggestion pairs the registered participant at index 0 with the participant holding
        ' the other device at index 1.
        Dim suggestions = session.CreateMergingSuggestions(list)
        Assert.AreEqual(1, suggestions.Count)
        Assert.AreEqual("u1", suggestions(0)(0).ID)
        Assert.AreEqual("21", suggestions(0)(1).AssignedDeviceID)

        ' After the merge no participant is left on device 21 alone. Ada holds one response,
        ' device 21's "2", which replaced device 11's "1".
        session.MergeParticipantLists(suggestions)
        Assert.IsNull(session.Participants.FirstOrDefault(Function(p) p.AssignedDeviceID = "21"))
        Assert.AreEqual("2", session.ParticipantList.FindParticipantByID("u1").Responses.Single().Response, "the new device's answer wins")
    End Sub

    <TestMethod>
    Public Sub Sessions_MergeByParticipants_ByQuestion_AndByBoth()
        ' The "N" format gives 32 digits with no hyphens, so each run gets its own folder name.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)

        ' The sessions have devices 1 and 2, and 1 and 3. Merging by participant keeps both
        ' questions, even though they share a repoll GUID, and unites the devices into three
        ' participants.
        Dim byParticipants As New SessionMergeByParticipants(New List(Of TTSession) From {Quiz("1", "1", "2", "2"), Quiz("1", "2", "3", "1")})
        Assert.IsTrue(byParticipants.MergeSessions(folder))
        Assert.AreEqual(2, byParticipants.MergedSession.QuestionCount, "each session's question")
        Assert.AreEqual(3, byParticipants.MergedSession.ParticipantList.Count)

        ' The shared SourceQuestion makes the two questions one, with responses from devices 1 and
        ' 2.
        Dim byQuestion As New SessionMergeByQuestion(New List(Of TTSession) From {Quiz("1", "1"), Quiz("2", "2")})
        Assert.IsTrue(byQuestion.MergeSessions(folder))
        Assert.AreEqual(1, byQuestion.MergedSession.QuestionCount, "the same question once")
        Assert.AreEqual(2, byQuestion.MergedSession.Question(0).ResponseCount)

        ' The same roster goes on both sessions. Ada answers only in the first and Alan only in
        ' the second, so the merge still has two participants and one question with two responses.
        Dim first = Quiz("11", "1")
        first.ApplyParticipantList(Roster())
        Dim second = Quiz("12", "2")
        second.ApplyParticipantList(Roster())
        Dim byBoth As New SessionMergeByQuestionAndParticipant(New List(Of TTSession) From {first, second})
        Assert.IsTrue(byBoth.MergeSessions(folder))
        Assert.AreEqual(1, byBoth.MergedSession.QuestionCount)
        Assert.AreEqual(2, byBoth.MergedSession.Question(0).ResponseCount)
        Assert.AreEqual(2, byBoth.MergedSession.ParticipantList.Count, "one participant a roster ID")

        ' In the later session Ada moves to device 21. In the second session she gave no response,
        ' so after the merge her one response is the later "1".
        Dim moved = Roster()
        moved.FindParticipantByID("u1").AssignDeviceID("21")
        Dim later = Quiz("21", "1")
        later.ApplyParticipantList(moved)
        Dim keptDevice As New SessionMergeByQuestionAndParticipant(New List(Of TTSession) From {second, later})
        Assert.IsTrue(keptDevice.MergeSessions(folder))
        Assert.AreEqual("1", keptDevice.MergedSession.ParticipantList.FindParticipantByID("u1").Responses.Single().Response, "answered only from its new device")
    End Sub

    <TestMethod>
    Public Sub Reports_LeaderboardsTeamsAndDemographics()
        ' Devices 11 and 13 answer correctly and device 12 answers wrongly.
        Dim session = Quiz("11", "1", "12", "2", "13", "1")
        Dim team As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        ' A team question with no-value answers. Devices 11 and 13 pick Red and device 12 picks
        ' Blue.
        team.Team = True
        team.AddAnswer("Red", TTValueType.NoValue)
        team.AddAnswer("Blue", TTValueType.NoValue)
        team.AddResponse("11", "1", Now)
        team.AddResponse("12", "2", Now)
        team.AddResponse("13", "1", Now)

        Dim board = session.GetParticipantLeaderboard(2, 0)
        Assert.AreEqual(2, board.Results.Count)
        Assert.AreEqual(1.0, CDbl(board.Results(0).Count))

        ' Teams are keyed by the text of the team answer, and Red gets devices 11 and 13.
        Dim teams = session.BuildTeams()
        CollectionAssert.AreEquivalent({"Red", "Blue"}, teams.Keys.ToArray())
        Assert.AreEqual(2, teams("Red").Participants.Count())
        Dim teamBoard = session.GetTeamLeaderboard(5)
        ' Red comes first because both of its members scored and Blue's one member did not.
        Assert.AreEqual("Red", teamBoard.Results(0).Name)

        Dim ranked = session.SortParticipantsByScore(3)
        ' With three participants, index 2 is the last place.
        Assert.AreEqual("12", ranked(2).AssignedDeviceID, "the one wrong answer is last")
        Assert.IsTrue(session.BuildDemographics().Count > 0)
    End Sub

    <TestMethod>
    Public Sub Gradebook_SeatsGoToUnlicensedParticipantsInOrder_AndAFreedSeatPassesOn()
        Dim session = Quiz("11", "1", "12", "2", "13", "1")
        session.ApplyParticipantList(Roster())
        ' Device 13 is not on the roster. Giving it an ID lets the gradebook hold three entries.
        session.Participants.Single(Function(p) p.AssignedDeviceID = "13").ID = "u3"
        Dim metaData As New TTSessionMetaData()
        metaData.Update(session)
        ' Two seats for three entries leave one entry waiting.
        metaData.AllocateInstructorSeats(session.ParticipantList, 2)
        Dim licensed = metaData.GradeEntries.Where(Function(g) g.UseInstructorLicense).ToList()
        Assert.AreEqual(2, licensed.Count)
        Dim waiting = metaData.GradeEntries.Single(Function(g) Not g.UseInstructorLicense)

        ' Freeing a seat licenses the waiting entry and also turns on its grade display.
        metaData.UnallocateSeat(licensed(0))
        Assert.IsTrue(waiting.UseInstructorLicense, "the freed seat goes to the next in line")
        Assert.IsTrue(waiting.DoShowGrade)

        ' All three entries come back from the saved stream once it is rewound.
        Dim file As MemoryStream = metaData.Save()
        file.Position = 0
        Dim loaded As New TTSessionMetaData()
        Assert.IsTrue(loaded.LoadFile(file))
        Assert.AreEqual(3, loaded.GradeEntryCount)
    End Sub

    <TestMethod>
    Public Sub RankingData_IsKeptWithTheSession()
        ' Devices 1, 2 and 3 answer 1, 2 and 2.
        Dim session = Quiz("1", "1", "2", "2", "3", "2")
        Dim items As New List(Of TTRankingItem) From {New TTRankingItem("Cost", 1, 2, 3), New TTRankingItem("Speed", 4, 5, 6)}
        ' Only item Cost is tied to a question, through the source GUID as a string.
        Dim data As New TTRankingData(session, items, New List(Of TTRankingQuestionInfo) From {New TTRankingQuestionInfo(SourceQuestion.ToString(), 0, items(0))}, {"x", "y", "z"})
        Assert.IsTrue(session.AddRankingData(data))
        ' Adding the same data a second time returns False.
        Assert.IsFalse(session.AddRankingData(data), "once")
        ' A round trip through SaveText and LoadText; LoadText returns the data it filled, so the
        ' calls chain.
        Dim copy As TTRankingData = New TTRankingData(session).LoadText(data.SaveText())
        Dim ranked = copy.GetResults()
        Assert.AreEqual(2, ranked.Count)
        Assert.AreEqual("Cost", ranked(0).Name)
        ' One response on an answer worth 1 and two responses on an answer worth 2 give 5 / 3,
        ' about 1.667.
        Assert.AreEqual(5.0 / 3.0, ranked(0).X, 0.000001, "answers worth 1 and 2 points: (1 + 2 * 2) / 3")
        ' The fetch returns the added instance itself, not the reloaded copy.
        Assert.AreSame(data, session.FetchRankingData(data.ID))

        ' With no items and no question links, the reloaded data ranks nothing.
        Dim unranked As New TTRankingData(session, New List(Of TTRankingItem), New List(Of TTRankingQuestionInfo), {"x", "y", "z"})
        Assert.AreEqual(0, New TTRankingData(session).LoadText(unranked.SaveText()).GetResults().Count, "nothing ranked yet")
    End Sub

End Class
