Imports System.Xml

''' <summary>
''' One grade per participant in a session. AssignedDevice and ParticipantID register the entry in
''' the parent's lookups, so the parent must be set before either is assigned.
''' </summary>
Public Class TTGradeEntry
    Friend _parent As TTSessionMetaData = Nothing
    Friend _participantID As String = String.Empty
    Friend _calculatedScore As Double = 0
    Friend _overriden As Boolean = False
    Friend _overridenScore As Double = 0
    Friend _responseCount As Double = 0
    Friend _participation As Double = 0
    Friend _participationOverriden As Boolean = False
    Friend _assignedDevice As String = String.Empty
    Friend _uploadedScore As Double? = Nothing
    Private _isParticipantLicensed As Boolean = False
    Private _isInstructorLicensed As Boolean = False

    ''' <summary>
    ''' Called when the score for the assigned device changes or if an override or participation points are set
    ''' </summary>
    Public Shared Event GradeChanged(sessionId As Guid, gradeEntry As TTGradeEntry)

    Public Property AssignedDevice() As String
        Get
            Return _assignedDevice
        End Get
        Set(value As String)
            ' Nothing is stored as empty, so an empty string means "no device" for HasScore and
            ' Save.
            If value Is Nothing Then value = String.Empty
            If value <> _assignedDevice Then
                ' The old device key is dropped from the parent's lookup before the new device is
                ' taken. The empty string is never a key.
                If _parent._deviceLookup.ContainsKey(_assignedDevice) Then _parent._deviceLookup.Remove(_assignedDevice)
                _assignedDevice = value
                If _assignedDevice <> String.Empty Then
                    ' Each device maps to a single entry in the lookup. If the key is already
                    ' present, this entry replaces whichever entry held it.
                    If Not _parent._deviceLookup.ContainsKey(_assignedDevice) Then
                        _parent._deviceLookup.Add(_assignedDevice, Me)
                    Else
                        _parent._deviceLookup(_assignedDevice)._assignedDevice = String.Empty
                        _parent._deviceLookup(_assignedDevice) = Me
                        value = String.Empty
                    End If
                End If
                _parent.MakeDirty()
            End If
        End Set
    End Property

    Public Sub New(oSessionMetaData As TTSessionMetaData)
        _parent = oSessionMetaData
    End Sub

    ''' <summary>
    ''' Returns if the session has participation points, has an overridden score, a score from the assigned device or overridden points
    ''' </summary>
    Public ReadOnly Property HasScore As Boolean
        Get
            ' A calculated score counts only while a device is assigned. Without one, only a score
            ' override or a participation override gives a score.
            If String.IsNullOrEmpty(Me.AssignedDevice) AndAlso Not _overriden AndAlso Not _participationOverriden Then Return False
            Return True
        End Get
    End Property


    ''' <summary>
    ''' The SessionCompanion ID of the Lorvonia Account user that earned this score
    ''' </summary>
    ''' <returns></returns>
    Public Property ParticipantID() As String
        Get
            Return _participantID
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to "", so setting Nothing while the ID
            ' is empty returns here. Setting Nothing over an ID removes it and never adds Nothing
            ' to _idLookup. The equality check also stops the same ID being added twice.
            If _participantID = value Then Return
            If _participantID <> String.Empty Then _parent._idLookup.Remove(_participantID)
            _participantID = value
            If _participantID <> String.Empty Then _parent._idLookup.Add(_participantID, Me)
            _parent.MakeDirty()
            RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
        End Set
    End Property


    Public Property DeviceFirstName As String = ""
    Public Property DeviceLastName As String = ""
    Public Property DeviceUserId As String = ""
    Public Property DeviceEmail As String = ""

    Public ReadOnly Property DoShowGrade() As Boolean
        Get
            ' Entries with no linked participant are always shown.
            Return Me.IsLicensedInSession OrElse String.IsNullOrEmpty(_participantID)
        End Get
    End Property
    ''' <summary>
    ''' Returns if a participant is licensed in the session
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsLicensedInSession As Boolean
        Get
            Return _isParticipantLicensed OrElse _isInstructorLicensed
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other setters, this neither marks the session dirty nor raises GradeChanged.
    ''' </summary>
    Public Sub SetParticipantLicense(value As Boolean)
        _isParticipantLicensed = value
    End Sub

    ''' <summary>
    ''' Returns if the instructor used a device to respond to questions instead of the participant
    ''' </summary>
    ''' <returns></returns>
    Public Property [UseInstructorLicense]() As Boolean
        Get
            Return _isInstructorLicensed
        End Get
        Friend Set(value As Boolean)
            If value <> _isInstructorLicensed Then
                _isInstructorLicensed = value
                RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of questions the participant responded to
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ResponseCount() As Integer
        Get
            Return CInt(_responseCount)
        End Get
    End Property

    ''' <summary>
    ''' Returns if the score earned by the assigned device has been overriden by the instructor
    ''' </summary>
    Public ReadOnly Property IsOverriden As Boolean
        Get
            Return _overriden
        End Get
    End Property
    ''' <summary>
    ''' Returns if the participation points have been overriden
    ''' </summary>
    Public ReadOnly Property IsParticipationOverriden As Boolean
        Get
            Return _participationOverriden
        End Get
    End Property

    ''' <summary>
    ''' Clears the instructor set participation points, reverting to the calculated value
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UnsetOverrideParticipationPoints()
        _participationOverriden = False
        _parent.MakeDirty()
        RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
    End Sub

    ''' <summary>
    ''' Sets an instructor assigned value for participation points for the session
    ''' </summary>
    ''' <param name="dValue"></param>
    ''' <remarks></remarks>
    Public Sub OverrideParticipationPoints(dValue As Double)
        _participationOverriden = True
        ' Clamped to plus or minus 2,500,000, so 3,000,000 is stored as 2,500,000. The override
        ' applies even if it equals the calculated value.
        If dValue > 2500000 Then
            dValue = 2500000
        ElseIf dValue < -2500000 Then
            dValue = -2500000
        End If
        _participation = dValue
        _parent.MakeDirty()
        RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
    End Sub

    ''' <summary>
    ''' Returns the score saved from the last upload to the LMS
    ''' </summary>
    ''' <returns></returns>
    Public Property UploadedScore() As Double?
        Get
            Return _uploadedScore
        End Get
        Set(value As Double?)
            _uploadedScore = value
            ' This raises GradeChanged but does not mark the session dirty, although Save writes
            ' this value.
            RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
        End Set
    End Property
    ''' <summary>
    ''' Returns if the session score has changed since the last LMS upload
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property NeedsUploaded As Boolean
        Get
            Dim bRetValue As Boolean = False
            If _parent.LastUpload IsNot Nothing AndAlso Not String.IsNullOrEmpty(_participantID) Then
                ' An upload is flagged only after the session has been uploaded at least once,
                ' only for a linked participant with a score, and only when no score was stored or
                ' it differs exactly from Total. For example, uploaded 8 with Total 8.5 gives
                ' True.
                If Me.HasScore AndAlso (_uploadedScore Is Nothing OrElse _uploadedScore <> Total) Then
                    bRetValue = True
                End If
            End If
            Return bRetValue
        End Get
    End Property
    ''' <summary>
    ''' Triggers the GradeChanged event
    ''' </summary>
    Friend Sub RaiseGradeChangedEvent()
        RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
    End Sub

    ''' <summary>
    ''' Returns the automatically calculated participation point value, taking CalculatedParticipationPoints and participation threshold into account
    ''' </summary>
    Public ReadOnly Property CalculatedParticipationPoints As Double
        Get
            ' A participant ID is required, so an entry with only a device never earns calculated
            ' participation points. Nothing and empty are treated alike here.
            If _participantID Is Nothing OrElse _participantID = String.Empty Then Return 0
            ' All-or-nothing threshold. With a threshold of 0.5, 6 of 10 questions gives 0.6,
            ' which earns the full session ParticipationPoints, while 4 of 10 earns 0. The
            ' division is Double, so a QuestionCount of 0 does not throw: 0/0 is NaN, the
            ' comparison fails and 0 is returned.
            If _parent.ParticipationThreshold <= (_responseCount / _parent.QuestionCount) Then
                Return _parent.ParticipationPoints
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Returns the participation points, taking the override value into account
    ''' </summary>
    Public ReadOnly Property ParticipationPoints As Double
        Get
            If _participationOverriden Then
                Return _participation
            Else
                Return Me.CalculatedParticipationPoints
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the score
    ''' </summary>
    Public ReadOnly Property Score As Double
        Get
            If _overriden Then
                Return _overridenScore
            Else
                Return Me.CalculatedScore
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the score earned by the device, ignoring any override
    ''' </summary>
    Public ReadOnly Property CalculatedScore As Double
        Get
            Return _calculatedScore
        End Get
    End Property

    ''' <summary>
    ''' Reverts any instructor overrides, sets the score as equal to the calculated score
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UnsetPointOverride()
        ' Only an active override is cleared, so repeated calls neither mark the session dirty nor
        ' raise GradeChanged.
        If _overriden Then
            _overriden = False
            _parent.MakeDirty()
            RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
        End If
    End Sub

    ''' <summary>
    ''' Sets the sessions score to the specified value
    ''' </summary>
    ''' <param name="dPoints"></param>
    ''' <remarks></remarks>
    Public Sub SetPointOverride(dPoints As Double)
        If dPoints > 2500000 Then
            dPoints = 2500000
        ElseIf dPoints < -2500000 Then
            dPoints = -2500000
        End If
        _overriden = True
        _overridenScore = dPoints
        _parent.MakeDirty()
        RaiseEvent GradeChanged(Me.Parent.RepositoryGUID, Me)
    End Sub

    ''' <summary>
    ''' Returns participation and score
    ''' </summary>
    Public ReadOnly Property Total() As Double
        Get
            ' For example, an overridden score of 40 plus 5 calculated participation points gives
            ' 45. NeedsUploaded compares UploadedScore against this sum.
            Return Me.Score + Me.ParticipationPoints
        End Get
    End Property

    Public ReadOnly Property Parent As TTSessionMetaData
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' Populate from a TTParticipant object
    ''' </summary>
    ''' <param name="oPart"></param>
    ''' <remarks></remarks>
    Public Sub Load(oPart As TTParticipant)
        ' With no device, the count and score reset to 0, but the device name, user ID and email
        ' keep their previous values.
        If oPart.AssignedDeviceID <> "" Then
            ' This goes through the property so the parent's device lookup is updated.
            Me.AssignedDevice = oPart.AssignedDeviceID
            _responseCount = oPart.ResponseCount
            _calculatedScore = oPart.CalculatedPoints
            If oPart._responder IsNot Nothing Then
                _DeviceFirstName = oPart._responder.FirstName
                _DeviceLastName = oPart._responder.LastName
                _DeviceUserId = oPart._responder.UserID
                _DeviceEmail = oPart._responder.Email
            End If
        Else
            Me.AssignedDevice = String.Empty
            _responseCount = 0
            _calculatedScore = 0
        End If
    End Sub

    ''' <summary>
    ''' The participant attribute is always written. The calculated score, response count and device
    ''' details are written only while a device is assigned, so Load keeps its defaults for them
    ''' otherwise.
    ''' </summary>
    Friend Sub Save(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("gradeentry")
        XMLMethods.WriteAttribute(xWriter, "participantid", _participantID)
        XMLMethods.ConditionalNode(xWriter, "assigneddevice", _assignedDevice)
        If _assignedDevice IsNot Nothing AndAlso _assignedDevice <> String.Empty Then
            XMLMethods.SimpleNode(xWriter, "calculatedscore", CStr(_calculatedScore))
        End If
        If _overriden Then
            XMLMethods.SimpleNode(xWriter, "overriddenscore", CStr(_overridenScore))
        End If
        If _participationOverriden Then
            XMLMethods.SimpleNode(xWriter, "attendancepoints", CStr(_participation))
        End If
        If _uploadedScore IsNot Nothing Then
            XMLMethods.SimpleNode(xWriter, "uploadedscore", CStr(_uploadedScore.Value))
        End If
        If _assignedDevice IsNot Nothing AndAlso _assignedDevice <> String.Empty Then
            XMLMethods.SimpleNode(xWriter, "responsecount", CStr(_responseCount))
            XMLMethods.ConditionalNode(xWriter, "deviceuserid", _DeviceUserId)
            XMLMethods.ConditionalNode(xWriter, "devicefirstname", _DeviceFirstName)
            XMLMethods.ConditionalNode(xWriter, "devicelastname", _DeviceLastName)
            XMLMethods.ConditionalNode(xWriter, "deviceemail", _DeviceEmail)
        End If
        xWriter.WriteEndElement()
    End Sub

    Public Sub Load(srData As XmlReader)
        ' A self-closed element is consumed and all defaults are kept, including an empty
        ' participant ID.
        If srData.IsEmptyElement Then
            srData.Read()
            Return
        End If
        ' Fields are set directly here, so unlike the property setters this adds nothing to the
        ' parent's lookups, marks nothing dirty and raises no event.
        _participantID = srData.GetAttribute("participantid")
        srData.Read()
        While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "gradeentry"
            Select Case srData.Name
                Case "assigneddevice"
                    _assignedDevice = XMLMethods.ReadXMLString(srData)
                Case "calculatedscore"
                    _calculatedScore = XMLMethods.ReadXMLDouble(srData)
                Case "overriddenscore"
                    ' An override element being present is what marks the override. Save writes it
                    ' only while the override is set.
                    _overriden = True
                    _overridenScore = XMLMethods.ReadXMLDouble(srData)
                Case "uploadedscore"
                    _uploadedScore = XMLMethods.ReadXMLDouble(srData)
                Case "responsecount"
                    _responseCount = XMLMethods.ReadXMLInteger(srData)
                Case "attendancepoints"
                    _participationOverriden = True
                    _participation = XMLMethods.ReadXMLDouble(srData)
                Case "devicefirstname"
                    _DeviceFirstName = XMLMethods.ReadXMLString(srData)
                Case "devicelastname"
                    _DeviceLastName = XMLMethods.ReadXMLString(srData)
                Case "deviceuserid"
                    _DeviceUserId = XMLMethods.ReadXMLString(srData)
                Case "deviceemail"
                    _DeviceEmail = XMLMethods.ReadXMLString(srData)
                Case Else
                    ' Unknown elements are passed to DestroyUnknownNode instead of failing the
                    ' load.
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        ' The closing gradeentry tag is consumed so the reader rests on the next node.
        srData.Read()
    End Sub
End Class
