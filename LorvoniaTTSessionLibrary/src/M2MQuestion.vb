' Runs a moment-to-moment rating question, where devices send single digits 1 to 5 over time. Time
' since StartTime is cut into periods of PeriodLength milliseconds. Each device's M2MResponse
' keeps a chain of value changes tagged with their period. GetM2MResults averages every device's
' value for each period into Results, up to EndTime once the question has ended and up to the
' present while it runs. Named tags mark single periods. In the XML, periods are stored as
' milliseconds (period × length); history is reloaded by replaying each change through
' AddResponse, so periodlength must come before tags and responsehistory, which is the order Save
' writes.
Imports System.Collections.Generic
Imports System.Xml

Public Class M2MQuestion
    Inherits TTQuestion

#Region "M2M Definitions"

    ''' <summary>
    ''' A response is accepted only if it is exactly one character and that character is in this
    ''' string.
    ''' </summary>
    Private Const M2M_VALID_RESPONSES As String = "12345"
    ''' <summary>
    ''' This count is saved and loaded here, but the averaging below is bounded by times, not by
    ''' this count.
    ''' </summary>
    Public PeriodCount As Integer = 36000
    ''' <summary>
    ''' Holds one average per period, where the list index is the period number. The fill routines
    ''' only append, so a period that has been averaged is never recalculated.
    ''' </summary>
    Public Results As New List(Of Double)
    Private _periodLength As Integer = 1000
    Private _loaded As Boolean = False
    Private _tags As New List(Of M2MTag)
    ''' <summary>
    ''' Ignores negative periods and empty or null names, and cuts names to 200 characters.
    ''' Duplicate names or periods are allowed.
    ''' </summary>
    Public Sub AddTag(sName As String, iPeriod As Integer)
        If iPeriod < 0 Then Return
        If sName Is Nothing OrElse sName = String.Empty Then Return
        If sName.Length > 200 Then sName = sName.Substring(0, 200)
        _tags.Add(New M2MTag(sName, iPeriod))
    End Sub

    ''' <summary>
    ''' Removes only the first tag whose name matches, ignoring case; does nothing if none matches.
    ''' </summary>
    Public Sub RemoveTag(sName As String)
        For i = 0 To _tags.Count - 1
            If StrComp(_tags(i).Name, sName, CompareMethod.Text) = 0 Then
                _tags.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    Public ReadOnly Property Tags As IEnumerable(Of M2MTag)
        Get
            Return _tags
        End Get
    End Property

    ''' <summary>
    ''' Returns the first tag matching the name, ignoring case, or Nothing.
    ''' </summary>
    Public Function FindTag(sName As String) As M2MTag
        For i = 0 To _tags.Count - 1
            If StrComp(_tags(i).Name, sName, CompareMethod.Text) = 0 Then Return _tags(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first tag at exactly this period, or Nothing.
    ''' </summary>
    Public Function FindTag(iPeriod As Integer) As M2MTag
        For i = 0 To _tags.Count - 1
            If _tags(i).Period = iPeriod Then Return _tags(i)
        Next
        Return Nothing
    End Function

    Public Sub New(oParent As TTSession)
        MyBase.New(oParent)

    End Sub

    Public Property IsLegacy As Boolean = False
    Public Property LegacyData As String = String.Empty

    ''' <summary>
    ''' Accepts 1000 to 60000 ms and silently ignores other values. Once any response exists, the
    ''' length is frozen, because stored changes already carry periods computed with the old length.
    ''' </summary>
    Public Property PeriodLength As Integer
        Get
            Return _periodLength
        End Get
        Set(value As Integer)
            If _responses.Count > 0 Then Return
            If value < 1000 OrElse value > 60000 Then Return
            _periodLength = value
            Me.NotifyPropertyChanged("PeriodLength")
        End Set
    End Property

    Public Overrides ReadOnly Property TPQuestionType As TTQuestionType
        Get
            Return If(IsLegacy, TTQuestionType.M2MLegacy, TTQuestionType.M2M)
        End Get
    End Property

    Public Overrides ReadOnly Property BaseQuestionType As TTQuestionType
        Get
            Return TTQuestionType.M2M
        End Get
    End Property

    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Return Nothing
    End Function

    Public Overrides Function GetResults() As TTResults
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses its bound by question state. Example: StartTime 10:00:00, EndTime 10:00:05.5 and
    ''' length 1000 give 5500 \ 1000 = 5 periods, so Results holds indexes 0 to 4. If EndTime is not
    ''' after StartTime, averaging runs up to Now.
    ''' </summary>
    Public Function GetM2MResults() As List(Of Double)
        If _loaded Then Return Results
        If EndTime > StartTime Then
            CalcResults()
            Return Results
        Else
            RunningResults()
            Return Results
        End If
    End Function

    Friend Overrides Function InternalScore(response As TTResponse) As Double
        Return 0
    End Function

    Public ReadOnly Property HighestPeriod As Integer
        Get
            ' Integer division gives the number of whole periods so far; for example, 2500 ms
            ' elapsed with a length of 1000 gives 2.
            Dim result As Integer = (Now - StartTime).TotalMilliseconds \ PeriodLength
            Return result
        End Get
    End Property

    Public Overrides Function AddResponse(deviceID As String, response As String, timeStamp As Date) As TTResponse
        Asked = True
        deviceID = PublicMethods.LTrimZeros(deviceID)
        If response Is Nothing OrElse response.Length = 0 OrElse response.Length > 1 Then Return Nothing
        If Not M2M_VALID_RESPONSES.Contains(CStr(response(0))) Then Return Nothing
        ' Example: a timestamp 3200 ms after StartTime with a length of 1000 falls in period 3.
        Dim period As Integer = (timeStamp - StartTime).TotalMilliseconds \ PeriodLength
        If _responses.ContainsKey(deviceID) Then         'device has already responded at least once
            Dim tempResponse As M2MResponse = CType(_responses(deviceID), M2MResponse)
            ' Response and Time keep only the latest value; the full timeline lives in the change
            ' chain.
            tempResponse.AddChange(CInt(response), period)      'add the response without updating the whole file if we're running
            tempResponse.Response = response
            tempResponse.Time = timeStamp
            Return tempResponse
        Else                                           'device hasn't responded to this question yet
            If Not Parent._responders.ContainsKey(deviceID) Then AddResponder(deviceID)

            Dim tempResponse As New M2MResponse
            tempResponse.Responder = AddResponder(deviceID)
            tempResponse.Question = Me
            tempResponse.AddChange(CInt(response), period)
            tempResponse.Response = response
            ' Links the response both ways: the responder indexes it by question Key, and the
            ' question indexes it by device ID.
            tempResponse.Responder._responses.Add(Key, tempResponse)
            tempResponse.Time = timeStamp
            _responses.Add(deviceID, tempResponse)
            Return tempResponse
        End If
    End Function

    ''' <summary>
    ''' Trims leading zeros like AddResponse does and returns Nothing for a device that has not
    ''' answered.
    ''' </summary>
    Default Public ReadOnly Property M2MResponses(deviceID As String) As M2MResponse
        Get
            deviceID = PublicMethods.LTrimZeros(deviceID)
            If _responses.ContainsKey(deviceID) Then Return CType(_responses(deviceID), M2MResponse)
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Appends averages only for periods not yet in Results, so repeated calls do only new work.
    ''' Each period sums ValueAtPeriod over every device, divides by the device count and rounds to
    ''' 2 places. Example: values 4, 4 and 5 give 13 / 3 = 4.33. With no responses, 3 is stored, the
    ''' middle of the 1 to 5 range.
    ''' </summary>
    Private Sub RunningResults()
        While Results.Count < (Now - StartTime).TotalMilliseconds \ PeriodLength  'this thread always needs the most recent calculated result
            Dim tempResponse As M2MResponse
            Dim total As Integer = 0
            For Each tempResponse In _responses.Values
                total += tempResponse.ValueAtPeriod(Results.Count)
            Next
            If _responses.Count > 0 Then
                Results.Add(Math.Round(total / _responses.Count, 2, MidpointRounding.AwayFromZero)) 'get the average
            Else
                Results.Add(3)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Uses the same per-period averaging as RunningResults but stops at EndTime. If a running pass
    ''' has already filled some periods, only the rest are added.
    ''' </summary>
    Private Sub CalcResults()
        While Results.Count < (EndTime - StartTime).TotalMilliseconds \ PeriodLength
            Dim tempResponse As M2MResponse
            Dim total As Integer = 0
            For Each tempResponse In _responses.Values
                total += tempResponse.ValueAtPeriod(Results.Count)
            Next
            If _responses.Count > 0 Then
                Results.Add(Math.Round(total / _responses.Count, 2, MidpointRounding.AwayFromZero)) 'get the average
            Else
                Results.Add(3)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Reads the entry, deviceid, responses and response structure written by SaveM2MHistory. At
    ''' each closing response tag, one change is replayed through AddResponse, which also marks the
    ''' question as asked. Example: a change saved at period 7 with length 2000 has elapsed 14000,
    ''' and 14000 \ 2000 gives period 7 again.
    ''' </summary>
    Protected Overridable Sub LoadM2MHistory(srData As XmlReader)
        Dim tempDate As Date = Nothing
        Dim tempCode As String = Nothing
        Dim tempDevice As String = String.Empty
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        Do While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "responsehistory"
            Select Case srData.Name
                Case "entry"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        tempDevice = Nothing
                    ElseIf srData.NodeType = XmlNodeType.Element Then
                        tempDevice = Nothing
                    End If
                    srData.Read()
                Case "responses"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        If tempDevice IsNot Nothing Then
                            AddResponse(tempDevice, tempCode, tempDate)
                        End If
                        tempDate = Nothing
                        tempCode = Nothing
                    End If
                    srData.Read()
                Case "deviceid"
                    tempDevice = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "elapsed"
                    ' Elapsed is a millisecond offset from StartTime, so StartTime must already be
                    ' loaded for the replayed period to match.
                    tempDate = StartTime.AddMilliseconds(XMLMethods.ReadXMLInteger(srData))
                Case "response"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        If tempDevice IsNot Nothing Then
                            AddResponse(tempDevice, tempCode, tempDate)
                        End If
                        tempDate = Nothing
                        tempCode = Nothing
                    End If
                    srData.Read()
                Case "responsestring"
                    tempCode = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    ''' <summary>
    ''' Collects name, time and description until a closing tag element, then adds the tag and
    ''' resets the fields for the next one.
    ''' </summary>
    Private Sub LoadM2MTags(srData As XmlReader)
        Dim tempName As String = String.Empty
        Dim tempTime As Integer = 0
        Dim tempDescription As String = String.Empty
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        Do While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "tags"
            Select Case srData.Name
                Case "tag"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        Dim countBefore As Integer = _tags.Count
                        ' Stored time is in milliseconds; for example, 14000 with a length of 2000
                        ' becomes period 7.
                        AddTag(tempName, tempTime \ PeriodLength)
                        ' AddTag may reject the tag, so the description is attached only if the
                        ' list actually grew.
                        If _tags.Count > countBefore Then _tags(_tags.Count - 1).Description = tempDescription
                    End If
                    tempName = String.Empty
                    tempTime = 0
                    tempDescription = String.Empty
                    srData.Read()
                Case "name"
                    tempName = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "time"
                    tempTime = XMLMethods.ReadXMLInteger(srData)
                Case "description"
                    tempDescription = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    ''' <summary>
    ''' Handles the M2M-specific elements and passes every other element to the base loader; always
    ''' returns True.
    ''' </summary>
    Protected Overrides Function LoadChild(srData As XmlReader) As Boolean

        Select Case srData.Name
            Case "periodlength"
                ' Goes through the property setter, so an out-of-range value leaves the default of
                ' 1000.
                PeriodLength = XMLMethods.ReadXMLInteger(srData)
            Case "periodcount"
                PeriodCount = XMLMethods.ReadXMLInteger(srData)
            Case "tags"
                LoadM2MTags(srData)
            Case "responsehistory"
                LoadM2MHistory(srData)
            Case Else
                MyBase.LoadChild(srData)
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Inner end elements are consumed by the sub-loaders, so the loop stops only at the closing
    ''' m2m tag, which the final Read steps past.
    ''' </summary>
    Public Overrides Sub Load(srData As XmlReader)
        srData.Read()
        Do While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "m2m"
            LoadChild(srData)
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    ''' <summary>
    ''' When bQuestionList is True, periodcount and response history are left out, but periodlength
    ''' and tags are still written.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)
        xWriter.WriteStartElement("m2m")
        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then SaveFiles(xWriter, _files)
        ' add standards
        If Standards.Count > 0 Then
            SaveStandards(xWriter)
        End If
        XMLMethods.SimpleNode(xWriter, "periodlength", PeriodLength)
        If bQuestionList = False Then
            XMLMethods.SimpleNode(xWriter, "periodcount", PeriodCount)
        End If
        If Me.IsLegacy Then
            XMLMethods.SimpleNode(xWriter, "m2mdata", Me.LegacyData)
        End If
        If _tags.Count > 0 Then
            xWriter.WriteStartElement("tags")
            For Each tag In _tags
                xWriter.WriteStartElement("tag")
                XMLMethods.SimpleNode(xWriter, "name", tag.Name)
                ' Tags are stored as milliseconds so the loader can turn them back into periods
                ' with the saved length.
                XMLMethods.SimpleNode(xWriter, "time", tag.Period * PeriodLength)
                XMLMethods.SimpleNode(xWriter, "description", tag.Description)
                xWriter.WriteEndElement()
            Next
            xWriter.WriteEndElement()
        End If
        If bQuestionList = False Then
            SaveM2MHistory(xWriter)
        End If

        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one entry per device, walking its change chain from _head through NextChange. Each
    ''' change is stored as elapsed ms and its response text.
    ''' </summary>
    Private Sub SaveM2MHistory(ByRef xWriter As XmlWriter)
        If ResponseCount > 0 Then
            xWriter.WriteStartElement("responsehistory")

            For Each response As M2MResponse In _responses.Values
                xWriter.WriteStartElement("entry")
                XMLMethods.SimpleNode(xWriter, "deviceid", response.Responder.DeviceID)
                xWriter.WriteStartElement("responses")
                Dim theChange As M2MResponse.M2MChange = response._head
                While theChange IsNot Nothing
                    xWriter.WriteStartElement("response")
                    XMLMethods.SimpleNode(xWriter, "elapsed", theChange.Period * _periodLength)
                    XMLMethods.SimpleNode(xWriter, "responsestring", theChange.Response)
                    xWriter.WriteEndElement()
                    theChange = theChange.NextChange
                End While
                xWriter.WriteEndElement() 'end of responses
                xWriter.WriteEndElement() 'end of entry
            Next
            xWriter.WriteEndElement()
        End If
    End Sub


    ''' <summary>
    ''' A named marker on one period; Description can be set after it is built.
    ''' </summary>
    Public Class M2MTag
        Public Name As String = String.Empty
        Public Period As Integer = 0
        Public Description As String = String.Empty

        Friend Sub New(sName As String, iPeriod As Integer)
            Name = sName
            Period = iPeriod
        End Sub
    End Class

#End Region

End Class
