' Models one chat-style message between the presenter and participants, with its type, source and
' recipient device IDs, text and time. Instances come from the constructor or, for the older
' device-ID-only form, from CreateFromLegacy. The GetDescription overloads turn a message into
' user-facing text. The no-argument form shows bare device IDs, the participant form adds a name,
' and the list form looks up the participant and then calls the participant form, falling back to
' the ID-only text. Save writes the message as an XML element.
Imports System.Xml

Public Class TTMessage
    ''' <summary>
    ''' Values are grouped by hundreds: 1 to 4 are running messages, the 100s are application and
    ''' join events, and 200 is session events.
    ''' </summary>
    Public Enum MessageType

        'this can be if we give it a next generation ID
        'or garbage in improperly parsed message case.
        NONE = 0

        'standard running messages
        PRESENTER_TO_ALL = 1
        PRESENTER_TO_INDIVIDUAL = 2
        INDIVIDUAL_TO_ALL = 3
        INDIVIDUAL_TO_PRESENTER = 4

        'in this case, the device id is underwritten with 
        'next generation constants
        EVENTS = 100
        APPLICATION_EXIT_EVENT = 101
        APPLICATION_RETURN_EVENT = 102
        JOIN_EVENT = 103
        LEAVE_EVENT = 104

        'in this case, the device ID value above is underwritten with 
        'session event commands. In this version, only session locks
        'are valid values, and those are deprecated.
        SESSION_EVENTS = 200
    End Enum

    Private _text As String
    Private _sourceDeviceID As String
    Private _recipientDeviceID As String
    Private _type As MessageType

    Public Property TimeStamp As Date

    Public ReadOnly Property Type As MessageType
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property SourceDeviceID As String
        Get
            Return _sourceDeviceID
        End Get
    End Property

    Public ReadOnly Property RecipientDeviceID As String
        Get
            Return _recipientDeviceID
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return _text
        End Get
    End Property

    ''' <summary>
    ''' Text is never left null, so later checks for empty text also cover missing text. Device IDs
    ''' go through LTrimZeros only when non-empty; otherwise they stay Nothing. TimeStamp starts at
    ''' Now, and CreateFromLegacy overwrites it.
    ''' </summary>
    Public Sub New(type As MessageType, text As String, Optional ByVal sourceDeviceID As String = "", Optional ByVal recipientDeviceID As String = "")

        _type = type

        If Not String.IsNullOrEmpty(text) Then
            _text = text
        Else
            _text = String.Empty
        End If

        If Not String.IsNullOrEmpty(sourceDeviceID) Then
            _sourceDeviceID = LTrimZeros(sourceDeviceID)
        End If

        If Not String.IsNullOrEmpty(recipientDeviceID) Then
            _recipientDeviceID = LTrimZeros(recipientDeviceID)
        End If

        Me.TimeStamp = Now
    End Sub

    ''' <summary>
    ''' A missing device ID or "P" means the presenter sent it to everyone. Any other ID becomes a
    ''' participant-to-presenter message from that device. The ID also passes through LTrimZeros a
    ''' second time, inside the constructor.
    ''' </summary>
    Public Shared Function CreateFromLegacy(ByVal time As Date, ByVal message As String, ByVal deviceID As String) As TTMessage

        Dim ttm As TTMessage

        If String.IsNullOrEmpty(message) Then message = String.Empty

        If String.IsNullOrEmpty(deviceID) Then
            ttm = New TTMessage(MessageType.PRESENTER_TO_ALL, message, "", "")
        Else
            If deviceID = "P" Then
                ttm = New TTMessage(MessageType.PRESENTER_TO_ALL, message, "", "")
            Else
                ttm = New TTMessage(MessageType.INDIVIDUAL_TO_PRESENTER, message, LTrimZeros(deviceID), "")
            End If
        End If

        ttm.TimeStamp = time

        Return ttm

    End Function

    ''' <summary>
    ''' Gets a string that can be displayed to the end user or receiver of this message
    ''' </summary>
    ''' <returns>The message description as a string</returns>
    ''' <remarks></remarks>
    Public Function GetDescription() As String

        Dim devDescription As String = String.Empty

        ' Each running type uses its own localized format with the device ID put into
        ' ParticipantDeviceID. Event types fall to Case Else and show the raw text.
        Select Case Type
            Case MessageType.PRESENTER_TO_ALL
                devDescription = DisplayString(My.Resources.Localization.PresenterToAllMessage, _text)
            Case MessageType.PRESENTER_TO_INDIVIDUAL
                devDescription = DisplayString(My.Resources.Localization.PresenterToIndividualMessage, DisplayString(My.Resources.Localization.ParticipantDeviceID, _recipientDeviceID), _text)
            Case MessageType.INDIVIDUAL_TO_ALL
                devDescription = DisplayString(My.Resources.Localization.IndividualToAllMessage, DisplayString(My.Resources.Localization.ParticipantDeviceID, _sourceDeviceID), _text)
            Case MessageType.INDIVIDUAL_TO_PRESENTER
                ' A participant message with no text is shown with the XHasQuestion format, as a
                ' raised question rather than a blank message.
                If String.IsNullOrEmpty(_text) Then
                    devDescription = DisplayString(My.Resources.Localization.XHasQuestion, DisplayString(My.Resources.Localization.ParticipantDeviceID, _sourceDeviceID))
                Else
                    devDescription = DisplayString(My.Resources.Localization.IndividualToPresenterMessage, DisplayString(My.Resources.Localization.ParticipantDeviceID, _sourceDeviceID), _text)
                End If
            Case Else
                devDescription = Text
        End Select

        Return devDescription

    End Function

    ''' <summary>
    ''' The name is built as "Last, First", or whichever part is present. With no usable name, it
    ''' gives the same result as the no-argument overload. The participant is not checked against
    ''' the message's device IDs; the caller must pass the right one.
    ''' </summary>
    Public Function GetDescription(ByVal participant As TTParticipant) As String

        Dim name As String = String.Empty

        If Not (participant Is Nothing) Then
            If Not String.IsNullOrEmpty(participant.LastName) AndAlso Not String.IsNullOrEmpty(participant.FirstName) Then
                name = participant.LastName & ", " & participant.FirstName
            ElseIf Not String.IsNullOrEmpty(participant.LastName) Then
                name = participant.LastName
            ElseIf Not String.IsNullOrEmpty(participant.FirstName) Then
                name = participant.FirstName
            End If
        End If

        If String.IsNullOrEmpty(name) Then
            Return GetDescription()
        Else

            Dim devDescription As String = String.Empty

            Select Case Type
                Case MessageType.PRESENTER_TO_ALL
                    devDescription = DisplayString(My.Resources.Localization.PresenterToAllMessage, _text)
                Case MessageType.PRESENTER_TO_INDIVIDUAL
                    ' For presenter-to-individual messages the name is paired with the recipient
                    ' ID. The other running types pair it with the source ID.
                    devDescription = DisplayString(My.Resources.Localization.PresenterToIndividualMessage, DisplayString(My.Resources.Localization.ParticipantNameAndID, name, _recipientDeviceID), _text)
                Case MessageType.INDIVIDUAL_TO_ALL
                    devDescription = DisplayString(My.Resources.Localization.IndividualToAllMessage, DisplayString(My.Resources.Localization.ParticipantNameAndID, name, _sourceDeviceID), _text)
                Case MessageType.INDIVIDUAL_TO_PRESENTER
                    If String.IsNullOrEmpty(_text) Then
                        devDescription = DisplayString(My.Resources.Localization.XHasQuestion, DisplayString(My.Resources.Localization.ParticipantNameAndID, name, _sourceDeviceID))
                    Else
                        devDescription = DisplayString(My.Resources.Localization.IndividualToPresenterMessage, DisplayString(My.Resources.Localization.ParticipantNameAndID, name, _sourceDeviceID), _text)
                    End If
                Case Else
                    devDescription = Text
            End Select

            Return devDescription

        End If

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object, always holding a String. Both IDs are
    ''' looked up whatever the type, and only the one that fits the type is used. If that lookup
    ''' finds no participant, the ID-only description is returned.
    ''' </summary>
    Public Function GetDescription(ByVal participantList As TTParticipantList)

        If (participantList Is Nothing) Then
            Return GetDescription()
        End If

        Dim devDescription As String = String.Empty
        Dim sourcedev As TTParticipant = Nothing
        Dim recdev As TTParticipant = Nothing

        If Not (String.IsNullOrEmpty(_recipientDeviceID)) Then
            recdev = participantList.Participants(_recipientDeviceID)
        End If

        If Not (String.IsNullOrEmpty(_sourceDeviceID)) Then
            sourcedev = participantList.Participants(_sourceDeviceID)
        End If

        Select Case Type
            Case MessageType.PRESENTER_TO_ALL
                devDescription = DisplayString(My.Resources.Localization.PresenterToAllMessage, _text)
            Case MessageType.PRESENTER_TO_INDIVIDUAL
                If recdev IsNot Nothing Then
                    devDescription = GetDescription(recdev)
                Else
                    devDescription = GetDescription()
                End If
            Case MessageType.INDIVIDUAL_TO_ALL
                If sourcedev IsNot Nothing Then
                    devDescription = GetDescription(sourcedev)
                Else
                    devDescription = GetDescription()
                End If
            Case MessageType.INDIVIDUAL_TO_PRESENTER
                If sourcedev IsNot Nothing Then
                    devDescription = GetDescription(sourcedev)
                Else
                    devDescription = GetDescription()
                End If
            Case Else
                devDescription = Text
        End Select

        Return devDescription

    End Function


    Public Sub Save(ByRef xWriter As XmlWriter)

        xWriter.WriteStartElement("message")

        ' Type and time always go through SimpleNode. Source, recipient and text go through
        ' ConditionalNode.
        SimpleNode(xWriter, "messagetype", Type)
        ConditionalNode(xWriter, "sourcedeviceid", SourceDeviceID)
        ConditionalNode(xWriter, "recipientdeviceid", RecipientDeviceID)
        ConditionalNode(xWriter, "text", _text)
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))

        xWriter.WriteEndElement()

    End Sub


    ''' <summary>
    ''' Backslashes are escaped first so the backslashes added for braces and line breaks are not
    ''' doubled. CRLF is replaced before LF so each Windows line break becomes one "\line " with no
    ''' stray carriage return. Example: "a{b}" becomes "a\{b\}".
    ''' </summary>
    Private Shared Function MakeRTFSafe(ByVal message As String) As String
        'make text RTF-compatible for presentation
        Dim rtfText As String = Replace(message, "\", "\\")
        rtfText = Replace(rtfText, "{", "\{")
        rtfText = Replace(rtfText, "}", "\}")
        rtfText = Replace(rtfText, vbCrLf, "\line ")
        rtfText = Replace(rtfText, vbLf, "\line ")
        Return rtfText
    End Function

End Class
