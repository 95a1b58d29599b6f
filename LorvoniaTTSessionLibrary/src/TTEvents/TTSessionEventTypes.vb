' Defines the concrete session-level events, each a TTSessionEvent subclass that stores one or two
' values. Each constructor sets EventType and takes TimeStamp from the local clock, except
' UnknownSessionEvent, which takes both from its caller. GetDescription passes a localization
' format and the stored values to DisplayString. Save writes an event element containing
' eventtype, a parameters element with one parameter per stored value, and a time element produced
' by WriteXMLDate. Saved parameters carry no names, only position, so the order of the SimpleNode
' calls in each Save is the stored layout.
Imports System.Xml

Namespace TTEvents


    ''' <summary>
    ''' The index is stored exactly as passed and becomes both the only description argument and the
    ''' only saved parameter, with no offset applied.
    ''' </summary>
    Public Class AttendanceOpenEvent
        Inherits TTSessionEvent
        Private _index As Integer

        Public Sub New(index As Integer)
            _index = index
            ' The time is when the object is created, so these events carry the moment they were
            ' built.
            Me.TimeStamp = Now
            Me.EventType = TTSessionEvent.SessionEventType.ATTENDANCE_OPEN
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.AttendanceOpened, _index)
        End Function
        Public Overrides Sub Save(ByRef xWriter As System.Xml.XmlWriter)
            ' Each WriteStartElement is matched by a WriteEndElement: the inner one closes
            ' parameters and the last one closes event. Dropping either would leave later events
            ' nested inside this one.
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Stores only the device id, which serves as both the sole description argument and the sole
    ''' saved parameter.
    ''' </summary>
    Public Class BadDeviceIdEvent
        Inherits TTSessionEvent
        Private _deviceID As String

        Public Sub New(deviceID As String)
            Me._deviceID = deviceID
            Me.EventType = TTSessionEvent.SessionEventType.BAD_DEVICEID
            Me.TimeStamp = Now
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.BadDeviceId, _deviceID)
        End Function
        Public Overrides Sub Save(ByRef xWriter As System.Xml.XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _deviceID)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Keeps the device id and the feedback text as two separate values.
    ''' </summary>
    Public Class BadFeedbackEvent
        Inherits TTSessionEvent
        Private _deviceID As String
        Private _feedback As String


        Public Sub New(deviceId As String, feedback As String)
            _deviceID = deviceId
            _feedback = feedback
            Me.EventType = TTSessionEvent.SessionEventType.BAD_FEEDBACK
            Me.TimeStamp = Now
        End Sub

        Public Overrides Function GetDescription() As String
            ' The description passes the feedback first and the device id second, while Save below
            ' writes the device id first.
            Return DisplayString(My.Resources.Localization.BadFeedback, _feedback, _deviceID)
        End Function
        Public Overrides Sub Save(ByRef xWriter As System.Xml.XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            ' The saved layout is device id at position 0 and feedback at position 1. Swapping
            ' these two calls changes what each position holds in saved output.
            SimpleNode(xWriter, "parameter", _deviceID)
            SimpleNode(xWriter, "parameter", _feedback)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Same shape as the feedback event, with a response string in place of the feedback.
    ''' </summary>
    Public Class BadResponseEvent
        Inherits TTSessionEvent
        Private _deviceID As String
        Private _response As String


        Public Sub New(deviceID As String, response As String)
            _deviceID = deviceID
            _response = response
            Me.EventType = TTSessionEvent.SessionEventType.BAD_RESPONSE
            Me.TimeStamp = Now
        End Sub

        Public Overrides Function GetDescription() As String
            ' As with feedback, the display order (response, device) is the reverse of the saved
            ' order (device, response).
            Return DisplayString(My.Resources.Localization.BadResponse, _response, _deviceID)
        End Function
        Public Overrides Sub Save(ByRef xWriter As System.Xml.XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _deviceID)
            SimpleNode(xWriter, "parameter", _response)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Same two-value shape, holding a user-information string alongside the device id.
    ''' </summary>
    Public Class BadUserInfoEvent
        Inherits TTSessionEvent
        Private _deviceID As String
        Private _userInformation As String

        Public Sub New(deviceID As String, userInfo As String)
            _deviceID = deviceID
            _userInformation = userInfo
            Me.EventType = TTSessionEvent.SessionEventType.BAD_USER_INFO
            Me.TimeStamp = Now
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.BadUserInformation, _userInformation, _deviceID)
        End Function
        Public Overrides Sub Save(ByRef xWriter As System.Xml.XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _deviceID)
            ' Saved as the second parameter, after the device id, matching the other two-value
            ' events in this file.
            SimpleNode(xWriter, "parameter", _userInformation)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Wraps a ready-made text instead of a resource format. The constructor argument replaces the
    ''' String.Empty initializer, so passing Nothing leaves the description as Nothing.
    ''' </summary>
    Public Class LegacySessionEvent
        Inherits TTSessionEvent

        Private _description As String = String.Empty

        Public Sub New(description As String)
            _description = description
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.LEGACY
        End Sub

        ''' <summary>
        ''' Returns the stored text unchanged, with no localization applied.
        ''' </summary>
        Public Overrides Function GetDescription() As String
            Return _description
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            ' Writes the description itself as the single parameter, so the saved parameter equals
            ' the text passed to the constructor.
            SimpleNode(xWriter, "parameter", Me.GetDescription)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' The index is stored as passed, with no adjustment between zero-based and one-based
    ''' numbering. A value of 3 is shown and saved as "3".
    ''' </summary>
    Public Class QuestionPollingClosedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.QUESTION_POLLING_CLOSED
        End Sub

        Public Overrides Function GetDescription() As String
            ' Integer.ToString gives plain decimal digits, so the description argument and the
            ' saved parameter are the same text.
            Return DisplayString(My.Resources.Localization.QuestionPollingClosed, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Same structure as the closed event and differs only in its EventType and resource format.
    ''' Changing the index handling in one of these classes does not affect the others.
    ''' </summary>
    Public Class QuestionPollingOpenedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.QUESTION_POLLING_OPENED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.QuestionPollingOpened, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Follows the same single-index pattern. The stored index is written unchanged, so it reads
    ''' back as the number the caller supplied.
    ''' </summary>
    Public Class QuestionRemovedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.QUESTION_REMOVED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.QuestionRemoved, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Single-index pattern using the repolled resource, with its own REPOLLING EventType kept
    ''' distinct from the first opening.
    ''' </summary>
    Public Class QuestionRepollingOpenedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.QUESTION_REPOLLING_OPENED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.QuestionRepolled, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' The slide-level polling events mirror the question-level ones and keep their own EventType
    ''' values, so saved output keeps slides and questions apart.
    ''' </summary>
    Public Class SlidePollingClosedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.SLIDE_POLLING_CLOSED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SlidePollingClosed, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Same single-index layout as SlidePollingClosedEvent, differing only in its event kind and
    ''' format.
    ''' </summary>
    Public Class SlidePollingOpenedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.SLIDE_POLLING_OPENED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SlidePollingOpened, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Single-index pattern for slide repolling, sharing the layout of the slide polling events.
    ''' </summary>
    Public Class SlideRepollingOpenedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.SLIDE_REPOLLING_OPENED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SlideRepolled, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Stores the slide show name as given, which may be empty or Nothing. That one string is both
    ''' the description argument and the single saved parameter.
    ''' </summary>
    Public Class SlideShowEndedEvent
        Inherits TTSessionEvent

        Private _slideShow As String

        Public Sub New(slideShowName As String)
            _slideShow = slideShowName
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.SLIDESHOW_ENDED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SlideShowEnded, _slideShow)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _slideShow)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Mirrors SlideShowEndedEvent with the started kind and format.
    ''' </summary>
    Public Class SlideShowStartedEvent
        Inherits TTSessionEvent

        Private _slideShow As String

        Public Sub New(slideShowName As String)
            _slideShow = slideShowName
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.SLIDESHOW_STARTED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SlideShowStarted, _slideShow)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _slideShow)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Single-index pattern. The index is written as decimal text in both the description and the
    ''' XML.
    ''' </summary>
    Public Class SlideViewedEvent
        Inherits TTSessionEvent

        Private _index As Integer

        Public Sub New(oneBasedIndex As Integer)
            _index = oneBasedIndex
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.SLIDE_VIEWED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SlideXViewed, _index.ToString)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _index.ToString)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Stores the test name, which becomes the single parameter and the argument to the SPTestEnded
    ''' format.
    ''' </summary>
    Public Class TestEndedEvent
        Inherits TTSessionEvent

        Private _testName As String

        Public Sub New(testName As String)
            _testName = testName
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.TEST_ENDED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SPTestEnded, _testName)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _testName)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
    ''' <summary>
    ''' Counterpart of TestEndedEvent with the started kind and the SPTestStarted format.
    ''' </summary>
    Public Class TestStartedEvent
        Inherits TTSessionEvent

        Private _testName As String

        Public Sub New(testName As String)
            _testName = testName
            Me.TimeStamp = Now
            Me.EventType = SessionEventType.TEST_STARTED
        End Sub

        Public Overrides Function GetDescription() As String
            Return DisplayString(My.Resources.Localization.SPTestStarted, _testName)
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            xWriter.WriteStartElement("parameters")
            SimpleNode(xWriter, "parameter", _testName)
            xWriter.WriteEndElement()
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the other classes, it takes the event type and time from the caller instead of
    ''' setting them itself. A kind this file has no class for therefore keeps its original number
    ''' and time when written back.
    ''' </summary>
    Public Class UnknownSessionEvent
        Inherits TTSessionEvent

        ''' <summary>
        ''' The caller's list is kept as given, not copied, and may be Nothing.
        ''' </summary>
        Private _parameterList As List(Of String)

        Public Sub New(eventType As SessionEventType, parametersList As List(Of String), timeStamp As Date)
            Me.EventType = eventType
            _parameterList = parametersList
            Me.TimeStamp = timeStamp
        End Sub

        Public Overrides Function GetDescription() As String
            ' Returns Nothing instead of text, so code that shows or compares descriptions gets
            ' Nothing for these events.
            Return Nothing
        End Function

        Public Overrides Sub Save(ByRef xWriter As XmlWriter)
            xWriter.WriteStartElement("event")
            SimpleNode(xWriter, "eventtype", Me.EventType)
            ' When the list is Nothing or empty, the parameters element is left out entirely, so
            ' the event holds only eventtype and time. Otherwise every item is written in list
            ' order, so a list of two items yields two parameter nodes in the same order.
            If _parameterList IsNot Nothing AndAlso _parameterList.Count > 0 Then
                xWriter.WriteStartElement("parameters")
                For Each p In _parameterList
                    SimpleNode(xWriter, "parameter", p)
                Next
                xWriter.WriteEndElement()
            End If
            SimpleNode(xWriter, "time", WriteXMLDate(Me.TimeStamp))
            xWriter.WriteEndElement()
        End Sub
    End Class
End Namespace
