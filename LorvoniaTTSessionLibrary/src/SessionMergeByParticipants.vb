''' <summary>
''' Merges sessions participant by participant: every question of every source session becomes its
''' own question in the merged session, and participants are matched across sessions by participant
''' ID, or by device ID when they have no ID. A device ID already held in the merged list is
''' replaced by a suffixed one from FindFreeDeviceID. Named responses are then re-added under the
''' merged participant's device ID, keeping each answer's offset from its question's start, while
''' anonymous responses are copied as they are. At the end the course GUID and name are kept only if
''' every session shares the first one's GUID, and every question is rescored.
''' </summary>
Public Class SessionMergeByParticipants
    Inherits SessionMerge

    Public Sub New(ByVal sessions As List(Of TTSession))
        MyBase.New(sessions)
    End Sub

    Public Overrides Function MergeSessions(ByVal workingPath As String) As Boolean
        Dim newParticipant As TTParticipant
        Dim participantQuestion As TTQuestion
        Dim mergedQuestion As TTQuestion
        Dim participantAnswer As TTResponse
        Dim participantSession As TTSession

        Dim currentSessionOriginalQuestions As New List(Of TTQuestion)
        Dim currentSessionNewQuestions As New List(Of TTQuestion)
        Dim mergedAttendanceQuestions As New List(Of TTAttendance)

        ' Assumes at least one source session; this GUID survives only while each later session's
        ' list has the same one.
        _courseId = _sourceSessions(0).ParticipantList.GUID

        ' idLookup maps participant IDs to merged participants; deviceIdLookup maps device IDs,
        ' suffixed ones included, to merged participants created from participants without an ID.
        Dim idLookup As New SortedList(Of String, TTParticipant)
        Dim deviceIdLookup As New SortedList(Of String, TTParticipant)

        _merged = New TTSession(_sourceSessions(0).SessionType)
        _merged.WorkingDirectory = workingPath
        _merged.Merged = True
        _merged.ApplyParticipantList(New TTParticipantList, Nothing, False)
        _merged.ParticipantList.Name = DefaultFileName()

        For Each participantSession In _sourceSessions
            _merged.ParticipantList.MergeHeaders(participantSession.ParticipantList)
            ' The merged session becomes read-only if any source session is.
            If participantSession.IsReadOnly Then _merged.IsReadOnly = True
            ' The two lists are parallel and hold only the current session's named questions:
            ' entry i of the new list is the copy of entry i of the original list.
            currentSessionNewQuestions.Clear()
            currentSessionOriginalQuestions.Clear()
            For Each participantQuestion In participantSession.Questions
                mergedQuestion = _merged.CopyQuestion(participantQuestion)
                mergedQuestion.StartTime = participantQuestion.StartTime
                mergedQuestion.EndTime = participantQuestion.EndTime
                ' Named copies are emptied so that responses can be re-added below under each
                ' participant's merged device ID; anonymous responses have no device ID and are
                ' re-added with a running index starting at 0.
                If Not participantQuestion.Anonymous Then
                    mergedQuestion.ClearResponses()
                    currentSessionOriginalQuestions.Add(participantQuestion)
                    currentSessionNewQuestions.Add(mergedQuestion)
                Else
                    Dim i As Integer = 0
                    For Each participantAnswer In participantQuestion.Responses
                        mergedQuestion.AddAnonymousResponse(i, participantAnswer.StoredResponse, participantAnswer.Time)
                        i += 1
                    Next
                End If

            Next

            ' Each source session adds its own set of attendance polls to the merged session.
            mergedAttendanceQuestions = CreateMergedAttendancePolls(participantSession, _merged)

            If _courseId <> participantSession.ParticipantList.GUID Then
                _courseId = Guid.Empty
            End If

            For Each participant In participantSession.Participants
                newParticipant = Nothing
                If Not String.IsNullOrEmpty(participant.ID) Then
                    ' First sighting of this participant ID creates a merged participant.
                    If Not idLookup.ContainsKey(participant.ID) Then
                        newParticipant = _merged.ParticipantList.AddParticipant
                        participant.CopyInfoTo(newParticipant, False)
                        ' The original device ID is kept when no merged participant holds it or
                        ' the one holding it is the participant just added; otherwise a suffixed
                        ' ID is assigned.
                        If _merged.ParticipantList.Participants(participant.AssignedDeviceID) Is Nothing Then
                            newParticipant.AssignDeviceID(participant.AssignedDeviceID)
                        Else
                            If _merged.ParticipantList.Participants(participant.AssignedDeviceID) Is newParticipant Then
                                newParticipant.AssignDeviceID(participant.AssignedDeviceID)
                            Else
                                newParticipant.AssignDeviceID(FindFreeDeviceID(_merged, participant.AssignedDeviceID))
                            End If
                        End If

                        idLookup.Add(newParticipant.ID, newParticipant)
                    Else
                        ' ID seen before: the existing merged participant is reused and gets this
                        ' device ID, or a suffixed one, only if it has none yet.
                        newParticipant = idLookup(participant.ID)
                        If String.IsNullOrEmpty(newParticipant.AssignedDeviceID) Then
                            If _merged.ParticipantList.Participants(participant.AssignedDeviceID) Is Nothing OrElse _merged.ParticipantList.Participants(participant.AssignedDeviceID) Is newParticipant Then
                                newParticipant.AssignDeviceID(participant.AssignedDeviceID)
                            Else
                                newParticipant.AssignDeviceID(FindFreeDeviceID(_merged, participant.AssignedDeviceID))
                            End If
                        Else
                            If Not _merged.ParticipantList.Participants(newParticipant.AssignedDeviceID) Is Nothing AndAlso _merged.ParticipantList.Participants(newParticipant.AssignedDeviceID) IsNot newParticipant Then ''duplicate participant
                                newParticipant.AssignDeviceID(Nothing) ''this participant has a deviceID, another participant has the same participantID
                            End If
                        End If
                    End If
                ElseIf Not String.IsNullOrEmpty(participant.AssignedDeviceID) Then
                    ' Reached only for participants without an ID; those with neither an ID nor a
                    ' device ID leave newParticipant as Nothing and are not merged at all.
                    If _merged.ParticipantList.Participants(participant.AssignedDeviceID) Is Nothing Then
                        newParticipant = _merged.ParticipantList.AddParticipant
                        participant.CopyInfoTo(newParticipant, False)
                        deviceIdLookup.Add(participant.AssignedDeviceID, newParticipant)
                        newParticipant.AssignDeviceID(participant.AssignedDeviceID)
                    Else
                        ' The device ID belongs to a participant matched by ID, so this one gets
                        ' its own entry under a suffixed device ID.
                        If Not deviceIdLookup.ContainsKey(participant.AssignedDeviceID) Then
                            newParticipant = _merged.ParticipantList.AddParticipant
                            participant.CopyInfoTo(newParticipant, False)
                            newParticipant.AssignDeviceID(FindFreeDeviceID(_merged, participant.AssignedDeviceID))
                            deviceIdLookup.Add(newParticipant.AssignedDeviceID, newParticipant)
                        Else
                            newParticipant = deviceIdLookup(participant.AssignedDeviceID)
                            ' The participant found for this device ID is reused unless it has a
                            ' participant ID, in which case a separate participant with a suffixed
                            ' device ID is added.
                            If Not newParticipant.ID Is Nothing AndAlso newParticipant.ID <> "" Then
                                newParticipant = _merged.ParticipantList.AddParticipant
                                participant.CopyInfoTo(newParticipant, False)
                                newParticipant.AssignDeviceID(FindFreeDeviceID(_merged, participant.AssignedDeviceID))
                                deviceIdLookup.Add(newParticipant.AssignedDeviceID, newParticipant)
                            End If
                        End If
                    End If
                End If

                If Not newParticipant Is Nothing Then
                    For i = 0 To currentSessionOriginalQuestions.Count - 1
                        participantQuestion = currentSessionOriginalQuestions(i)
                        ' The answer is looked up under the source device ID and stored under the
                        ' merged one, keeping its offset: an answer given 7.5 s after the original
                        ' question started lands 7500 ms after the merged question's StartTime.
                        participantAnswer = participantQuestion.Responses(participant.AssignedDeviceID)
                        If Not participantAnswer Is Nothing Then
                            currentSessionNewQuestions(i).AddResponse(newParticipant.AssignedDeviceID, participantAnswer.StoredResponse, currentSessionNewQuestions(i).StartTime.AddMilliseconds((participantAnswer.Time - participantQuestion.StartTime).TotalMilliseconds))
                        End If
                    Next

                    ' A responder is created only when the merged participant has none yet, has a
                    ' device ID, and the source participant had a responder.
                    If newParticipant.Responder Is Nothing AndAlso Not String.IsNullOrEmpty(newParticipant.AssignedDeviceID) AndAlso Not participant.Responder Is Nothing Then
                        _merged.AddResponder(newParticipant.AssignedDeviceID, participant.Responder.FirstName, participant.Responder.LastName, participant.Responder.UserID, participant.Responder.Email)
                    End If

                    MergeResponderAttendancePolls(participant.Responder, newParticipant.Responder, participantSession, mergedAttendanceQuestions)
                End If

            Next
        Next

        ' The first session's list name and GUID replace the default name only when every session
        ' shared that GUID.
        If _courseId <> Guid.Empty Then
            _merged.ParticipantList.Name = _sourceSessions(0).ParticipantList.Name
            _merged.ParticipantList.GUID = _courseId
        End If

        ' Scoring runs once, after responses from all sessions are in place.
        For Each mergedQuestion In _merged.Questions
            mergedQuestion.Score()
        Next

        Return True

    End Function
End Class
