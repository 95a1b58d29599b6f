' Holds one polling or test session in memory: its questions, versions, responders, participant
' list, messages, events and attendance polls, and turns all of them into XML and back. Devices
' arrive as responders keyed by upper-cased device ID and are linked to participants of whichever
' list is applied; their responses then feed the scoring properties, leaderboards, team builders
' and demographics. Merge routines move responses, attendance, messages and events from a
' duplicate device onto the one that is kept, and only after that is the duplicate responder
' removed. Load and LoadQuestionList clear the session before reading, and reading and writing
' call PublicMethods.SetCultureInfo first and RestoreCultureInfo afterwards.
Imports System.IO
Imports System.Xml
Imports Lorvonia.TTSessionLibrary.TTEvents

Partial Public Class TTSession
    Implements ITTQuestionList

    ''' <summary>
    ''' Free-form source fields keyed by field name. SaveQuestionList writes each key as the name of
    ''' a child element under questionlistsource, and LoadQuestionList reads element names back as
    ''' keys.
    ''' </summary>
    Private ReadOnly _questionListSource As New SortedList(Of String, String)
    ''' <summary>
    ''' Session tags in insertion order. AddTag and SetTags keep the list free of duplicates, and
    ''' the MetaData setter can swap in the metadata's own list.
    ''' </summary>
    Private _tags As New List(Of String)
    Friend Key As Long = 0
    ''' <summary>
    ''' Backing flag for AcceptNewDevices. The getter still answers True for anonymous and auto
    ''' lists whatever this flag holds.
    ''' </summary>
    Private _acceptNewDevices As Boolean = True
    ''' <summary>
    ''' _versionList keeps versions in load or add order for iteration and index access, while
    ''' _versions maps upper-cased codes to the same objects. AddVersion, LoadVersions and
    ''' RemoveVersion update both collections together.
    ''' </summary>
    Private _versionList As New List(Of TTVersion)
    Private _versions As New SortedList(Of String, TTVersion)

    ''' <summary>
    ''' Written into the properties element as ttxmlversion on every save. A new session also takes
    ''' it as OriginalVersion until a load replaces that with the file's own value.
    ''' </summary>
    Public Shared XMLVersion As String = "6.0"

    ''' <summary>
    ''' Indicates a global change in behavior affecting all TTSession objects. The default value is false which means that the session object resticts results based
    ''' on the presence of a SeatCount.
    ''' </summary>
    Public Shared AlwaysIgnoreResultRestrictions As Boolean = False
#Region "Teams"

    ''' <summary>
    ''' Copies every participant, orders them with ParticipantScoreComparer, keeps the first top
    ''' entries and adds one result per participant, named by GrabDisplayString. The sort key is
    ''' TotalPoints, while the count shown in each row is RunningPoints.
    ''' </summary>
    Public Function GetParticipantLeaderboard(top As Integer, iParticipantDisplay As Integer) As TTResults
        Dim scoredList As New List(Of TTParticipant)
        Dim returnData As New TTResults()
        Dim resultRecord As TTResult
        Dim reverseScoreCounter As Integer = 1
        returnData.Title = My.Resources.Localization.ParticipantLeaderboard
        returnData.IsCaseSensitive = False
        scoredList.Clear()

        For Each oParticipant As TTParticipant In _participantList.Participants
            scoredList.Add(oParticipant)
        Next

        scoredList.Sort(New ParticipantScoreComparer())
        ' Trimming removes the entry at index top until only top entries remain. With five
        ' participants and top 3, index 3 is removed twice, which leaves ranks 1 to 3.
        While scoredList.Count > top
            scoredList.RemoveAt(top)
        End While

        ' Result keys start at 10001 and rise by one per row (10001, 10002, ...), so key order
        ' follows ranking order.
        reverseScoreCounter = &H2710
        For Each oParticipant As TTParticipant In scoredList
            reverseScoreCounter += 1
            resultRecord = New TTResult(oParticipant.GrabDisplayString(iParticipantDisplay), Nothing, 0.0)
            resultRecord.Count = oParticipant.RunningPoints()
            returnData.AddResult(reverseScoreCounter, resultRecord)
        Next
        ' Participants counts the whole list, while Responders and Responses are both set to the
        ' requested top value, not to the number of rows added.
        returnData.Participants = _participantList.Count
        returnData.Responders = top
        returnData.Responses = top
        Return returnData
    End Function

    ''' <summary>
    ''' Builds teams through BuildTeams, asks each team for its MVP, and makes one row per MVP with
    ''' the team name as SecondaryName and RunningPoints as the count. Teams without an MVP are
    ''' skipped. With includePointsLessThanOne False, MVPs below 1 point are skipped as well.
    ''' </summary>
    Public Function GetTeamMVP(top As Integer, iParticipantDisplay As Integer, Optional includePointsLessThanOne As Boolean = True) As TTResults
        Dim mvpList As New List(Of TTResult)
        Dim returnData As New TTResults()
        Dim resultRecord As TTResult
        Dim teams As Dictionary(Of String, TTTeam)
        Dim reverseScoreCounter As Integer = 1
        returnData.Title = My.Resources.Localization.TeamMVP
        returnData.IsCaseSensitive = False
        mvpList.Clear()
        teams = BuildTeams()
        Dim mvp As TTParticipant
        For Each oTeam As TTTeam In teams.Values
            mvp = oTeam.GetTeamMVP()
            If mvp IsNot Nothing Then
                If includePointsLessThanOne OrElse mvp.RunningPoints() >= 1 Then
                    resultRecord = New TTResult(mvp.GrabDisplayString(iParticipantDisplay), Nothing, 0.0)
                    resultRecord.SecondaryName = oTeam.TeamName
                    resultRecord.Count = mvp.RunningPoints()
                    mvpList.Add(resultRecord)
                End If
            End If
        Next
        ' Rows are ordered by TTResult.TTResultComparer before trimming, so the trim keeps the
        ' first entries in that comparer's order.
        mvpList.Sort(New TTResult.TTResultComparer())
        While mvpList.Count > top
            mvpList.RemoveAt(top)
        End While
        reverseScoreCounter = &H2710
        For Each resultRecord In mvpList
            reverseScoreCounter += 1
            returnData.AddResult(reverseScoreCounter, resultRecord)
        Next

        ' All three totals report the number of teams built, including teams that produced no row.
        returnData.Participants = teams.Count
        returnData.Responders = teams.Count
        returnData.Responses = teams.Count
        Return returnData
    End Function

    ''' <summary>
    ''' Sorts every team first and filters afterwards, stopping once top rows have been added.
    ''' TeamScore uses the same includeNonResponders flag for sorting and for the displayed count,
    ''' so the order and the shown values agree.
    ''' </summary>
    Public Function GetTeamLeaderboard(top As Integer, Optional includePointsLessThanOne As Boolean = True, Optional includeNonResponders As Boolean = False) As TTResults
        Dim scoredList As New List(Of TTTeam)
        Dim returnData As New TTResults()
        Dim resultRecord As TTResult
        Dim reverseScoreCounter As Integer = 1
        returnData.Title = My.Resources.Localization.TeamLeaderboard
        returnData.IsCaseSensitive = False
        scoredList.Clear()

        For Each oTeam As TTTeam In BuildTeams().Values
            scoredList.Add(oTeam)
        Next

        scoredList.Sort(New TeamScoreComparer(includeNonResponders))

        reverseScoreCounter = &H2710
        For Each oTeam As TTTeam In scoredList
            Dim teamScore As Double = oTeam.TeamScore(includeNonResponders)
            If includePointsLessThanOne OrElse teamScore >= 1 Then
                reverseScoreCounter += 1
                resultRecord = New TTResult(oTeam.TeamName, Nothing, 0.0)
                resultRecord.Count = teamScore
                returnData.AddResult(reverseScoreCounter, resultRecord)
                ' The check runs only after a row has been added. A top of zero or below therefore
                ' never matches, and every qualifying team is listed.
                If returnData.Results.Count = top Then
                    Exit For
                End If
            End If
        Next
        returnData.Participants = _participantList.Count
        returnData.Responders = top
        returnData.Responses = top
        Return returnData
    End Function


    ''' <summary>
    ''' Orders participants by descending TotalPoints. Equal totals fall back to StrComp on
    ''' DisplayName, so tied participants come out in name order.
    ''' </summary>
    Private Class ParticipantScoreComparer
        Implements IComparer(Of TTParticipant)

        Public Function Compare(x As TTParticipant, y As TTParticipant) As Integer Implements IComparer(Of TTParticipant).Compare

            ' Higher scores sort first.

            If x.TotalPoints > y.TotalPoints Then
                Return -1
            ElseIf x.TotalPoints < y.TotalPoints Then
                Return 1
            Else
                Return StrComp(x.DisplayName, y.DisplayName)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Orders teams by descending TeamScore, computed with the flag given at construction. Each
    ''' comparison recomputes both scores, and equal scores fall back to team name order.
    ''' </summary>
    Private Class TeamScoreComparer
        Implements IComparer(Of TTTeam)

        Private _includeNonResponders As Boolean

        Public Sub New(IncludeNonResponders As Boolean)
            _includeNonResponders = IncludeNonResponders
        End Sub

        Public Function Compare(x As TTTeam, y As TTTeam) As Integer Implements IComparer(Of TTTeam).Compare
            Dim xScore As Double = x.TeamScore(_includeNonResponders)
            Dim yScore As Double = y.TeamScore(_includeNonResponders)
            ' Higher scores sort first.
            If xScore > yScore Then
                Return -1
            ElseIf xScore < yScore Then
                Return 1
            Else
                Return StrComp(x.TeamName, y.TeamName)
            End If
        End Function
    End Class
#End Region

    Public Const DESCRIPTION_SEPERATOR As String = vbLf & "****" & vbLf

#Region "Participants"
    ''' <summary>
    ''' Raised once for each device merged away in MergeParticipantLists, so a listener can count
    ''' progress against the number of devices being merged.
    ''' </summary>
    Public Event MergeProgress()
    ''' <summary>
    ''' Folds newParticipantDevice into originalParticipantDevice. Responses and attendance move
    ''' first because RemoveResponder clears the new participant's responses and drops its
    ''' responder, which MergeAttendancePolls still needs to read. After that, the participant
    ''' record is removed, messages and events are re-pointed, and metadata is updated. Both devices
    ''' are expected to have responders when this is called.
    ''' </summary>
    Public Sub MergeAssignedDevices(ByRef originalParticipantDevice As String, ByRef newParticipantDevice As String)
        MergeResponses(originalParticipantDevice, newParticipantDevice)
        MergeAttendancePolls(originalParticipantDevice, newParticipantDevice)
        RemoveResponder(newParticipantDevice)
        If Me.Participant(newParticipantDevice) IsNot Nothing Then
            Me.Participant(newParticipantDevice).Remove()
        End If
        MergeMessages(originalParticipantDevice, newParticipantDevice)
        MergeParticipantEvents(originalParticipantDevice, newParticipantDevice)
        _metaData.Update(Me)

    End Sub

    ' The data being passed into this method is a list where each element is a list of duplicated participants.
    ' In other words, each element in the data list represents a device list for one person. This method will
    ' extract that device list and start processing it.
    Public Sub MergeParticipantLists(ByVal data As List(Of List(Of TTParticipant)))
        Dim index As Integer
        Dim maxIndex As Integer
        Dim claimParticipant As TTParticipant

        ' Each inner list holds one person's devices, with the claimant as its first element, the
        ' shape CreateMergingSuggestions returns. An inner list must not be empty, because its
        ' first element is read directly.
        For Each deviceList As List(Of TTParticipant) In data
            ' Responses for the whole group are reconciled in one pass before any device is
            ' removed. This is why the per-device loop below does not call the string-based
            ' MergeResponses.
            MergeResponses(deviceList)

            ' The first device is the one that's kept in the list.
            claimParticipant = deviceList(0)
            maxIndex = deviceList.Count - 1

            ' The index starts at 1, so the claimant is never merged into itself or removed.
            For index = 1 To maxIndex
                Dim deviceID As String = deviceList(index).AssignedDeviceID
                ' Claim any event data.
                MergeMessages(claimParticipant.AssignedDeviceID, deviceID)
                MergeParticipantEvents(claimParticipant.AssignedDeviceID, deviceID)
                ' Claim any attendance poll data.
                MergeAttendancePolls(claimParticipant.AssignedDeviceID, deviceID)
                ' The responder is removed only after the attendance merge, because
                ' MergeAttendancePolls reads the duplicate's responder, which no longer exists
                ' afterwards.
                RemoveResponder(deviceID)
                If Me.Participant(deviceID) IsNot Nothing Then
                    Me.Participant(deviceID).Remove()
                End If
                RaiseEvent MergeProgress()
            Next
        Next
        ' Once every merge is done, questions flagged IncludeinParticipantList run
        ' AddToParticipantList again, so they see the final set of participants.
        For Each objQuestion As TTQuestion In Me.Questions
            If objQuestion.IncludeinParticipantList Then
                objQuestion.AddToParticipantList()
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each question, picks one response among the group's devices: the earliest when the
    ''' question is FirstResponseOnly, otherwise the latest. Every other response is removed
    ''' together with its history entry. Wagers are deleted for every device that responded, the
    ''' keeper included. If the keeper came from a device other than the claimant, its response,
    ''' dictionary entries and history are re-keyed to the claimant and the response is rescored.
    ''' </summary>
    Private Sub MergeResponses(ByVal mergeList As List(Of TTParticipant))
        Dim claimParticipant As TTParticipant = mergeList(0)
        For Each objQuestion As TTQuestion In _questions
            Dim participantResponse As TTResponse = Nothing
            Dim keeperResponse As TTResponse = Nothing
            Dim keeperParticipant As TTParticipant = Nothing
            For Each mergeDevice As TTParticipant In mergeList
                participantResponse = mergeDevice.Responses(objQuestion.Key)
                If participantResponse Is Nothing Then Continue For
                ' Compare all keeperResponses to participantResponses and store only the earliest
                ' ones in keeperParticipant and keeperResponse.
                If keeperResponse Is Nothing Then
                    keeperResponse = participantResponse
                    keeperParticipant = mergeDevice
                Else
                    ' Example with FirstResponseOnly: device A answered at 10:05 and device B at
                    ' 10:02. B is earlier, so A's response is removed and B becomes the keeper.
                    ' Without the flag, A would stay because it is later.
                    If objQuestion.FirstResponseOnly Then
                        If keeperResponse.Time > participantResponse.Time Then
                            keeperResponse.Remove()
                            objQuestion._responseHistory.Remove(keeperParticipant.AssignedDeviceID)
                            keeperResponse = participantResponse
                            keeperParticipant = mergeDevice
                        End If
                    Else
                        If keeperResponse.Time < participantResponse.Time Then
                            keeperResponse.Remove()
                            objQuestion._responseHistory.Remove(keeperParticipant.AssignedDeviceID)
                            keeperResponse = participantResponse
                            keeperParticipant = mergeDevice
                        End If
                    End If
                End If

                ' Remove all wagers associated with the given responder for the respective question.
                If participantResponse IsNot Nothing Then
                    If objQuestion.Wager IsNot Nothing Then
                        objQuestion.Wager.DeleteWager(mergeDevice.AssignedDeviceID)
                    End If
                    ' Remove response history except for the keeper participant's response.
                    If participantResponse IsNot keeperResponse Then
                        participantResponse.Remove()
                        objQuestion._responseHistory.Remove(mergeDevice.AssignedDeviceID)
                    End If
                End If
            Next
            ' Should only happen if the claim participant doesn't have a response.
            If keeperResponse IsNot Nothing AndAlso claimParticipant IsNot keeperParticipant Then
                ' These five steps must stay together. The key is taken out of the old responder,
                ' Responder is pointed at the claimant's responder, the response is added there,
                ' and the question's device-keyed entry is replaced.
                keeperResponse.Responder._responses.Remove(objQuestion.Key)
                keeperResponse.Responder = claimParticipant.Responder
                claimParticipant.Responder._responses.Add(objQuestion.Key, keeperResponse)
                objQuestion._responses.Remove(keeperParticipant.AssignedDeviceID)
                objQuestion._responses.Add(claimParticipant.AssignedDeviceID, keeperResponse)
                ' Attach response history from old response code to new one.
                Dim keeperHistory As ResponseHistory = objQuestion._responseHistory(keeperParticipant.AssignedDeviceID)
                objQuestion._responseHistory.Remove(keeperParticipant.AssignedDeviceID)
                keeperHistory._deviceID = claimParticipant.AssignedDeviceID
                objQuestion._responseHistory.Add(keeperHistory.DeviceID, keeperHistory)
                ' Rescoring happens after re-keying, so the score is attached to the claimant's
                ' entry.
                objQuestion.Score(keeperResponse)
            End If
        Next
    End Sub

    ' TK doesn't currently support merge for assigned devices, just for anonymous.
    Public Function CreateMergingSuggestions(ByVal MasterList As TTParticipantList) As List(Of List(Of TTParticipant))
        Dim participant As TTParticipant
        Dim potentialMatches As List(Of TTParticipant)
        Dim suggestedMerge As New List(Of List(Of TTParticipant))
        Dim matchingParticipant As TTParticipant

        For Each suggestedParticipant As TTParticipant In MasterList.Participants
            participant = Me.ParticipantList.FindParticipantByID(suggestedParticipant.ID)
            potentialMatches = Nothing
            matchingParticipant = Nothing
            ' Check if participant has a responder.
            If participant IsNot Nothing AndAlso participant.Responder IsNot Nothing Then
                For Each deviceID As String In participant.Devices
                    ' Skips the participant's own assigned device so it is never paired with
                    ' itself.
                    If String.Equals(deviceID, participant.AssignedDeviceID) Then Continue For
                    matchingParticipant = Me.Participant(deviceID)
                    If matchingParticipant IsNot Nothing AndAlso String.IsNullOrEmpty(matchingParticipant.ID) Then
                        If potentialMatches Is Nothing Then
                            potentialMatches = New List(Of TTParticipant)
                            potentialMatches.Add(participant)
                        End If
                        potentialMatches.Add(matchingParticipant)
                    End If
                Next
            End If

            ' Build list of suggestions.
            If potentialMatches IsNot Nothing Then
                suggestedMerge.Add(potentialMatches)
            End If
        Next
        Return suggestedMerge
    End Function

    ''' <summary>
    ''' For each question where the new device has a response or a history entry, the new device's
    ''' data wins. Wagers of both devices are deleted, the original device's response and history
    ''' are dropped, and the new response and history are re-keyed under the original device ID and
    ''' rescored. Questions where only the original device answered are left untouched. The original
    ''' device must have a participant whenever a response is moved.
    ''' </summary>
    Private Sub MergeResponses(ByRef originalParticipantDevice As String, ByRef newParticipantDevice As String)
        Dim newResponse As TTResponse
        Dim newResponseHistory As ResponseHistory
        Dim originalResponse As TTResponse
        For Each objQuestion As TTQuestion In Me.Questions
            newResponse = objQuestion.Responses(newParticipantDevice)
            newResponseHistory = objQuestion.ResponseHistory(newParticipantDevice)
            If newResponse IsNot Nothing OrElse newResponseHistory IsNot Nothing Then
                Dim objWager As TTWager = objQuestion.Wager
                If objWager IsNot Nothing Then
                    objWager.DeleteWager(originalParticipantDevice)
                    objWager.DeleteWager(newParticipantDevice)
                End If

                originalResponse = objQuestion.Responses(originalParticipantDevice)
                If originalResponse IsNot Nothing Then originalResponse.Remove()
                ' The original device's history entry is removed before the new one is re-added
                ' under the same key. Without this step the Add below would meet a key that is
                ' already present.
                If objQuestion.ResponseHistory(originalParticipantDevice) IsNot Nothing Then objQuestion._responseHistory.Remove(originalParticipantDevice)
                If newResponse IsNot Nothing Then
                    newResponse.Responder._responses.Remove(objQuestion.Key)
                    Dim originalParticipant As TTParticipant = Me.Participant(originalParticipantDevice)
                    newResponse.Responder = originalParticipant.Responder
                    newResponse.Responder._responses.Add(objQuestion.Key, newResponse)
                    objQuestion._responses.Remove(newParticipantDevice)
                    objQuestion._responses.Add(originalParticipantDevice, newResponse)
                End If

                If newResponseHistory IsNot Nothing Then
                    objQuestion._responseHistory.Remove(newParticipantDevice)
                    newResponseHistory._deviceID = originalParticipantDevice
                    objQuestion._responseHistory.Add(newResponseHistory.DeviceID, newResponseHistory)
                End If
                ' Scoring goes through the entry now stored under the original device ID.
                If newResponse IsNot Nothing Then objQuestion.Score(objQuestion._responses(originalParticipantDevice))
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each attendance poll, copies the new responder's value onto the original responder when
    ''' the original has none, and otherwise keeps the smaller value. For example, original 5 and
    ''' new 3 leaves 3. Both responders must exist, since both are read directly.
    ''' </summary>
    Private Sub MergeAttendancePolls(ByRef originalParticipantDevice As String, ByRef newParticipantDevice As String)
        Dim originalResponder As TTResponder = Responder(originalParticipantDevice)
        Dim newResponder As TTResponder = Responder(newParticipantDevice)

        For Each poll As TTAttendance In Me.AttendanceList
            If newResponder._attendance.ContainsKey(poll.Id) Then
                If Not originalResponder._attendance.ContainsKey(poll.Id) Then
                    originalResponder._attendance.Add(poll.Id, newResponder._attendance(poll.Id))
                ElseIf originalResponder._attendance(poll.Id) > newResponder._attendance(poll.Id) Then
                    ' Keep the smaller value.
                    originalResponder._attendance(poll.Id) = newResponder._attendance(poll.Id)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites messages from or to the new device so they name the original device. Each TTMessage
    ''' is replaced by a new one with the same type, text and timestamp. The test uses ElseIf, so a
    ''' message whose source and recipient are both the new device only has its source rewritten.
    ''' The list is walked by index, which is why entries can be replaced during the loop.
    ''' </summary>
    Private Sub MergeMessages(ByRef originalParticipantDevice As String, ByRef newParticipantDevice As String)
        If _userFeedBack.Count > 0 Then
            For iReceipt = 0 To _userFeedBack.Count - 1
                Dim objMessage As TTMessage = _userFeedBack(iReceipt)
                If objMessage.SourceDeviceID = newParticipantDevice Then
                    Dim newMessage As New TTMessage(objMessage.Type, objMessage.Text, originalParticipantDevice, objMessage.RecipientDeviceID)
                    newMessage.TimeStamp = objMessage.TimeStamp
                    _userFeedBack(iReceipt) = newMessage
                ElseIf objMessage.RecipientDeviceID = newParticipantDevice Then
                    Dim newMessage As New TTMessage(objMessage.Type, objMessage.Text, objMessage.SourceDeviceID, originalParticipantDevice)
                    newMessage.TimeStamp = objMessage.TimeStamp
                    _userFeedBack(iReceipt) = newMessage
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Events recorded under the new device take the original participant's assigned device ID and
    ''' names. The existing event objects are changed in place, so the list itself is not modified
    ''' during For Each. The original device must have a participant if any event matches.
    ''' </summary>
    Private Sub MergeParticipantEvents(ByRef originalParticipantDevice As String, ByRef newParticipantDevice As String)
        If Me.TTParticipantEvents.Count > 0 Then
            For Each objEvent As TTParticipantEvent In Me.TTParticipantEvents
                If objEvent.DeviceID = newParticipantDevice Then
                    Dim participant As TTParticipant = Me.Participant(originalParticipantDevice)
                    objEvent.DeviceID = participant.AssignedDeviceID
                    objEvent.FirstName = participant.FirstName
                    objEvent.LastName = participant.LastName
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Zero when there is no metadata. Otherwise the metadata supplies the value, and TotalPoints
    ''' adds it to the performance points.
    ''' </summary>
    Public ReadOnly Property ParticipationPoints() As Double
        Get
            If _metaData Is Nothing Then Return 0.0
            Return _metaData.ParticipationPoints
        End Get
    End Property

    ''' <summary>
    ''' Mean share of calculated points across the whole participant list, inactive participants
    ''' included. Example: totals of 6, 8 and 10 with 10 calculated points give 24 / 10 / 3 = 0.8.
    ''' Returns 0 when there are no points to earn or no participants.
    ''' </summary>
    Public ReadOnly Property AverageCalculatedScore() As Double
        Get
            Dim objParticipant As TTParticipant
            Dim points As Double = 0
            For Each objParticipant In Me.ParticipantList.Participants
                points += objParticipant.TotalPoints
            Next
            If CalculatedPoints = 0.0 Or Me.ParticipantList.Count = 0 Then
                Return 0
            Else
                Return points / CalculatedPoints / Me.ParticipantList.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like AverageCalculatedScore, but averaged over ActiveParticipants and divided by
    ''' TotalPoints, which adds participation points to performance points. Example: two active
    ''' participants with 9 and 12 points and a TotalPoints of 15 give 21 / 2 / 15 = 0.7.
    ''' </summary>
    Public ReadOnly Property AverageScore() As Double Implements ITTQuestionList.AverageScore
        Get
            Dim objParticipant As TTParticipant
            Dim points As Double = 0
            ' The cast holds because ActiveParticipants builds and returns a List(Of
            ' TTParticipant).
            Dim activeList As List(Of TTParticipant) = CType(ActiveParticipants, List(Of TTParticipant))
            For Each objParticipant In activeList
                points += objParticipant.TotalPoints
            Next
            If CalculatedPoints = 0.0 Or activeList.Count = 0 Then
                Return 0
            Else
                Return points / activeList.Count / TotalPoints
            End If
        End Get
    End Property

    ''' <summary>
    ''' Without versions, sums MaxPoints over the non-anonymous questions. With versions, sums each
    ''' version's non-anonymous base questions and returns the largest sum, so versions worth 10 and
    ''' 12 give 12, not 22.
    ''' </summary>
    Public ReadOnly Property CalculatedPoints() As Double
        Get
            Dim total As Double = 0
            Dim objQuestion As TTQuestion
            Dim objVersion As TTVersion
            Dim highestTotal As Double
            Dim objVersionedQuestion As TTVersionedQuestion
            If HasVersions = False Then
                For Each objQuestion In _questions
                    If objQuestion.Anonymous Then Continue For
                    total += objQuestion.MaxPoints
                Next
                Return total
            Else
                highestTotal = 0
                For Each objVersion In _versionList
                    total = 0
                    For Each objVersionedQuestion In objVersion._questions
                        ' do not add anonymous questions (not worth points).
                        If objVersionedQuestion.Base.Anonymous Then Continue For
                        total += objVersionedQuestion.Base.MaxPoints
                    Next
                    If highestTotal < total Then highestTotal = total
                Next
                Return highestTotal
            End If
        End Get
    End Property

    ''' <summary>
    ''' Manual metadata points replace the calculated total only when metadata exists and IsManual
    ''' is set.
    ''' </summary>
    Public ReadOnly Property PerformancePoints() As Double
        Get
            If ((_metaData Is Nothing) OrElse Not (_metaData.IsManual)) Then
                Return Me.CalculatedPoints
            Else
                Return _metaData.Points
            End If
        End Get
    End Property

    Public ReadOnly Property TotalPoints() As Double
        Get
            Return Me.PerformancePoints + Me.ParticipationPoints
        End Get
    End Property

    ''' <summary>
    ''' Mean ResponseCount over every responder in _responders, not only those linked to
    ''' participants. For example, three responders with 2, 4 and 6 responses give 4. The loop
    ''' counter always ends equal to _responders.Count.
    ''' </summary>
    Public ReadOnly Property AverageResponseCountPerResponder() As Double
        Get
            If _responders.Count = 0 Then Return 0.0
            Dim totalResponseCount As Integer = 0
            Dim responseCount As Integer = 0
            Dim oResponder As TTResponder
            For Each deviceID As String In _responders.Keys
                oResponder = _responders(deviceID)
                totalResponseCount += oResponder.ResponseCount
                responseCount += 1
            Next
            If responseCount = 0 Then
                Return 0.0
            Else
                Return (totalResponseCount / responseCount)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts participants with at least one response and returns that count as a Double, by the
    ''' same rule as ResponderCount.
    ''' </summary>
    Public ReadOnly Property HighestResponseCount() As Double
        Get
            Dim responderCount As Integer = 0
            For Each participant As TTParticipant In Me.Participants
                If participant.ResponseCount > 0 Then responderCount += 1
            Next
            Return responderCount
        End Get
    End Property

    ''' <summary>
    ''' With versions, counts each version that has at least one response from a responder assigned
    ''' to that version. foundResponse stops a version from being counted again on later questions,
    ''' because Exit For only leaves the innermost loop. Without versions, the session counts as one
    ''' version when HasResponses is true.
    ''' </summary>
    Public ReadOnly Property RespondedVersionCount As Integer
        Get
            Dim versionCount As Integer = 0
            If Me.HasVersions Then
                For Each objVersion In Me.Versions
                    Dim foundResponse As Boolean = False
                    For Each q As TTVersionedQuestion In objVersion.Questions
                        For Each c As TTResponse In q.Responses
                            If foundResponse = False AndAlso c.Responder.Version Is objVersion Then
                                foundResponse = True
                                versionCount += 1
                                Exit For
                            End If
                        Next
                    Next
                Next
            Else
                If HasResponses Then
                    versionCount = 1
                End If
            End If
            Return versionCount
        End Get
    End Property
#End Region

#Region "Participant Lists"

    ''' <summary>
    ''' The whole list is replaced, never edited in place, by MakeAutoList, MakeAnonymous,
    ''' InternalApplyParticipantList and the loaders, each of which calls RemoveParticipantList
    ''' first.
    ''' </summary>
    Private _participantList As TTParticipantList
    Public ReadOnly Property ParticipantList() As TTParticipantList
        Get
            Return _participantList
        End Get
    End Property

    ''' <summary>
    ''' IsAutoList and IsAnonymous read flags on the current list, so both change whenever the list
    ''' is swapped.
    ''' </summary>
    Public ReadOnly Property IsAutoList() As Boolean
        Get
            Return ParticipantList._autoList
        End Get
    End Property

    Public ReadOnly Property IsAnonymous() As Boolean
        Get
            Return ParticipantList._anonymousList
        End Get
    End Property

    ''' <summary>
    ''' Refuses only when an anonymous list already holds responses. Otherwise it builds a new list
    ''' with an empty GUID from every responder, lets each responder push its user data onto its
    ''' participant, drops the metadata, logs a roster change when responses exist, and raises
    ''' ParticipantListChanged. The constructor calls this before any responder exists, which gives
    ''' an empty auto list.
    ''' </summary>
    Public Function MakeAutoList() As Boolean
        ' The Nothing check comes first because IsAnonymous reads the current list.
        If _participantList IsNot Nothing AndAlso IsAnonymous AndAlso HasResponses Then Return False
        RemoveParticipantList()
        _participantList = New TTParticipantList
        ParticipantList.GUID = Guid.Empty
        ParticipantList._autoList = True
        ParticipantList._session = Me
        For Each objResponder As TTResponder In _responders.Values
            ParticipantList.AddParticipant(objResponder, False)
            objResponder.UpdateParticipantInfo(False)
        Next
        _metaData = Nothing
        If HasResponses Then
            History.Add(History.EventType.ROSTER_CHANGED).Add("newValue", "Auto", Nothing)
        End If
        RaiseEvent ParticipantListChanged()
        Return True
    End Function

    ''' <summary>
    ''' Performs the same rebuild as MakeAutoList but flags the list as anonymous. It has no refusal
    ''' check and skips UpdateParticipantInfo, so responder names are not copied onto participants.
    ''' </summary>
    Public Function MakeAnonymous() As Boolean
        RemoveParticipantList()
        _participantList = New TTParticipantList
        ParticipantList._anonymousList = True
        ParticipantList._session = Me
        ParticipantList.GUID = Guid.Empty
        For Each objResponder As TTResponder In _responders.Values
            ParticipantList.AddParticipant(objResponder, False)
        Next
        _metaData = Nothing
        If HasResponses Then
            History.Add(History.EventType.ROSTER_CHANGED).Add("newValue", "Anonymous", Nothing)
        End If
        RaiseEvent ParticipantListChanged()
        Return True
    End Function

    ''' <summary>
    ''' Captures the old list's GUID as text before the swap. A roster-change history entry is then
    ''' written only when responses exist and the GUID actually differs.
    ''' </summary>
    Public Function ApplyParticipantList(ByVal newParticipantList As TTParticipantList, Optional ByVal matchList As SortedList(Of String, String) = Nothing, Optional ignoreResponderInfo As Boolean = False) As Boolean
        Dim oldId As String = String.Empty
        ' With no current list, the old ID stays empty, so any applied list counts as a change.
        If ParticipantList IsNot Nothing Then oldId = ParticipantList.GUID.ToString()
        InternalApplyParticipantList(newParticipantList, matchList, ignoreResponderInfo)
        If HasResponses AndAlso oldId <> ParticipantList.GUID.ToString() Then
            History.Add(History.EventType.ROSTER_CHANGED).Add("newValue", ParticipantList.Name, ParticipantList.GUID.ToString())
        End If
        RaiseEvent ParticipantListChanged()
        Return True
    End Function

    ''' <param name="newParticipantList">New participant list to be applied.</param>
    ''' <param name="matchList">A list lookup: Key = Participant ID, Value = DeviceID.</param>
    Private Function InternalApplyParticipantList(ByVal newParticipantList As TTParticipantList, Optional ByVal matchList As SortedList(Of String, String) = Nothing, Optional ignoreResponderInfo As Boolean = False) As Boolean
        ' Refuses a Nothing list, and refuses to replace an anonymous list that already has
        ' responses. The session keeps the copy returned by MakeCopy, not the caller's object. The
        ' steps are: assign devices from matchList, add a participant for each responder left
        ' unmatched, then link participants whose assigned device has no responder attached.
        If newParticipantList Is Nothing Then Return False
        If Me.IsAnonymous AndAlso Me.HasResponses Then Return False
        Dim newCopy As TTParticipantList = newParticipantList.MakeCopy(True)
        RemoveParticipantList()
        _participantList = newCopy

        ' First, assign any devices that have a matchlist.
        Dim newParticipant As TTParticipant
        ' Keyed by upper-cased device ID, the same way _responders keys devices, so the check
        ' below ignores case. Each device may appear only once in matchList, since Add is used.
        Dim assignmentLookup As New SortedList(Of String, TTParticipant)
        If matchList IsNot Nothing Then
            For Each ID As String In matchList.Keys
                newParticipant = _participantList.FindParticipantByID(ID)
                ' IDs that are not present in the new list are skipped.
                If newParticipant Is Nothing Then Continue For
                newParticipant.AssignDeviceID(matchList(ID))
                assignmentLookup.Add(UCase(matchList(ID)), newParticipant)
            Next
        End If

        ' Add all devices that can't be assigned to the list.
        Dim possibleParticipant As TTParticipant
        For Each possibleResponder As TTResponder In _responders.Values
            If Not assignmentLookup.ContainsKey(UCase(possibleResponder.DeviceID)) Then
                possibleParticipant = newCopy.AddParticipant(possibleResponder, False)
                ' Load passes ignoreResponderInfo True here, so responder names do not overwrite
                ' the names read from the file's list.
                If ignoreResponderInfo = False Then possibleResponder.UpdateParticipantInfo(False)
            End If
        Next

        ' Check for any backpointers.
        For Each oParticipant As TTParticipant In _participantList.Participants
            ' Only participants that have an assigned device but no responder link are handled
            ' here.
            If Not String.IsNullOrEmpty(oParticipant.AssignedDeviceID) AndAlso oParticipant.Responder Is Nothing Then
                Dim oResponder As TTResponder = Responder(oParticipant.AssignedDeviceID)
                If oResponder IsNot Nothing Then
                    ' A responder already owned by another participant stays with that
                    ' participant. This participant loses its device assignment instead of sharing
                    ' the responder.
                    If oResponder.Participant IsNot Nothing AndAlso (Not oResponder.Participant Is oParticipant) Then
                        oParticipant.UnassignDeviceID()
                    Else
                        oParticipant.SetResponder(oResponder, False)
                    End If
                Else
                    ' A device assigned in the list but not yet seen gets a new responder, seeded
                    ' with the participant's names, user info and email.
                    oResponder = AddResponder(oParticipant.AssignedDeviceID)
                    oResponder.AddUserData(oParticipant.FirstName, oParticipant.LastName, oParticipant.Userinfo, oParticipant.Email)
                End If
            End If
        Next
        ' _session is set only after all steps are done. Metadata is dropped because it belonged
        ' to the previous list.
        newCopy._session = Me
        _metaData = Nothing
        RaiseEvent ParticipantListChanged()
        Return True
    End Function

    ''' <summary>
    ''' Only drops the reference; nothing on the old list is detached.
    ''' </summary>
    Private Sub RemoveParticipantList()
        _participantList = Nothing
    End Sub

    ''' <summary>
    ''' Clears every participant's responses, resets its submit status and detaches its responder,
    ''' then empties each question's response and history dictionaries and each versioned question's
    ''' responses. Responders stay in _responders, so their devices remain known.
    ''' </summary>
    Public Sub ClearResponses()
        For Each objParticipant As TTParticipant In ParticipantList._participants
            objParticipant.ClearResponses()
            objParticipant.TestSubmitStatus = TTSubmitStatus.NoSubmit
            objParticipant._responder = Nothing
        Next
        For Each objQuestion As TTQuestion In _questions
            objQuestion._responseHistory.Clear()
            objQuestion._responses.Clear()
        Next
        For Each objVersion As TTVersion In _versions.Values()
            For Each objQuestion As TTVersionedQuestion In objVersion.Questions
                objQuestion._responses.Clear()
            Next

        Next
    End Sub

    ''' <summary>
    ''' Drops every responder. Participants keep whatever _responder references they hold.
    ''' </summary>
    Public Sub ClearResponders()
        If _responders.Count > 0 Then
            _responders.Clear()
        End If
    End Sub

    ''' <summary>
    ''' These explicit ITTQuestionList members delegate to the current list's participant
    ''' collection, by position here and by device ID below.
    ''' </summary>
    Private ReadOnly Property Participant(index As Integer) As TTParticipant Implements ITTQuestionList.Participant
        Get
            Return ParticipantList.Participants(index)
        End Get
    End Property

    Private ReadOnly Property Participant(deviceID As String) As TTParticipant Implements ITTQuestionList.Participant
        Get
            Return ParticipantList.Participants(deviceID)
        End Get
    End Property

    Public ReadOnly Property Participants() As IEnumerable(Of TTParticipant) Implements ITTQuestionList.Participants
        Get
            Return ParticipantList.Participants
        End Get
    End Property

    Public ReadOnly Property ParticipantCount() As Integer Implements ITTQuestionList.ParticipantCount
        Get
            Return ParticipantList.Count
        End Get
    End Property

    ''' <summary>
    ''' A participant is active when it has an assigned device or IsOverriden is set. A participant
    ''' with neither is active only if IsParticipationOverriden is set. A new List is built on each
    ''' call, which the cast in AverageScore relies on.
    ''' </summary>
    Public ReadOnly Property ActiveParticipants() As IEnumerable(Of TTParticipant) Implements ITTQuestionList.ActiveParticipants
        Get
            Dim list As New List(Of TTParticipant)
            For Each participant As TTParticipant In Me.Participants
                If (String.IsNullOrEmpty(participant.AssignedDeviceID) AndAlso Not participant.IsOverriden) Then
                    ' This guard is here to solve the problem of "active" participants without a device id or manually overriden attendance.
                    If participant.IsParticipationOverriden Then list.Add(participant)
                Else
                    list.Add(participant)
                End If
            Next
            Return list
        End Get
    End Property

    ''' <summary>
    ''' The exact complement of ActiveParticipants: no assigned device, not overridden, and no
    ''' participation override.
    ''' </summary>
    Public ReadOnly Property InactiveParticipants() As IEnumerable(Of TTParticipant)
        Get
            Dim list As New List(Of TTParticipant)
            For Each participant As TTParticipant In Me.Participants
                If String.IsNullOrEmpty(participant.AssignedDeviceID) AndAlso Not participant.IsOverriden AndAlso Not participant.IsParticipationOverriden Then
                    list.Add(participant)
                End If
            Next
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Applies the same rule as ActiveParticipants but counts instead of building a list.
    ''' </summary>
    Public ReadOnly Property ActiveParticipantsCount() As Integer Implements ITTQuestionList.ActiveParticipantsCount
        Get
            Dim CurrentPeople As Integer = 0
            For Each participant As TTParticipant In Me.Participants
                If String.IsNullOrEmpty(participant.AssignedDeviceID) AndAlso Not participant.IsOverriden Then
                    ' This guard is here to solve the problem of "active" participants without a device id or manually overriden attendance.
                    If participant.IsParticipationOverriden Then CurrentPeople += 1
                Else
                    CurrentPeople += 1
                End If
            Next
            Return CurrentPeople
        End Get
    End Property

    ''' <summary>
    ''' Both valid and invalid submissions count as completed; other submit statuses are not
    ''' counted.
    ''' </summary>
    Public ReadOnly Property CompletedTests As Integer
        Get
            Dim participant As TTParticipant
            Dim Count As Integer = 0
            For Each participant In ParticipantList._participants
                If participant.TestSubmitStatus = TTSubmitStatus.SubmitInvalid OrElse participant.TestSubmitStatus = TTSubmitStatus.SubmitValid Then Count += 1
            Next
            Return Count
        End Get
    End Property

#End Region

#Region "Demographics"

    ''' <summary>
    ''' Participant-list demographics come first, then question-based ones, and callers receive them
    ''' in that order.
    ''' </summary>
    Public Function BuildDemographics() As List(Of TTDemographic) Implements ITTQuestionList.BuildDemographics
        Dim oList As New List(Of TTDemographic)
        GetDemographicsFromParticipantList(oList)
        GetDemographicsFromQuestions(oList)
        Return oList
    End Function

    ''' <summary>
    ''' Only headers marked Group become demographics. The display name fills a localized pattern
    ''' with the demographic's name.
    ''' </summary>
    Private Sub GetDemographicsFromParticipantList(ByRef oList As List(Of TTDemographic))
        Dim oHeader As TTParticipantHeader
        Dim oDemographic As TTDemographic
        For Each oHeader In ParticipantList.Headers
            If oHeader.Group Then
                oDemographic = TTDemographic.MakeDemographic(CType(ParticipantList.Participants, List(Of TTParticipant)), oHeader)
                oDemographic.DisplayName = Common.DisplayString(My.Resources.Localization.ParticipantListDemographicSpecifier, oDemographic.Name)
                oList.Add(oDemographic)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only non-anonymous group-assignment questions of single or multi response type qualify. The
    ''' display name includes the question's 1-based position, so the third question passes 3.
    ''' </summary>
    Private Sub GetDemographicsFromQuestions(ByRef oList As List(Of TTDemographic))
        Dim oDemographic As TTDemographic
        Dim oQuestion As TTQuestion
        For iQuestion = 0 To Me.QuestionCount - 1
            oQuestion = _questions(iQuestion)
            If oQuestion.GroupAssignment AndAlso Not oQuestion.Anonymous AndAlso (oQuestion.TPQuestionType = TTQuestionType.SingleResponse OrElse oQuestion.TPQuestionType = TTQuestionType.MultiResponse) Then
                oDemographic = TTDemographic.MakeDemographic(CType(ParticipantList.Participants, List(Of TTParticipant)), oQuestion, False)
                oDemographic.DisplayName = Common.DisplayString(My.Resources.Localization.QuestionDemographicSpecifier, oDemographic.Name, iQuestion + 1)
                oList.Add(oDemographic)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Question-based teams take priority, and participant-list headers are used only when no
    ''' question produced a team. Teams are rebuilt on every call, so each leaderboard sees the
    ''' current responses.
    ''' </summary>
    Public Function BuildTeams() As Dictionary(Of String, TTTeam)
        Dim oList As New Dictionary(Of String, TTTeam)
        GetTeamsFromQuestions(oList)
        If oList.Count = 0 Then GetTeamsFromParticipantList(oList)
        Return oList
    End Function

    ''' <summary>
    ''' Each answer of a non-anonymous single or multi response question flagged Team becomes one
    ''' team. Participants join every team whose answer digit appears in their response string.
    ''' </summary>
    Private Sub GetTeamsFromQuestions(ByRef oList As Dictionary(Of String, TTTeam))
        Dim oTeam As TTTeam
        For Each oQuestion As TTQuestion In Me.Questions
            If oQuestion.Team AndAlso Not oQuestion.Anonymous AndAlso (oQuestion.TPQuestionType = TTQuestionType.SingleResponse OrElse oQuestion.TPQuestionType = TTQuestionType.MultiResponse) Then
                Dim mcQuestion As MultiChoiceQuestion = CType(oQuestion, MultiChoiceQuestion)
                Dim lastResponseIndex As Integer
                ' NUMERIC_ZERO bullets number answers from 0, and all other styles from 1. Under
                ' 1-based bullets, answers A, B and C match digits 1, 2 and 3, so a response of
                ' "13" joins the A and C teams.
                If mcQuestion.BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                    lastResponseIndex = 0
                Else
                    lastResponseIndex = 1
                End If
                For Each answer In mcQuestion.Answers
                    Dim teamName As String = answer.Text
                    Dim suffix As Integer = 1
                    ' Names repeated across questions or answers get a counter suffix. A second
                    ' "Red" becomes "Red(1)" and a third becomes "Red(2)", which keeps the
                    ' dictionary keys unique.
                    Do While oList.ContainsKey(teamName) = True
                        teamName = String.Concat(answer.Text, "(", suffix, ")")
                        suffix += 1
                    Loop
                    oTeam = New TTTeam(teamName, Me)
                    For iResponse = 0 To oQuestion.ResponseCount - 1
                        Dim response As TTResponse = oQuestion.Responses(iResponse)
                        ' On live responses the LastResponseIndex is not calculated until scoring because we don't have the full question yet
                        ' The value is 10 when it has not been calculated so we need to reset the value when we get to the next response
                        If lastResponseIndex = 10 AndAlso mcQuestion.BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then lastResponseIndex = 0
                        ' The response for multichoice questions can contain more than one choice, so we need to go through the response line by line.
                        For Each c As Char In response.Response
                            ' Each character is read as one digit. With 1-based bullets, the tenth
                            ' answer reaches index 10 and is reset to 0 above, so it matches the
                            ' character 0.
                            If CType(c.ToString, Double) = lastResponseIndex Then
                                oTeam.AddParticipant(response.Responder.Participant)
                            End If
                        Next
                    Next
                    ' Advances once per answer, after all responses for that answer have been
                    ' checked.
                    lastResponseIndex += 1
                    oList.Add(oTeam.TeamName, oTeam)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates one team per choice of each header marked both Group and Team. A choice name already
    ''' used by an earlier header is skipped, so the first header wins. Membership means the choice
    ''' name appears among the participant's groups, and a failure while reading one participant's
    ''' groups simply leaves that participant out.
    ''' </summary>
    Private Sub GetTeamsFromParticipantList(ByRef oList As Dictionary(Of String, TTTeam))
        Dim oTeam As TTTeam
        Dim oHeader As TTParticipantHeader
        Dim oParticipant As TTParticipant
        Dim oParticipantGroups As List(Of String)
        Dim Choice As String
        For Each oHeader In ParticipantList.Headers
            If oHeader.Group AndAlso oHeader.Team Then
                For iChoice As Integer = 0 To oHeader.ChoiceCount - 1
                    Choice = oHeader(iChoice)
                    If oList.ContainsKey(Choice) = False Then
                        oTeam = New TTTeam(Choice, Me)
                        For Each oParticipant In ParticipantList.Participants
                            Try
                                oParticipantGroups = oParticipant.GetGroups()
                                If oParticipantGroups.Contains(oTeam.TeamName) Then oTeam.AddParticipant(oParticipant)
                            Catch ex As Exception
                                ' this participant has a group that belongs to other header
                            End Try
                        Next
                        oList.Add(oTeam.TeamName, oTeam)
                    End If
                Next
            End If
        Next
    End Sub

#End Region

#Region "Other List Functions"

    ''' <summary>
    ''' Ranks participants by TotalPoints, or by their points on specificQuestion (0 when they did
    ''' not respond), and returns the top count, capped at the list size. Array.Sort orders the
    ''' device IDs by ascending points, and reversing the ID array gives descending order. Example:
    ''' points 5, 9, 2 for devices A, B, C sort to C, A, B, reverse to B, A, C, and a count of 2
    ''' returns B and A.
    ''' </summary>
    Public Function SortParticipantsByScore(ByVal count As Integer, Optional ByVal specificQuestion As TTQuestion = Nothing) As TTParticipant()
        Dim totalPoints() As Double = New Double(ParticipantList.Count - 1) {}
        Dim participantDeviceID() As String = New String(ParticipantList.Count - 1) {}
        Dim winningParticipants() As TTParticipant
        Dim iParticipant As Integer
        Dim objResponse As TTResponse = Nothing
        If count > ParticipantList.Count Then count = ParticipantList.Count
        winningParticipants = New TTParticipant(count - 1) {}
        For iParticipant = 0 To ParticipantList.Count - 1
            If IsNothing(specificQuestion) Then
                totalPoints(iParticipant) = ParticipantList.Participants(iParticipant).TotalPoints
            Else
                objResponse = specificQuestion.Responses(ParticipantList.Participants(iParticipant).AssignedDeviceID)
                If Not IsNothing(objResponse) Then
                    totalPoints(iParticipant) = objResponse.Points
                Else
                    totalPoints(iParticipant) = 0
                End If
            End If
            participantDeviceID(iParticipant) = ParticipantList.Participants(iParticipant).AssignedDeviceID
        Next
        Array.Sort(totalPoints, participantDeviceID)
        Array.Reverse(participantDeviceID)
        For iParticipant = 0 To count - 1
            ' Participants are fetched back by device ID, so the ranking depends on each
            ' participant having its own distinct assigned device.
            winningParticipants(iParticipant) = ParticipantList.Participants(participantDeviceID(iParticipant))
        Next
        Return winningParticipants
    End Function

    ''' <summary>
    ''' Number of attendance polls held by the session.
    ''' </summary>
    Public Function AttendanceCount() As Integer
        Return _attendance.Count
    End Function

#End Region

#Region "Tests"


    ''' <summary>
    ''' Maps the external template type to an internal question type, then adds the question and
    ''' fills in its answers and template settings. MultipleChoice, TrueFalse and GroupAssignment
    ''' all become SingleResponse, and any unlisted type also stays SingleResponse. True/false
    ''' questions get exactly two localized answers. Group assignment sets Team, which makes
    ''' GetTeamsFromQuestions use the question as a team source.
    ''' </summary>
    Public Function AddQuestionFromTemplate(ByVal questionTemplateType As TTQuestionListTemplate.TTExternalQuestionType) As TTQuestion
        Dim oQuestion As TTQuestion = Nothing
        Dim questionType As TTQuestionType = TTQuestionType.SingleResponse
        Select Case questionTemplateType
            Case TTQuestionListTemplate.TTExternalQuestionType.MultipleChoice
                questionType = TTQuestionType.SingleResponse
            Case TTQuestionListTemplate.TTExternalQuestionType.ShortAnswer
                questionType = TTQuestionType.ShortAnswer
            Case TTQuestionListTemplate.TTExternalQuestionType.TrueFalse
                questionType = TTQuestionType.SingleResponse
            Case TTQuestionListTemplate.TTExternalQuestionType.NumericResponse
                questionType = TTQuestionType.Numeric
            Case TTQuestionListTemplate.TTExternalQuestionType.Matching
                questionType = TTQuestionType.Matching
            Case TTQuestionListTemplate.TTExternalQuestionType.Essay
                questionType = TTQuestionType.Essay
            Case TTQuestionListTemplate.TTExternalQuestionType.GroupAssignment
                questionType = TTQuestionType.SingleResponse
            Case TTQuestionListTemplate.TTExternalQuestionType.PriorityRanking
                questionType = TTQuestionType.PriorityRanking
            Case TTQuestionListTemplate.TTExternalQuestionType.Moment2Moment
                questionType = TTQuestionType.M2M
        End Select
        oQuestion = Me.AddQuestion(questionType)
        oQuestion.Text = My.Resources.Localization.EmptyQuestionText
        If oQuestion.TPQuestionType = TTQuestionType.SingleResponse OrElse oQuestion.TPQuestionType = TTQuestionType.MultiResponse OrElse oQuestion.TPQuestionType = TTQuestionType.PriorityRanking Then
            Dim mcQuestion As MultiChoiceQuestion
            mcQuestion = CType(oQuestion, MultiChoiceQuestion)
            mcQuestion.BulletStyle = Template.BulletStyle
            If Not questionTemplateType = TTQuestionListTemplate.TTExternalQuestionType.TrueFalse Then
                For intCounter As Integer = 0 To Template.NumberOfChoices - 1
                    mcQuestion.AddAnswer(My.Resources.Localization.EmptyAnswerText, TTValueType.NoValue)
                Next
            Else
                mcQuestion.TrueFalse = True
                mcQuestion.AddAnswer(My.Resources.Localization.TrueText, TTValueType.NoValue)
                mcQuestion.AddAnswer(My.Resources.Localization.FalseText, TTValueType.NoValue)
            End If
            If questionTemplateType = TTQuestionListTemplate.TTExternalQuestionType.GroupAssignment Then
                mcQuestion.Team = True
            End If
        ElseIf oQuestion.TPQuestionType = TTQuestionType.Matching Then
            ' Matching questions get placeholder answers from the template, a response limit of 2,
            ' and two placeholder matches that both point at the first answer. The template must
            ' therefore supply at least one choice.
            Dim matchQuestion As MatchingQuestion
            matchQuestion = CType(oQuestion, MatchingQuestion)
            matchQuestion.BulletStyle = Template.BulletStyle
            For intCounter As Integer = 0 To Template.NumberOfChoices - 1
                matchQuestion.AddAnswer(My.Resources.Localization.EmptyAnswerText, TTValueType.NoValue)
            Next
            matchQuestion.ResponseLimit = 2
            matchQuestion.SetMatch(0, My.Resources.Localization.EmptyMatchText, "", matchQuestion.Answers(0))
            matchQuestion.SetMatch(1, My.Resources.Localization.EmptyMatchText, "", matchQuestion.Answers(0))
        End If
        ' Scoring values and display settings come from the template for every question type,
        ' after the type-specific setup above.
        oQuestion.ScoringInfo.Correct = Template.CorrectValue
        oQuestion.ScoringInfo.Incorrect = Template.IncorrectValue
        oQuestion.ShowResults = Template.ShowResults
        oQuestion.UseCorrectAnswerIndicator = Template.CorrectAnswerIndicator
        oQuestion.CountdownTimer = Template.CountdownTimer
        oQuestion.CountdownTime = Template.CountdownTime
        oQuestion.ResponseGrid = Template.ResponseGrid
        Return oQuestion
    End Function

    ''' <summary>
    ''' Uses the template's own question type.
    ''' </summary>
    Public Function AddQuestionFromTemplate() As TTQuestion
        Dim oQuestion As TTQuestion = AddQuestionFromTemplate(Template.QuestionType)
        Return oQuestion
    End Function
#End Region

#Region "Loading and Saving Question Lists"

    ''' <summary>
    ''' Writes an indented UTF-8 document holding only the questionlist element, passing
    ''' isQuestionList True to each question's Save. The returned MemoryStream is left positioned at
    ''' its end, so readers must reset Position first, as ExtractQuestionList does.
    ''' </summary>
    Public Function SaveQuestionList() As MemoryStream
        Dim oStream As New MemoryStream
        Dim xSettings As New XmlWriterSettings()
        xSettings.Indent = True
        xSettings.IndentChars = Space(4)
        xSettings.Encoding = System.Text.Encoding.UTF8
        Dim xWriter As XmlWriter = XmlWriter.Create(oStream, xSettings)
        xWriter.WriteStartDocument()
        SaveQuestionList(xWriter, True)
        xWriter.WriteEndDocument()
        xWriter.Flush()
        Return oStream
    End Function

    ''' <summary>
    ''' Clears questions, events and messages and installs a fresh auto list before reading. The
    ''' stream must hold a questionlist element at its top, or False is returned. SourceID is then
    ''' taken from the loaded SessionID, and the session is marked clean.
    ''' </summary>
    Public Function LoadQuestionList(ByVal dataStream As Stream, Optional ByVal counts As QuestionTypeCounts = Nothing, Optional ByVal allowAnonymousQuestions As Boolean = True) As Boolean
        ' Clearing happens before the search for questionlist. A False return therefore leaves the
        ' session emptied, not as it was before.
        Dim dataReader As XmlReader = XmlReader.Create(dataStream)
        _questions.Clear()
        RemoveParticipantList()
        Me._participantList = New TTParticipantList
        ParticipantList._session = Me
        ParticipantList._autoList = True
        TTParticipantEvents.Clear()
        TTSessionEvents.Clear()
        _userFeedBack.Clear()

        ' Elements before questionlist are skipped whole with ReadOuterXml, and other nodes are
        ' stepped over one at a time.
        While Not dataReader.Name = "questionlist"
            If dataReader.EOF Then Return False
            If dataReader.NodeType = XmlNodeType.Element Then
                dataReader.ReadOuterXml()
            Else
                dataReader.Read()
            End If
        End While
        LoadQuestionList(dataReader, counts, allowAnonymousQuestions)
        Me.SourceID = PublicMethods.ShowGUID(Me.SessionID)
        XMLMethods.EatWhiteSpace(dataReader)
        Clean()
        Return True
    End Function

    ''' <summary>
    ''' Linear search from the start of the list; the first question with a matching GUID wins.
    ''' </summary>
    Public Function FindQuestionByID(ByVal findID As Guid) As TTQuestion
        Dim Index As Integer
        For Index = 0 To _questions.Count - 1
            If _questions(Index).GUID = findID Then
                Return _questions(Index)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches from the end of the list, so when a source was polled several times, the most
    ''' recently added repoll is returned.
    ''' </summary>
    Public Function FindQuestionByRepollID(ByVal findID As Guid) As TTQuestion
        Dim index As Integer
        For index = _questions.Count - 1 To 0 Step -1
            If _questions(index).RepollGUID = findID Then
                Return _questions(index)
            End If
        Next
        Return Nothing
    End Function

    Public Function IndexOf(oQuestion As TTQuestion) As Integer
        Return _questions.IndexOf(oQuestion)
    End Function

    ''' <summary>
    ''' Deletes extractDirectory recursively if it exists, then clones the questions into a new
    ''' QuestionList session through an XML round trip. It copies the files the questions reference:
    ''' question files, hotspot images and single-response answer files. A file is copied only when
    ''' its path stays inside both the working directory and the target. The clone's
    ''' WorkingDirectory is then set to the target.
    ''' </summary>
    Public Function ExtractQuestionList(extractDirectory As String) As TTSession
        If Directory.Exists(extractDirectory) Then
            Directory.Delete(extractDirectory, True)
        End If
        Directory.CreateDirectory(extractDirectory)
        Dim newSession As New TTSession(TTSessionType.QuestionList)
        Dim tempStream As MemoryStream = SaveQuestionList()
        tempStream.Position = 0
        newSession.LoadQuestionList(tempStream, Nothing, True)
        ' Copy all files from this session to new one
        For Each oQ As TTQuestion In newSession.Questions

            For Each fileName As String In oQ.Files
                ' Stored file names use forward slashes. They are converted to backslashes before
                ' the path checks and the copy.
                Dim externalFileName As String = Replace(fileName, "/", "\")
                If StaysInFolder(WorkingDirectory, externalFileName) AndAlso StaysInFolder(extractDirectory, externalFileName) Then
                    Common.CopyFile(WorkingDirectory & externalFileName, extractDirectory, externalFileName)
                End If
            Next

            If oQ.BaseQuestionType = TTQuestionType.HotSpot Then
                Dim oHS As HotSpotQuestion = CType(oQ, HotSpotQuestion)
                Dim sImage As String = Replace(oHS.Image, "/", "\")
                If StaysInFolder(WorkingDirectory, sImage) AndAlso StaysInFolder(extractDirectory, sImage) Then
                    Common.CopyFile(WorkingDirectory & sImage, extractDirectory, sImage)
                End If
            End If
            If oQ.BaseQuestionType = TTQuestionType.SingleResponse Then
                Dim oMC As MultiChoiceQuestion = CType(oQ, MultiChoiceQuestion)
                For Each answer As TTAnswer In oMC.Answers
                    For Each fileName As String In answer.Files
                        Dim externalFileName As String = Replace(fileName, "/", "\")
                        If StaysInFolder(WorkingDirectory, externalFileName) AndAlso StaysInFolder(extractDirectory, externalFileName) Then
                            Common.CopyFile(WorkingDirectory & externalFileName, extractDirectory, externalFileName)
                        End If
                    Next
                Next
            End If
        Next
        newSession.WorkingDirectory = extractDirectory
        Return newSession
    End Function

    ''' <summary>
    ''' Resolves the folder, and the folder plus the relative name, to full paths, then checks that
    ''' the second starts with the first, ignoring case. A trailing separator is added so "C:\work"
    ''' does not accept "C:\workother\x". For example, "..\x.png" under "C:\work" resolves to
    ''' "C:\x.png" and is rejected. An empty folder means the current directory, and any path error
    ''' returns False.
    ''' </summary>
    Private Shared Function StaysInFolder(ByVal folder As String, ByVal relativeName As String) As Boolean
        Try
            Dim baseFull As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
            If Not baseFull.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then baseFull &= IO.Path.DirectorySeparatorChar
            Dim targetFull As String = IO.Path.GetFullPath(baseFull & relativeName)
            Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Question List Source"

    ''' <summary>
    ''' Returns a separate SortedList, so callers can change it without touching the session's own
    ''' fields.
    ''' </summary>
    Public Function CopyQuestionListSource() As SortedList(Of String, String)
        Dim field As String
        Dim returnSource As New SortedList(Of String, String)
        For Each field In _questionListSource.Keys
            returnSource.Add(field, _questionListSource(field))
        Next
        Return returnSource
    End Function

    ''' <summary>
    ''' Clears first, so fields missing from the new data are dropped. Values are then stored
    ''' through the property setter.
    ''' </summary>
    Public Sub SetQuestionListSource(ByVal questionListSourceData As SortedList(Of String, String))
        _questionListSource.Clear()
        For Each sourcePair As KeyValuePair(Of String, String) In questionListSourceData
            Me.QuestionListSource(sourcePair.Key) = sourcePair.Value
        Next
    End Sub

    ''' <summary>
    ''' Missing fields read as an empty string. Setting a field adds it or overwrites it.
    ''' </summary>
    Public Property QuestionListSource(ByVal field As String) As String
        Get
            If _questionListSource.ContainsKey(field) Then
                Return _questionListSource(field)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If _questionListSource.ContainsKey(field) Then
                _questionListSource(field) = value
            Else
                _questionListSource.Add(field, value)
            End If
        End Set
    End Property
#End Region


#Region " Tag Handling "

    ''' <summary>
    ''' An empty filter matches every session. Other filters must match a whole tag exactly, using
    ''' the default string equality of List.Contains.
    ''' </summary>
    Public ReadOnly Property HasTag(filter As String) As Boolean
        Get
            If filter = String.Empty Then
                Return True
            Else
                Return _tags.Contains(filter)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the tags in stored order.
    ''' </summary>
    Public ReadOnly Property AllTags(Optional ByVal delimiter As String = ", ") As String
        Get
            Return Join(_tags.ToArray, delimiter)
        End Get
    End Property

    ''' <summary>
    ''' Splits on the trimmed delimiter, trims each piece and drops repeats. Example: "math,
    ''' quiz,math" with ", " splits on ",", which gives math and quiz.
    ''' </summary>
    Public Sub SetTags(sNewTags As String, Optional ByVal sDelimiter As String = ", ")
        Dim newTags() As String = Split(sNewTags, Trim(sDelimiter))
        _tags.Clear()
        For Each t As String In newTags
            t = Trim(t)
            If Not _tags.Contains(t) Then
                _tags.Add(t)
            End If
        Next
    End Sub

    Public Sub ClearTags()
        _tags.Clear()
    End Sub

    Public Sub AddTag(sTag As String)
        If Not _tags.Contains(sTag) Then
            _tags.Add(sTag)
        End If
    End Sub

    Public Sub RemoveTag(sTag As String)
        If _tags.Contains(sTag) Then
            _tags.Remove(sTag)
        End If
    End Sub

    Public ReadOnly Property Tags() As IEnumerable(Of String)
        Get
            Return _tags
        End Get
    End Property

    ''' <summary>
    ''' An out-of-range index returns Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property Tag(ByVal index As Integer) As String
        Get
            If (index < 0) OrElse (index >= _tags.Count) Then
                Return Nothing
            Else
                Return _tags(index)
            End If
        End Get
    End Property

#End Region

#Region "Save/Load"

    ''' <summary>
    ''' Makes a deep copy by running Save and Load into a new session, then copies WorkingDirectory
    ''' and FileName, which are not part of the XML. Any exception during the round trip returns
    ''' Nothing.
    ''' </summary>
    Public Function CopySession() As TTSession
        Try
            Dim data As MemoryStream = Save()
            data.Position = 0

            Dim returnSession As New TTSession()
            returnSession.Load(data)
            ' Copying just to have all the unique question objects when MP has versions
            returnSession.WorkingDirectory = Me.WorkingDirectory
            returnSession.FileName = Me.FileName
            Return returnSession
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the session element with its children in a fixed order: properties, questionlist,
    ''' responders, participantlist, events, messages, attendance. Load applies the participant list
    ''' as soon as it reaches it, and reads responder version codes against versions already loaded,
    ''' so the question list and responders must come before the list. Responders are skipped for
    ''' anonymous lists or when there are none. As with SaveQuestionList, the stream is returned
    ''' positioned at its end.
    ''' </summary>
    Public Function Save() As MemoryStream
        Dim oStream As New MemoryStream
        Dim xSettings As New XmlWriterSettings()
        ' This should be a temporary fix to turn around Chinese registration.
        ' In the long term we need to either set the decimal separator to a period always in the input field, or use something like double.parse(xxx, provider)
        PublicMethods.SetCultureInfo()
        ' Unindented, with NewLineHandling.None, so newlines inside text are written as they are.
        xSettings.Indent = False
        xSettings.IndentChars = Space(4)
        xSettings.NewLineHandling = NewLineHandling.None
        xSettings.Encoding = System.Text.Encoding.UTF8
        Dim xWriter As XmlWriter = XmlWriter.Create(oStream, xSettings)
        xWriter.WriteStartDocument()
        xWriter.WriteStartElement("session")
        SaveProperties(xWriter)
        SaveQuestionList(xWriter)
        If _responders.Count > 0 AndAlso (Not IsAnonymous) Then
            SaveResponders(xWriter)
        End If
        ParticipantList.Save(xWriter, "participantlist", False)
        SaveEvents(xWriter)
        If _userFeedBack.Count > 0 Then
            SaveMessages(xWriter)
        End If
        SaveAttendance(xWriter)
        xWriter.WriteEndElement()
        xWriter.WriteEndDocument()
        xWriter.Flush()
        PublicMethods.RestoreCultureInfo()
        Return oStream
    End Function
    ''' <summary>
    ''' Decodes the saved bytes as UTF-8 into a string, returned typed as Object.
    ''' </summary>
    Public Function GetXMLString() As Object
        Dim memoryStream As MemoryStream = Save()
        Dim saveData As Byte() = memoryStream.ToArray()
        Return System.Text.Encoding.UTF8.GetString(saveData)
    End Function
#Region "Saving Methods"

    ''' <summary>
    ''' Writes the session's identity and origin fields. seatcount is written only when
    ''' RuntimeSeatCount is 0 or more, so the -1 default is absent from the file and stays -1 after
    ''' loading.
    ''' </summary>
    Private Sub SaveProperties(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("properties")
        XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(Me.SessionID))
        XMLMethods.SimpleNode(xWriter, "sourceid", Me.SourceID)
        XMLMethods.SimpleNode(xWriter, "datecreated", XMLMethods.WriteXMLDate(Me.CreationDate))
        XMLMethods.SimpleNode(xWriter, "sessiontype", _SessionType)
        XMLMethods.SimpleNode(xWriter, "ttxmlversion", XMLVersion)
        XMLMethods.SimpleNode(xWriter, "product", Me.ProductName)
        XMLMethods.SimpleNode(xWriter, "productversion", Me.ProductVersion)
        XMLMethods.SimpleNode(xWriter, "os", Me.OperatingSystem)
        XMLMethods.ConditionalNode(xWriter, "anonymous", Me.IsAnonymous)
        XMLMethods.ConditionalNode(xWriter, "simulated", Me.Simulated)
        XMLMethods.ConditionalNode(xWriter, "merged", Me.Merged)
        If RuntimeSeatCount >= 0 Then
            XMLMethods.SimpleNode(xWriter, "seatcount", RuntimeSeatCount)
        End If
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one responder element per device, keyed by deviceid, with optional names, a version
    ''' code and test state. The test fields are left out while TestState is Unknown.
    ''' </summary>
    Private Sub SaveResponders(ByVal xWriter As XmlWriter)
        If _responders.Count = 0 Then Exit Sub
        xWriter.WriteStartElement("responders")
        For Each oResponder As TTResponder In _responders.Values
            xWriter.WriteStartElement("responder")
            If ParticipantList._anonymousList Then
                XMLMethods.SimpleNode(xWriter, "deviceid", oResponder.AnonymousID)
            Else
                XMLMethods.SimpleNode(xWriter, "deviceid", oResponder.DeviceID)
            End If
            XMLMethods.ConditionalNode(xWriter, "firstname", oResponder.FirstName)
            XMLMethods.ConditionalNode(xWriter, "lastname", oResponder.LastName)
            XMLMethods.ConditionalNode(xWriter, "userid", oResponder.UserID)
            XMLMethods.ConditionalNode(xWriter, "email", oResponder.Email)
            If oResponder.Version IsNot Nothing Then
                ' "MASTER" is written for LorvoniaKey and HighStakes responders that have no
                ' version, and LoadResponders reads it back as no version.
                XMLMethods.SimpleNode(xWriter, "versioncode", oResponder.Version.Code)
            ElseIf SessionType = TTSessionType.LorvoniaKey OrElse SessionType = TTSessionType.HighStakes Then
                '' Parsing for MASTER responders in question lists.
                XMLMethods.SimpleNode(xWriter, "versioncode", "MASTER")
            End If
            If oResponder.TestState <> TTResponder.TTTestState.Unknown Then
                XMLMethods.SimpleNode(xWriter, "deviceindex", oResponder.DeviceTestIndex)
                XMLMethods.SimpleNode(xWriter, "teststate", oResponder.TestState)
            End If
            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes properties, the template, the questions, the versions (only when any exist) and the
    ''' groups, all inside questionlist. Source fields and tags are written only when present. The
    ''' culture is restored in Finally, so a failed write does not leave it changed.
    ''' </summary>
    Private Sub SaveQuestionList(ByRef xWriter As XmlWriter, Optional ByVal isQuestionList As Boolean = False)
        Try
            ' This should be a temporary fix to turn around Chinese registration.
            ' In the long term we need to either set the decimal separator to a period always in the input field, or use something like double.parse(xxx, provider)
            PublicMethods.SetCultureInfo()
            Dim key As String
            xWriter.WriteStartElement("questionlist")
            xWriter.WriteStartElement("properties")
            XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(SessionID))
            XMLMethods.SimpleNode(xWriter, "description", Description)
            XMLMethods.SimpleNode(xWriter, "date", XMLMethods.WriteXMLDate(Me.QuestionListDate))
            XMLMethods.ConditionalNode(xWriter, "readonly", Me.IsReadOnly)
            If _questionListSource.Count > 0 Then
                xWriter.WriteStartElement("questionlistsource")
                For Each key In _questionListSource.Keys
                    XMLMethods.SimpleNode(xWriter, key, _questionListSource(key))
                Next
                xWriter.WriteEndElement()
            End If
            If _tags.Count > 0 Then
                xWriter.WriteStartElement("tags")
                For Each tag As String In _tags
                    XMLMethods.SimpleNode(xWriter, "tag", tag)
                Next
                xWriter.WriteEndElement()
            End If
            xWriter.WriteEndElement()
            _Template.Save(xWriter, False)
            xWriter.WriteStartElement("questions")
            For Each objQuestion As TTQuestion In Questions
                objQuestion.Save(xWriter, isQuestionList)
            Next
            xWriter.WriteEndElement()
            If Me.VersionCount > 0 Then
                SaveVersions(xWriter)
            End If
            SaveQuestionGroups(xWriter)
            xWriter.WriteEndElement()
        Finally
            PublicMethods.RestoreCultureInfo()
        End Try
    End Sub

    ''' <summary>
    ''' Versions are saved in list order, which LoadVersions reproduces.
    ''' </summary>
    Private Sub SaveVersions(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("versions")
        For Each objVersion As TTVersion In _versionList
            objVersion.Save(xWriter)
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' An empty group list writes no element.
    ''' </summary>
    Private Sub SaveQuestionGroups(ByRef xWriter As XmlWriter)
        If _groups.Count > 0 Then
            xWriter.WriteStartElement("questiongroups")
            For Each objGroup As TTQuestionGroup In _groups
                objGroup.Save(xWriter, False)
            Next
            xWriter.WriteEndElement()
        End If
    End Sub

    Private Sub SaveMessages(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("messages")
        For Each msg As TTMessage In UserFeedBack
            msg.Save(xWriter)
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Session events and participant events go into separate elements, and each element is left
    ''' out when its list is empty.
    ''' </summary>
    Private Sub SaveEvents(ByRef xWriter As XmlWriter)
        If Me.TTSessionEvents IsNot Nothing AndAlso Me.TTSessionEvents.Count > 0 Then
            xWriter.WriteStartElement("sessionevents")
            For Each session As Lorvonia.TTSessionLibrary.TTEvents.TTSessionEvent In Me.TTSessionEvents
                session.Save(xWriter)
            Next
            xWriter.WriteEndElement()
        End If
        If Me.TTParticipantEvents IsNot Nothing AndAlso Me.TTParticipantEvents.Count > 0 Then
            xWriter.WriteStartElement("participantevents")
            For Each participant As Lorvonia.TTSessionLibrary.TTEvents.TTParticipantEvent In Me.TTParticipantEvents
                participant.Save(xWriter)
            Next
            xWriter.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Left out when there are no polls.
    ''' </summary>
    Private Sub SaveAttendance(ByRef xWriter As XmlWriter)
        If _attendance IsNot Nothing AndAlso _attendance.Count > 0 Then
            xWriter.WriteStartElement("attendance")
            For Each oPoll As TTAttendance In _attendance
                oPoll.Save(xWriter)
            Next
            xWriter.WriteEndElement()
        End If
    End Sub


#End Region

#Region "Loading Methods"

    ''' <summary>
    ''' Resets questions, the participant list, events and messages, then skips ahead to the session
    ''' element. Reaching the end without it returns False with the session already cleared. Each
    ''' child element goes to its own loader, and unknown elements are discarded. Afterwards, an
    ''' anonymous session queues all responders for reuse, and the session is marked clean.
    ''' </summary>
    Public Function Load(ByVal sData As Stream, Optional ByVal oCounts As QuestionTypeCounts = Nothing) As Boolean

        Dim srData As XmlReader = XmlReader.Create(sData)
        PublicMethods.SetCultureInfo()
        _questions.Clear()
        RemoveParticipantList()
        Me._participantList = New TTParticipantList
        ParticipantList._session = Me
        ParticipantList._autoList = True
        TTParticipantEvents.Clear()
        TTSessionEvents.Clear()
        _userFeedBack.Clear()
        While Not srData.Name = "session" AndAlso Not srData.EOF
            If srData.NodeType = XmlNodeType.Element Then
                srData.ReadOuterXml()
            Else
                srData.Read()
            End If
        End While
        If srData.EOF Then
            PublicMethods.RestoreCultureInfo()
            Return False
        End If
        ' Steps past the session start tag so the loop sees its children.
        srData.Read()

        ' Stops at the first end element or at any node named session, which in a well-formed file
        ' is the closing tag.
        While Not srData.NodeType = XmlNodeType.EndElement AndAlso Not srData.Name = "session"
            Select Case srData.Name
                Case "properties" : LoadProperties(srData)
                Case "questionlist" : LoadQuestionList(srData, oCounts)
                Case "events" : LoadLegacyEvents(srData)
                Case "versions" : LoadVersions(srData)
                Case "feedback" : LoadFeedback(srData)
                Case "responders" : LoadResponders(srData)
                Case "participantlist"
                    ' The loaded list goes through InternalApplyParticipantList with
                    ' ignoreResponderInfo True, so the names in the file's list are kept over
                    ' responder data.
                    Dim newList As New TTParticipantList()
                    newList.Load(srData, "participantlist")
                    InternalApplyParticipantList(newList, Nothing, True)
                Case "sessionevents" : LoadSessionEvents(srData) '' Renamed from events for current x2 change.
                Case "participantevents" : LoadParticipantEvents(srData) '' New event that will track device ID changes
                Case "messages" : LoadMessages(srData)
                Case "attendance" : LoadAttendance(srData)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While

        If IsAnonymous Then
            ' InternalAddResponder hands these responders out, oldest first, when new device IDs
            ' arrive.
            For Each objResponder In _responders.Values
                _unassignedAnonymousResponders.Add(objResponder)
            Next
        End If
        Clean()
        PublicMethods.RestoreCultureInfo()

        'Track instructor licensing based on a participant admitting to being an instructor
        RaiseApplyInstructorLicense()

        Return True
    End Function

    ''' <summary>
    ''' Loads the obsolete collection of DraleZa events.
    ''' </summary>
    Private Sub LoadLegacyEvents(ByVal srData As XmlReader)
        ' Child values are collected until the event end tag, then turned into a participant event
        ' when a device ID was present, or a session event otherwise. Only deviceId is reset per
        ' event, so description and time carry over when a later event leaves them out.
        Dim eventTime As DateTime
        Dim eventData As String = String.Empty
        Dim deviceId As String = Nothing
        Dim sessionEvent As Lorvonia.TTSessionLibrary.TTEvents.ITTEvent
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "events")
            Select Case srData.Name
                Case "event"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        ' We've reached the end of the event element, we want to make our object 
                        If Not String.IsNullOrEmpty(deviceId) Then
                            sessionEvent = New LegacyParticipantEvent(deviceId, eventData)
                        Else
                            sessionEvent = New LegacySessionEvent(eventData)
                        End If
                        sessionEvent.TimeStamp = eventTime
                        AddEvent(sessionEvent)
                        deviceId = Nothing
                    End If
                    srData.Read()
                Case "description" : eventData = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "time" : eventTime = XMLMethods.ReadXMLDate(srData)
                Case "deviceid" : deviceId = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Loads the new collection of DraleZa events.
    ''' </summary>
    ''' <param name="srData"></param>
    Private Sub LoadSessionEvents(ByVal srData As XmlReader)
        ' At each event start tag, time and type are reset; at the end tag, the collected type,
        ' parameters and time go to TTSessionEvent.Create. The argument list is cleared only when
        ' a parameters element opens, and the same list object is passed to every Create call.
        Dim eventType As Lorvonia.TTSessionLibrary.TTEvents.TTSessionEvent.SessionEventType
        Dim eventTime As DateTime
        Dim sessionEvent As Lorvonia.TTSessionLibrary.TTEvents.ITTEvent
        Dim eventArguements As New List(Of String)

        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "sessionevents")
            Select Case srData.Name
                Case "event"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        sessionEvent = Lorvonia.TTSessionLibrary.TTEvents.TTSessionEvent.Create(eventType, eventArguements, eventTime)
                        AddEvent(sessionEvent)
                    Else
                        eventTime = DateTime.MinValue
                        eventType = -1
                    End If
                    srData.Read()
                Case "eventtype" : eventType = XMLMethods.ReadXMLInteger(srData)
                Case "parameters" : If srData.NodeType = XmlNodeType.Element Then eventArguements.Clear()
                    srData.Read()
                Case "parameter" : eventArguements.Add(XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData)))
                Case "time" : eventTime = XMLMethods.ReadXMLDate(srData)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Loads the new collection of DraleZa events that are related to a specific participant.
    ''' </summary>
    ''' <param name="srData"></param>
    Private Sub LoadParticipantEvents(ByVal srData As XmlReader)
        ' Follows the same pattern as the session events, plus a device ID. Here every field, the
        ' argument list included, is reset at each event start, so no value carries over between
        ' events.
        Dim eventType As Lorvonia.TTSessionLibrary.TTEvents.TTParticipantEvent.ParticipantEventType
        Dim eventTime As DateTime
        Dim participantID As String = String.Empty
        Dim participantEvent As Lorvonia.TTSessionLibrary.TTEvents.ITTEvent
        Dim eventArguements As New List(Of String)
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "participantevents")
            Select Case srData.Name
                Case "event"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        participantEvent = Lorvonia.TTSessionLibrary.TTEvents.TTParticipantEvent.Create(eventType, participantID, eventArguements, eventTime)
                        AddEvent(participantEvent)
                    Else
                        eventTime = DateTime.MinValue
                        participantID = String.Empty
                        eventType = -1
                        eventArguements.Clear()
                    End If
                    srData.Read()
                Case "eventtype" : eventType = XMLMethods.ReadXMLInteger(srData)
                Case "parameters" : If srData.NodeType = XmlNodeType.Element Then eventArguements.Clear()
                    srData.Read()
                Case "parameter" : eventArguements.Add(XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData)))
                Case "time" : eventTime = XMLMethods.ReadXMLDate(srData)
                Case "deviceid" : participantID = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Each attendancepoll is read by a new TTAttendance and appended in file order, so polls read
    ''' earlier keep lower indexes.
    ''' </summary>
    Private Sub LoadAttendance(ByVal srData As XmlReader)
        Dim pollMessage As String = String.Empty
        Dim pollTime As String = String.Empty
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "attendance")
            Select Case srData.Name
                Case "attendancepoll"
                    Dim newPoll As New TTAttendance(Me)
                    newPoll.Load(srData)
                    _attendance.Add(newPoll)
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Loads the instructor-participant user feedback messages.
    ''' </summary>
    Private Sub LoadFeedback(ByVal srData As XmlReader)
        ' Reads the older feedback format. At each userfeedback end tag, the collected device,
        ' text and time become a message through CreateFromLegacy and go through AddFeedback,
        ' which may add a responder for the device. Values are not reset between entries.
        Dim messageTime As DateTime
        Dim deviceId As String = String.Empty
        Dim messageText As String = String.Empty
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "feedback")
            Select Case srData.Name
                Case "userfeedback" : If srData.NodeType = XmlNodeType.EndElement Then AddFeedback(TTMessage.CreateFromLegacy(messageTime, messageText, deviceId))
                    srData.Read()
                Case "deviceid" : deviceId = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "message" : messageText = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "time" : messageTime = XMLMethods.ReadXMLDate(srData)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Values are reset at each message start tag and combined at its end tag. Together, the four
    ''' branches always build TTMessage(type, text, source or empty, recipient or empty) with the
    ''' stored timestamp and pass it to AddFeedback.
    ''' </summary>
    Private Sub LoadMessages(ByVal srData As XmlReader)
        Dim messageType As TTMessage.MessageType = -1
        Dim inComingDeviceID As String = String.Empty
        Dim outGoingDeviceID As String = String.Empty
        Dim messageText As String = String.Empty
        Dim timeStamp As DateTime = DateTime.MinValue
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "messages")
            Select Case srData.Name
                Case "message" : If srData.NodeType = XmlNodeType.EndElement Then
                        Dim messageObject As TTMessage
                        If (String.IsNullOrEmpty(inComingDeviceID) AndAlso String.IsNullOrEmpty(outGoingDeviceID)) Then
                            messageObject = New TTMessage(messageType, messageText, "", "")
                            messageObject.TimeStamp = timeStamp
                            AddFeedback(messageObject)
                        ElseIf (Not String.IsNullOrEmpty(inComingDeviceID) AndAlso String.IsNullOrEmpty(outGoingDeviceID)) Then
                            messageObject = New TTMessage(messageType, messageText, inComingDeviceID, "")
                            messageObject.TimeStamp = timeStamp
                            AddFeedback(messageObject)
                        ElseIf (String.IsNullOrEmpty(inComingDeviceID) AndAlso Not String.IsNullOrEmpty(outGoingDeviceID)) Then
                            messageObject = New TTMessage(messageType, messageText, String.Empty, outGoingDeviceID)
                            messageObject.TimeStamp = timeStamp
                            AddFeedback(messageObject)
                        ElseIf (Not String.IsNullOrEmpty(inComingDeviceID) AndAlso Not String.IsNullOrEmpty(outGoingDeviceID)) Then
                            messageObject = New TTMessage(messageType, messageText, inComingDeviceID, outGoingDeviceID)
                            messageObject.TimeStamp = timeStamp
                            AddFeedback(messageObject)
                        End If
                    Else
                        messageType = -1
                        inComingDeviceID = String.Empty
                        outGoingDeviceID = String.Empty
                        messageText = String.Empty
                        timeStamp = DateTime.MinValue
                    End If
                    srData.Read()
                Case "messagetype" : messageType = XMLMethods.ReadXMLInteger(srData)
                Case "sourcedeviceid" : inComingDeviceID = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "recipientdeviceid" : outGoingDeviceID = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "text" : messageText = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "time" : timeStamp = XMLMethods.ReadXMLDate(srData)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub
    ''' <summary>
    ''' Reads the session properties. A blank guid gets a fresh GUID instead of failing, anonymous
    ''' also sets the current list's flag, and seatcount fills the runtime seat count.
    ''' </summary>
    Private Sub LoadProperties(ByVal srData As XmlReader)
        srData.Read()
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "properties")
            Select Case srData.Name
                Case "guid"
                    Dim guidString = XMLMethods.ReadXMLString(srData)
                    If guidString Is Nothing OrElse Trim(guidString) = String.Empty Then
                        SessionID = Guid.NewGuid
                    Else
                        SessionID = New Guid(guidString)
                    End If
                Case "sourceid" : SourceID = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "sessiontype" : _SessionType = XMLMethods.ReadXMLInteger(srData)
                Case "product" : Me.ProductName = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "productversion" : Me.ProductVersion = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                ' The file's format version goes into OriginalVersion, while XMLVersion stays the
                ' version this code writes.
                Case "ttxmlversion" : Me.OriginalVersion = XMLMethods.ReadXMLString(srData)
                Case "os" : Me.OperatingSystem = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "datecreated" : CreationDate = XMLMethods.ReadXMLDate(srData)
                Case "anonymous" : Me.Anonymous = XMLMethods.ReadXMLBoolean(srData) : ParticipantList._anonymousList = Me.Anonymous
                Case "simulated" : Me.Simulated = XMLMethods.ReadXMLBoolean(srData)
                Case "merged" : Me.Merged = XMLMethods.ReadXMLBoolean(srData)
                Case "seatcount" : _runtimeSeatCount = XMLMethods.ReadXMLInteger(srData)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Reads each responder element field by field. The deviceid field finds or creates the
    ''' responder under its upper-cased ID. Name, device index and test state fields are applied
    ''' only once a responder exists, so in a responder element they must come after deviceid.
    ''' </summary>
    Private Sub LoadResponders(ByVal srData As XmlReader)
        srData.Read()
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "responders")
            If srData.Name = "responder" Then
                srData.Read()
                Dim participant As TTResponder = Nothing
                While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "responder")
                    Select Case srData.Name
                        Case "deviceid"
                            Dim deviceIDString = XMLMethods.ReadXMLString(srData)
                            participant = Me.Responder(UCase(deviceIDString))
                            If participant Is Nothing Then
                                participant = New TTResponder(Me)
                                participant.DeviceID = deviceIDString
                                _responders.Add(UCase(deviceIDString), participant)
                            End If
                        Case "firstname" : If Not participant Is Nothing Then
                                If participant._userData Is Nothing Then participant._userData = New TTResponder.TTUserData
                                participant._userData.FirstName = XMLMethods.ReadXMLString(srData)
                            End If
                        Case "lastname" : If Not participant Is Nothing Then
                                If participant._userData Is Nothing Then participant._userData = New TTResponder.TTUserData
                                participant._userData.LastName = XMLMethods.ReadXMLString(srData)
                            End If
                        Case "userid" : If Not participant Is Nothing Then
                                If participant._userData Is Nothing Then participant._userData = New TTResponder.TTUserData
                                participant._userData.UserId = XMLMethods.ReadXMLString(srData)
                            End If
                        Case "email" : If Not participant Is Nothing Then
                                If participant._userData Is Nothing Then participant._userData = New TTResponder.TTUserData
                                participant._userData.Email = XMLMethods.ReadXMLString(srData)
                            End If
                        Case "versioncode"
                            Dim versionCode = XMLMethods.ReadXMLString(srData)
                            Dim vers As TTVersion
                            ' MASTER, written by SaveResponders for version-less responders of
                            ' some session types, reads back as no version. Codes that do not
                            ' match a loaded version are ignored, so versions must be read before
                            ' responders.
                            If versionCode = "MASTER" Then '' Parsing for MASTER responders in question lists.
                                vers = Nothing
                            Else
                                vers = Version(versionCode)
                                If Not vers Is Nothing Then participant.SetVersion(vers)
                            End If
                        Case "deviceindex" : If Not participant Is Nothing Then participant.DeviceTestIndex = XMLMethods.ReadXMLInteger(srData)
                        Case "teststate" : If Not participant Is Nothing Then participant.TestState = XMLMethods.ReadXMLInteger(srData)
                        Case Else : XMLMethods.DestroyUnknownNode(srData)
                    End Select
                    XMLMethods.EatWhiteSpace(srData)
                End While
                srData.Read()
            Else
                XMLMethods.DestroyUnknownNode(srData)
            End If
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

#End Region

#Region "Reading Versions, Questions"

    ''' <summary>
    ''' Each version is loaded and then registered in both collections. Upper-cased codes must be
    ''' unique, or the Add fails.
    ''' </summary>
    Private Sub LoadVersions(ByVal srData As XmlReader)
        srData.Read()
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "versions")
            Dim oVersion As TTVersion = Nothing
            Select Case srData.Name
                Case "version"
                    oVersion = New TTVersion(Me)
                    oVersion.Load(srData)
                    _versions.Add(UCase(oVersion.Code), oVersion)
                    _versionList.Add(oVersion)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Groups are created through AddGroup before loading, so each group is already in _groups
    ''' while its Load runs.
    ''' </summary>
    Private Sub LoadQuestionGroups(ByVal srData As XmlReader)
        srData.Read()
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "questiongroups")
            Dim oGroup As TTQuestionGroup = Nothing
            Select Case srData.Name
                Case "questiongroup"
                    oGroup = AddGroup()
                    oGroup.Load(srData)
                Case Else : XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Reads the children of questionlist: template, questions, versions, groups and a properties
    ''' block. Tags are appended as read, without the duplicate check SetTags applies. The culture
    ''' set at the top is restored in Finally even when reading fails.
    ''' </summary>
    Private Sub LoadQuestionList(ByVal srData As XmlReader, Optional ByVal oCounts As QuestionTypeCounts = Nothing, Optional ByVal allowAnonymousQuestions As Boolean = True)
        srData.Read()
        Try
            ' This should be a temporary fix to turn around Chinese registration.
            ' In the long term we need to either set the decimal separator to a period always in the input field, or use something like double.parse(xxx, provider)
            PublicMethods.SetCultureInfo()
            XMLMethods.EatWhiteSpace(srData)
            While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "questionlist")
                Select Case srData.Name
                    Case "questionlisttemplate" : _Template.Load(srData)
                    Case "questions" : LoadQuestions(srData, oCounts, allowAnonymousQuestions)
                    Case "versions" : LoadVersions(srData)
                    Case "questiongroups" : LoadQuestionGroups(srData)
                    Case "properties"
                        srData.Read()

                        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "properties")
                            Select Case srData.Name
                                Case "name" : Name = XMLMethods.ReadXMLString(srData)
                                Case "guid" : SessionID = New Guid(XMLMethods.ReadXMLString(srData))
                                Case "tags" : srData.Read()
                                Case "tag" : _tags.Add(XMLMethods.ReadXMLString(srData))
                                Case "description" : Description = XMLMethods.ReadXMLString(srData)
                                Case "date" : QuestionListDate = XMLMethods.ReadXMLDate(srData)
                                Case "questionlistsource" : If Not srData.IsEmptyElement Then
                                        srData.Read()
                                        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "questionlistsource")
                                            If srData.NodeType = XmlNodeType.Element Then
                                                ' Set through the property, so a repeated field
                                                ' name replaces the earlier value instead of
                                                ' failing.
                                                Me.QuestionListSource(srData.Name) = XMLMethods.ReadXMLString(srData)
                                            Else
                                                srData.Read()
                                            End If
                                        End While
                                    End If
                                    srData.Read()
                                Case "readonly" : IsReadOnly = XMLMethods.ReadXMLBoolean(srData)
                                Case Else : XMLMethods.DestroyUnknownNode(srData)
                            End Select
                            XMLMethods.EatWhiteSpace(srData)
                        End While
                        srData.Read()
                    Case Else : XMLMethods.DestroyUnknownNode(srData)
                End Select
                XMLMethods.EatWhiteSpace(srData)
            End While
            srData.Read()
        Catch ex As Exception
            Throw ex
        Finally
            PublicMethods.RestoreCultureInfo()
        End Try
    End Sub

    ''' <summary>
    ''' An empty questions element is consumed and nothing else happens. Each known tag creates a
    ''' question through AddQuestion, so it is registered and QuestionAdded is raised before its
    ''' data is read. Invalid questions are removed again, anonymous ones are made anonymous when
    ''' that is allowed, and the rest are scored and counted.
    ''' </summary>
    Private Sub LoadQuestions(ByVal srData As XmlReader, Optional ByVal counts As QuestionTypeCounts = Nothing, Optional allowAnonymousQuestions As Boolean = True)
        If srData.IsEmptyElement Then
            srData.Read()
            Exit Sub
        End If

        srData.Read()
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "questions")
            Dim question As TTQuestion = Nothing
            Select Case srData.Name
                ' A multichoice tag always starts as SingleResponse; the question's own Load reads
                ' everything else.
                Case "multichoice" : question = AddQuestion(TTQuestionType.SingleResponse) : question.Load(srData)
                Case "essay" : question = AddQuestion(TTQuestionType.Essay) : question.Load(srData)
                Case "shortanswer" : question = AddQuestion(TTQuestionType.ShortAnswer) : question.Load(srData)
                Case "numeric" : question = AddQuestion(TTQuestionType.Numeric) : question.Load(srData)
                Case "priorityranking" : question = AddQuestion(TTQuestionType.PriorityRanking) : question.Load(srData)
                Case "m2m" : question = AddQuestion(TTQuestionType.M2M) : question.Load(srData)
                Case "matching" : question = AddQuestion(TTQuestionType.Matching) : question.Load(srData)
                Case "hotspot" : question = AddQuestion(TTQuestionType.HotSpot) : question.Load(srData)
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            If (Not question Is Nothing) AndAlso (Not question.IsValid) Then
                question.Remove()
                question = Nothing
            End If
            If (Not question Is Nothing) AndAlso (question.Anonymous) AndAlso (allowAnonymousQuestions) Then
                question.MakeAnonymous()
            End If
            If Not question Is Nothing Then
                question.Score()
            End If
            If Not counts Is Nothing AndAlso question IsNot Nothing Then
                counts.AddAccepted(question.TPQuestionType)
            End If
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

#End Region

#End Region

#Region "Properties"

    Public Property Name() As String

    Public Property SessionID() As Guid

    Public Property SourceID() As String

    Public Property SessionType() As TTSessionType

    ''' <summary>
    ''' Sets defaults, then the requested session type, which replaces the earlier default, builds
    ''' an empty auto list, and sets SourceID to a new GUID string. Seat counts start at 0 active
    ''' and -1 runtime, where -1 means no seat data. A failed OS name lookup is ignored.
    ''' </summary>
    Public Sub New(Optional ByVal oSessionType As TTSessionType = TTSessionType.Unknown)
        MyBase.New()
        Name = String.Empty
        SessionID = Guid.NewGuid()
        SourceID = String.Empty
        SessionType = TTSessionType.DraleZa
        ProductName = My.Application.Info.ProductName
        ProductVersion = My.Application.Info.Version.ToString
        CreationDate = Now
        QuestionListDate = Now
        OperatingSystem = String.Empty
        Simulated = False
        Merged = False
        FileName = String.Empty
        CurrentQuestion = Nothing
        Description = String.Empty
        OriginalVersion = XMLVersion
        ControlNumber = String.Empty
        IsReadOnly = False
        Template = New TTQuestionListTemplate
        Anonymous = False
        WorkingDirectory = String.Empty
        _activeSeatCount = 0
        _runtimeSeatCount = -1
        ' Round-trips the creation time through its default string form, which drops fractions of
        ' a second.
        CreationDate = CreationDate.ToString()
        SessionType = oSessionType
        MakeAutoList()

        SourceID = PublicMethods.ShowGUID(System.Guid.NewGuid())
        Try
            OperatingSystem = My.Computer.Info.OSFullName
        Catch ex As Exception
            ' do nothing
        End Try

        'Track instructor licensing based on a participant admitting to being an instructor
        RaiseApplyInstructorLicense()
    End Sub

    Public Property ProductName() As String
    Public Property ProductVersion() As String
    Public Property CreationDate() As DateTime
    Public Property QuestionListDate() As DateTime
    Public Property OperatingSystem() As String
    Public Property Simulated() As Boolean
    Public Property Merged() As Boolean
    Public Property FileName() As String
    Public Property CurrentQuestion() As TTQuestion
    Public Property Description() As String
    Public Property OriginalVersion() As String
    Public Property ControlNumber() As String
    Public Property IsReadOnly() As Boolean
    Public Property Template() As TTQuestionListTemplate
    Public Property Anonymous() As Boolean
    Public Property WasSaved As Boolean

    Public Property WorkingDirectory() As String

    ''' <summary>
    ''' The setter only stores the flag. The getter still returns True for anonymous or auto lists,
    ''' so setting False takes effect only with a fixed roster.
    ''' </summary>
    Public Property AcceptNewDevices() As Boolean
        Get
            If _acceptNewDevices Then
                Return True
            ElseIf IsAnonymous Then
                Return True
            ElseIf IsAutoList Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            _acceptNewDevices = value
        End Set
    End Property

#End Region

#Region "Instructor Licensing"


    ''' <summary>
    ''' A shared event: one handler list serves every session, and each raise passes the session so
    ''' handlers can tell sessions apart.
    ''' </summary>
    Public Shared Event ApplyInstructorLicense(ByVal session As TTSession)

    Friend Sub RaiseApplyInstructorLicense()
        RaiseEvent ApplyInstructorLicense(Me)
    End Sub

#End Region

#Region "Events"

    Public Event SessionLoaded()
    Friend Sub RaiseSessionLoaded()
        RaiseEvent SessionLoaded()
    End Sub

    Public Event QuestionAdded(ByVal oQuestion As TTQuestion)
    Friend Sub RaiseQuestionAdded(ByVal oQuestion As TTQuestion)
        RaiseEvent QuestionAdded(oQuestion)
    End Sub

    Public Event QuestionRemoved(ByVal question As TTQuestion)
    Friend Sub RaiseQuestionRemoved(ByVal question As TTQuestion)
        RaiseEvent QuestionRemoved(question)
    End Sub

    Public Event ResponseReceived(ByVal oResponse As TTResponse)
    Friend Sub RaiseResponseReceived(ByVal oResponse As TTResponse)
        RaiseEvent ResponseReceived(oResponse)
    End Sub

    Public Event ResponsesCleared()
    Friend Sub RaiseResponsesCleared()
        RaiseEvent ResponsesCleared()
    End Sub

    Public Event ParticipantReset(ByVal oParticipant As TTParticipant)
    Friend Sub RaiseParticipantReset(ByVal oParticipant As TTParticipant)
        RaiseEvent ParticipantReset(oParticipant)
    End Sub

    Public Event VersionChanged(ByVal oVersion As TTVersion)
    Friend Sub RaiseVersionChanged(ByVal oVersion As TTVersion)
        RaiseEvent VersionChanged(oVersion)
    End Sub

    Public Event VersionAdded(ByVal oVersion As TTVersion)
    Friend Sub RaiseVersionAdded(ByVal oversion As TTVersion)
        RaiseEvent VersionAdded(oversion)
    End Sub

    Public Event ParticipantAdded(ByVal oParticipant As TTParticipant)
    Friend Sub RaiseParticipantAdded(ByVal oParticipant As TTParticipant)
        RaiseEvent ParticipantAdded(oParticipant)
    End Sub

    Public Event ParticipantRemoved()
    Friend Sub RaiseParticipantRemoved()
        RaiseEvent ParticipantRemoved()
    End Sub

    Public Event VersionRemoved(ByVal oVersion As TTVersion)
    Friend Sub RaiseVersionRemoved(ByVal oversion As TTVersion)
        RaiseEvent VersionRemoved(oversion)
    End Sub

    Public Event AnswersChanged(ByVal oQuestion As TTQuestion)
    ''' <summary>
    ''' Marks the session dirty and rescores the question before raising AnswersChanged, so handlers
    ''' see the updated scores.
    ''' </summary>
    Friend Sub RaiseQuestionChanged(ByVal oQuestion As TTQuestion)
        MakeDirty()
        oQuestion.Score()
        RaiseEvent AnswersChanged(oQuestion)
    End Sub

    Public Event FeedbackAdded(ByVal oFeedback As TTMessage)
    Friend Sub RaiseFeedbackAdded(ByVal oFeedback As Object)
        RaiseEvent FeedbackAdded(CType(oFeedback, TTMessage))
    End Sub

    Public Event ParticipantInfoChanged(ByVal oParticipant As TTParticipant)
    Friend Sub RaiseParticipantInfoChanged(ByVal oParticipant As TTParticipant)
        RaiseEvent ParticipantInfoChanged(oParticipant)
    End Sub

    Public Event ParticipantListChanged()
    Friend Sub RaiseParticipantListChanged()
        RaiseEvent ParticipantListChanged()
    End Sub

    Public Event WarningMessage(ByVal iMessage As TTSessionCode, ByVal data As String)
    Friend Sub RaiseWarningMessage(ByVal iMessage As TTSessionCode, ByVal data As String)
        RaiseEvent WarningMessage(iMessage, data)
    End Sub

    Public Event ErrorMessage(ByVal iMessage As TTSessionCode, ByVal data As String)
    Friend Sub RaiseErrorMessage(ByVal iMessage As TTSessionCode, ByVal data As String)
        RaiseEvent ErrorMessage(iMessage, data)
    End Sub

    Public Event ProgressMessage(ByVal iMessage As TTSessionCode, ByVal data As String)
    Friend Sub RaiseProgressMessage(ByVal iMessage As TTSessionCode, ByVal data As String)
        RaiseEvent ProgressMessage(iMessage, data)
    End Sub

    ''' <summary>
    ''' Raised by MakeDirty with True and by Clean with False.
    ''' </summary>
    Public Event SaveState(needSaved As Boolean)

#End Region

#Region "Question"

    Public ReadOnly Property HasVersions As Boolean
        Get
            Return _versions.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Only the two listed session types allow invalid responses.
    ''' </summary>
    Public ReadOnly Property AllowInvalidResponses As Boolean
        Get
            Return (Me.SessionType = TTSessionType.LorvoniaKey OrElse Me.SessionType = TTSessionType.HighStakes)
        End Get
    End Property

    ''' <summary>
    ''' Attendance polls count as responses. LorvoniaKey sessions count any responder, even one
    ''' without an answer.
    ''' </summary>
    Public ReadOnly Property HasResponses() As Boolean
        Get
            Dim objQuestion As TTQuestion
            If _attendance.Count > 0 Then Return True
            If Me.SessionType = TTSessionType.LorvoniaKey Then
                If _responders.Count > 0 Then Return True
            Else
                For Each objQuestion In _questions
                    If objQuestion.ResponseCount > 0 Then Return True
                Next
            End If
            Return False
        End Get
    End Property


    ''' <summary>
    ''' The last question in list order, which is not necessarily CurrentQuestion.
    ''' </summary>
    Public ReadOnly Property LastQuestion() As TTQuestion
        Get
            If _questions.Count > 0 Then
                Return _questions(_questions.Count - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private _repositoryID As Guid = Guid.Empty
    ''' <summary>
    ''' With metadata, the metadata's GUID is read and cached. Without metadata, the session ID is
    ''' used and cached. The setter writes through to metadata when present, so without metadata a
    ''' value that was set is replaced by SessionID on the next read.
    ''' </summary>
    Public Property RepositoryID() As Guid
        Get
            If (Not MetaData Is Nothing) Then
                _repositoryID = MetaData.RepositoryGUID
                Return MetaData.RepositoryGUID
            Else
                _repositoryID = SessionID
                Return _repositoryID
            End If
        End Get
        Set(value As Guid)
            _repositoryID = value
            If (Not MetaData Is Nothing) Then
                MetaData.RepositoryGUID = _repositoryID
            End If
        End Set
    End Property

#End Region

#Region "Manual Scoring"

    Private _metaData As TTSessionMetaData
    ''' <summary>
    ''' Setting metadata also makes the session use the metadata's own tag list object, so later tag
    ''' edits change that list directly.
    ''' </summary>
    Public Property MetaData() As TTSessionMetaData
        Get
            Return _metaData
        End Get
        Set(value As TTSessionMetaData)
            _metaData = value
            If _metaData IsNot Nothing Then _tags = _metaData._tags
        End Set
    End Property

#End Region

#Region "History"

    Private _history As History
    ''' <summary>
    ''' Created on first read.
    ''' </summary>
    Public Property History() As History
        Get
            If _history Is Nothing Then _history = New History
            Return _history
        End Get
        Set(value As History)
            _history = value
        End Set
    End Property

#End Region

#Region "Seating"

    ''' <summary>
    ''' Returns the larger of the active and runtime counts. With the defaults of 0 and -1, the
    ''' result is 0.
    ''' </summary>
    Public ReadOnly Property SeatCount() As Integer
        Get
            If _activeSeatCount > _runtimeSeatCount Then Return _activeSeatCount
            Return _runtimeSeatCount
        End Get
    End Property

    Private _activeSeatCount As Integer

    Public Property ActiveSeatCount() As Integer
        Get
            Return _activeSeatCount
        End Get
        Set(value As Integer)
            _activeSeatCount = value
        End Set
    End Property


    ''' <summary>
    ''' -1 means no seat data, which IgnoreResultRestrictions treats as no restriction.
    ''' </summary>
    Private _runtimeSeatCount As Integer = -1
    Public Property RuntimeSeatCount() As Integer
        Get
            Return _runtimeSeatCount
        End Get
        Set(value As Integer)
            _runtimeSeatCount = value
        End Set
    End Property
    ''' <summary>
    ''' True when this session (results) object should override seat restrictions placed on
    ''' results/reports.
    ''' </summary>
    ''' <value>True if results should not be restricted based on seat count</value>
    Public ReadOnly Property IgnoreResultRestrictions() As Boolean
        Get
            ' Do not restrict simulated results or results without seat count data.
            Return ((AlwaysIgnoreResultRestrictions OrElse Me.Simulated)) OrElse (Me.RuntimeSeatCount = -1)
        End Get
    End Property

    ''' <summary>
    ''' Same test as IgnoreResultRestrictions, without the shared AlwaysIgnoreResultRestrictions
    ''' override.
    ''' </summary>
    Public ReadOnly Property IgnoreResultsRestrictionsWithoutMarketType() As Boolean
        Get
            Return Me.Simulated OrElse (Me.RuntimeSeatCount = -1)
        End Get
    End Property
#End Region

#Region "Filename"

    ''' <summary>
    ''' Everything from the last dot of FileName onward. Setting it rebuilds FileName from Path and
    ''' PlainFileName.
    ''' </summary>
    Public Property Extension() As String
        Get
            Return FileName.Substring(FileName.LastIndexOf("."))
        End Get
        Set(value As String)
            FileName = Path & PlainFileName & value
        End Set
    End Property

    ''' <summary>
    ''' Everything up to and including the last backslash, so "C:\dir\quiz.tts" gives "C:\dir\".
    ''' </summary>
    Public Property Path() As String
        Get
            Return FileName.Substring(0, FileName.LastIndexOf("\") + 1)
        End Get
        Set(value As String)
            FileName = value & PlainFileName & Extension
        End Set
    End Property

    ''' <summary>
    ''' The text between the last backslash and the last dot. For "C:\dir\quiz.tts", the start is 7
    ''' and the length 4, which gives "quiz". When no dot follows the folder part, the length is not
    ''' positive and an empty string is returned.
    ''' </summary>
    Public Property PlainFileName() As String
        Get
            Dim nStart As Integer = FileName.LastIndexOf("\") + 1
            Dim nLength As Integer = FileName.LastIndexOf(".") - nStart
            If nLength > 0 Then
                Return FileName.Substring(nStart, nLength)
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            FileName = Path & value & Extension
        End Set
    End Property

#End Region

#Region "License"

    ''' <summary>
    ''' Keyed by participant._key, so each participant holds at most one license entry.
    ''' </summary>
    Friend _InstructorLicenses As New SortedList(Of Integer, TTParticipant)
    Public Sub SetInstructorLicense(ByVal participant As TTParticipant)
        If _InstructorLicenses.ContainsKey(participant._key) = False Then
            _InstructorLicenses.Add(participant._key, participant)
        End If
    End Sub

    Public Sub ClearInstructorLicenses()
        _InstructorLicenses.Clear()
    End Sub

    ''' <summary>
    ''' Clears the licenses and raises the shared event, so its handlers can call
    ''' SetInstructorLicense again.
    ''' </summary>
    Public Sub ReapplyInstructorLicenses()
        _InstructorLicenses.Clear()
        RaiseApplyInstructorLicense()
    End Sub


#End Region

#Region "Attendance List"

    ''' <summary>
    ''' Appends a poll and logs an AttendanceOpenEvent carrying the new count, which is the poll's
    ''' 1-based number.
    ''' </summary>
    Public Function AddAttendance() As TTAttendance
        Dim newAttendance As New TTAttendance(Me)
        Me._attendance.Add(newAttendance)
        Dim attendanceEvent As ITTEvent = New AttendanceOpenEvent(Me._attendance.Count)
        Me.AddEvent(attendanceEvent)
        Return newAttendance
    End Function

    Public Function AttendanceList() As IEnumerable(Of TTAttendance)
        Return _attendance
    End Function

    Public Function Attendance(ByVal Index As Integer) As TTAttendance
        If Index >= 0 AndAlso Index < _attendance.Count Then
            Return _attendance(Index)
        End If
        Return Nothing
    End Function
    Friend _attendance As New List(Of TTAttendance)

#End Region

#Region "Questions in Groups"

    Public ReadOnly Property GroupCount() As Integer
        Get
            Return _groups.Count
        End Get
    End Property

    Public ReadOnly Property Groups() As IEnumerable(Of TTQuestionGroup)
        Get
            Return _groups
        End Get
    End Property

    Public ReadOnly Property Group(index As Integer) As TTQuestionGroup
        Get
            If index < 0 OrElse index >= _groups.Count Then Return Nothing
            Return _groups(index)
        End Get
    End Property

    Public Function AddGroup() As TTQuestionGroup
        Dim newGroup As New TTQuestionGroup(Me)
        _groups.Add(newGroup)
        Return newGroup
    End Function

    ''' <summary>
    ''' Detaches the questions one at a time. The loop relies on setting a question's Group to
    ''' Nothing to take that question out of oGroup._questions; otherwise the loop would not end.
    ''' </summary>
    Public Sub RemoveGroup(ByVal oGroup As TTQuestionGroup)
        If _groups.Contains(oGroup) Then
            While oGroup._questions.Count > 0
                oGroup._questions(0).Group = Nothing
            End While
            _groups.Remove(oGroup)
        End If
    End Sub

    ''' <summary>
    ''' List order is the order used for display and saving. _questionsLookup mirrors the list by
    ''' question key, and AddQuestion fills both.
    ''' </summary>
    Friend _questions As New List(Of TTQuestion)
    Friend _groups As New List(Of TTQuestionGroup)
    Friend _responders As New SortedList(Of String, TTResponder)
    ''' <summary>
    ''' Responders from an anonymous load, waiting to be reused oldest first by
    ''' InternalAddResponder.
    ''' </summary>
    Friend _unassignedAnonymousResponders As New List(Of TTResponder)

#End Region

#Region "QuestionList Interface"

    Public ReadOnly Property Questions() As IEnumerable(Of TTQuestion)
        Get
            Return _questions
        End Get
    End Property

    ''' <summary>
    ''' Index and key lookups both return Nothing instead of throwing when there is no match.
    ''' </summary>
    Default Public ReadOnly Property Question(ByVal index As Integer) As TTQuestion
        Get
            If index >= 0 AndAlso index < _questions.Count Then
                Return _questions(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Default Public ReadOnly Property Question(ByVal questionKey As String) As TTQuestion
        Get
            If _questionsLookup.ContainsKey(questionKey) Then
                Return _questionsLookup(questionKey)
            End If
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property QLText As String Implements ITTQuestionList.Text
        Get
            Return My.Resources.Localization.MasterVersionName
        End Get
    End Property
    Private ReadOnly Property QLBaseSession As TTSession Implements ITTQuestionList.BaseSession
        Get
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' A session with versions acts as the master list.
    ''' </summary>
    Private ReadOnly Property QLIsMasterList As Boolean Implements ITTQuestionList.IsMasterList
        Get
            Return Me.HasVersions
        End Get
    End Property

    Private ReadOnly Property QLQuestionListType As ITTQuestionList.TTQuestionListType Implements ITTQuestionList.QuestionListType
        Get
            Return ITTQuestionList.TTQuestionListType.Session
        End Get
    End Property

    ''' <summary>
    ''' Copies the questions into a new list typed as the interface, so nothing added to it reaches
    ''' _questions.
    ''' </summary>
    Private ReadOnly Property QLQuestions As System.Collections.Generic.IEnumerable(Of ITTQuestion) Implements ITTQuestionList.Questions
        Get
            Dim Result As New List(Of ITTQuestion)
            For Each oQuestion As TTQuestion In Me.Questions
                Result.Add(oQuestion)
            Next
            Return Result
        End Get
    End Property

    Private Function QLContainsQuestion(oQuestion As ITTQuestion) As Boolean Implements ITTQuestionList.ContainsQuestion
        Return _questionsLookup.ContainsKey(oQuestion.Key)
    End Function

    Private ReadOnly Property QLQuestionIndex(index As Integer) As ITTQuestion Implements ITTQuestionList.Question
        Get
            Return Me.Question(index)
        End Get
    End Property

    Private ReadOnly Property QLQuestionKey(key As String) As ITTQuestion Implements ITTQuestionList.Question
        Get
            Return Me.Question(key)
        End Get
    End Property

    Friend _questionsLookup As New SortedList(Of String, TTQuestion)
#End Region

    ''' <summary>
    ''' Counts questions of one type; QuestionCountByType gives the same result.
    ''' </summary>
    Public ReadOnly Property QuestionCount(ByVal questionType As TTQuestionType) As Integer Implements ITTQuestionList.QuestionCount
        Get
            Dim nCount As Integer = 0
            For index = 0 To _questions.Count - 1
                If _questions(index).TPQuestionType = questionType Then
                    nCount += 1
                End If
            Next
            Return nCount
        End Get
    End Property

    Public ReadOnly Property QuestionCount() As Integer
        Get
            Return _questions.Count
        End Get
    End Property


    ''' <summary>
    ''' With versions, returns the largest version's question count; otherwise, the base list's
    ''' count.
    ''' </summary>
    Public ReadOnly Property HighestQuestionCount() As Integer
        Get
            Dim count As Integer = _questions.Count
            If Me.HasVersions Then
                count = 0
                Dim oVersion As TTVersion
                For index = 0 To VersionCount - 1
                    oVersion = Me.Version(index)
                    If oVersion.QuestionCount > count Then count = oVersion.QuestionCount
                Next
            End If
            Return count
        End Get
    End Property

    Public ReadOnly Property QuestionCountByType(ByVal oType As TTQuestionType) As Integer
        Get
            Dim nRet As Integer = 0
            For Each oQuestion In _questions
                If oQuestion.TPQuestionType = oType Then
                    nRet += 1
                End If
            Next
            Return nRet
        End Get
    End Property

    ''' <summary>
    ''' Creates the class that matches the type: single and multi response share
    ''' MultiChoiceQuestion, and unknown types get UnknownQuestion. The new question becomes
    ''' CurrentQuestion, is registered in the list and the lookup, and QuestionAdded is raised. A
    ''' key already in the lookup makes Add fail.
    ''' </summary>
    Public Function AddQuestion(ByVal questionType As TTQuestionType) As TTQuestion
        Select Case questionType
            Case TTQuestionType.SingleResponse : CurrentQuestion = New MultiChoiceQuestion(Me)
            Case TTQuestionType.MultiResponse : CurrentQuestion = New MultiChoiceQuestion(Me)
            Case TTQuestionType.Matching : CurrentQuestion = New MatchingQuestion(Me)
            Case TTQuestionType.M2M : CurrentQuestion = New M2MQuestion(Me)
            Case TTQuestionType.ShortAnswer : CurrentQuestion = New ShortAnswerQuestion(Me)
            Case TTQuestionType.Essay : CurrentQuestion = New EssayQuestion(Me)
            Case TTQuestionType.Numeric : CurrentQuestion = New NumericResponseQuestion(Me)
            Case TTQuestionType.HotSpot : CurrentQuestion = New HotSpotQuestion(Me)
            Case TTQuestionType.PriorityRanking : CurrentQuestion = New PriorityRankingQuestion(Me)
            Case Else : CurrentQuestion = New UnknownQuestion(Me)
        End Select
        _questions.Add(CurrentQuestion)
        _questionsLookup.Add(CurrentQuestion.Key, CurrentQuestion)
        RaiseQuestionAdded(CurrentQuestion)
        Return CurrentQuestion
    End Function

    ''' <summary>
    ''' Makes a copy with a new GUID and sets its RepollGUID to the source's GUID, which is what
    ''' FindQuestionByRepollID searches for.
    ''' </summary>
    Public Function PollQuestion(ByVal oSource As TTQuestion) As TTQuestion
        Dim oQuestion As TTQuestion = CopyQuestion(oSource)
        oQuestion.GUID = Guid.NewGuid()
        oQuestion.RepollGUID = oSource.GUID
        Return oQuestion
    End Function

    ''' <summary>
    ''' Adds a question of the source's type and copies its content. It then copies the files
    ''' referenced by the source, its group, single-response answers and matching matches from the
    ''' source session's working directory into this one. A file is copied only when it exists, both
    ''' paths stay inside their folders, and the target does not already have it, so existing files
    ''' are never overwritten.
    ''' </summary>
    Public Function ExactCopyQuestion(ByVal oSource As TTQuestion) As TTQuestion
        Dim oQuestion As TTQuestion = AddQuestion(oSource.TPQuestionType)
        oQuestion.ExactCopyQuestion(oSource)

        ' Copy the binary files
        For Each fName As String In oSource.Files

            fName = Replace(fName, "/", "\")

            If IO.File.Exists(oSource.Parent.WorkingDirectory & "\" & fName) AndAlso StaysInFolder(oSource.Parent.WorkingDirectory, fName) AndAlso StaysInFolder(WorkingDirectory, fName) Then
                If Not IO.File.Exists(WorkingDirectory & "\" & fName) Then
                    Common.CopyFile(oSource.Parent.WorkingDirectory & "\" & fName, WorkingDirectory & "\", fName)
                End If
            End If
        Next
        If oSource.BaseQuestionType = TTQuestionType.HotSpot Then
            Dim oHS As HotSpotQuestion = DirectCast(oSource, HotSpotQuestion)
            Dim oCopy As HotSpotQuestion = DirectCast(oQuestion, HotSpotQuestion)
            ' The hotspot image is rebuilt: the copied Image reference is cleared, then the source
            ' image is loaded and saved through the copy.
            If oHS.CanLoadHotSpotImage Then
                oCopy.Image = Nothing
                oCopy.SaveHotSpotImage(oHS.LoadHotSpotImage())
            End If
        End If

        If Not oSource.Group Is Nothing Then
            For Each fName As String In oSource.Group.Files

                fName = Replace(fName, "/", "\")
                If IO.File.Exists(oSource.Parent.WorkingDirectory & "\" & fName) AndAlso StaysInFolder(oSource.Parent.WorkingDirectory, fName) AndAlso StaysInFolder(WorkingDirectory, fName) Then
                    If Not IO.File.Exists(WorkingDirectory & "\" & fName) Then
                        Common.CopyFile(oSource.Parent.WorkingDirectory & "\" & fName, WorkingDirectory & "\", fName)
                    End If
                End If
            Next

        End If

        If oQuestion.BaseQuestionType = TTQuestionType.SingleResponse Then
            Dim oMC As MultiChoiceQuestion = CType(oQuestion, MultiChoiceQuestion)
            If Not oMC.Answers Is Nothing Then
                For Each answer As TTAnswer In oMC.Answers
                    ' Copy the binary files
                    For Each fName As String In answer.Files

                        fName = Replace(fName, "/", "\")

                        If IO.File.Exists(oSource.Parent.WorkingDirectory & "\" & fName) AndAlso StaysInFolder(oSource.Parent.WorkingDirectory, fName) AndAlso StaysInFolder(WorkingDirectory, fName) Then
                            If Not IO.File.Exists(WorkingDirectory & "\" & fName) Then
                                Common.CopyFile(oSource.Parent.WorkingDirectory & "\" & fName, WorkingDirectory & "\", fName)
                            End If
                        End If
                    Next

                Next
            End If
        End If

        If oQuestion.TPQuestionType = TTQuestionType.Matching Then
            Dim oMQ As MatchingQuestion = CType(oQuestion, MatchingQuestion)
            If Not oMQ.Matches Is Nothing Then
                For Each Match As MatchingQuestion.MatchAnswer In oMQ.Matches
                    ' Copy the binary files
                    For Each fName As String In Match.Files
                        fName = Replace(fName, "/", "\")

                        If IO.File.Exists(oSource.Parent.WorkingDirectory & "\" & fName) AndAlso StaysInFolder(oSource.Parent.WorkingDirectory, fName) AndAlso StaysInFolder(WorkingDirectory, fName) Then
                            If Not IO.File.Exists(WorkingDirectory & "\" & fName) Then
                                Common.CopyFile(oSource.Parent.WorkingDirectory & "\" & fName, WorkingDirectory & "\", fName)
                            End If
                        End If
                    Next

                Next
            End If
        End If

        Return oQuestion
    End Function

    ''' <summary>
    ''' Works like ExactCopyQuestion, but the copy gets its own new GUID.
    ''' </summary>
    Public Function CopyQuestion(ByVal oSource As TTQuestion) As TTQuestion
        Dim oQuestion As TTQuestion = ExactCopyQuestion(oSource)
        oQuestion.GUID = Guid.NewGuid()
        Return oQuestion
    End Function


    ''' <summary>
    ''' Ignores an out-of-range source, a negative target and no-op moves, and appends when the
    ''' target is past the end. Otherwise the item is removed and reinserted. A forward move inserts
    ''' at newIndex - 1, just before the item that was at newIndex. Example: moving index 0 to 2 in
    ''' A, B, C, D gives B, A, C, D.
    ''' </summary>
    Public Sub MoveQuestion(ByVal originalIndex As Integer, ByVal newIndex As Integer) Implements ITTQuestionList.MoveQuestion
        Dim oQuestion As TTQuestion
        If originalIndex < 0 OrElse originalIndex >= _questions.Count Then Exit Sub
        If newIndex < 0 OrElse newIndex = originalIndex Then Exit Sub

        If newIndex > _questions.Count - 1 Then
            oQuestion = _questions(originalIndex)
            _questions.RemoveAt(originalIndex)
            _questions.Add(oQuestion)
        Else
            oQuestion = _questions(originalIndex)
            _questions.RemoveAt(originalIndex)
            If newIndex < originalIndex Then
                _questions.Insert(newIndex, oQuestion)
            Else
                _questions.Insert(newIndex - 1, oQuestion)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes CurrentQuestion, which may not be the last in the list, and records a
    ''' QuestionRemovedEvent with its 1-based position taken before the removal. Returns False when
    ''' there is no current question.
    ''' </summary>
    Public Function RemoveLastQuestion() As Boolean
        Dim blnRet As Boolean = False
        If (Not CurrentQuestion Is Nothing) Then
            Dim removeEvent As ITTEvent = New QuestionRemovedEvent(CurrentQuestion.Index + 1)
            AddEvent(removeEvent)
            CurrentQuestion.Remove()
            blnRet = True
        End If
        Return blnRet
    End Function

#Region "Responder List"

    Public ReadOnly Property Responders() As IEnumerable(Of TTResponder)
        Get
            Return _responders.Values()
        End Get
    End Property

    ''' <summary>
    ''' The ID goes through LTrimZeros and UCase, the same normalization InternalAddResponder and
    ''' RemoveResponder apply before touching _responders.
    ''' </summary>
    Public ReadOnly Property Responder(ByVal deviceID As String) As TTResponder
        Get
            deviceID = PublicMethods.LTrimZeros(deviceID)
            If _responders.ContainsKey(UCase(deviceID)) Then
                Return _responders(UCase(deviceID))
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Counts participants with at least one response. Devices without a participant or without
    ''' responses are not counted.
    ''' </summary>
    Public ReadOnly Property ResponderCount As Integer
        Get
            Dim returnCount As Integer = 0
            For Each participant As TTParticipant In Me.ParticipantList.Participants
                If participant.ResponseCount > 0 Then returnCount += 1
            Next
            Return returnCount
        End Get
    End Property

    Friend Function AddResponder(ByVal sDeviceID As String) As TTResponder
        Return InternalAddResponder(sDeviceID, False)
    End Function

    ''' <summary>
    ''' An existing device is returned as it is, with user data added only in LorvoniaKey sessions.
    ''' Otherwise the first queued unassigned anonymous responder is reused under the new device ID,
    ''' without adding a participant. Only when none is queued are a new responder and a new
    ''' participant created.
    ''' </summary>
    Private Function InternalAddResponder(ByVal addId As String, hasUserData As Boolean, Optional ByVal firstname As String = "", Optional ByVal lastname As String = "", Optional ByVal userId As String = "", Optional ByVal email As String = "") As TTResponder
        ' Normalized the same way as in Responder, so the key check here matches the keys that
        ' lookups use.
        Dim deviceId As String = PublicMethods.LTrimZeros(addId)
        If _responders.ContainsKey(UCase(deviceId)) Then
            If Me.SessionType = TTSessionType.LorvoniaKey AndAlso hasUserData Then
                _responders(UCase(deviceId)).AddUserData(firstname, lastname, userId, email)
            End If
            Return _responders(UCase(deviceId))
        End If
        Dim oResponder As TTResponder
        If _unassignedAnonymousResponders.Count > 0 Then
            ' The reused responder is re-keyed: its old entry is removed and it is added back
            ' under the new device ID. No participant is added on this path.
            oResponder = _unassignedAnonymousResponders(0)
            _responders.Remove(UCase(oResponder.DeviceID))
            _unassignedAnonymousResponders.RemoveAt(0)
            oResponder.DeviceID = deviceId
            _responders.Add(UCase(deviceId), oResponder)
            ' This is a workaround to be able to add empty user data to anonymous devices to make sure that
            ' they don't end up in the unassigned participant list instead.
            oResponder._userData = New TTResponder.TTUserData
            oResponder._userData.FirstName = String.Empty
            oResponder._userData.LastName = String.Empty
            oResponder._userData.UserId = String.Empty
            Return oResponder
        Else
            ' The responder is added first and then read back through Responder, which applies the
            ' same normalization.
            _responders.Add(UCase(deviceId), New TTResponder(Me))
            oResponder = Responder(deviceId)
            oResponder.DeviceID = deviceId

            If hasUserData Then
                oResponder.AddUserData(firstname, lastname, userId, email)
            End If
            ' Only on this path does a brand-new device get a participant in the current list.
            ParticipantList.AddParticipant(oResponder, False) ' Add this responder as a participant
            Return oResponder
        End If
    End Function

    Public Function AddResponder(ByVal sDeviceID As String, ByVal sFirstName As String, ByVal sLastName As String, ByVal sUserId As String, ByVal email As String) As TTResponder
        Return InternalAddResponder(sDeviceID, True, sFirstName, sLastName, sUserId, email)
    End Function

    ''' <summary>
    ''' Returns the device's participant to an unused state (responses cleared, responder detached,
    ''' device unassigned) before dropping the responder. Returns False when the device is unknown.
    ''' </summary>
    Public Function RemoveResponder(ByVal removeId As String) As Boolean
        Dim deviceId As String = PublicMethods.LTrimZeros(removeId)
        If _responders.ContainsKey(UCase(deviceId)) Then
            Dim participant As TTParticipant = Me.Participant(deviceId)
            If Not participant Is Nothing Then
                ' this should return everything back to "unused device" state
                Me.Participant(deviceId).ClearResponses()
                participant._responder = Nothing
                participant.UnassignDeviceID()
            End If
            _responders.Remove(UCase(deviceId))
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Version List"

    Public ReadOnly Property Versions() As IEnumerable(Of TTVersion)
        Get
            Return _versionList
        End Get
    End Property

    Public ReadOnly Property Version(ByVal index As Integer) As TTVersion
        Get
            If _versionList.Count > index And index >= 0 Then
                Return _versionList(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Codes are matched without regard to case, through the upper-cased keys.
    ''' </summary>
    Public ReadOnly Property Version(ByVal versionID As String) As TTVersion
        Get
            If _versions.ContainsKey(UCase(versionID)) Then
                Return _versions(UCase(versionID))
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property VersionCount As Integer
        Get
            Return _versionList.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the existing version when a code matches ignoring case. Otherwise it creates one,
    ''' keeps the caller's casing in Code, appends it to the ordered list and raises VersionAdded.
    ''' </summary>
    Public Function AddVersion(ByVal versionID As String) As TTVersion
        Dim oVersion As TTVersion
        If _versions.ContainsKey(UCase(versionID)) Then
            oVersion = _versions(UCase(versionID))
        Else
            _versions.Add(UCase(versionID), New TTVersion(Me))
            oVersion = Version(UCase(versionID))
            oVersion.Code = versionID
            _versionList.Add(oVersion)
            RaiseEvent VersionAdded(oVersion)
        End If
        Return oVersion
    End Function

    ''' <summary>
    ''' Succeeds only when sCode is already a key exactly as written, since sCode is not upper-cased
    ''' here. The new version's own entries are removed, it takes sCode, and it replaces the old
    ''' version both in that dictionary slot and at the old version's list position, so the old
    ''' version must be in the list.
    ''' </summary>
    Public Function ReplaceVersion(ByVal oOldVersion As TTVersion, ByVal oNewVersion As TTVersion, ByVal sCode As String) As Boolean
        If _versions.ContainsKey(sCode) Then
            _versions.Remove(oNewVersion.Code)
            _versionList.Remove(oNewVersion)
            oNewVersion.Code = sCode
            _versions(sCode) = oNewVersion
            _versionList(_versionList.IndexOf(oOldVersion)) = oNewVersion
            RaiseEvent VersionChanged(oNewVersion)
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Refuses when the old code is unknown, the new code is already taken (ignoring case), or the
    ''' version has responses. Only the dictionary key changes, so the version's list position and
    ''' index stay the same.
    ''' </summary>
    Public Function RenameVersion(ByVal oVersion As TTVersion, ByVal sCode As String) As Boolean
        If _versions.ContainsKey(UCase(oVersion.Code)) = True AndAlso _versions.ContainsKey(UCase(sCode)) = False Then
            If oVersion.HasResponses Then Return False
            _versions.Remove(UCase(oVersion.Code))
            _versions.Add(UCase(sCode), oVersion)
            oVersion.Code = sCode
            RaiseEvent VersionChanged(oVersion)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Refuses versions that have responses. With bRemoveUniqueQuestions, each versioned entry is
    ''' taken out, and its base question is removed when its VersionList is then empty, so questions
    ''' shared with other versions stay. Either way, the version's question and responder lists are
    ''' cleared before VersionRemoved is raised.
    ''' </summary>
    Public Function RemoveVersion(ByVal oVersion As TTVersion, Optional ByVal bRemoveUniqueQuestions As Boolean = False) As Boolean
        If _versions.ContainsKey(oVersion.Code) = True Then
            If oVersion.HasResponses Then Return False

            _versions.Remove(oVersion.Code)
            _versionList.Remove(oVersion)

            If bRemoveUniqueQuestions Then
                Dim q As TTQuestion
                While oVersion._questions.Count > 0
                    q = oVersion._questions(0).Base
                    oVersion._questions.RemoveAt(0)
                    If q.VersionList.Count = 0 Then
                        q.Remove()
                    End If
                End While
            End If
            oVersion._questions.Clear() ' Added this in as something to "not change the list while enumerating over it"
            oVersion._responders.Clear()

            RaiseEvent VersionRemoved(oVersion)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' With no versions, every code is accepted. Otherwise the code is compared exactly with the
    ''' stored keys, which are upper-cased, so callers must pass upper-case codes.
    ''' </summary>
    Public ReadOnly Property ContainsVersion(ByVal versionCode As String) As Boolean
        Get
            If VersionCount > 0 Then
                For Each key In _versions.Keys
                    If key = versionCode Then Return True
                Next
            Else
                Return True
            End If
            Return False
        End Get
    End Property

#End Region

#Region "Data Dirty?"

    Private _isDirty As Boolean = False

    Public ReadOnly Property IsDirty() As Boolean
        Get
            If SessionType = TTSessionType.QuestionList Then
                Return _isDirty ' If we're a question list, we only look at the dirty bit.
            Else
                Return _isDirty And HasResponses ' If we're not a question list, we only want to save if there's something to save - responses mostly.
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets the dirty bit and raises SaveState(True); Clean clears the bit and raises
    ''' SaveState(False).
    ''' </summary>
    Public Sub MakeDirty() Implements ITTQuestionList.MakeDirty
        _isDirty = True
        RaiseEvent SaveState(True)
    End Sub

    Public Sub Clean()
        _isDirty = False
        RaiseEvent SaveState(False)
    End Sub

#End Region

#Region "Feedback"

    Public ReadOnly Property UserFeedBack() As IEnumerable(Of TTMessage)
        Get
            Return _userFeedBack
        End Get
    End Property

    ''' <summary>
    ''' A message from an unknown device adds a responder, except in LorvoniaKey sessions. Only
    ''' messages that have a source device count toward UserSubmittedFeedbackCount.
    ''' </summary>
    Public Sub AddFeedback(ByVal message As TTMessage)
        ' The responder check uses the raw source ID. AddResponder normalizes it and returns the
        ' existing responder when the normalized key is already present.
        If Not String.IsNullOrEmpty(message.SourceDeviceID) AndAlso Not _responders.ContainsKey(message.SourceDeviceID) Then
            If Not (Me.SessionType = TTSessionType.LorvoniaKey) Then AddResponder(message.SourceDeviceID)
        End If
        _userFeedBack.Add(message)

        If message.SourceDeviceID <> String.Empty Then
            _feedbackCount += 1
        End If
        RaiseEvent FeedbackAdded(message)
    End Sub

    ''' <summary>
    ''' Zeroes only the counter; stored messages remain.
    ''' </summary>
    Public Sub ResetUserFeedback()
        _feedbackCount = 0
    End Sub

    Public Sub ClearUserFeedback()
        ResetUserFeedback()
        _userFeedBack.Clear()
    End Sub

    Public ReadOnly Property UserSubmittedFeedbackCount() As Integer
        Get
            Return _feedbackCount
        End Get
    End Property

    Private _feedbackCount As Integer = 0
    Friend _userFeedBack As New List(Of TTMessage)

#End Region

#Region " Events "

    Public ReadOnly TTSessionEvents As New List(Of Lorvonia.TTSessionLibrary.TTEvents.TTSessionEvent)
    Public ReadOnly TTParticipantEvents As New List(Of Lorvonia.TTSessionLibrary.TTEvents.TTParticipantEvent)
    ''' <summary>
    ''' Routes the event by its runtime type into the matching list. An ITTEvent that is neither
    ''' type is dropped.
    ''' </summary>
    Public Sub AddEvent(ByRef newEvent As ITTEvent)
        ' The casting is just for readability. Once boxed, it could be anything though.
        If TypeOf newEvent Is TTParticipantEvent Then
            Me.TTParticipantEvents.Add(DirectCast(newEvent, TTParticipantEvent))
        ElseIf TypeOf newEvent Is TTSessionEvent Then
            Me.TTSessionEvents.Add(DirectCast(newEvent, TTSessionEvent))
        End If
    End Sub

#End Region

#Region "Ranking Data"

    ''' <summary>
    ''' Keyed by each entry's ID, so RankingData(index) follows sorted Guid order, not insertion
    ''' order.
    ''' </summary>
    Private ReadOnly _rankingDatas As New SortedList(Of Guid, TTRankingData)
    ''' <summary>
    ''' A duplicate ID returns False and keeps the existing entry.
    ''' </summary>
    Public Function AddRankingData(ByVal oData As TTRankingData) As Boolean
        If _rankingDatas.ContainsKey(oData.ID) Then Return False
        _rankingDatas.Add(oData.ID, oData)
        Return True
    End Function

    Public Function FetchRankingData(ByVal id As Guid) As TTRankingData
        If _rankingDatas.ContainsKey(id) Then Return _rankingDatas(id)
        Return Nothing
    End Function

    Public Function RemoveRankingData(ByVal id As Guid) As Boolean
        If _rankingDatas.ContainsKey(id) Then Return _rankingDatas.Remove(id)
        Return False
    End Function

    Public ReadOnly Property RankingData(ByVal index As Integer) As TTRankingData
        Get
            If index >= 0 AndAlso index < _rankingDatas.Count Then
                Return _rankingDatas.Values(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region

#Region "Screen Capture"

    ''' <summary>
    ''' True when the Screenshots folder under the working directory holds any file. A missing
    ''' folder or any other I/O error gives False.
    ''' </summary>
    Public ReadOnly Property ContainsScreenshots() As Boolean
        Get
            If String.IsNullOrEmpty(WorkingDirectory) Then Return False
            Dim screenshotsPath As String = IO.Path.Combine(WorkingDirectory, "Screenshots\")
            Try
                If Directory.GetFiles(screenshotsPath).Length > 0 Then Return True
            Catch
                Return False
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Checks for a file named after the question's base GUID, formatted by ShowGUID, with a .jpg
    ''' extension in the Screenshots folder.
    ''' </summary>
    Public ReadOnly Property ContainsScreenshots(ByVal specificQuestion As ITTQuestion) As Boolean
        Get
            If String.IsNullOrEmpty(WorkingDirectory) Then Return False
            Dim screenshotsPath As String = IO.Path.Combine(WorkingDirectory, "Screenshots\")
            Try
                Return File.Exists(IO.Path.Combine(screenshotsPath, String.Concat(PublicMethods.ShowGUID(specificQuestion.Base.GUID), ".jpg")))
            Catch
                Return False
            End Try
        End Get
    End Property

#End Region


End Class
