' Keeps one free-text essay answer per device, keyed by the device ID with its leading zeros
' trimmed, and links each answer both to the question and to the device's responder. Answers are
' not scored: both GetResults overloads return Nothing and InternalScore returns 0. Save writes
' the question under an "essay" element, and Load reads it back through the base class child
' loader.
Imports System.Xml

Public Class EssayQuestion
    Inherits TTQuestion

    Private _correctValue As Double = 0
    Public Overrides ReadOnly Property TPQuestionType As TTQuestionType
        Get
            Return TTQuestionType.Essay
        End Get
    End Property

    Public Overrides ReadOnly Property BaseQuestionType As TTQuestionType
        Get
            Return TTQuestionType.Essay
        End Get
    End Property

    Public Sub New(oParent As TTSession)
        MyBase.New(oParent)
    End Sub

    Public Property CorrectValue As Double
        Get
            Return _correctValue
        End Get
        Set(ByVal value As Double)
            _correctValue = value
        End Set
    End Property

    Public Overrides Function AddResponse(deviceID As String, response As String, timeStamp As Date) As TTResponse
        ' The question counts as asked as soon as any device sends something, even if that input
        ' is then rejected.
        Asked = True
        ' After trimming, "007" and "7" map to the same entry; the same trimmed form is the key in
        ' _responses.
        deviceID = PublicMethods.LTrimZeros(deviceID)
        If _responses.ContainsKey(deviceID) Then
            If FirstResponseOnly Then
                Return Nothing  ' we don't update the selection, so we alert the vote processor to beep and flash
            Else
                ' On a repeat from a device, an empty or null response leaves the stored answer as
                ' it is, and that answer is returned.
                If response IsNot Nothing AndAlso response.Length <> 0 Then
                    AddResponseEntry(deviceID, response, timeStamp)	        'send it to the tt file
                    ' The existing response object is changed in place, so the responder's list,
                    ' which holds the same object, sees the new text and time.
                    Dim tempResponse = _responses(deviceID)
                    tempResponse.Response = response
                    tempResponse.Time = timeStamp
                    Return tempResponse
                Else
                    Return _responses(deviceID)
                End If
            End If
        Else                                           'device hasn't responded to this question yet
            ' For a device's first answer, empty input is dropped and Nothing is returned, which
            ' the caller cannot tell apart from the FirstResponseOnly rejection.
            If response IsNot Nothing AndAlso response.Length <> 0 Then
                AddResponseEntry(deviceID, response, timeStamp)		'send it to tt file
                If Not Parent._responders.ContainsKey(deviceID) Then AddResponder(deviceID)
                Dim tempResponse = GetNewResponseObject()
                tempResponse.Responder = AddResponder(deviceID)
                tempResponse.Question = Me
                tempResponse.Response = response
                ' The responder indexes its responses by this question's Key, while the question
                ' indexes them by device ID.
                tempResponse.Responder._responses.Add(Key, tempResponse)
                tempResponse.Time = timeStamp
                _responses.Add(deviceID, tempResponse)
                Return tempResponse
            Else
                Return Nothing
            End If
        End If
    End Function


    ''' <summary>
    ''' Order inside the element is: children, files, standards, then responses, history and wager,
    ''' then metadata. When bQuestionList is True, only the question definition is written, without
    ''' any response data.
    ''' </summary>
    Public Overrides Sub [Save](ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)
        xWriter.WriteStartElement("essay")
        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then SaveFiles(xWriter, _files)
        ' add standards
        If Standards.Count > 0 Then
            SaveStandards(xWriter)
        End If
        If bQuestionList = False Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If
        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
    End Sub

    Public Overrides Function GetResults() As TTResults
        Return Nothing
    End Function

    ''' <summary>
    ''' Skips past the start tag and hands each child node to the base loader until the first end
    ''' element; the last Read steps past it.
    ''' </summary>
    Public Overrides Sub Load(srData As XmlReader)
        srData.Read()
        Do While srData.NodeType <> XmlNodeType.EndElement AndAlso srData.Name <> "shortanswer"
            MyBase.LoadChild(srData)
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Return Nothing
    End Function

    Friend Overrides Function InternalScore(response As TTResponse) As Double
        Return 0
    End Function

End Class
