' Models a question whose answer is a number: device answers are stored per device ID, scored
' against an exact acceptable value or an inclusive minimum–maximum range, saved to and loaded
' from XML, and summarised into weighted statistics. NumericValueType decides which of the three
' limits matter. Save writes only those limits, and Load rebuilds NumericValueType from the limit
' elements it meets, so the two must stay in step. The public limit setters keep minimum ≤
' acceptable ≤ maximum, while Load and SetAnswers also write the fields directly. GetResults reads
' the State each response already carries when it totals correct answers.
Imports System.Xml

Public Class NumericResponseQuestion
    Inherits Lorvonia.TTSessionLibrary.TTQuestion
    ''' <summary>
    ''' All limits start at zero, so the first setter call is measured against 0; setting
    ''' MinimumValue to 5 first also raises the maximum and the acceptable value to 5.
    ''' </summary>
    Private _acceptableValue As Double = 0.0
    Private _minimumValue As Double = 0.0
    Private _maximumValue As Double = 0.0
    Private _numericValueType As NumericResponseValueType = NumericResponseValueType.None

    Public Sub New(ByVal oParent As TTSession)
        MyBase.New(oParent)
    End Sub

    Property AcceptableValue() As Double
        Get
            Return _acceptableValue
        End Get
        Set(value As Double)
            _acceptableValue = value
            If _acceptableValue > _maximumValue Then _maximumValue = _acceptableValue
            If _acceptableValue < _minimumValue Then _minimumValue = _acceptableValue
        End Set
    End Property
    Property MinimumValue() As Double
        Get
            Return _minimumValue
        End Get
        Set(value As Double)
            _minimumValue = value
            If _minimumValue > _maximumValue Then _maximumValue = _minimumValue
            If _minimumValue > _acceptableValue Then _acceptableValue = _minimumValue
        End Set
    End Property
    Property MaximumValue() As Double
        Get
            Return _maximumValue
        End Get
        Set(value As Double)
            _maximumValue = value
            If _maximumValue < _minimumValue Then _minimumValue = _maximumValue
            If _maximumValue < _acceptableValue Then _acceptableValue = _maximumValue
        End Set
    End Property
    Property NumericValueType() As NumericResponseValueType
        Get
            Return _numericValueType
        End Get
        Set(value As NumericResponseValueType)
            _numericValueType = value
        End Set
    End Property
    ''' <summary>
    ''' Only when KeywordValueType is Correct, this is the larger of the correct and incorrect point
    ''' values, floored at 0. For example, Correct 5 with Incorrect -2 gives 5, and Correct -1 with
    ''' Incorrect -3 gives 0. Every other type gives 0.
    ''' </summary>
    Public Overrides ReadOnly Property MaxPoints As Double
        Get
            Select Case ScoringInfo.KeywordValueType
                Case TTValueType.Correct
                    If _scoringInfo.Correct > ScoringInfo.Incorrect Then
                        Return IIf(_scoringInfo.Correct > 0, _scoringInfo.Correct, 0)
                    Else
                        Return IIf(_scoringInfo.Incorrect > 0, _scoringInfo.Incorrect, 0)
                    End If
                Case TTValueType.NoValue
                    Return 0
            End Select
            Return 0
        End Get
    End Property
    Public Overrides ReadOnly Property IsGraded As Boolean
        Get
            Return ScoringInfo.KeywordValueType <> TTValueType.NoValue
        End Get
    End Property
    Public Overrides ReadOnly Property TPQuestionType() As TTQuestionType
        Get
            Return TTQuestionType.Numeric
        End Get
    End Property
    Public Overrides ReadOnly Property BaseQuestionType() As TTQuestionType
        Get
            Return TTQuestionType.Numeric
        End Get
    End Property

    ''' <summary>
    ''' Leading zeros are stripped from the ID first, so "007" and "7" share one entry. An answer is
    ''' logged through AddResponseEntry before its validity is checked, so the history can hold
    ''' answers that are then rejected. A repeat is not logged when only the first answer counts.
    ''' </summary>
    Public Overrides Function AddResponse(ByVal deviceID As String, ByVal response As String, ByVal timeStamp As Date) As TTResponse
        Dim R As TTResponse

        Asked = True
        deviceID = PublicMethods.LTrimZeros(deviceID)
        If _responses.ContainsKey(deviceID) Then
            If FirstResponseOnly Then
                Return Nothing
            End If
            AddResponseEntry(deviceID, response, timeStamp)
            ' Only a non-empty repeat replaces the stored answer; a blank repeat returns the
            ' existing response untouched.
            If response <> String.Empty Then
                R = _responses(deviceID)
                ' The old text is kept so that an invalid replacement can be undone. If the new
                ' text makes R.Invalid true and the session disallows invalid responses, the
                ' previous answer is restored and Nothing is returned.
                Dim OldResponse As String = R.Response
                R.Response = response
                If R.Invalid AndAlso Not Parent.AllowInvalidResponses Then
                    R.Response = OldResponse
                    Return Nothing
                End If
                R.Time = timeStamp
                Return R
            Else
                Return _responses(deviceID)
            End If
        Else
            If Not String.IsNullOrEmpty(response) Then
                AddResponseEntry(deviceID, response, timeStamp)
                If Not Parent._responders.ContainsKey(deviceID) Then
                    AddResponder(deviceID)
                End If
                ' An invalid first answer is dropped when the session disallows it: it is added
                ' neither to the responder nor to _responses, though its history entry stays.
                R = GetNewResponseObject()
                R.Responder = AddResponder(deviceID)
                R.Question = Me
                R.Response = response
                If R.Invalid AndAlso Not Parent.AllowInvalidResponses Then
                    Return Nothing
                Else
                    ' The responder keys its responses by this question's Key, while this question
                    ' keys them by device ID, so the same response is reachable from either side.
                    R.Responder._responses.Add(Key, R)
                    R.Time = timeStamp
                    _responses.Add(deviceID, R)
                    Return R
                End If
            Else
                ' Do nothing.  Blank / invalid response
                Return Nothing
            End If
        End If
    End Function
    Protected Overrides Function GetNewResponseObject() As TTResponse
        Return New NumericResponse
    End Function
    ''' <summary>
    ''' Starting from the current NumericValueType, the type is rebuilt from the limit elements
    ''' seen, in any order. An acceptable value alone gives CorrectOnly, a minimum or maximum alone
    ''' gives RangeOnly, and both kinds give CorrectAndRange. Limits go straight into the fields, so
    ''' the setters do not adjust loaded values. The element named numericvaluetype fills
    ''' ScoringInfo.KeywordValueType, matching what Save writes.
    ''' </summary>
    Public Overrides Sub Load(ByVal srData As XmlReader)
        srData.Read()

        Do Until srData.NodeType = XmlNodeType.EndElement OrElse srData.Name = "multichoice"
            Select Case srData.Name
                Case "numericvaluetype"
                    ScoringInfo.KeywordValueType = ReadXMLInteger(srData)
                Case "acceptablevalue"
                    _acceptableValue = ReadXMLDouble(srData)
                    If NumericValueType = NumericResponseValueType.None Then
                        NumericValueType = NumericResponseValueType.CorrectOnly
                    Else
                        NumericValueType = NumericResponseValueType.CorrectAndRange
                    End If
                Case "minvalue"
                    _minimumValue = ReadXMLDouble(srData)
                    If NumericValueType = NumericResponseValueType.None OrElse NumericValueType = NumericResponseValueType.RangeOnly Then
                        NumericValueType = NumericResponseValueType.RangeOnly
                    Else
                        NumericValueType = NumericResponseValueType.CorrectAndRange
                    End If
                Case "maxvalue"
                    _maximumValue = ReadXMLDouble(srData)
                    If NumericValueType = NumericResponseValueType.None OrElse NumericValueType = NumericResponseValueType.RangeOnly Then
                        NumericValueType = NumericResponseValueType.RangeOnly
                    Else
                        NumericValueType = NumericResponseValueType.CorrectAndRange
                    End If
                Case Else
                    LoadChild(srData)
            End Select
            EatWhiteSpace(srData)
        Loop
        ' Consumes the closing tag so the reader is left past this question.
        srData.Read()

    End Sub
    ''' <summary>
    ''' The limits written depend on NumericValueType, which is how Load recovers the type.
    ''' Responses, history and wager are left out when bQuestionList is True.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As System.Xml.XmlWriter, Optional ByVal bQuestionList As Boolean = False)
        xWriter.WriteStartElement("numeric")
        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then
            SaveFiles(xWriter, _files)
        End If
        If Standards.Count > 0 Then
            SaveStandards(xWriter)
        End If

        SimpleNode(xWriter, "correctvalue", _scoringInfo.Correct)
        SimpleNode(xWriter, "incorrectvalue", _scoringInfo.Incorrect)
        ConditionalNode(xWriter, "correctanswerindicator", Me.UseCorrectAnswerIndicator)
        ConditionalNode(xWriter, "speedscoring", _scoringInfo.SpeedScoring)

        Select Case Me.NumericValueType
            Case NumericResponseValueType.None
                ' No values to save
            Case NumericResponseValueType.CorrectAndRange
                SimpleNode(xWriter, "acceptablevalue", _acceptableValue)
                SimpleNode(xWriter, "minvalue", _minimumValue)
                SimpleNode(xWriter, "maxvalue", _maximumValue)
            Case NumericResponseValueType.CorrectOnly
                SimpleNode(xWriter, "acceptablevalue", _acceptableValue)
            Case NumericResponseValueType.RangeOnly
                SimpleNode(xWriter, "minvalue", _minimumValue)
                SimpleNode(xWriter, "maxvalue", _maximumValue)
        End Select
        SimpleNode(xWriter, "numericvaluetype", _scoringInfo.KeywordValueType)

        If bQuestionList = False Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If
        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' One string gives an exact value, and a blank one means no answer. Two strings give minimum
    ''' and maximum. Three give acceptable, minimum and maximum. Any other count clears the answer
    ''' type.
    ''' </summary>
    Public Sub SetAnswers(ByVal saAnswers() As String)

        Select Case saAnswers.Length
            Case 1
                If Trim(saAnswers(0)) = String.Empty Then
                    NumericValueType = NumericResponseValueType.None
                Else
                    _acceptableValue = GetDouble(saAnswers(0))
                    NumericValueType = NumericResponseValueType.CorrectOnly
                End If
            Case 2
                ' Order matters here: with "5" and "3" the minimum first becomes 5, then setting
                ' the maximum to 3 pulls the minimum down too, so both end at 3.
                MinimumValue = GetDouble(saAnswers(0))
                MaximumValue = GetDouble(saAnswers(1))
                NumericValueType = NumericResponseValueType.RangeOnly
            Case 3
                ' The acceptable value is written before the limits so the setters can pull it
                ' into range. Starting from all zeros, "7", "1", "5" ends with acceptable 5,
                ' minimum 1 and maximum 5.
                _acceptableValue = GetDouble(saAnswers(0))
                MinimumValue = GetDouble(saAnswers(1))
                MaximumValue = GetDouble(saAnswers(2))
                NumericValueType = NumericResponseValueType.CorrectAndRange
            Case Else
                NumericValueType = NumericResponseValueType.None
        End Select

    End Sub

    ''' <summary>
    ''' Non-numeric text scores as Incorrect unless the question carries no value. For a number,
    ''' CorrectOnly needs exact Double equality. RangeOnly and CorrectAndRange test only the
    ''' inclusive range, so the acceptable value plays no part there; a range of 1 to 5 accepts "5"
    ''' and rejects "5.5". A match takes its points from GetKeywordValue, and a miss takes
    ''' ScoringInfo.Incorrect.
    ''' </summary>
    Friend Overrides Function InternalScore(ByVal response As TTResponse) As Double
        If IsNumeric(response.Response) Then
            If ScoringInfo.KeywordValueType = TTValueType.NoValue Then
                response.State = TTValueType.NoValue
                response._points = 0
                Return response.Points
            End If
            Select Case Me.NumericValueType
                Case NumericResponseValueType.CorrectOnly
                    If CDbl(response.Response) = Me.AcceptableValue Then
                        Return GetKeywordValue(response)
                    Else
                        response.State = TTValueType.Incorrect
                        response._points = ScoringInfo.Incorrect
                        Return response.Points
                    End If
                Case NumericResponseValueType.RangeOnly, NumericResponseValueType.CorrectAndRange
                    If CDbl(response.Response) >= Me.MinimumValue AndAlso CDbl(response.Response) <= Me.MaximumValue Then
                        Return GetKeywordValue(response)
                    Else
                        response.State = TTValueType.Incorrect
                        response._points = ScoringInfo.Incorrect
                        Return response.Points
                    End If


                Case NumericResponseValueType.None
                    response.State = TTValueType.NoValue
                    response._points = 0
                    Return response.Points
                Case Else
                    response.State = TTValueType.NoValue
                    response._points = 0
                    Return response.Points
            End Select

        Else
            If ScoringInfo.KeywordValueType = TTValueType.NoValue Then
                response.State = TTValueType.NoValue
                response._points = 0
                Return response.Points
            End If
            response.State = TTValueType.Incorrect
            response._points = ScoringInfo.Incorrect
            Return response.Points
        End If
    End Function
    ''' <summary>
    ''' A matching answer gets the State and points named by KeywordValueType, so the type Incorrect
    ''' makes even a match score as incorrect. Any other type leaves State and points unchanged and
    ''' just returns Points.
    ''' </summary>
    Private Function GetKeywordValue(ByVal response As TTResponse) As Double
        Select Case ScoringInfo.KeywordValueType
            Case TTValueType.Correct
                response.State = TTValueType.Correct
                response._points = ScoringInfo.Correct
            Case TTValueType.Incorrect
                response.State = TTValueType.Incorrect
                response._points = ScoringInfo.Incorrect
            Case TTValueType.NoValue
                response.State = TTValueType.NoValue
                response._points = 0
        End Select
        Return response.Points
    End Function
    ''' <summary>
    ''' Only valid responses count, each with its VotingWeight. Answers are grouped by their Double
    ''' value in an ascending SortedList, so "5" and "5.0" share one result labelled with the first
    ''' text seen. Mean and population variance divide by the weighted count. TotalCorrect adds 1
    ''' per correct response regardless of weight.
    ''' </summary>
    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Dim Results As New SortedList(Of Double, TTResult), R As TTResponse, Result As TTResult
        Dim Count As Double = 0, TR As New TTResults
        TR.Title = Me.Text
        Dim Sum As Double = 0
        Dim RunningCount As Double = 0
        Dim MedianFound As Boolean = False
        Dim HaveMedianFirst As Boolean = False
        For Each R In GetRestrictedResponseSet(oList)
            If R.Invalid = False Then
                Sum += (CDbl(R.Response) * R.VotingWeight)
                If Results.ContainsKey(CDbl(R.Response)) = False Then
                    Result = New TTResult(UCase(R.Response), Nothing, 0)
                    Result.Key = UCase(R.Response)
                    Results.Add(CDbl(R.Response), Result)
                    Result.ValueType = R.State
                End If
                Results(CDbl(R.Response)).Count += R.VotingWeight
                Count += R.VotingWeight
                If R.State = TTValueType.Correct Then
                    TR.TotalCorrect += 1
                End If
            End If
        Next
        ' With no valid answers Mean stays 0, as variance and deviation do further down.
        If Count > 0 Then TR.Mean = Sum / Count
        Sum = 0
        ' One ascending pass gives both the squared deviations and the weighted median. If the
        ' running weight lands exactly on half the total, the median is that value averaged with
        ' the next. For values 2 and 4 of weight 1, after 2 the running weight is 1, which is
        ' exactly half, so the median is provisionally 2; after 4 it becomes (2+4)/2 = 3.
        For Each Result In Results.Values
            Sum += ((CDbl(Result.Key) - TR.Mean) ^ 2 * Result.Count)
            RunningCount = RunningCount + Result.Count
            If MedianFound = False Then
                If RunningCount * 2 = Count Then
                    TR.Median = CDbl(Result.Key)
                    HaveMedianFirst = True
                ElseIf RunningCount * 2 > Count Then
                    If HaveMedianFirst Then
                        TR.Median = (TR.Median + CDbl(Result.Key)) / 2.0
                    Else
                        TR.Median = CDbl(Result.Key)
                    End If
                    MedianFound = True
                End If
            End If
            TR.AddResult(Result.Key, Result)
        Next
        If Count = 0 Then
            TR.Variance = 0
            TR.StandardDeviation = 0
        Else
            TR.Variance = Sum / Count
            TR.StandardDeviation = Math.Sqrt(Sum / Count)
        End If

        Select Case NumericValueType
            Case NumericResponseValueType.None
                TR.CorrectValues = String.Empty
            Case NumericResponseValueType.CorrectAndRange
                TR.CorrectValues = Common.DisplayString(My.Resources.Localization.DisplayAcceptableMinAndMax, AcceptableValue, MinimumValue, MaximumValue)
            Case NumericResponseValueType.CorrectOnly
                TR.CorrectValues = AcceptableValue
            Case NumericResponseValueType.RangeOnly
                TR.CorrectValues = Common.DisplayString(My.Resources.Localization.DisplayMinAndMax, MinimumValue, MaximumValue)
        End Select
        TR.Participants = GetParticipantListCount(oList)
        ' Responders and Responses both get the weighted count, converted to Integer by CInt.
        TR.Responders = CInt(Count)
        TR.Responses = CInt(Count)
        Return TR
    End Function

    Public Overrides Function GetResults() As TTResults
        Return GetResults(Nothing)
    End Function

    ''' <summary>
    ''' Works from results already built by GetResults and converts each count with CInt.
    ''' CorrectOnly looks up the result named by the acceptable value. The range types add every
    ''' result whose name parses to a value inside the inclusive range. None gives 0.
    ''' </summary>
    Public Function GetMatchCount(ByVal results As TTResults) As Integer
        Dim MatchCount As Integer = 0
        Dim i As Integer
        Dim R As TTResult
        If NumericValueType = NumericResponseValueType.CorrectOnly Then
            MatchCount = results.ResultByName(AcceptableValue).Count
        ElseIf NumericValueType = NumericResponseValueType.CorrectAndRange Or NumericValueType = NumericResponseValueType.RangeOnly Then
            For i = 0 To results.Results.Count - 1
                R = results(i)
                If CDbl(R.Name) >= MinimumValue AndAlso CDbl(R.Name) <= MaximumValue Then
                    MatchCount += CInt(R.Count)
                End If
            Next
        End If
        Return MatchCount
    End Function

End Class
