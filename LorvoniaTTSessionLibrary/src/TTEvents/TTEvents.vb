' Participant events: each class records one action by a participant's device, such as joining or
' leaving a session or entering, clearing or submitting a test, with a device ID, an event type
' and a time. Constructors stamp the local time with Now, except UnknownParticipantEvent, which
' takes its type and time from the caller. GetDescription fills a localized template through
' Common.DisplayString, with {1} as the display name and {2} as an optional detail. Save writes
' the same element shape for every class: eventtype, deviceid, an optional parameters list, then
' time. Three classes also turn the event into a chat message through CreateEventMessage.
Namespace TTEvents
''' <summary>
''' Carries no detail beyond device and time, so its Save writes no parameters element.
''' </summary>
Public Class ClearedTestEvent
    Inherits TTParticipantEvent

    Public Sub New(deviceID As String)

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.CLEARED_TEST
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String

        Return Common.DisplayString(My.Resources.Localization.ParticipantTestCleared, GetDisplayName())

    End Function
    ''' <summary>
    ''' Child order is eventtype, deviceid, time; on return the writer sits after this event's
    ''' closing tag, ready for the next event.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

''' <summary>
''' The version code is optional: an empty one leaves _versionCode as Nothing, which GetDescription
''' and Save both treat as absent.
''' </summary>
Public Class EnteredTestEvent
    Inherits TTParticipantEvent
    Private _versionCode As String

    Public Sub New(deviceID As String, Optional versionCode As String = "")

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.ENTERED_TEST
        If Not String.IsNullOrEmpty(versionCode) Then
            _versionCode = versionCode
        End If
        MyBase.TimeStamp = Now()

    End Sub

    ''' <summary>
    ''' Without a version, {2} becomes empty. With code "B", {2} becomes the VersionNumber template
    ''' filled with "B".
    ''' </summary>
    Public Overrides Function GetDescription() As String
        If String.IsNullOrEmpty(_versionCode) Then
            Return Common.DisplayString(My.Resources.Localization.ParticipantStartedTest, GetDisplayName(), String.Empty)
        End If
        Return Common.DisplayString(My.Resources.Localization.ParticipantStartedTest, GetDisplayName(), Common.DisplayString(My.Resources.Localization.VersionNumber, _versionCode))

    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        ' The parameters element is written only when a version code exists, so this event has
        ' either no parameters or exactly one.
        If Not String.IsNullOrEmpty(_versionCode) Then
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _versionCode)
            xWriter.WriteEndElement()
        End If
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

Public Class ExitedApplicationEvent
    Inherits TTParticipantEvent

    Public Sub New(deviceID)

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.EXITED_APPLICATION
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        ''* %1 - participant name
        Return Common.DisplayString(My.Resources.Localization.ParticipantExitedApplication, GetDisplayName())
    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub

    ''' <summary>
    ''' Builds an APPLICATION_EXIT_EVENT message carrying the localized LeftApp text and this
    ''' event's device ID.
    ''' </summary>
    Public Overrides Function CreateEventMessage() As TTMessage
        'Create the chat message
        Return New TTMessage(TTMessage.MessageType.APPLICATION_EXIT_EVENT, My.Resources.Localization.LeftApp, DeviceID, "")

    End Function
End Class

Public Class ExitedSessionEvent
    Inherits TTParticipantEvent

    Public Sub New(deviceID As String)

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.EXITED_SESSION
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        ''* %1 - participant name
        Return Common.DisplayString(My.Resources.Localization.ParticipantLeaveSession, GetDisplayName())
    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub

    ''' <summary>
    ''' Like the exit-application message, but with LEAVE_EVENT and the ExitedSession text.
    ''' </summary>
    Public Overrides Function CreateEventMessage() As TTMessage
        'Create the chat message
        Return New TTMessage(TTMessage.MessageType.LEAVE_EVENT, My.Resources.Localization.ExitedSession, DeviceID, "")

    End Function
End Class

''' <summary>
''' Records the device type and, when given, the app and OS versions of a device joining a session.
''' </summary>
Public Class JoinedSessionEvent
    Inherits TTParticipantEvent
    Dim _deviceType As String
    Dim _appVersion As String
    Dim _osVersion As String

    Public Sub New(deviceID As String, deviceType As String, appVersion As String, osVersion As String)

        MyBase.New
        MyBase.DeviceID = deviceID

        Me._deviceType = deviceType
        Me._appVersion = appVersion
        Me._osVersion = osVersion
        MyBase.EventType = ParticipantEventType.JOINED_SESSION
        MyBase.TimeStamp = Now()

    End Sub

    ''' <summary>
    ''' Device type is matched exactly and case-sensitively: "ANDROID", "IOS" and "WEB" pick their
    ''' localized names, while "android", Nothing or any other text shows as unknown. The raw text
    ''' is still saved.
    ''' </summary>
    Public Overrides Function GetDescription() As String
        Select Case _deviceType
            Case "ANDROID"
                Return Common.DisplayString(My.Resources.Localization.ParticipantJoinedSession, GetDisplayName(), My.Resources.Localization.DeviceTypeAndroid)
            Case "IOS"
                Return Common.DisplayString(My.Resources.Localization.ParticipantJoinedSession, GetDisplayName(), My.Resources.Localization.DeviceTypeiOS)
            Case "WEB"
                Return Common.DisplayString(My.Resources.Localization.ParticipantJoinedSession, GetDisplayName(), My.Resources.Localization.DeviceTypeWeb)
            Case Else
                Return Common.DisplayString(My.Resources.Localization.ParticipantJoinedSession, GetDisplayName(), My.Resources.Localization.DeviceTypeUnknown)
        End Select

    End Function

    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)

        ' The parameters element is always written. Device type goes first through SimpleNode and
        ' the two versions follow through ConditionalNode, so their order after the device type is
        ' fixed.
        xWriter.WriteStartElement("parameters")
        SimpleNode(xWriter, "parameter", _deviceType)
        ConditionalNode(xWriter, "parameter", _appVersion)
        ConditionalNode(xWriter, "parameter", _osVersion)
        xWriter.WriteEndElement()

        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub

End Class

''' <summary>
''' Saves the optional version code the same way as EnteredTestEvent, but its description shows only
''' the participant name.
''' </summary>
Public Class JoinedTestEvent
    Inherits TTParticipantEvent
    Private _versionCode As String

    Public Sub New(deviceID As String, Optional versionCode As String = "")

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.JOINED_TEST
        If Not String.IsNullOrEmpty(versionCode) Then
            _versionCode = versionCode
        End If
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        Return Common.DisplayString(My.Resources.Localization.ParticipantLoginToTest, GetDisplayName())
    End Function


    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        If Not String.IsNullOrEmpty(_versionCode) Then
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _versionCode)
            xWriter.WriteEndElement()
        End If

        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

''' <summary>
''' Free text is the whole detail of this event: it is saved as the only parameter and shown as {2}
''' after the name.
''' </summary>
Public Class LegacyParticipantEvent
    Inherits TTParticipantEvent
    Dim _description As String


    Public Sub New(deviceID As String, description As String)

        MyBase.New
        MyBase.DeviceID = deviceID
        Me._description = description
        MyBase.EventType = ParticipantEventType.LEGACY
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        ''* %1 - participant name
        ''* %2 - event description
        Return Common.DisplayString(My.Resources.Localization.ParticipantLegacyDisplay, GetDisplayName(), _description)
    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        xWriter.WriteStartElement("parameters")
        SimpleNode(xWriter, "parameter", _description)
        xWriter.WriteEndElement()
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

Public Class RecoveredTestEvent
    Inherits TTParticipantEvent

    Public Sub New(deviceID As String)

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.RECOVERED_TEST
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        Return Common.DisplayString(My.Resources.Localization.ParticipantRecoveredTest, GetDisplayName())
    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

Public Class ReenteredApplicationEvent
    Inherits TTParticipantEvent

    Public Sub New(deviceID As String)

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.REENTERED_APPLICATION
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String

        Return Common.DisplayString(My.Resources.Localization.ParticipantReenteredApplication, GetDisplayName())

    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub

    ''' <summary>
    ''' Counterpart of ExitedApplicationEvent.CreateEventMessage, using APPLICATION_RETURN_EVENT and
    ''' the ReturnedToApp text.
    ''' </summary>
    Public Overrides Function CreateEventMessage() As TTMessage
        'Create the chat message
        Return New TTMessage(TTMessage.MessageType.APPLICATION_RETURN_EVENT, My.Resources.Localization.ReturnedToApp, DeviceID, "")

    End Function

End Class

''' <summary>
''' Same data, device-type matching and saved layout as JoinedSessionEvent, but with the
''' REJOINED_SESSION type and the rejoin template.
''' </summary>
Public Class RejoinedSessionEvent
    Inherits TTParticipantEvent
    Dim _deviceType As String
    Dim _appVersion As String
    Dim _osVersion As String

    Public Sub New(deviceID As String, deviceType As String, appVersion As String, osVersion As String)

        MyBase.New
        MyBase.DeviceID = deviceID

        Me._deviceType = deviceType
        Me._appVersion = appVersion
        Me._osVersion = osVersion
        MyBase.EventType = ParticipantEventType.REJOINED_SESSION
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        Select Case _deviceType
            Case "ANDROID"
                Return Common.DisplayString(My.Resources.Localization.ParticipantRejoinSession, GetDisplayName(), My.Resources.Localization.DeviceTypeAndroid)
            Case "IOS"
                Return Common.DisplayString(My.Resources.Localization.ParticipantRejoinSession, GetDisplayName(), My.Resources.Localization.DeviceTypeiOS)
            Case "WEB"
                Return Common.DisplayString(My.Resources.Localization.ParticipantRejoinSession, GetDisplayName(), My.Resources.Localization.DeviceTypeWeb)
            Case Else
                Return Common.DisplayString(My.Resources.Localization.ParticipantRejoinSession, GetDisplayName(), My.Resources.Localization.DeviceTypeUnknown)
        End Select


    End Function

    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        xWriter.WriteStartElement("parameters")
        SimpleNode(xWriter, "parameter", _deviceType)
        ConditionalNode(xWriter, "parameter", _appVersion)
        ConditionalNode(xWriter, "parameter", _osVersion)
        xWriter.WriteEndElement()
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

''' <summary>
''' Same optional-version handling as EnteredTestEvent: no code gives an empty {2} and no parameters
''' element.
''' </summary>
Public Class SubmittedTestEvent
    Inherits TTParticipantEvent
    Private _versionCode As String

    Public Sub New(deviceID As String, Optional versionCode As String = "")

        MyBase.New
        MyBase.DeviceID = deviceID
        MyBase.EventType = ParticipantEventType.SUBMITTED_TEST
        If Not String.IsNullOrEmpty(versionCode) Then
            _versionCode = versionCode
        End If
        MyBase.TimeStamp = Now()

    End Sub

    Public Overrides Function GetDescription() As String
        If String.IsNullOrEmpty(_versionCode) Then
            Return Common.DisplayString(My.Resources.Localization.ParticipantSubmittedTest, GetDisplayName(), String.Empty)
        End If
        Return Common.DisplayString(My.Resources.Localization.ParticipantSubmittedTest, GetDisplayName(), Common.DisplayString(My.Resources.Localization.VersionNumber, _versionCode))

    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        If Not String.IsNullOrEmpty(_versionCode) Then
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _versionCode)
            xWriter.WriteEndElement()
        End If

        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

''' <summary>
''' Holds an event built entirely from caller-supplied type, device, parameters and time (nothing is
''' stamped here) and writes them back as given.
''' </summary>
Public Class UnknownParticipantEvent
    Inherits TTParticipantEvent
    Dim _parameterList As List(Of String)

    Public Sub New(eventType As ParticipantEventType, deviceID As String, parametersList As List(Of String), timeStamp As Date)

        MyBase.New
        MyBase.EventType = eventType
        MyBase.DeviceID = deviceID
        _parameterList = parametersList
        MyBase.TimeStamp = timeStamp

    End Sub

    ''' <summary>
    ''' Returns Nothing, so any caller collecting descriptions must allow for a missing text.
    ''' </summary>
    Public Overrides Function GetDescription() As String
        Return Nothing
    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        SimpleNode(xWriter, "deviceid", DeviceID)
        ' A Nothing or empty list writes no parameters element; otherwise each string becomes one
        ' parameter, in list order.
        If _parameterList IsNot Nothing AndAlso _parameterList.Count > 0 Then
            xWriter.WriteStartElement("parameters")
            For Each param As String In _parameterList
                SimpleNode(xWriter, "parameter", param)
            Next
            xWriter.WriteEndElement()
        End If
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

End Namespace
