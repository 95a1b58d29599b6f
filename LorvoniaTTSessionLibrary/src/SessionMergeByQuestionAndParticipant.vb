''' <summary>
''' Merges by question like SessionMergeByQuestion, reusing its PrepareQuestionList and the same
''' end-aligned runs of repolled questions, but joins people across sessions: participants with the
''' same participant ID become one merged participant, and responders are matched by device ID. A
''' later responder under a taken device ID gets a suffixed ID only when both it and the earlier
''' responder gave responses; otherwise the one with responses takes the slot. The course GUID and
''' name are kept only when every source session shares them.
''' </summary>
Public Class SessionMergeByQuestionAndParticipant
    Inherits SessionMergeByQuestion

    Sub New(ByVal sessions As List(Of TTSession))
        MyBase.New(sessions)

    End Sub

    ''' <summary>
    ''' idLookup maps a participant ID, and usedDeviceIds a merged device ID, to the source
    ''' responder currently standing for it; both live for one whole merge, and the ResponseCount
    ''' checks below compare these source responders.
    ''' </summary>
    Private Sub MergeParticipants(ByVal idLookup As SortedList(Of String, TTResponder), ByVal usedDeviceIds As SortedList(Of String, TTResponder))
        Dim newParticipant As TTParticipant
        Dim newResponder As TTResponder
        Dim participantSession As TTSession
        Dim mergedAttendanceQuestions As List(Of TTAttendance)

        For Each participantSession In _sourceSessions
            ' Relies on _courseId already holding the first session's GUID; it becomes Guid.Empty
            ' as soon as any session's list GUID differs.
            If _courseId <> participantSession.ParticipantList.GUID Then
                _courseId = Guid.Empty
            End If
            mergedAttendanceQuestions = CreateMergedAttendancePolls(participantSession, _merged)
            For Each participant In participantSession.Participants
                newResponder = Nothing
                If Not String.IsNullOrEmpty(participant.ID) Then
                    ' Participant ID already seen with a responder: the outcome depends on which
                    ' of the two responders gave responses, and when only the earlier one did, or
                    ' neither did, nothing changes.
                    If idLookup.ContainsKey(participant.ID) Then newResponder = idLookup(participant.ID)
                    If Not newResponder Is Nothing Then
                        If participant.Responder Is Nothing Then
                            ''this participant doesn't respond - ignore it
                        ElseIf Not participant.Responder Is Nothing AndAlso participant.Responder.ResponseCount > 0 AndAlso newResponder.ResponseCount > 0 Then ''both participants respond
                            ' Both answered: this source responder is renamed with a suffix and a
                            ' separate merged responder is added, so both sets of answers are
                            ' kept.
                            participant.Responder.DeviceID = FindFreeDeviceID(_merged, participant.Responder.DeviceID)
                            newResponder = _merged.AddResponder(participant.Responder.DeviceID, participant.Responder.FirstName, participant.Responder.LastName, participant.Responder.UserID, participant.Responder.Email)
                            usedDeviceIds.Add(participant.Responder.DeviceID, participant.Responder)
                        ElseIf newResponder.ResponseCount = 0 AndAlso participant.Responder.ResponseCount > 0 Then ''old participant responds, new does not
                            ' Only this one answered: if its device ID differs, a merged responder
                            ' is added under it, suffixed if already used, and the merged
                            ' participant, if found, is moved to it; either way this responder
                            ' then stands for its device ID and participant ID.
                            If participant.Responder.DeviceID <> newResponder.DeviceID Then
                                If usedDeviceIds.ContainsKey(participant.Responder.DeviceID) Then
                                    participant.Responder.DeviceID = FindFreeDeviceID(_merged, participant.Responder.DeviceID)
                                End If
                                newResponder = _merged.AddResponder(participant.Responder.DeviceID, participant.Responder.FirstName, participant.Responder.LastName, participant.Responder.UserID, participant.Responder.Email)
                                newParticipant = _merged.ParticipantList.FindParticipantByID(participant.ID)
                                If Not newParticipant Is Nothing Then newParticipant.AssignDeviceID(newResponder.DeviceID)
                            End If
                            If usedDeviceIds.ContainsKey(participant.Responder.DeviceID) Then
                                usedDeviceIds(participant.Responder.DeviceID) = participant.Responder
                            Else
                                usedDeviceIds.Add(participant.Responder.DeviceID, participant.Responder)
                            End If
                            idLookup(participant.ID) = participant.Responder
                        End If
                    Else
                        ' First sighting of this ID with a responder: the merged participant is
                        ' found by ID or added, since an earlier session may have added it without
                        ' a responder, then given the possibly suffixed device ID and recorded in
                        ' both maps.
                        If Not participant.Responder Is Nothing Then
                            If usedDeviceIds.ContainsKey(participant.Responder.DeviceID) Then
                                participant.Responder.DeviceID = FindFreeDeviceID(_merged, participant.Responder.DeviceID)
                            End If
                            newResponder = _merged.AddResponder(participant.Responder.DeviceID, participant.Responder.FirstName, participant.Responder.LastName, participant.Responder.UserID, participant.Responder.Email)
                            newParticipant = _merged.ParticipantList.FindParticipantByID(participant.ID)
                            If newParticipant Is Nothing Then
                                newParticipant = _merged.ParticipantList.AddParticipant
                                participant.CopyInfoTo(newParticipant, False)
                            End If
                            newParticipant.AssignDeviceID(newResponder.DeviceID)
                            usedDeviceIds.Add(newResponder.DeviceID, participant.Responder)
                            idLookup.Add(newParticipant.ID, participant.Responder)
                        Else
                            ' Without a responder the participant is added once and left out of
                            ' idLookup, so a later copy with a responder takes the first-sighting
                            ' path and finds this entry by ID.
                            newParticipant = _merged.ParticipantList.FindParticipantByID(participant.ID)
                            If newParticipant Is Nothing Then
                                newParticipant = _merged.ParticipantList.AddParticipant
                                participant.CopyInfoTo(newParticipant, False)
                            End If
                        End If
                    End If
                Else
                    ' Participants without an ID are matched only by device ID; they add
                    ' responders but never a merged participant entry.
                    If Not participant.Responder Is Nothing AndAlso usedDeviceIds.ContainsKey(participant.Responder.DeviceID) Then
                        newResponder = usedDeviceIds(participant.Responder.DeviceID)
                        ' Both answered gives a suffixed ID and a separate merged responder; only
                        ' this one answered makes it the map entry; otherwise nothing changes.
                        If newResponder.ResponseCount > 0 AndAlso participant.Responder.ResponseCount > 0 Then
                            participant.Responder.DeviceID = FindFreeDeviceID(_merged, participant.Responder.DeviceID)
                            newResponder = _merged.AddResponder(participant.Responder.DeviceID, participant.Responder.FirstName, participant.Responder.LastName, participant.Responder.UserID, participant.Responder.Email)
                            usedDeviceIds.Add(newResponder.DeviceID, participant.Responder)
                        ElseIf newResponder.ResponseCount = 0 AndAlso participant.Responder.ResponseCount > 0 Then
                            usedDeviceIds(participant.Responder.DeviceID) = participant.Responder
                        End If
                    Else
                        If Not participant.Responder Is Nothing Then
                            ' A device ID not used before keeps its original value.
                            newResponder = _merged.AddResponder(participant.Responder.DeviceID, participant.Responder.FirstName, participant.Responder.LastName, participant.Responder.UserID, participant.Responder.Email)
                            usedDeviceIds.Add(newResponder.DeviceID, participant.Responder)
                        End If
                    End If
                End If
                ' newResponder can still be Nothing here, for example for a participant without a
                ' responder, and then no attendance is copied.
                MergeResponderAttendancePolls(participant.Responder, newResponder, participantSession, mergedAttendanceQuestions)
            Next
        Next
    End Sub

    Public Overrides Function MergeSessions(ByVal workingPath As String) As Boolean
        Dim participantQuestion As TTQuestion
        Dim mergedQuestion As TTQuestion
        Dim participantAnswer As TTResponse
        Dim i As Integer
        Dim questionList As List(Of List(Of TTQuestion))
        Dim questionQueue As List(Of List(Of TTQuestion))
        Dim questionCount As Integer
        Dim lastSession As TTSession
        Dim idLookup As New SortedList(Of String, TTResponder)
        Dim usedDeviceIds As New SortedList(Of String, TTResponder)
        ' Assumes at least one source session; set before MergeParticipants because that method
        ' reads _courseId.
        _courseId = _sourceSessions(0).ParticipantList.GUID

        _merged = New TTSession(_sourceSessions(0).SessionType)
        _merged.WorkingDirectory = workingPath
        _merged.Merged = True
        _merged.ApplyParticipantList(New TTParticipantList, Nothing, False)
        _merged.ParticipantList.Name = DefaultFileName()
        ' PrepareQuestionList needs _merged in place, and MergeParticipants must run before
        ' responses are copied so that renamed device IDs are already set.
        questionList = PrepareQuestionList()

        MergeParticipants(idLookup, usedDeviceIds)

        For Each question In questionList
            questionQueue = New List(Of List(Of TTQuestion))
            'organize questions into lists by parent session
            questionCount = 0
            lastSession = Nothing
            ' Runs are consecutive questions from one parent session, and questionCount is the
            ' length of the longest run.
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
                    ' A run shorter than questionCount contributes only from index questionCount
                    ' minus its length onward; a run of 2 in a group whose longest run is 5 starts
                    ' at index 3.
                    Dim position As Integer = questionCount - question.Count
                    If index - position < 0 Then Continue For
                    If mergedQuestion Is Nothing Then
                        mergedQuestion = _merged.CopyQuestion(question(index - position))
                        mergedQuestion.StartTime = question(index - position).StartTime
                        mergedQuestion.EndTime = question(index - position).EndTime
                        mergedQuestion.ClearResponses()
                    End If


                    If mergedQuestion.Anonymous Then
                        For Each participantAnswer In question(index - position).Responses
                            mergedQuestion.AddAnonymousResponse(i, participantAnswer.StoredResponse, mergedQuestion.StartTime.AddMilliseconds((participantAnswer.Time - question(index - position).StartTime).TotalMilliseconds))
                            i += 1
                        Next
                    Else
                        For Each participantAnswer In question(index - position).Responses
                            ' Only the first response per device ID is kept, so for a shared
                            ' device ID earlier runs win; times keep their offset from the source
                            ' question's start.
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
        ' The first list's name and GUID replace the default name only when every session shared
        ' the GUID.
        If _courseId <> Guid.Empty Then
            _merged.ParticipantList.Name = _sourceSessions(0).ParticipantList.Name
            _merged.ParticipantList.GUID = _courseId
        End If
        Return True
    End Function

End Class
