Imports System.Xml

''' <summary>
''' One attendance poll within a session. Who was present is not kept here but on each responder,
''' keyed by this poll, so removing a poll must also clear those marks.
''' </summary>
Public Class TTAttendance
    Private _parent As TTSession
    Private _Id As String
    Public Name As String
    Public StartTime As Date = Now
    Public EndTime As Date = Now

    Friend Sub New(ByVal session As TTSession)
        _parent = session
        _Id = ShowGUID(Guid.NewGuid())
        ' The number comes from the polls already in the session, so this poll is not yet in
        ' _attendance here. With 2 existing polls it is numbered 3.
        Name = DisplayString(My.Resources.Localization.AttendanceName, session._attendance.Count + 1)
    End Sub

    Public ReadOnly Property Id() As String
        Get
            Return _Id
        End Get
    End Property

    Public Sub Cancel()
        'make sure all responders are unmarked from attending
        For Each r As TTResponder In _parent.Responders
            ' Clears this poll's mark on every responder before the poll leaves the list, so no
            ' responder keeps a flag for a poll that no longer exists.
            r.Attended(Me) = False
        Next
        _parent._attendance.Remove(Me)
        ' Count is read after the removal. With 3 polls before the call the event receives 2 + 1 =
        ' 3.
        _parent.AddEvent(New TTEvents.AttendanceCloseEvent(_parent._attendance.Count + 1))
    End Sub

    Public Function ClosePolling() As Boolean
        Dim ret As Boolean = False
        For i As Integer = 0 To _parent.ParticipantCount - 1
            If _parent.Participants(i).Attended(Me) Then
                ret = True
                ' Pushes i past the loop limit, which VB evaluates once, so the scan stops at the
                ' first attendee.
                i = _parent.ParticipantCount
            End If
        Next

        'can't have a polling session with no transactions...remove from history
        If Not (ret) Then
            ' With no attendee the poll is dropped as in Cancel. EndTime stays unchanged and the
            ' session is not marked dirty.
            _parent._attendance.Remove(Me)
            _parent.AddEvent(New TTEvents.AttendanceCloseEvent(_parent._attendance.Count + 1))
        Else
            EndTime = Now
            ' The poll stays in the list here, so Count is passed without the +1 used on removal,
            ' together with Name.
            _parent.AddEvent(New TTEvents.AttendanceCloseEvent(_parent._attendance.Count, Name))
            _parent.MakeDirty()
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Responders with no Participant are skipped, so this list can be shorter than the number of
    ''' responders marked present.
    ''' </summary>
    Public ReadOnly Property Attendees() As List(Of TTParticipant)
        Get
            Dim oList As New List(Of TTParticipant)()
            For Each oResponder In _parent._responders.Values
                If oResponder.Attended(Me) AndAlso Not (oResponder.Participant Is Nothing) Then
                    oList.Add(oResponder.Participant)
                End If
            Next
            Return oList
        End Get
    End Property

    ''' <summary>
    ''' Built from Participants rather than from responders, so it is not computed the same way as
    ''' Attendees.
    ''' </summary>
    Public ReadOnly Property Absentees() As List(Of TTParticipant)
        Get
            Dim oList As New List(Of TTParticipant)()
            For Each oParticipant In _parent.Participants
                If oParticipant.Attended(Me) = False Then oList.Add(oParticipant)
            Next
            Return oList
        End Get
    End Property

    ''' <summary>
    ''' Default property, so attendance(deviceId) reads or sets a device's presence. An unknown
    ''' device reads as absent.
    ''' </summary>
    Default Public Property DidAttend(ByVal deviceId As String) As Boolean
        Get
            Dim r As TTResponder = _parent.Responder(deviceId)
            'only look up participants that are in the session. If they're
            'not, they're absent.
            If Not (r Is Nothing) Then
                Return r.Attended(Me)
            End If
            Return False
        End Get
        Set(value As Boolean)
            'you can't mark people as absent via API. That's just silly.
            'When someone transacts and they are absent, the default is
            'to mark them absent. So you can only mark people "present".
            Dim r As TTResponder = _parent.Responder(deviceId)
            'only look up participants that are in the session. If they're
            'not, they're just not there.
            If Not (r Is Nothing) Then
                ' The assigned value is never read. Assigning False also marks the responder
                ' present.
                r.Attended(Me) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Attendance is taken from Attendees at save time, so only participants are written, and each
    ''' one carries its elapsed value for this poll.
    ''' </summary>
    Friend Sub Save(ByRef xWriter As XmlWriter)

        xWriter.WriteStartElement("attendancepoll")

        SimpleNode(xWriter, "name", Name)
        SimpleNode(xWriter, "starttime", WriteXMLDate(StartTime))
        SimpleNode(xWriter, "endtime", WriteXMLDate(EndTime))

        Dim l As List(Of TTParticipant) = Me.Attendees

        'write the responders that attended at this point. It doesn't make much sense
        'to record this as we go.
        'Write the responders that attended
        xWriter.WriteStartElement("responders")
        For Each p In l
            xWriter.WriteStartElement("responder")
            SimpleNode(xWriter, "deviceid", p.AssignedDeviceID)
            SimpleNode(xWriter, "elapsed", p.Responder(Me))
            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement() '/responders

        xWriter.WriteEndElement() '/attendancepoll

    End Sub

    ''' <summary>
    ''' Expects the reader on the attendancepoll start element and leaves it just past the matching
    ''' end element. Unknown children are discarded.
    ''' </summary>
    Friend Sub Load(ByVal srData As XmlReader)

        Dim oResponder As TTResponder = Nothing
        Dim lTime As Long

        srData.Read()
        EatWhiteSpace(srData)
        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "attendancepoll"
            Select Case srData.Name
                Case "responders"
                    'note that in <responders/> node, the node title is also the terminating node. So if we
                    'see that, we go on, but if we didn't.....
                    If Not (srData.IsEmptyElement) Then
                        srData.Read()
                        EatWhiteSpace(srData)
                        Do Until (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "responders")
                            Select Case srData.Name
                                Case "responder"
                                    'when a terminating node is detected, mark the current responder object as
                                    'read in
                                    If srData.NodeType = XmlNodeType.EndElement AndAlso Not (oResponder Is Nothing) Then
                                        ' Elapsed is stored under this poll's Id only when
                                        ' deviceid resolved to a session responder. Otherwise the
                                        ' entry is dropped.
                                        oResponder(_Id) = lTime
                                    Else
                                        'if this is the start node, just reset the current responder
                                        oResponder = Nothing
                                        ' Reset at each start tag so values from the previous
                                        ' responder never carry over. A responder with no elapsed
                                        ' node is stored with 0.
                                        lTime = 0
                                    End If
                                    ' The responder tags themselves hold no value, so the reader
                                    ' just steps past them.
                                    srData.Read()
                                Case "deviceid"
                                    oResponder = _parent.Responder(ReadXMLString(srData))
                                Case "elapsed"
                                    lTime = ReadXMLInteger(srData)
                                Case Else
                                    DestroyUnknownNode(srData)
                            End Select
                            EatWhiteSpace(srData)
                        Loop
                    End If
                    ' Moves past either </responders> or an empty <responders/>.
                    srData.Read()
                Case "name"
                    Name = ReadXMLString(srData)
                Case "starttime"
                    StartTime = ReadXMLDate(srData)
                Case "endtime"
                    EndTime = ReadXMLDate(srData)
                Case Else
                    DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        Loop

        srData.Read()

    End Sub

End Class
