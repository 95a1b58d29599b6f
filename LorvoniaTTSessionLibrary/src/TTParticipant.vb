' Models one participant in a response session: name and account fields, custom header values, the
' device IDs it has registered, the responder whose responses it owns, and scores derived from
' those responses and the session's grade book. Every participant belongs to a parent
' TTParticipantList and keeps that list's lookup tables consistent as it changes. Device IDs map
' to one participant in _participantDeviceLookup, or to a list of participants in
' _multiParticipantLookup when shared, while user info and participant IDs have their own tables.
' Register, AssignDeviceID, AssignResponder, Unregister and RemoveParticipantOnly move entries
' between these tables, so devices, IDs and user info should change through these members and not
' through the fields. Load reads a participant element from XML, registering devices first and
' applying the assigned device last.
Imports System.Drawing
Imports System.Xml
Imports Lorvonia.TTSessionLibrary.Common

Public Class TTParticipant

    'these members are here for ownership purposes only
    'modifying them outside of this class could cause data corruption
    Public Parent As TTParticipantList
    ''' <summary>
    ''' Display label for anonymous listings, taken from the parent's NextAnonymousIndex counter in
    ''' the constructor, so participants created in the same list get consecutive values.
    ''' </summary>
    Public AnonymousName As String
    ''' <summary>
    ''' When set, PercentCorrect scores only the graded questions of the session version whose Code
    ''' matches this reference; when Nothing, it scores every graded session question.
    ''' </summary>
    Public ValidVersionRef As TTVersion

    ''' <summary>
    ''' Source of all response data; Responses, ResponseCount, CurrentResponse and Attended return
    ''' Nothing, 0 or False while this is Nothing.
    ''' </summary>
    Friend _responder As TTResponder = Nothing
    Friend _fromParticipantFile As Boolean = False
    ''' <summary>
    ''' Backing value for AssignedDeviceID when no responder is attached; the assignment paths reset
    ''' it to an empty string, not Nothing.
    ''' </summary>
    Friend _assignedDeviceID As String = String.Empty
    Friend _unassignedAnonymous As Boolean = False
    ''' <summary>
    ''' Every device ID this participant has registered, stored after LTrimZeros; its entries mirror
    ''' keys in the parent's device lookup tables.
    ''' </summary>
    Friend _deviceIDs As New List(Of String)
    ''' <summary>
    ''' Distinct per process, taken from the shared _runningKey counter in the constructor;
    ''' IsLicensed looks it up in the session's instructor license table.
    ''' </summary>
    Friend _key As Integer
    ''' <summary>
    ''' Shared across all participants; only MakeAllParticipantsViewable writes it, and nothing in
    ''' this class sets it back to False.
    ''' </summary>
    Private Shared AllParticipantsViewable As Boolean = False
#Region "Course Info"

    Private _firstName As String = String.Empty
    Private _lastName As String = String.Empty
    Private _userId As String = String.Empty
    Private _email As String = String.Empty
    ''' <summary>
    ''' Nullable so a participant without a license expiry reads back as an empty string from
    ''' Header("licenseexpiration").
    ''' </summary>
    Friend _expiration As Date? = Nothing

    ''' <summary>
    ''' Participant ID; the ID property keeps _participantIDLookup in step, so writing this field
    ''' directly bypasses that lookup.
    ''' </summary>
    Friend _id As String = String.Empty
    Private _submitTest As TTSubmitStatus 'for online testings, keeps track of whether is has been submitted or not

    ''' <summary>
    ''' Starts at 1, and the VotingWeight setter only accepts positive values, so it never drops
    ''' below 1.
    ''' </summary>
    Private _votingWeight As Integer = 1
    ''' <summary>
    ''' Added on top of response points in CalculatedPoints, so it counts toward TotalPoints unless
    ''' a grade book override replaces the calculated score.
    ''' </summary>
    Property InitialPoints As Double = 0.0

#End Region


    Friend _wager As Double = 0.0


    ''' <summary>
    ''' Only read through Valid; nothing in this class changes it after construction.
    ''' </summary>
    Friend _valid As Boolean = True
    ''' <summary>
    ''' Set each time GradeEntry is read, recording that a grade book lookup was attempted.
    ''' </summary>
    Friend _checkedGradeEntry As Boolean = False


    'double values return 0 is not applicable or data doesn't exist
    'int values return 0 is not applicable or data doesn't exist

    Friend _headers As New SortedList(Of String, String)

    ''' <summary>
    ''' The result is a fraction from 0 to 1, not a percentage: with 4 graded questions and 3
    ''' Correct responses it returns 3 / 4 = 0.75. Questions with no response count as wrong, and
    ''' ungraded questions are left out of both counts.
    ''' </summary>
    Public ReadOnly Property PercentCorrect As Double
        Get
            Dim iCorrectCount As Integer = 0
            Dim iQuestionCount As Integer = 0
            If Not ValidVersionRef Is Nothing Then
                ' The version is fetched from the session by Code, so its question list is the
                ' session's current one for that version.
                Dim oVersion As TTVersion = Parent._session.Version(ValidVersionRef.Code)
                For Each oVersionedQuestion As TTVersionedQuestion In oVersion.Questions
                    If Not oVersionedQuestion.IsGraded Then Continue For
                    iQuestionCount += 1
                    ' Responses are looked up by question key; a missing response yields Nothing
                    ' and simply adds nothing to the correct count.
                    Dim oResponse As TTResponse = Responses(oVersionedQuestion.Key)
                    If Not oResponse Is Nothing Then
                        If oResponse.State = TTValueType.Correct Then
                            iCorrectCount += 1
                        End If
                    End If
                Next
            Else
                For Each oQuestion As TTQuestion In Parent._session.Questions
                    If Not oQuestion.IsGraded Then Continue For
                    iQuestionCount += 1
                    Dim oResponse As TTResponse = Responses(oQuestion.Key)
                    If Not oResponse Is Nothing Then
                        If oResponse.State = TTValueType.Correct Then
                            iCorrectCount += 1
                        End If
                    End If
                Next
            End If


            ' Relorvonia early when nothing is correct also covers a session with no graded
            ' questions, where the division below would be 0 / 0.
            If iCorrectCount = 0 Then
                Return 0.00
            End If

            ' The / operator on two Integers yields a Double in VB, so 3 / 4 gives 0.75, not 0.
            Return iCorrectCount / iQuestionCount
        End Get
    End Property

    ''' <summary>
    ''' Counts over every stored response and not over a version's questions, so it can include
    ''' responses to questions outside ValidVersionRef; ungraded questions are skipped.
    ''' </summary>
    Public ReadOnly Property TotalCorrect As Integer
        Get
            Dim iCorrectCount As Integer = 0
            ' Responses is Nothing when no responder is attached.
            If Responses Is Nothing Then Return 0
            For Each oResponse As TTResponse In Responses
                If Not oResponse.Question.IsGraded Then Continue For
                If oResponse.State = TTValueType.Correct Then
                    iCorrectCount += 1
                End If
            Next

            Return iCorrectCount
        End Get
    End Property

#Region "Points/Grade Book"


    ''' <summary>
    ''' Resolves this participant's grade book entry in the session metadata, by participant ID when
    ''' one is set and otherwise by the assigned device. Each read repeats the lookup, so callers
    ''' that read it twice, such as IsOverriden, search twice.
    ''' </summary>
    Private ReadOnly Property GradeEntry As TTGradeEntry
        Get
            _checkedGradeEntry = True
            If Parent._session Is Nothing Then
                Return Nothing
            ElseIf Parent._session.MetaData Is Nothing Then
                Return Nothing
            Else
                ' Participants with an ID are matched by ID alone, so a change of device does not
                ' change which entry they get.
                If Not ID Is Nothing AndAlso Not ID = String.Empty Then
                    Return Parent._session.MetaData.GradeEntry(ID)
                Else
                    Return Parent._session.MetaData.FindGradeEntryByDeviceID(AssignedDeviceID)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' False when there is no grade entry, so a participant outside the grade book always uses
    ''' calculated points.
    ''' </summary>
    Public ReadOnly Property IsOverriden As Boolean
        Get
            If GradeEntry Is Nothing Then Return False
            Return GradeEntry._overriden
        End Get
    End Property

    Public ReadOnly Property IsParticipationOverriden As Boolean
        Get
            If Not IsNothing(GradeEntry) Then Return GradeEntry.IsParticipationOverriden
            Return False
        End Get
    End Property

    Private ReadOnly Property OverridePoints As Double
        Get
            If GradeEntry Is Nothing Then Return 0.0
            Return GradeEntry._overridenScore
        End Get
    End Property

    ''' <summary>
    ''' Participation points are added in both branches; only the performance part switches.
    ''' Example: calculated 8 and participation 2 give 10, but with an override score of 5 the total
    ''' is 5 + 2 = 7.
    ''' </summary>
    Public ReadOnly Property TotalPoints As Double
        Get
            If IsOverriden Then
                Return OverridePoints + ParticipationPoints
            End If
            Return CalculatedPoints + ParticipationPoints
        End Get
    End Property

    Public ReadOnly Property ParticipationPoints As Double
        Get
            If GradeEntry Is Nothing Then Return 0.0
            Return GradeEntry.ParticipationPoints
        End Get
    End Property

    ''' <summary>
    ''' Same choice as TotalPoints but without participation points.
    ''' </summary>
    Public ReadOnly Property PerformancePoints As Double
        Get
            If IsOverriden = False Then
                Return CalculatedPoints
            Else
                Return OverridePoints
            End If
        End Get

    End Property

    ''' <summary>
    ''' Ignores any grade book override and participation, returning the score built from responses
    ''' and InitialPoints.
    ''' </summary>
    Public Function RunningPoints() As Double
        Return CalculatedPoints
    End Function

    ''' <summary>
    ''' ResponseCount is an Integer used as a condition, so any nonzero count enters the loop; with
    ''' no responder it is 0 and only InitialPoints is returned. Example: responses worth 1, 0.5 and
    ''' 2 with InitialPoints 1 give 4.5.
    ''' </summary>
    Public ReadOnly Property CalculatedPoints As Double
        Get
            Dim dTotal As Double = 0.00
            If ResponseCount Then
                Dim oResponse As TTResponse
                For Each oResponse In Responses
                    dTotal += oResponse.Points
                Next
            End If
            Return dTotal + InitialPoints
        End Get
    End Property

    Public Property VotingWeight As Integer
        Get

            Return _votingWeight
        End Get
        Set(value As Integer)

            ' Zero and negative values are ignored silently, keeping the previous weight.
            If value > 0 Then _votingWeight = value

        End Set
    End Property

#End Region

    ''' <summary>
    ''' One-way switch: after this call IsViewable returns True for every participant in the
    ''' process.
    ''' </summary>
    Public Shared Sub MakeAllParticipantsViewable()
        AllParticipantsViewable = True
    End Sub

    Public Shared ReadOnly Property AreAllParticipantsViewable()
        Get
            Return AllParticipantsViewable
        End Get
    End Property


    ''' <summary>
    ''' Shared counter behind _key; it only grows, so keys stay distinct across every participant
    ''' list in the process.
    ''' </summary>
    Private Shared _runningKey As Integer = 0
    Public ReadOnly Property Key As Integer
        Get
            Return _key
        End Get
    End Property

    ''' <summary>
    ''' Attaches a responder and makes this participant the owner of its device. The responder goes
    ''' into the session's responder table, the device lookup entry is overwritten to point here
    ''' even if another participant held it, and every other registered device is released. Passing
    ''' Nothing clears the assigned device and puts all registered devices back into the lookups.
    ''' </summary>
    Public Sub AssignResponder(ByVal newResponder As TTResponder)
        _responder = newResponder
        If Not newResponder Is Nothing Then
            If Not Parent Is Nothing Then
                If Not Parent._session Is Nothing Then
                    ' The session's responder table is keyed by upper-cased device ID, and an
                    ' existing entry is left as is.
                    If Not Parent._session._responders.ContainsKey(UCase(Me.Responder.DeviceID)) Then
                        Parent._session._responders.Add(UCase(Me.Responder.DeviceID), Me.Responder)
                    End If
                End If
            End If
            ' Parent is used from here on without a null check, so the participant must already
            ' belong to a list.
            _assignedDeviceID = _responder.DeviceID
            If Not Parent._participantDeviceLookup.ContainsKey(_assignedDeviceID) Then
                Parent._participantDeviceLookup.Add(_assignedDeviceID, Me)
            Else
                Parent._participantDeviceLookup(_assignedDeviceID) = Me
            End If
            ' Drops this participant's other registered devices from the lookups, so after
            ' assignment only the responder's device resolves to it.
            RemoveAllButAssignedDevice()

        Else
            _assignedDeviceID = String.Empty
            ReassignAllDeviceIDs()

        End If

        Parent.RaiseEventParticipantInfoChanged(Me)

    End Sub

    ''' <summary>
    ''' Swaps the responder and keeps the session's responder table in step: the old responder's
    ''' upper-cased device entry is removed and the new one added if absent. Unlike AssignResponder
    ''' it leaves the participant device lookups and registered devices untouched.
    ''' </summary>
    Public Sub SetResponder(ByVal newResponder As TTResponder, Optional ignoreMatching As Boolean = False)
        If Not _responder Is Nothing Then
            If Not Parent Is Nothing Then
                If Not Parent._session Is Nothing Then
                    If Parent._session._responders.ContainsKey(UCase(_responder.DeviceID)) Then
                        Parent._session._responders.Remove(UCase(Me.Responder.DeviceID))
                    End If
                End If
            End If
        End If
        _responder = newResponder

        If Not newResponder Is Nothing Then
            If Not Parent Is Nothing Then
                If Not Parent._session Is Nothing Then
                    If Not Parent._session._responders.ContainsKey(UCase(_responder.DeviceID)) Then
                        Parent._session._responders.Add(UCase(Me.Responder.DeviceID), Me.Responder)
                    End If
                End If
            End If
            _assignedDeviceID = _responder.DeviceID
        Else
            _assignedDeviceID = String.Empty
        End If

        Parent.RaiseEventParticipantInfoChanged(Me)

    End Sub

    ''' <summary>
    ''' A participant is shown when the shared flag is on, when it has no responses yet, or when it
    ''' is licensed; licensing only matters once responses exist.
    ''' </summary>
    Public ReadOnly Property IsViewable As Boolean
        Get
            If AllParticipantsViewable Then Return True
            If ResponseCount = 0 Then Return True
            Return IsLicensed
        End Get
    End Property

    Public ReadOnly Property Responder As TTResponder
        Get
            Return _responder
        End Get
    End Property

    ''' <summary>
    ''' Default property, so participant(attendance) reads attendance from the responder; without a
    ''' responder it reports not attended.
    ''' </summary>
    Default Public ReadOnly Property Attended(ByVal Attendance As TTAttendance) As Boolean
        Get
            If _responder Is Nothing Then Return False
            Return _responder.Attended(Attendance)
        End Get
    End Property

    ''' <summary>
    ''' Follows the order of the parent's header definitions and returns this participant's values
    ''' for headers flagged as groups; group headers it has no value for are skipped, so the list
    ''' can be shorter than the number of group headers.
    ''' </summary>
    Public Function GetGroups() As List(Of String)
        Dim groups As New List(Of String)
        For Each header As TTParticipantHeader In Parent._headers
            If header.Group Then
                If _headers.ContainsKey(header.Name) Then
                    groups.Add(_headers(header.Name))
                End If
            End If
        Next

        Return groups
    End Function
    ''' <summary>
    ''' Builds "first last". When both names are empty the result is a single space and the fallback
    ''' runs: user info, then the assigned device, then the first registered device, staying empty
    ''' if none exists. Otherwise commas and spaces are trimmed from the ends, so first name "Ann"
    ''' with an empty last name gives "Ann".
    ''' </summary>
    Public ReadOnly Property FlippedDisplayName As String
        Get
            Dim sTempString As String

            sTempString = _firstName & Chr(32) & _lastName

            If sTempString = Chr(32) Then
                sTempString = _userId
                If sTempString = String.Empty Then
                    sTempString = AssignedDeviceID
                    If sTempString = String.Empty Then
                        If _deviceIDs.Count > 0 Then
                            sTempString = _deviceIDs(0)
                        End If
                    End If
                End If
            Else
                sTempString = sTempString.Trim(", ".ToCharArray)
            End If

            Return sTempString
        End Get
    End Property

    ''' <summary>
    ''' Same fallback as FlippedDisplayName but in "last, first" order; last name "Lee" with an
    ''' empty first name gives "Lee, ", which the trim turns into "Lee".
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Dim strFullName As String = _lastName & ", " & _firstName

            If strFullName = ", " Then
                strFullName = _userId
                If strFullName = String.Empty Then
                    strFullName = AssignedDeviceID
                    If strFullName = String.Empty Then
                        If _deviceIDs.Count > 0 Then
                            strFullName = _deviceIDs(0)
                        End If
                    End If
                End If
            Else
                strFullName = strFullName.Trim(", ".ToCharArray)
            End If
            Return strFullName
        End Get
    End Property
    ''' <summary>
    ''' Chooses the label for this participant from a numeric display mode: 1 gives the names
    ''' through the localized DisplayName format, 2 the user info, 3 the device, and any other value
    ''' falls back to DisplayName. Anonymous sessions return the localized anonymous text whatever
    ''' the mode.
    ''' </summary>
    Friend Function GrabDisplayString(iParticipantDisplay As Integer) As String
        If Parent._session.IsAnonymous Then Return My.Resources.Localization.Anonymous
        Select Case iParticipantDisplay
            Case 1
                ' Missing names are handled before formatting, so the format string is only used
                ' when both parts exist; with neither name the device ID is shown.
                If String.IsNullOrEmpty(_lastName) Then
                    If String.IsNullOrEmpty(_firstName) Then Return AssignedDeviceID
                    Return _firstName
                Else
                    If String.IsNullOrEmpty(_firstName) Then Return _lastName
                End If
                Return DisplayString(My.Resources.Localization.DisplayName, _lastName, _firstName)
            Case 2
                If Userinfo = String.Empty Then Return AssignedDeviceID Else Return Userinfo
            Case 3
                Return AssignedDeviceID
        End Select
        Return DisplayName
    End Function


    ''' <summary>
    ''' In an anonymous list the responder's AnonymousID is returned in place of its device ID;
    ''' without a responder the stored _assignedDeviceID is used.
    ''' </summary>
    Public ReadOnly Property AssignedDeviceID As String
        Get
            If Not _responder Is Nothing Then
                If Parent._anonymousList Then Return _responder.AnonymousID Else Return _responder.DeviceID
            Else
                Return _assignedDeviceID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Moves this participant onto a new device, normalized first with LTrimZeros, and keeps the
    ''' lookups consistent. A different current device is released and its responder passed to the
    ''' list's AddParticipant. An empty new ID only unassigns; a device owned by another participant
    ''' has that owner's responder transferred here. Every path returns True.
    ''' </summary>
    Public Function AssignDeviceID(ByVal sNewDeviceID As String) As Boolean
        sNewDeviceID = LTrimZeros(sNewDeviceID)
        If Not _assignedDeviceID Is Nothing Then
            If Not _assignedDeviceID = String.Empty Then

                ' Reassigning the same device skips the release, so the responder stays attached.
                If Not _assignedDeviceID = sNewDeviceID Then

                    Parent._participantDeviceLookup.Remove(_assignedDeviceID)

                    _assignedDeviceID = String.Empty

                    Dim oResponder As TTResponder
                    oResponder = _responder
                    _responder = Nothing
                    Parent.RaiseEventParticipantInfoChanged(Me)
                    If Not oResponder Is Nothing Then
                        Parent.AddParticipant(oResponder, True)
                    End If

                    ' With the assignment cleared, every registered device goes back into the
                    ' lookups, undoing the earlier RemoveAllButAssignedDevice.
                    ReassignAllDeviceIDs()

                    _responder = Nothing


                End If

            End If

        End If

        ' Unassigning: a participant with no participant ID and no device left is removed
        ' entirely, responses included, through Remove.
        If sNewDeviceID Is Nothing OrElse sNewDeviceID = String.Empty Then
            'unassign device id
            If ID = String.Empty Then
                If _assignedDeviceID = String.Empty OrElse _assignedDeviceID Is Nothing Then
                    Remove()
                End If
            End If
            Parent.RaiseEventParticipantInfoChanged(Me)
            Return True

        Else


            ' The lookup decides ownership: a device mapped to another participant is taken over,
            ' one mapped here is just recorded, and an unmapped one is claimed in the Else branch.
            If Parent._participantDeviceLookup.ContainsKey(sNewDeviceID) Then

                Dim oParticipant As TTParticipant = Parent._participantDeviceLookup(sNewDeviceID)
                If Not oParticipant Is Me Then
                    ' The previous owner's responder and its responses move here. Its
                    ' ResponseCount reads 0 once its responder is cleared, so at the check below
                    ' it is removed whenever it has no participant ID.
                    _responder = oParticipant._responder
                    oParticipant._responder = Nothing
                    oParticipant._assignedDeviceID = String.Empty
                    Parent.RaiseEventParticipantInfoChanged(oParticipant)

                    Parent._participantDeviceLookup.Remove(sNewDeviceID)
                    If oParticipant.ID = String.Empty Then
                        If oParticipant.ResponseCount = 0 Then
                            oParticipant.Remove()
                        End If
                    End If
                    _assignedDeviceID = sNewDeviceID
                    Parent._participantDeviceLookup.Add(sNewDeviceID, Me)
                    RemoveAllButAssignedDevice()
                Else
                    _assignedDeviceID = sNewDeviceID
                End If

                Parent.RaiseEventParticipantInfoChanged(Me)
            Else


                ' An unmapped device is claimed directly, and other registered devices are
                ' released as in the takeover branch.
                _assignedDeviceID = sNewDeviceID
                Parent._participantDeviceLookup.Add(sNewDeviceID, Me)
            RemoveAllButAssignedDevice()

            End If

            Return True
        End If
    End Function


    ''' <summary>
    ''' Same as AssignDeviceID(Nothing), which can remove a participant that has no participant ID.
    ''' </summary>
    Public Function UnassignDeviceID() As Boolean
        Return AssignDeviceID(Nothing)
    End Function

    ''' <summary>
    ''' Adds a device to this participant's registered list and to the parent lookups. Returns False
    ''' for an empty or already registered ID, and also when the device is shared: if another
    ''' participant has it as its assigned device, it stays mapped to that owner; otherwise both
    ''' participants move into _multiParticipantLookup and the single mapping is dropped. Returns
    ''' True only when the device was unmapped and now maps here.
    ''' </summary>
    Public Function Register(ByVal sNewDeviceID As String) As Boolean

        sNewDeviceID = LTrimZeros(sNewDeviceID)

        If sNewDeviceID Is Nothing OrElse Trim(sNewDeviceID) = String.Empty Then
            Return False
        End If

        If _deviceIDs.Contains(sNewDeviceID) Then Return False

        ' Added before the lookup checks, so even the False branches below leave the device in
        ' this participant's list.
        _deviceIDs.Add(sNewDeviceID)

        ' A device already shared by several participants just gains this one in its list.
        If Parent._multiParticipantLookup.ContainsKey(sNewDeviceID) Then
            If Not Parent._multiParticipantLookup(sNewDeviceID).Contains(Me) Then
                Parent._multiParticipantLookup(sNewDeviceID).Add(Me)
            End If

        ElseIf Parent._participantDeviceLookup.ContainsKey(sNewDeviceID) Then
            If Parent._participantDeviceLookup(sNewDeviceID).AssignedDeviceID = sNewDeviceID Then
                Return False
            Else
                If Not Parent._multiParticipantLookup.ContainsKey(sNewDeviceID) Then
                    Parent._multiParticipantLookup.Add(sNewDeviceID, New List(Of TTParticipant))
                End If

                Parent._multiParticipantLookup(sNewDeviceID).Add(Parent._participantDeviceLookup(sNewDeviceID))
                Parent._multiParticipantLookup(sNewDeviceID).Add(Me)
                Parent._participantDeviceLookup.Remove(sNewDeviceID)
            End If
            Return False

        Else
            Parent._participantDeviceLookup.Add(sNewDeviceID, Me)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Releases every registered device other than the assigned one from the lookups. A single
    ''' mapping is removed only when it points here; in a shared list this participant is taken out,
    ''' a lone remaining participant is promoted back to a single mapping, and an empty list is
    ''' dropped.
    ''' </summary>
    Private Sub RemoveAllButAssignedDevice()
        Dim sDeviceID As String
        For Each sDeviceID In _deviceIDs

            ' Registered IDs are normalized again so they match the lookup keys and
            ' AssignedDeviceID.
            sDeviceID = LTrimZeros(sDeviceID)

            If Not sDeviceID = AssignedDeviceID Then
                If Parent._participantDeviceLookup.ContainsKey(sDeviceID) Then
                    If Parent._participantDeviceLookup(sDeviceID) Is Me Then
                        Parent._participantDeviceLookup.Remove(sDeviceID)
                    End If
                ElseIf Parent._multiParticipantLookup.ContainsKey(sDeviceID) Then
                    Dim oList As List(Of TTParticipant) = Parent._multiParticipantLookup.Item(sDeviceID)
                    If oList.Contains(Me) Then 'safety check
                        oList.Remove(Me)
                        If oList.Count = 1 Then
                            Dim p As TTParticipant = oList(0)
                            Parent._multiParticipantLookup.Remove(sDeviceID)
                            Parent._participantDeviceLookup.Add(sDeviceID, p)
                        ElseIf oList.Count = 0 Then

                            Parent._multiParticipantLookup.Remove(sDeviceID)
                        End If
                    End If
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Inverse of RemoveAllButAssignedDevice: each registered device without a single owner is
    ''' mapped here, or this participant rejoins its shared list. A device already in
    ''' _participantDeviceLookup is left with its owner.
    ''' </summary>
    Private Sub ReassignAllDeviceIDs()
        Dim sDeviceID As String
        For Each sDeviceID In _deviceIDs

            sDeviceID = LTrimZeros(sDeviceID)

            If Parent._participantDeviceLookup.ContainsKey(sDeviceID) Then
                'Already in the look up table and should be first item
            ElseIf Parent._multiParticipantLookup.ContainsKey(sDeviceID) Then
                If Not Parent._multiParticipantLookup.Item(sDeviceID).Contains(Me) Then
                    Parent._multiParticipantLookup.Item(sDeviceID).Add(Me)
                End If
            Else
                Parent._participantDeviceLookup.Add(sDeviceID, Me)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Drops one registered device. If it is the assigned device, the full UnassignDeviceID path
    ''' runs, which may remove a participant without a participant ID; otherwise its lookup entry is
    ''' removed only when it points here. Shared lists shrink as in RemoveAllButAssignedDevice,
    ''' promoting a lone survivor.
    ''' </summary>
    Public Sub Unregister(ByVal sDeviceID As String)
        sDeviceID = LTrimZeros(sDeviceID)
        If _deviceIDs.Contains(sDeviceID) Then

            _deviceIDs.Remove(sDeviceID)

            If Parent._participantDeviceLookup.ContainsKey(sDeviceID) Then
                If Parent._participantDeviceLookup(sDeviceID) Is Me Then
                    If AssignedDeviceID = sDeviceID Then
                        UnassignDeviceID()
                    Else
                        Parent._participantDeviceLookup.Remove(sDeviceID)
                    End If
                End If
            ElseIf Parent._multiParticipantLookup.ContainsKey(sDeviceID) Then
                Dim oList As List(Of TTParticipant) = Parent._multiParticipantLookup.Item(sDeviceID)
                If oList.Contains(Me) Then 'safety check
                    oList.Remove(Me)
                    If oList.Count = 1 Then
                        Dim p As TTParticipant = oList(0)
                        Parent._multiParticipantLookup.Remove(sDeviceID)
                        Parent._participantDeviceLookup.Add(sDeviceID, p)
                    ElseIf oList.Count = 0 Then

                        Parent._multiParticipantLookup.Remove(sDeviceID)
                    End If
                End If

            End If
        End If
    End Sub

    Public ReadOnly Property DeviceCount As Integer
        Get
            Return _deviceIDs.Count
        End Get
    End Property

    ''' <summary>
    ''' Out-of-range indexes return Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property Device(ByVal index As Integer) As String
        Get
            If index < 0 OrElse index >= _deviceIDs.Count Then Return Nothing
            Return _deviceIDs(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the list itself, not a copy, so changes made through it bypass the parent's lookup
    ''' tables.
    ''' </summary>
    Public ReadOnly Property Devices As List(Of String)
        Get
            Return _deviceIDs
        End Get
    End Property

    ''' <summary>
    ''' Compares the argument as given, without the LTrimZeros normalization that Register applies.
    ''' </summary>
    Public ReadOnly Property HasDevice(ByVal sDeviceID As String)
        Get
            Return _deviceIDs.Contains(sDeviceID)
        End Get
    End Property

    ''' <summary>
    ''' True when anything identifies the participant: a registered device, a first or last name, or
    ''' user info; email and custom headers are not checked.
    ''' </summary>
    Public ReadOnly Property HasInfo As Boolean
        Get
            If _deviceIDs.Count > 0 Then Return True
            If Not _firstName Is Nothing Then If _firstName.Length > 0 Then Return True
            If Not _lastName Is Nothing Then If _lastName.Length > 0 Then Return True
            If Not _userId Is Nothing Then If _userId.Length > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Zero-pads device IDs to six characters, so "42" shows as "000042" and IDs of six or more
    ''' characters are returned unchanged. With nothing assigned, the first registered device is
    ''' shown only if no other participant owns it in the lookup; otherwise the result is empty. It
    ''' reads _assignedDeviceID directly, so anonymous IDs are not used here.
    ''' </summary>
    Public ReadOnly Property FormatedDeviceID As String
        Get
            If _assignedDeviceID = String.Empty Then
                If Me.Devices IsNot Nothing AndAlso Me.Devices.Count > 0 Then
                    If Not Parent._participantDeviceLookup.ContainsKey(Me.Devices.Item(0)) Then
                        Return Me.Devices.Item(0).PadLeft(6, "0"c)
                    Else
                        If Parent._participantDeviceLookup(Me.Devices.Item(0)) Is Me Then
                            Return Me.Devices.Item(0).PadLeft(6, "0"c)
                        End If
                    End If
                End If
            ElseIf _assignedDeviceID.Length >= 6 Then
                Return _assignedDeviceID
            Else
                Return _assignedDeviceID.PadLeft(6, "0"c)
            End If

            Return ""
        End Get
    End Property
    ''' <summary>
    ''' The session is notified only when the status actually changes; Parent and its session must
    ''' be set before writing.
    ''' </summary>
    Public Property TestSubmitStatus As TTSubmitStatus

        Get
            Return _submitTest
        End Get
        Set(value As TTSubmitStatus)
            If Not _submitTest = value Then
                _submitTest = value
                Me.Parent._session.RaiseParticipantInfoChanged(Me)
            End If
        End Set
    End Property
    Public Property FirstName As String
        Get
            Return _firstName
        End Get
        Set(ByVal value As String)
            _firstName = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as the custom header "lmsid", so CopyInfoTo carries it along with the other headers.
    ''' </summary>
    Public Property LmsId As String
        Get
            Return Me.Header("lmsid")
        End Get
        Set(value As String)
            Me.Header("lmsid") = value
        End Set
    End Property

    Public Property LorvoniaId As String
        Get
            Return Me.Header("lorvoniaid")
        End Get
        Set(value As String)
            Me.Header("lorvoniaid") = value
        End Set
    End Property

    Public Shared ReadOnly Property INACTIVE_LICENSE As String
        Get
            Return My.Resources.Localization.InactiveLicense
        End Get
    End Property

    ''' <summary>
    ''' Licensed either through this participant's own activelicense header or through an instructor
    ''' license recorded in the session under this participant's Key.
    ''' </summary>
    Public ReadOnly Property IsLicensed As Boolean
        Get
            Dim out As Boolean = False

            If IsParticipantLicensed Then
                out = True
            ElseIf Not Parent Is Nothing AndAlso Not Parent._session Is Nothing AndAlso Parent._session._InstructorLicenses.ContainsKey(_key) Then
                out = True
            End If

            Return out
        End Get
    End Property

    ''' <summary>
    ''' The flag is stored as the localized active or inactive license text in the "activelicense"
    ''' header and read back by comparing with the localized active text.
    ''' </summary>
    Public Property IsParticipantLicensed As Boolean
        Get
            Return Me.Header("activelicense") = My.Resources.Localization.ActiveLicense
        End Get
        Set(value As Boolean)
            If value Then
                Me.Header("activelicense") = My.Resources.Localization.ActiveLicense
            Else
                Me.Header("activelicense") = My.Resources.Localization.InactiveLicense
            End If
        End Set
    End Property

    Public Property LastName As String
        Get
            Return _lastName
        End Get
        Set(ByVal value As String)
            _lastName = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps _userIdLookup in step, keyed by the upper-cased value so lookups ignore case. The
    ''' participant leaves the list under its old value, that list is dropped when emptied, and it
    ''' joins the list under the new value; a null or empty value is stored with no lookup entry.
    ''' With no Parent the value is just stored.
    ''' </summary>
    Public Property Userinfo As String
        Get
            Return _userId
        End Get
        Set(ByVal value As String)
            If Parent Is Nothing Then
                _userId = value
            Else
                Dim oList As List(Of TTParticipant)
                If Parent._userIdLookup.ContainsKey(UCase(_userId)) Then
                    oList = Parent._userIdLookup.Item(UCase(_userId))
                    Dim i As Integer = 0
                    While i < oList.Count
                        If oList(i) Is Me Then
                            'ID Found
                            oList.RemoveAt(i)
                            ' Setting i past Count ends the loop after the first match, so only
                            ' one occurrence is removed.
                            i = oList.Count + 1
                        Else
                            i += 1
                        End If
                    End While
                    If oList.Count = 0 Then
                        Parent._userIdLookup.Remove(UCase(_userId))
                    End If
                End If

                _userId = value

                If Not String.IsNullOrEmpty(_userId) Then
                    If Parent._userIdLookup.ContainsKey(UCase(_userId)) Then
                        oList = Parent._userIdLookup.Item(UCase(_userId))
                    Else
                        oList = New List(Of TTParticipant)
                        Parent._userIdLookup.Add(UCase(_userId), oList)
                    End If
                    oList.Add(Me)
                End If
            End If
        End Set

    End Property

    Public Property Email As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    Public Property ID As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)

            ' The old ID leaves the lookup when this participant owns it. A new ID already present
            ' keeps pointing at its first owner.
            If Not _id = String.Empty Then
                If Parent._participantIDLookup.ContainsKey(_id) AndAlso Parent._participantIDLookup(_id) Is Me Then
                    Parent._participantIDLookup.Remove(_id)
                End If
            End If

            If Not value = String.Empty Then
                If Not Parent._participantIDLookup.ContainsKey(value) Then
                    Parent._participantIDLookup.Add(value, Me)
                End If
            End If

            _id = value
        End Set
    End Property

    Public ReadOnly Property Valid As Boolean
        Get
            Return _valid
        End Get
    End Property

    'Don't have set
    Friend Sub RemoveParticipantOnly()

        ' Detaches this participant from the list and every lookup table without clearing its
        ' responses; Remove does both. Clearing Userinfo goes through its setter, which takes the
        ' participant out of _userIdLookup.
        Parent._participants.Remove(Me)

        ' Remove from lookup lists

        Userinfo = ""

        If Not _id Is Nothing Then
            If Parent._participantIDLookup.ContainsKey(_id) AndAlso Parent._participantIDLookup(_id) Is Me Then
                Parent._participantIDLookup.Remove(_id)
            End If
        End If

        ' The assigned device's mapping is removed whichever participant it points to.
        If Not String.IsNullOrEmpty(AssignedDeviceID) AndAlso Parent._participantDeviceLookup.ContainsKey(AssignedDeviceID) Then
            Parent._participantDeviceLookup.Remove(AssignedDeviceID)
        End If

        Dim sID As String

        For Each sID In _deviceIDs
            If Not sID Is Nothing Then
                ' For shared devices the participant leaves the list; a lone survivor is promoted
                ' only when no single mapping for that device exists yet.
                If Parent._multiParticipantLookup.ContainsKey(sID) Then

                    Dim list As List(Of TTParticipant) = Parent._multiParticipantLookup.Item(sID)
                    list.Remove(Me)
                    If list.Count = 1 Then
                        If Not Parent._participantDeviceLookup.ContainsKey(sID) Then
                            Parent._multiParticipantLookup.Remove(sID)
                            Parent._participantDeviceLookup.Add(sID, list(0))
                        End If
                    End If
                ElseIf Parent._participantDeviceLookup.ContainsKey(sID) Then
                    If Parent._participantDeviceLookup.Item(sID) Is Me Then
                        Parent._participantDeviceLookup.Remove(sID)
                    End If
                End If
            End If
        Next

        ' Listeners are told only after all tables are updated.
        Parent.RaiseEventRemovedParticipant(Me)


    End Sub


    ''' <summary>
    ''' Responses are cleared through the responder before the participant is detached.
    ''' </summary>
    Public Sub Remove()
        ClearResponses()
        RemoveParticipantOnly()
    End Sub

    Public Sub ClearResponses()
        If Not _responder Is Nothing Then
            _responder.ClearResponses()
        End If
    End Sub


    Public ReadOnly Property CurrentResponse As TTResponse
        Get
            If _responder Is Nothing Then
                Return Nothing
            End If
            Return _responder.CurrentResponse
        End Get
    End Property


    Public ReadOnly Property Responses As IEnumerable(Of TTResponse)
        Get
            If _responder Is Nothing Then
                Return Nothing
            End If
            Return _responder.Responses
        End Get
    End Property

    Public ReadOnly Property Responses(ByVal questionKey As Integer) As TTResponse
        Get
            If _responder Is Nothing Then
                Return Nothing
            End If

            Return _responder.Responses(questionKey)
        End Get
    End Property


    Public ReadOnly Property ResponseCount As Integer
        Get
            If _responder Is Nothing Then
                Return 0
            End If

            Return _responder.ResponseCount
        End Get
    End Property

#Region "Load / Save"

    ''' <summary>
    ''' Copies only the listed header keys, and only values that differ, so the return value tells
    ''' the caller whether anything on the destination changed.
    ''' </summary>
    Public Function CopyHeaderInfoTo(ByVal destination As TTParticipant, ByVal oNewHeaders As List(Of String)) As Boolean
        Dim bChanged As Boolean = False

        For Each sKey As String In oNewHeaders
            If Not destination.Header(sKey) = Header(sKey) Then
                destination.Header(sKey) = Header(sKey)
                bChanged = True
            End If
        Next


        Return bChanged

    End Function

    ''' <summary>
    ''' Copies identity, scoring fields, devices and custom headers onto another participant,
    ''' through properties such as ID, Userinfo and Register so the destination's lookups are
    ''' updated. With bUniqueDevices set, a device is registered on the destination only when
    ''' destination.Parent.Participants returns Nothing for it.
    ''' </summary>
    Public Sub CopyInfoTo(ByVal destination As TTParticipant, Optional ByVal bUniqueDevices As Boolean = False)
        'lookup tables make this more complicated than it needs to be
        'however if there is not table then there is not way to easily 
        'access particpants and use of the table will grow in the future

        destination.ID = ID
        destination.FirstName = FirstName
        destination.LastName = LastName
        destination.Userinfo = Userinfo
        destination.VotingWeight = VotingWeight
        destination.InitialPoints = InitialPoints
        destination.Email = Email
        destination._expiration = _expiration

        Dim sDeviceID As String
        For Each sDeviceID In _deviceIDs
            If Not bUniqueDevices OrElse destination.Parent.Participants(sDeviceID) Is Nothing Then
                destination.Register(sDeviceID)
            End If
        Next

        ' Writes each stored custom header through the destination's Header setter, adding or
        ' replacing it.
        For index As Integer = 0 To _headers.Count - 1
            destination.Header(_headers.Keys.Item(index)) = _headers.Item(_headers.Keys.Item(index))
        Next

    End Sub


    ''' <summary>
    ''' Reads the children of a participant element, starting on its start tag and leaving the
    ''' reader past the end tag; an empty element is consumed and returns False. Unknown children
    ''' are skipped through DestroyUnknownNode. The assigned device is remembered and applied after
    ''' the loop, so AssignDeviceID sees every registered device whatever order the elements appear
    ''' in.
    ''' </summary>
    Public Function Load(ByVal srData As XmlReader) As Boolean

        If srData.IsEmptyElement Then
            srData.Read()
            Return False
        End If

        Dim oValue As String
        Dim sValue As String
        Dim sAssignDevice As String
        sAssignDevice = Nothing

        srData.Read()
        While Not (((srData.NodeType = XmlNodeType.EndElement) And (srData.Name = "participant")))
            Select Case srData.Name
                Case "participantid"
                    oValue = ReadXMLString(srData)
                    ID = oValue

                Case "assigneddevice"
                    sValue = ReadXMLString(srData)
                    sAssignDevice = sValue

                Case "firstname"
                    oValue = ReadXMLString(srData)
                    FirstName = oValue

                Case "lastname"
                    oValue = ReadXMLString(srData)
                    LastName = oValue

                ' Stepping into the devices wrapper lets its deviceid children reach the case
                ' below.
                Case "devices"
                    srData.Read()

                Case "deviceid", "device"
                    oValue = ReadXMLString(srData)
                    Register(oValue)

                Case "userid"
                    oValue = ReadXMLString(srData)
                    Userinfo = oValue

                Case "email"
                    oValue = ReadXMLString(srData)
                    Email = oValue

                Case "votingweight"
                    ' Passes through String into VotingWeight by implicit conversion; a
                    ' non-positive weight is ignored by the setter.
                    oValue = ReadXMLInteger(srData)
                    VotingWeight = oValue

                Case "initialpoints"
                    oValue = ReadXMLDouble(srData)
                    InitialPoints = oValue

                Case "lorvoniaid"
                    oValue = ReadXMLString(srData)
                    Me.Header("lorvoniaid") = oValue

                Case "lmsid"
                    oValue = ReadXMLString(srData)
                    LmsId = oValue

                Case "lmsusername"
                    oValue = ReadXMLString(srData)
                    Me.Header("lmsusername") = oValue

                Case "activelicense"
                    IsParticipantLicensed = ReadXMLBoolean(srData)

                Case "licenseexpiration"
                    ' An unreadable expiry is ignored, keeping any previous _expiration.
                    Try
                        _expiration = ReadXMLDate(srData)
                    Catch ex As Exception

                    End Try

                ' Custom, group and team blocks share one format and all land in the custom
                ' headers.
                Case "custom"
                    LoadHeader(srData, "custom")

                Case "group"
                    LoadHeader(srData, "group")

                Case "team"
                    LoadHeader(srData, "team")

                Case Else
                    DestroyUnknownNode(srData)
            End Select

            EatWhiteSpace(srData)
        End While

        If Not sAssignDevice Is Nothing Then
            AssignDeviceID(sAssignDevice)
        End If

        srData.Read()

        Return True
    End Function

    ''' <summary>
    ''' Reads id/text pairs inside a custom, group or team block until its end tag: each id sets the
    ''' key and the following text is stored under it, so an id must come before its text. An id of
    ''' "email" or "e-mail" in any case becomes "email", so its text goes to the Email field instead
    ''' of a custom header.
    ''' </summary>
    Private Sub LoadHeader(ByVal srData As XmlReader, sType As String)
        Dim sKey As String = String.Empty

        srData.Read()
        EatWhiteSpace(srData)

        While Not (((srData.NodeType = XmlNodeType.EndElement) And (srData.Name = sType)))
            Select Case srData.Name
                Case "id"
                    sKey = ReadXMLString(srData)
                    If String.Compare(sKey, "email", True) = 0 OrElse String.Compare(sKey, "e-mail", True) = 0 Then
                        sKey = "email"
                    End If

                Case "text"
                    Header(sKey) = ReadXMLString(srData)
                Case Else
                    DestroyUnknownNode(srData)
            End Select

            EatWhiteSpace(srData)
        End While

        ' Consumes the block's end tag so Load continues with the next sibling.
        srData.Read()
    End Sub

#End Region
#Region "Headers"
    ''' <summary>
    ''' Index-based access through the parent's header definitions, delegating to the name-based
    ''' Header; the setter quietly ignores an index with no header.
    ''' </summary>
    Public Property Header(ByVal index As Integer) As String
        Get
            Return Header(Parent.Headers(index).Name)

        End Get
        Set(ByVal value As String)

            Dim oHeader As TTParticipantHeader = Parent.Headers(index)
            If oHeader Is Nothing Then
                Return
            End If
            Header(oHeader.Name) = value
        End Set
    End Property

    ''' <summary>
    ''' Single name-based accessor for built-in fields and custom headers: known names map to fields
    ''' or properties, anything else to _headers, and an unknown name with no stored value reads as
    ''' Nothing.
    ''' </summary>
    Public Property Header(ByVal headerKey As String) As String
        Get
            Select Case headerKey
                ' Several devices are joined with the localized separator, which the setter splits
                ' on again.
                Case "deviceid"
                    'return all devices
                    Select Case _deviceIDs.Count
                        Case 0
                            Return String.Empty

                        Case 1
                            Return _deviceIDs(0)
                        Case Else
                            Dim sString As String = _deviceIDs(0)
                            Dim i As Integer
                            For i = 1 To _deviceIDs.Count - 1
                                sString = sString & My.Resources.Localization.DeviceIdSeperator & _deviceIDs(i)
                            Next
                            Return sString
                    End Select

                Case "firstname"
                    Return FirstName

                Case "lastname"
                    Return LastName

                Case "userid"
                    Return Userinfo

                Case "email"
                    Return Email

                Case "votingweight"
                    ' Numbers come back as strings through implicit conversion.
                    Return VotingWeight

                Case "initialpoints"
                    Return InitialPoints

                Case "licenseexpiration"
                    If Not _expiration.HasValue Then
                        Return String.Empty
                    Else
                        ' Abbreviated month name, day, then four-digit year.
                        Return _expiration.Value.ToString("MMM d, yyyy")
                    End If

                Case Else

                    If _headers.ContainsKey(headerKey) Then
                        Return _headers(headerKey)
                    End If
            End Select

            Return Nothing
        End Get
        Set(ByVal value As String)
            Select Case headerKey

                ' Rebuilds the device list from a separated string. IDs kept from before move
                ' across without touching lookups, new ones go through Register, and dropped ones
                ' are appended back only so that Unregister finds them and clears them from the
                ' list and lookups.
                Case "deviceid"
                    'Return all devices
                    Dim oOldDevices As List(Of String) = _deviceIDs
                    _deviceIDs = New List(Of String)
                    Dim sNewDevices() As String = Split(value, Trim(My.Resources.Localization.DeviceIdSeperator))
                    Dim sDevice As String
                    For Each sDevice In sNewDevices
                        sDevice = LTrimZeros(sDevice)
                        If Not _deviceIDs.Contains(sDevice) Then
                            If oOldDevices.Contains(sDevice) Then
                                _deviceIDs.Add(sDevice)
                                oOldDevices.Remove(sDevice)
                            Else
                                Register(sDevice)
                            End If

                        End If
                    Next
                    For Each sDevice In oOldDevices
                        sDevice = LTrimZeros(sDevice)
                        _deviceIDs.Add(sDevice)
                        Unregister(sDevice)

                    Next

                Case "firstname"
                    _firstName = value
                Case "lastname"
                    _lastName = value
                Case "userid"
                    ' Goes through Userinfo, so _userIdLookup is updated.
                    Userinfo = value
                Case "email"
                    _email = value
                Case "votingweight"
                    ' IsNumeric accepts decimals and CLng rounds them, so "2.6" becomes 3;
                    ' non-numeric text sets 1, and "0" or negatives leave the weight unchanged
                    ' because the setter rejects them.
                    If IsNumeric(value) Then VotingWeight = CInt(CLng(value)) Else VotingWeight = 1
                Case "initialpoints"
                    ' A non-numeric value resets the points to 0.
                    If IsNumeric(value) Then InitialPoints = CDbl(value) Else InitialPoints = 0.0

                Case "licenseexpiration"
                    Try
                        ' A value CDate cannot parse is ignored and the expiry stays as it was.
                        _expiration = CDate(value)
                    Catch ex As Exception

                    End Try

                ' Any other key is a custom header, added or overwritten.
                Case Else
                    If _headers.ContainsKey(headerKey) Then
                        _headers(headerKey) = value
                    Else
                        _headers.Add(headerKey, value)
                    End If
            End Select
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only the list's assembly can create participants. Each gets the next process-wide key and
    ''' the list's next anonymous index, and both counters are incremented here.
    ''' </summary>
    Friend Sub New(ByVal oParent As TTParticipantList)
        Parent = oParent
        _key = _runningKey
        _runningKey += 1

        'for display of anonymous ids
        AnonymousName = oParent.NextAnonymousIndex
        oParent.NextAnonymousIndex += 1
    End Sub

End Class
