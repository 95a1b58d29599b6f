' Applies a wager to a question's score. A multiplier is stored per device, and when that device's
' response is scored, the points it earned on the questions before this one are multiplied by it,
' negated if the answer is wrong, and added to the response's own points. That wagered amount is
' computed once per device and cached. Both maps are read from and written to the session XML
' inside a wagering element.
Imports System.Xml

Public Class OriginalWager
    Inherits TTWager

    Private Const ORIGINAL_WAGER_NAME As String = "originalwager"

    ''' <summary>
    ''' question may be Nothing, as when TTWager.LoadWager creates one; SetQuestion must supply it
    ''' before Score runs.
    ''' </summary>
    Sub New(question As TTQuestion)


        _question = question
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return ORIGINAL_WAGER_NAME
        End Get
    End Property

    Dim _wagers As New SortedList(Of String, Double)
    Dim _points As New SortedList(Of String, Double)

    ''' <summary>
    ''' Keys go through LTrimZeros, matching Score and DeleteWager; an unknown device reads as 0,
    ''' and a set adds or overwrites.
    ''' </summary>
    Default Public Overrides Property Wager(sDeviceID As String) As Double
        Get
            sDeviceID = LTrimZeros(sDeviceID)
            If _wagers.ContainsKey(sDeviceID) Then
                Return _wagers(sDeviceID)
            End If
            Return 0
        End Get
        Set(value As Double)
            sDeviceID = LTrimZeros(sDeviceID)
            If _wagers.ContainsKey(sDeviceID) Then
                _wagers(sDeviceID) = value
            Else
                _wagers.Add(sDeviceID, value)
            End If
        End Set
    End Property


    Public Overrides Function Score(oResponse As TTResponse) As Double
        _question.InternalScore(oResponse)
        Dim q As TTQuestion
        Dim i As Int32 = 0
        Dim dPoints As Double = 0
        Dim sKey As String = LTrimZeros(oResponse.Responder.DeviceID)
        ' Add in all the points the student has earned in questions thus far.
        If _points.ContainsKey(sKey) Then
            ' A cached amount wins, so later changes to earlier answers or to the wager don't
            ' change it until DeleteWager clears the key.
            dPoints = _points(sKey)
        ElseIf _wagers.ContainsKey(sKey) Then

            'Note, this will cache the initial q points they earned
            q = _question.Parent.Question(0)
            ' Sums this responder's points on each question before this one in the parent's order;
            ' questions with no response add nothing.
            While q IsNot _question
                i += 1
                Dim rPrevious As TTResponse = oResponse.Responder.Responses(q.Key)
                If Not rPrevious Is Nothing Then
                    dPoints += rPrevious.Points
                End If
                q = _question.Parent.Question(i)

            End While
            'only wager points if they've earned some points.
            If dPoints > 0 Then
                ' Example: 10 earlier points and a wager of 0.5 give 5 if correct and -5 if
                ' incorrect.
                If oResponse.State = TTValueType.Correct Then
                    'they are correct, wager points
                    dPoints *= Wager(oResponse.Responder.DeviceID)
                ElseIf oResponse.State = TTValueType.Incorrect Then
                    'they are incorrect, wager points
                    dPoints *= Wager(oResponse.Responder.DeviceID) * -1
                Else
                    dPoints = 0
                End If
            Else
                dPoints = 0
            End If
            ' Only devices with a wager are cached; others keep dPoints 0 and are looked up again
            ' on each call.
            _points.Add(sKey, dPoints)
        End If


        ' Scales the response's points by the share of time left: start 0 s, end 10 s and an
        ' answer at 2 s give a factor of 0.8; the wagered points added next are not scaled.
        If _question.ScoringInfo.SpeedScoring Then
            'students aren't penalized if timing is turned off.
            oResponse._points *= (_question.EndTime - oResponse.Time).TotalMilliseconds / (_question.EndTime - _question.StartTime).TotalMilliseconds
        End If
        oResponse._points = dPoints + oResponse.Points

        Return oResponse.Points
    End Function

    ''' <summary>
    ''' Expects the reader on the originalwager start tag and leaves it just past the matching end
    ''' tag, discarding unknown children.
    ''' </summary>
    Public Overrides Sub Load(srData As XmlReader)
        srData.Read()
        While (Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = ORIGINAL_WAGER_NAME))
            Select Case srData.Name
                Case "text"
                    Text = ReadXMLString(srData)
                Case "wagers"
                    LoadWagers(srData)
                Case Else
                    DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Values gathered inside a wager are stored only at its end tag, then reset; the start tag
    ''' only resets them; a duplicate deviceid makes SortedList.Add throw.
    ''' </summary>
    Private Sub LoadWagers(srData As XmlReader)
        If srData.IsEmptyElement Then
            srData.Read() ' Move past this element
        Else
            Dim sDeviceID As String = String.Empty
            Dim dWager As Double = 0
            Dim dPoints As Double = 0
            srData.Read() ' Move past this one
            While (Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "wagers"))
                Select Case srData.Name
                    Case "wager"
                        If srData.NodeType = XmlNodeType.EndElement Then
                            _wagers.Add(sDeviceID, dWager)
                            _points.Add(sDeviceID, dPoints)
                        End If
                        srData.Read()
                        sDeviceID = String.Empty
                        dWager = 0
                        dPoints = 0
                    Case "deviceid"
                        sDeviceID = XMLUnEscape(ReadXMLString(srData))
                    Case "percentage"
                        dWager = ReadXMLDouble(srData)
                    Case "points"
                        dPoints = ReadXMLDouble(srData)
                    Case Else
                        DestroyUnknownNode(srData)
                End Select
                EatWhiteSpace(srData)
            End While
            srData.Read()
        End If
    End Sub

    ''' <summary>
    ''' Wraps originalwager in the wagering element LoadWager expects; wagers come out in sorted key
    ''' order, with 0 points for a device not yet cached.
    ''' </summary>
    Public Overrides Sub Save(xWriter As XmlWriter)
        xWriter.WriteStartElement("wagering")
        xWriter.WriteStartElement(ORIGINAL_WAGER_NAME)
        SimpleNode(xWriter, "text", Text)
        xWriter.WriteStartElement("wagers")
        For Each sDeviceId As String In _wagers.Keys
            xWriter.WriteStartElement("wager")
            SimpleNode(xWriter, "deviceid", sDeviceId)
            SimpleNode(xWriter, "percentage", _wagers(sDeviceId))
            If _points.ContainsKey(sDeviceId) Then
                SimpleNode(xWriter, "points", _points(sDeviceId))
            Else
                SimpleNode(xWriter, "points", 0)
            End If

            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement() '' Wagers
        xWriter.WriteEndElement()
        xWriter.WriteEndElement()
    End Sub


    ''' <summary>
    ''' Clearing both maps means a new wager for the device is scored afresh.
    ''' </summary>
    Public Overrides Sub DeleteWager(deviceId As String)
        deviceId = LTrimZeros(deviceId)
        If _wagers.ContainsKey(deviceId) Then
            _wagers.Remove(deviceId)
        End If
        If _points.ContainsKey(deviceId) Then
            _points.Remove(deviceId)
        End If
    End Sub

End Class
