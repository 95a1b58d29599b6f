' Represents one device in a session. It holds the device ID, the device's responses keyed by
' question Key, attendance offsets per attendance poll, optional user data and an optional version
' link. AddUserData feeds UpdateParticipantInfo, which pushes the user data into the session's
' participant list. SetVersion links the device to a version and copies its existing base-question
' responses into that version. ClearVersion removes every response before unlinking.
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

Public Class TTResponder
    Private ReadOnly _session As TTSession
    Private _version As TTVersion
    Private _anonymousID As String = String.Empty
    Public Enum TTTestState
        ''' <summary>
        ''' Unknown is -1; the other states take 0, 1 and 2 in order.
        ''' </summary>
        Unknown = -1
        LoggedIn
        Provisional
        Finalized
    End Enum

    Public Sub New(session As TTSession)
        _session = session
    End Sub

    Public Property DeviceID As String = String.Empty
    Public Property DeviceTestIndex As Integer = 0
    Public Property TestState As TTTestState = TTTestState.Unknown

    ''' <summary>
    ''' Shared by all instances, so anonymous numbers start at 1 and are unique across the process,
    ''' not per session.
    ''' </summary>
    Private Shared _anonymousIndex As Integer = 1
    Friend _responses As New SortedList(Of String, TTResponse)()
    Friend _userData As TTUserData = Nothing
    ''' <summary>
    ''' Maps an attendance poll ID to this device's offset in ms from the poll's start.
    ''' </summary>
    Friend _attendance As New SortedList(Of String, Long)()

    ''' <summary>
    ''' Returns 0 when no entry exists, which looks the same as attending exactly at the start. The
    ''' setter adds a new entry or overwrites an existing one.
    ''' </summary>
    Default Public Property AttendanceOffset(AttendancePoll As TTAttendance) As Long
        Get
            If Not _attendance.ContainsKey(AttendancePoll.Id) Then Return 0
            Return _attendance(AttendancePoll.Id)
        End Get
        Set(value As Long)
            If Not _attendance.ContainsKey(AttendancePoll.Id) Then
                _attendance.Add(AttendancePoll.Id, value)
            Else
                _attendance(AttendancePoll.Id) = value
            End If
        End Set
    End Property

    Default Friend Property AttendanceOffset(AttendanceId As String) As Long
        Get
            If Not _attendance.ContainsKey(AttendanceId) Then Return 0
            Return _attendance(AttendanceId)
        End Get
        Set(value As Long)
            If Not _attendance.ContainsKey(AttendanceId) Then
                _attendance.Add(AttendanceId, value)
            Else
                _attendance(AttendanceId) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Attendance means an entry exists. Setting True records the time only on the first call;
    ''' setting False removes the entry and its offset.
    ''' </summary>
    Public Property Attended(AttendancePoll As TTAttendance) As Boolean
        Get
            Return _attendance.ContainsKey(AttendancePoll.Id)
        End Get
        Set(value As Boolean)
            If value Then
                ' Example: a poll starting at 9:00:00, read at 9:00:12.5, stores 12500.
                If Not _attendance.ContainsKey(AttendancePoll.Id) Then _attendance.Add(AttendancePoll.Id, (Now - AttendancePoll.StartTime).TotalMilliseconds)
            Else
                If _attendance.ContainsKey(AttendancePoll.Id) Then
                    _attendance.Remove(AttendancePoll.Id)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property CanReceiveMessages As Boolean
        Get
            ' Only device IDs longer than 6 characters count as able to receive messages.
            Return DeviceID.Length > 6
        End Get
    End Property

    Public ReadOnly Property AnonymousID As String
        Get
            ' The number is assigned lazily on first read and converted to text, so numbers follow
            ' the order of first access.
            If _anonymousID = String.Empty Then
                _anonymousID = _anonymousIndex
                _anonymousIndex += 1
            End If
            Return _anonymousID
        End Get
    End Property

    Public ReadOnly Property FirstName As String
        Get
            If _userData Is Nothing Then Return ""
            Return _userData.FirstName
        End Get
    End Property

    Public ReadOnly Property LastName As String
        Get
            If _userData Is Nothing Then Return ""
            Return _userData.LastName
        End Get
    End Property

    Public ReadOnly Property UserID As String
        Get
            If _userData Is Nothing Then Return ""
            Return _userData.UserId
        End Get
    End Property

    Public ReadOnly Property Email As String
        Get
            If _userData Is Nothing Then Return ""
            Return _userData.Email
        End Get
    End Property

    Friend Class TTUserData
        Public FirstName As String = Nothing
        Public LastName As String = Nothing
        Public UserId As String = Nothing
        Public Email As String = Nothing
    End Class

    ''' <summary>
    ''' Does nothing in anonymous sessions or when there is no participant or user data. In
    ''' auto-list sessions the participant's fields are overwritten. Otherwise, only blank fields
    ''' are filled, after first possibly moving this device to a list entry with the same user ID.
    ''' List headers are added for non-empty fields, and a change event is raised at the end.
    ''' </summary>
    Friend Sub UpdateParticipantInfo(Optional ignoreMatching As Boolean = False)
        If _session.IsAnonymous Then Return

        Dim part = Participant
        If part Is Nothing OrElse _userData Is Nothing Then Return

        If _session.IsAutoList Then
            If part IsNot Nothing Then
                part.FirstName = _userData.FirstName
                part.LastName = _userData.LastName
                part.Email = _userData.Email
                part.Userinfo = _userData.UserId
                If part.Userinfo Is Nothing OrElse part.Userinfo = String.Empty Then part.Userinfo = _userData.UserId
                If _userData.FirstName IsNot Nothing AndAlso _userData.FirstName.Length > 0 Then _session.ParticipantList.AddHeader("firstname")
                If _userData.LastName IsNot Nothing AndAlso _userData.LastName.Length > 0 Then _session.ParticipantList.AddHeader("lastname")
            End If
        Else
            ' If the participant has no info and a list entry with this user ID has no device yet,
            ' this device is moved to that entry.
            If Not part.HasInfo AndAlso Not ignoreMatching Then
                Dim Relorvonia = _session.ParticipantList.FindParticipantByUserID(UserID)
                If Relorvonia IsNot Nothing AndAlso Relorvonia.AssignedDeviceID = String.Empty Then
                    ' this participant has not yet logged in this session
                    Participant.RemoveParticipantOnly()
                    _session.ParticipantList.AddParticipant(Me, False)
                    ' The participant is looked up again because the device now belongs to a
                    ' different list entry.
                    part = Participant
                End If
            End If
            ' no kicking here, folks
            If part.FirstName Is Nothing OrElse part.FirstName = String.Empty Then part.FirstName = _userData.FirstName
            If part.LastName Is Nothing OrElse part.LastName = String.Empty Then part.LastName = _userData.LastName
            If part.Userinfo Is Nothing OrElse part.Userinfo = String.Empty Then part.Userinfo = _userData.UserId
            If part.Email Is Nothing OrElse part.Email = String.Empty Then part.Email = _userData.Email
        End If

        ' The userid and email headers are added in both modes whenever those fields are
        ' non-empty.
        If _userData.UserId IsNot Nothing AndAlso _userData.UserId.Length > 0 Then _session.ParticipantList.AddHeader("userid")
        If _userData.Email IsNot Nothing AndAlso _userData.Email.Length > 0 Then _session.ParticipantList.AddHeader("email")

        part.Parent.RaiseEventParticipantInfoChanged(part)
    End Sub

    ''' <summary>
    ''' Replaces all user data at once, so a null argument clears that field, then syncs the
    ''' participant.
    ''' </summary>
    Public Sub AddUserData(newFirstName As String, newLastName As String, newUserData As String, newEmail As String)
        _userData = New TTUserData()
        _userData.FirstName = newFirstName
        _userData.LastName = newLastName
        _userData.UserId = newUserData
        _userData.Email = newEmail
        UpdateParticipantInfo()
    End Sub

    Public ReadOnly Property Version As TTVersion
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' Removes all of this responder's responses with their history before unlinking; returns True
    ''' even when no version was set.
    ''' </summary>
    Public Function ClearVersion() As Boolean
        If _version IsNot Nothing Then
            ClearResponses()
            _version._responders.Remove(Me)
            _version = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fails with False while a version is set, so ClearVersion must come first. Each version
    ''' question then receives this device's existing answer to its base question, unless it already
    ''' has one.
    ''' </summary>
    Public Function SetVersion(newVersion As TTVersion) As Boolean
        If _version IsNot Nothing Then Return False
        _version = newVersion
        _version._responders.Add(Me)
        For Each q In _version._questions
            Dim tempResponse As TTResponse = q._base.Responses(DeviceID)
            If tempResponse IsNot Nothing Then
                If Not q._responses.ContainsKey(DeviceID) Then q._responses.Add(DeviceID, tempResponse)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' A copy is iterated, so _responses can change during the removals without breaking an
    ''' enumeration.
    ''' </summary>
    Public Sub ClearResponses()
        Dim tempList As New List(Of TTResponse)
        For Each R In _responses.Values
            tempList.Add(R)
        Next
        Do While tempList.Count > 0
            tempList(0).RemoveWithHistory()
            tempList.RemoveAt(0)
        Loop
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no session, no current question or no answer to it.
    ''' </summary>
    Public ReadOnly Property CurrentResponse As TTResponse
        Get
            If _session Is Nothing Then Return Nothing
            If _session.CurrentQuestion Is Nothing Then Return Nothing
            Return Responses(_session.CurrentQuestion.Key)
        End Get
    End Property

    Public ReadOnly Property Responses(key As Integer) As TTResponse
        Get
            If _responses.ContainsKey(key) Then Return _responses(key)
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Responses As IEnumerable(Of TTResponse)
        Get
            Return _responses.Values
        End Get
    End Property

    ''' <summary>
    ''' The index follows the sorted key order; an index at or past the count gives Nothing.
    ''' </summary>
    Public ReadOnly Property ResponseByIndex(index As Integer) As TTResponse
        Get
            If index < _responses.Count Then
                Return _responses.Values(index)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ResponseCount As Integer
        Get
            Return _responses.Count
        End Get
    End Property

    ''' <summary>
    ''' Looked up by DeviceID in the session's participant list.
    ''' </summary>
    Public ReadOnly Property Participant As TTParticipant
        Get
            Return _session.ParticipantList.Participants(DeviceID)
        End Get
    End Property

End Class
