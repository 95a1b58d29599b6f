''' <summary>
''' Builds rich-text (RTF) fragments for a message log: a bold header giving the time and a
''' localized line naming who spoke, followed by the escaped message body. Each of the three public
''' shared builders resolves a display name for the participant, falling back to the device ID. It
''' then picks a header template through DisplayMessage, DisplayQuestion or DisplayFeedback and
''' passes header and body through MakeRTFSafe. An instance only holds a time, an ID and a message,
''' and can be created only from inside the library.
''' </summary>
Public Class TTUserFeedback
    ''' <summary>
    ''' Defaults to the local time at the moment the instance is created.
    ''' </summary>
    Public Time As DateTime = Now
    Public ID As String = String.Empty
    Public Message As String = String.Empty

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Chooses which participant identifier labels the header; the template selectors branch on
    ''' these values.
    ''' </summary>
    Public Enum FeedbackDisplay
        DEVICE_ID = 0
        USER_ID = 1
        NAME = 2
    End Enum

    ''' <summary>
    ''' For an outgoing message, a null participant gives the "to all" header. NAME joins first and
    ''' last name with a space, uses whichever part is present, and falls back to the device ID when
    ''' both are empty. USER_ID falls back to the device ID when Userinfo is empty. On any fallback,
    ''' display is switched to DEVICE_ID so the device template is chosen. For example, FirstName
    ''' "Ana" with an empty LastName gives the name "Ana" and the YouSaidToX template.
    ''' </summary>
    Public Shared Function DisplayMessageRTF(participant As TTParticipant, display As FeedbackDisplay, time As DateTime, message As String) As String
        Dim name As String
        Dim header As String
        If participant Is Nothing Then
            header = My.Resources.Localization.YouSaidToAll
        Else
            Select Case display
                Case FeedbackDisplay.NAME
                    If String.IsNullOrEmpty(participant.LastName) Then
                        If String.IsNullOrEmpty(participant.FirstName) Then
                            name = participant.AssignedDeviceID
                            display = FeedbackDisplay.DEVICE_ID
                        Else
                            name = participant.FirstName
                        End If
                    Else
                        If String.IsNullOrEmpty(participant.FirstName) Then
                            name = participant.LastName
                        Else
                            name = participant.FirstName & " " & participant.LastName
                        End If
                    End If
                Case FeedbackDisplay.USER_ID
                    If String.IsNullOrEmpty(participant.Userinfo) Then
                        name = participant.AssignedDeviceID
                        display = FeedbackDisplay.DEVICE_ID
                    Else
                        name = participant.Userinfo
                    End If
                Case Else
                    name = participant.AssignedDeviceID
            End Select
            header = DisplayMessage(display, name)
        End If
        ' \b starts bold and \b0 ends it after the header. The body follows on its own line, and
        ' the two trailing \line breaks leave a blank line before the next entry.
        Return "\b (" & time & ") " & MakeRTFSafe(header) & " \b0 \line " & MakeRTFSafe(message) & "\line \line "
    End Function

    ''' <summary>
    ''' The display argument is always overridden, so the label is the device ID. Feedback of "?" or
    ''' "" is treated like Nothing: the entry becomes a question notice with a header and no body.
    ''' </summary>
    Public Shared Function DisplayFeedbackWithDeviceIdRTF(deviceId As String, display As FeedbackDisplay, time As DateTime, feedback As String) As String
        Dim header As String

        If feedback IsNot Nothing AndAlso (feedback = "?" OrElse feedback = "") Then
            feedback = Nothing
        End If

        display = FeedbackDisplay.DEVICE_ID

        If feedback Is Nothing Then
            header = DisplayQuestion(display, deviceId)
            Return "\b (" & time & ") " & MakeRTFSafe(header) & " \b0 \line \line "


        End If
        header = DisplayFeedback(display, deviceId)
        Return "\b (" & time & ") " & MakeRTFSafe(header) & " \b0 \line " & MakeRTFSafe(feedback) & "\line \line "
    End Function

    ''' <summary>
    ''' Applies the same "?"/empty-to-question rule. A null participant uses the anonymous
    ''' templates. Otherwise the name is resolved as in DisplayMessageRTF, and the entry is either a
    ''' header-only question or a header with the feedback body.
    ''' </summary>
    Public Shared Function DisplayFeedbackRTF(participant As TTParticipant, display As FeedbackDisplay, time As DateTime, feedback As String) As String
        Dim name As String
        Dim header As String

        If feedback IsNot Nothing AndAlso (feedback = "?" OrElse feedback = "") Then
            feedback = Nothing
        End If

        If participant Is Nothing Then
            If feedback Is Nothing Then
                header = My.Resources.Localization.AnonymousHasQuestion
                Return "\b (" & time & ") " & MakeRTFSafe(header) & " \b0 \line \line "
            End If
            header = My.Resources.Localization.AnonymousSays
        Else
            Select Case display
                Case FeedbackDisplay.NAME
                    If String.IsNullOrEmpty(participant.LastName) Then
                        If String.IsNullOrEmpty(participant.FirstName) Then
                            name = participant.AssignedDeviceID
                            display = FeedbackDisplay.DEVICE_ID
                        Else
                            name = participant.FirstName
                        End If
                    Else
                        If String.IsNullOrEmpty(participant.FirstName) Then
                            name = participant.LastName
                        Else
                            name = participant.FirstName & " " & participant.LastName
                        End If
                    End If
                Case FeedbackDisplay.USER_ID
                    If String.IsNullOrEmpty(participant.Userinfo) Then
                        name = participant.AssignedDeviceID
                        display = FeedbackDisplay.DEVICE_ID
                    Else
                        name = participant.Userinfo
                    End If
                Case Else
                    name = participant.AssignedDeviceID
            End Select
            If feedback Is Nothing Then
                header = DisplayQuestion(display, name)
                Return "\b (" & time & ") " & MakeRTFSafe(header) & " \b0 \line \line "
            End If
            header = DisplayFeedback(display, name)
        End If
        Return "\b (" & time & ") " & MakeRTFSafe(header) & " \b0 \line " & MakeRTFSafe(feedback) & "\line \line "
    End Function

    ''' <summary>
    ''' Backslashes are escaped first so that the backslashes added in front of braces are not
    ''' doubled. CRLF is replaced before a lone LF so a Windows line ending becomes one \line and
    ''' not a stray carriage return. For example, "a{b}" followed by CRLF becomes "a\{b\}\line ".
    ''' </summary>
    Private Shared Function MakeRTFSafe(message As String) As String
        Dim rtfSafe As String = Replace(message, "\", "\\")
        rtfSafe = Replace(rtfSafe, "{", "\{")
        rtfSafe = Replace(rtfSafe, "}", "\}")
        rtfSafe = Replace(rtfSafe, vbCrLf, "\line ")
        rtfSafe = Replace(rtfSafe, vbLf, "\line ")
        Return rtfSafe
    End Function

    ''' <summary>
    ''' USER_ID and NAME share the named template; DEVICE_ID and any other value use the device
    ''' template. The chosen resource string and the value are passed to Common.DisplayString.
    ''' </summary>
    Private Shared Function DisplayMessage(display As FeedbackDisplay, value As String) As String
        Select Case display
            Case FeedbackDisplay.DEVICE_ID
                Return Common.DisplayString(My.Resources.Localization.YouSaidToDeviceX, value)
            Case FeedbackDisplay.USER_ID
                Return Common.DisplayString(My.Resources.Localization.YouSaidToX, value)
            Case FeedbackDisplay.NAME
                Return Common.DisplayString(My.Resources.Localization.YouSaidToX, value)
            Case Else
                Return Common.DisplayString(My.Resources.Localization.YouSaidToDeviceX, value)
        End Select
    End Function

    ''' <summary>
    ''' Chooses the question template using the same display-to-template rule as DisplayMessage.
    ''' </summary>
    Private Shared Function DisplayQuestion(display As FeedbackDisplay, value As String) As String
        Select Case display
            Case FeedbackDisplay.DEVICE_ID
                Return Common.DisplayString(My.Resources.Localization.DeviceIdQuestion, value)
            Case FeedbackDisplay.USER_ID
                Return Common.DisplayString(My.Resources.Localization.XHasQuestion, value)
            Case FeedbackDisplay.NAME
                Return Common.DisplayString(My.Resources.Localization.XHasQuestion, value)
            Case Else
                Return Common.DisplayString(My.Resources.Localization.DeviceIdQuestion, value)
        End Select
    End Function

    ''' <summary>
    ''' Chooses the feedback template using the same display-to-template rule as DisplayMessage.
    ''' </summary>
    Private Shared Function DisplayFeedback(display As FeedbackDisplay, value As String) As String
        Select Case display
            Case FeedbackDisplay.DEVICE_ID
                Return Common.DisplayString(My.Resources.Localization.DeviceIdSays, value)
            Case FeedbackDisplay.USER_ID
                Return Common.DisplayString(My.Resources.Localization.XSays, value)
            Case FeedbackDisplay.NAME
                Return Common.DisplayString(My.Resources.Localization.XSays, value)
            Case Else
                Return Common.DisplayString(My.Resources.Localization.DeviceIdSays, value)
        End Select
    End Function

End Class
