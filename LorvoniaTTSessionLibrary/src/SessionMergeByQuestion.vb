''' <summary>
''' Merges sessions question by question: repolls of the same question from different sessions are
''' grouped and combined into shared merged questions, while responders and participants from every
''' session are copied without matching them. MergeSessions builds the empty merged session, groups
''' the questions with PrepareQuestionList, then calls MergeParticipants, which may rename source
''' responders' device IDs, and only then copies responses. Every merged question is scored at the
''' end.
''' </summary>
Public Class SessionMergeByQuestion
    Inherits SessionMerge

    Public Sub New(ByVal sessions As List(Of TTSession))
        MyBase.New(sessions)
    End Sub

    Protected Function PrepareQuestionList() As List(Of List(Of TTQuestion))
        ' unsortedList keeps the groups in order of first appearance and is what gets returned;
        ' questionSortedList only finds the group for a key, and within a group questions stay in
        ' session order.
        Dim questionSortedList As New SortedList(Of String, List(Of TTQuestion))
        Dim questionList As New List(Of TTQuestion)
        Dim unsortedList As New List(Of List(Of TTQuestion))

        For Each participantSession In _sourceSessions
            ' Also merges list headers and the read-only flag, so _merged must already exist when
            ' this runs.
            _merged.ParticipantList.MergeHeaders(participantSession.ParticipantList)
            If participantSession.IsReadOnly Then _merged.IsReadOnly = True

            For Each participantQuestion In participantSession.Questions
                ' Questions without a repoll GUID are never grouped. LorvoniaKey sessions group by
                ' question GUID instead, and the "ANON" prefix keeps anonymous and named polls in
                ' separate groups.
                If participantQuestion.RepollGUID = Guid.Empty Then
                    ' A question without a repoll GUID forms a group of its own.
                    questionList = New List(Of TTQuestion)
                    questionList.Add(participantQuestion)
                    unsortedList.Add(questionList)
                Else
                    Dim guidString As String = participantQuestion.RepollGUID.ToString
                    If participantSession.SessionType = TTSessionType.LorvoniaKey Then guidString = participantQuestion.GUID.ToString
                    If participantQuestion.Anonymous Then guidString = "ANON" & guidString
                    If questionSortedList.ContainsKey(guidString) Then
                        questionSortedList(guidString).Add(participantQuestion)
                    Else
                        questionList = New List(Of TTQuestion)
                        questionList.Add(participantQuestion)
                        unsortedList.Add(questionList)
                        questionSortedList.Add(guidString, questionList)
                    End If
                End If
            Next
        Next

        Return unsortedList
    End Function

    Private Sub MergeParticipants()
        Dim newParticipant As TTParticipant
        Dim participantSession As TTSession
        Dim oldResponder As TTResponder
        Dim newResponder As TTResponder
        Dim mergedAttendanceQuestions As List(Of TTAttendance)

        For Each participantSession In _sourceSessions
            mergedAttendanceQuestions = CreateMergedAttendancePolls(participantSession, _merged)
            For Each oldResponder In participantSession.Responders
                ' On a collision the source responder's own DeviceID is changed to a suffixed one
                ' before the merged responder is added; MergeSessions later files responses under
                ' participantAnswer.Responder.DeviceID.
                If _merged.Responder(oldResponder.DeviceID) Is Nothing Then
                    newResponder = _merged.AddResponder(oldResponder.DeviceID, oldResponder.FirstName, oldResponder.LastName, oldResponder.UserID, "")
                Else
                    oldResponder.DeviceID = FindFreeDeviceID(_merged, oldResponder.DeviceID)
                    newResponder = _merged.AddResponder(oldResponder.DeviceID, oldResponder.FirstName, oldResponder.LastName, oldResponder.UserID, "")
                End If

                MergeResponderAttendancePolls(oldResponder, newResponder, participantSession, mergedAttendanceQuestions)
            Next

            For Each participant In participantSession.Participants
                ' Every participant of every session is appended without looking for duplicates; a
                ' device ID is assigned only to participants with responses, taken from their
                ' responder after any renaming above.
                newParticipant = _merged.ParticipantList.AddParticipant
                participant.CopyInfoTo(newParticipant, False)
                If participant.ResponseCount > 0 Then newParticipant.AssignDeviceID(participant.Responder.DeviceID)
            Next
        Next
    End Sub

    Public Overrides Function MergeSessions(ByVal workingPath As String) As Boolean
        Dim participantQuestion As TTQuestion
        Dim mergedQuestion As TTQuestion
        Dim participantAnswer As TTResponse
        Dim i As Integer

        ' Assumes at least one source session, whose session type the merged session takes.
        _merged = New TTSession(_sourceSessions(0).SessionType)
        Dim questionList As List(Of List(Of TTQuestion))
        Dim questionQueue As List(Of List(Of TTQuestion))
        Dim questionCount As Integer
        Dim lastSession As TTSession

        _merged.WorkingDirectory = workingPath
        _merged.Merged = True
        _merged.ApplyParticipantList(New TTParticipantList, Nothing, False)

        _merged.ParticipantList.Name = DefaultFileName()

        questionList = PrepareQuestionList()

        MergeParticipants()

        For Each question In questionList
            questionQueue = New List(Of List(Of TTQuestion))
            'organize questions into lists by parent session
            questionCount = 0
            lastSession = Nothing
            ' The group is split into runs of consecutive questions with the same parent session,
            ' and questionCount becomes the length of the longest run.
            For Each participantQuestion In question
                If participantQuestion.Parent Is lastSession = False Then
                    lastSession = participantQuestion.Parent
                    questionQueue.Add(New List(Of TTQuestion))
                End If
                questionQueue(questionQueue.Count - 1).Add(participantQuestion)
                If questionQueue(questionQueue.Count - 1).Count > questionCount Then questionCount = questionQueue(questionQueue.Count - 1).Count
            Next
            'add questions to merged session one by one
            For index = 0 To questionCount - 1
                mergedQuestion = Nothing
                i = 0
                For q = 0 To questionQueue.Count - 1
                    question = questionQueue(q)
                    ' Runs are aligned at their ends: with runs of 3 and 1 questions,
                    ' questionCount is 3 and the short run's position is 2, so its only question
                    ' joins the third merged question, while indices 0 and 1 come from the longer
                    ' run alone.
                    Dim position As Integer = questionCount - question.Count
                    If index - position < 0 Then Continue For
                    ' The first run that has a question at this index supplies the copied question
                    ' and its start and end times.
                    If mergedQuestion Is Nothing Then
                        mergedQuestion = _merged.CopyQuestion(question(index - position))
                        mergedQuestion.StartTime = question(index - position).StartTime
                        mergedQuestion.EndTime = question(index - position).EndTime
                        mergedQuestion.ClearResponses()
                    End If


                    ' Anonymous responses from all runs are numbered consecutively through i,
                    ' which restarts at each index.
                    If mergedQuestion.Anonymous Then
                        For Each participantAnswer In question(index - position).Responses
                            mergedQuestion.AddAnonymousResponse(i, participantAnswer.StoredResponse, mergedQuestion.StartTime.AddMilliseconds((participantAnswer.Time - question(index - position).StartTime).TotalMilliseconds))
                            i += 1
                        Next
                    Else
                        For Each participantAnswer In question(index - position).Responses
                            ' For named questions only the first response per device ID is kept,
                            ' so earlier runs win over later ones; times keep their offset from
                            ' the source question's start.
                            If mergedQuestion.Responses(participantAnswer.Responder.DeviceID) Is Nothing Then
                                mergedQuestion.AddResponse(participantAnswer.Responder.DeviceID, participantAnswer.StoredResponse, mergedQuestion.StartTime.AddMilliseconds((participantAnswer.Time - question(index - position).StartTime).TotalMilliseconds))
                            End If
                        Next
                    End If

                Next
            Next
        Next

        For Each mergedQuestion In _merged.Questions
            mergedQuestion.Score()
        Next
        Return True
    End Function

End Class
