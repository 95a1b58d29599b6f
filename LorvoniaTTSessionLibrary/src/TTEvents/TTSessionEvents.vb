' Session-level events, which carry no device ID. Each constructor stamps the local time and the
' event type. GetDescription returns localized text, and Save writes an event element with
' eventtype, a parameters list and time.
Namespace TTEvents
''' <summary>
''' The test name is saved as the only parameter but is left out of the description, which is the
''' fixed SPLoginsAccepted text.
''' </summary>
Public Class AcceptingTestLoginsEvent
    Inherits TTSessionEvent
    Private _testName As String
    Public Sub New(testName As String)
        MyBase.New
        _testName = testName
        MyBase.TimeStamp = Now()
        MyBase.EventType = SessionEventType.ACCEPTING_TEST_LOGINS
    End Sub

    Public Overrides Function GetDescription() As String
        Return My.Resources.Localization.SPLoginsAccepted

    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        xWriter.WriteStartElement("parameters")
        SimpleNode(xWriter, "parameter", _testName)
        xWriter.WriteEndElement()
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub
End Class

Public Class AttendanceCloseEvent
    Inherits TTSessionEvent
    Private _index As Integer
    Private _attendanceName As String

    Public Sub New(index As Integer, Optional name As String = Nothing)
        MyBase.New
        _index = index
        _attendanceName = name
        MyBase.TimeStamp = Now()
        MyBase.EventType = SessionEventType.ATTENDANCE_CLOSED
    End Sub

    ''' <summary>
    ''' A Nothing name selects the canceled text with only the index; any other name, even an empty
    ''' one, selects the closed text. The index is converted to text, so 3 fills {1} as "3".
    ''' </summary>
    Public Overrides Function GetDescription() As String
        If _attendanceName Is Nothing Then
            '* %1 - Attendance Session index within this session
            Return Common.DisplayString(My.Resources.Localization.AttendanceCanceled, _index)
        Else
            '* %1 - Attendance Session index within this session
            '* %2 - attendance Session name
            Return Common.DisplayString(My.Resources.Localization.AttendanceClosed, _index, _attendanceName)
        End If

    End Function
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("event")
        SimpleNode(xWriter, "eventtype", EventType)
        xWriter.WriteStartElement("parameters")
        ' The index is always the first parameter and the name follows only when it is not
        ' Nothing, so a canceled close saves one parameter and a named close saves two.
        SimpleNode(xWriter, "parameter", _index)
        If _attendanceName IsNot Nothing Then
            SimpleNode(xWriter, "parameter", _attendanceName)
        End If
        xWriter.WriteEndElement()
        SimpleNode(xWriter, "time", WriteXMLDate(TimeStamp))
        xWriter.WriteEndElement() 'event
    End Sub

End Class

End Namespace
