' Models a free-text question: device answers are stored trimmed, scored by whole-text comparison
' against a keyword list, saved to and loaded from XML, and grouped by text for results. Within
' this class the keyword list changes through AddKeyword, RemoveKeyword, ClearKeywords and
' SetKeywords, and each sends a change notice. Load fills the list through AddKeyword, so loaded
' keywords are split, trimmed and de-duplicated in the same way as typed ones.
Imports System.Xml

Public Class ShortAnswerQuestion
    Inherits Lorvonia.TTSessionLibrary.TTQuestion

    Friend _keywords As New List(Of String)
    Public Property IsCaseSensitive As Boolean = False
    Public Property IsWordCloud As Boolean = False
    ''' <summary>
    ''' Only when KeywordValueType is Correct, this is the larger of the correct and incorrect point
    ''' values, floored at 0; Correct -1 with Incorrect -4 gives 0. Every other type gives 0.
    ''' </summary>
    Public Overrides ReadOnly Property MaxPoints As Double
        Get
            Dim Points As Double

            Select Case ScoringInfo.KeywordValueType
                Case TTValueType.Correct
                    Points = ScoringInfo.Correct
                    If Points < ScoringInfo.Incorrect Then Points = ScoringInfo.Incorrect
                    If Points < 0 Then
                        Return 0
                    Else
                        Return Points
                    End If
                Case TTValueType.NoValue
                    Return 0
                Case Else
                    Return 0
            End Select
        End Get
    End Property
    ''' <summary>
    ''' There is no validity check here, and the text is trimmed before it is stored. The emptiness
    ''' test runs on the untrimmed text, so an answer of only spaces is accepted and stored as an
    ''' empty string. Leading zeros are stripped from the device ID so padded and unpadded IDs share
    ''' one entry.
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
            If response <> String.Empty Then
                R = _responses(deviceID)
                R.Response = response.Trim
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
                R = GetNewResponseObject()
                R.Responder = AddResponder(deviceID)
                R.Question = Me
                R.Response = response.Trim
                ' The responder may already hold an entry under this question's Key, so it is
                ' overwritten to point at the new response rather than added twice.
                If R.Responder._responses.ContainsKey(Key) Then
                    R.Responder._responses(Key) = R
                Else
                    R.Responder._responses.Add(Key, R)
                End If
                R.Time = timeStamp
                _responses.Add(deviceID, R)
                Return R
            Else
                ' Do nothing.  Blank / invalid response
                Return Nothing
            End If
        End If
    End Function

    Public Overrides ReadOnly Property IsGraded As Boolean
        Get
            Return ScoringInfo.KeywordValueType <> TTValueType.NoValue
        End Get
    End Property

    ''' <summary>
    ''' The keywords element is written only when at least one keyword exists. Responses, history
    ''' and wager are left out for a question-list save.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As XmlWriter, Optional ByVal bQuestionList As Boolean = False)
        xWriter.WriteStartElement("shortanswer")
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
        SimpleNode(xWriter, "keywordvaluetype", _scoringInfo.KeywordValueType)
        ConditionalNode(xWriter, "casesensitive", Me.IsCaseSensitive)
        ConditionalNode(xWriter, "wordcloud", Me.IsWordCloud)
        If _keywords.Count > 0 Then
            xWriter.WriteStartElement("keywords")
            For Each S As String In _keywords
                SimpleNode(xWriter, "keyword", S)
            Next

            xWriter.WriteEndElement()
        End If

        If bQuestionList = False Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If
        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' An empty keywords element has no children, so only the final Read is needed to pass it.
    ''' Otherwise each keyword child goes through AddKeyword and other children are discarded up to
    ''' the keywords end tag, which the final Read consumes.
    ''' </summary>
    Protected Sub LoadKeywords(ByVal srData As XmlReader)

        If srData.IsEmptyElement = False Then

            srData.Read()
            EatWhiteSpace(srData)
            Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "keywords"
                Select Case srData.Name
                    Case "keyword"
                        Me.AddKeyword(ReadXMLString(srData))
                    Case Else
                        DestroyUnknownNode(srData)
                End Select
                EatWhiteSpace(srData)
            Loop
        End If
        srData.Read()
    End Sub
    ''' <summary>
    ''' Each recognised setting is applied directly as it is read, and every other element goes to
    ''' LoadChild.
    ''' </summary>
    Public Overrides Sub Load(ByVal srData As XmlReader)
        srData.Read()

        Do Until srData.NodeType = XmlNodeType.EndElement OrElse srData.Name = "shortanswer"
            Select Case srData.Name
                Case "keywordvaluetype"
                    ScoringInfo.KeywordValueType = ReadXMLInteger(srData)
                Case "casesensitive"
                    IsCaseSensitive = ReadXMLBoolean(srData)
                Case "wordcloud"
                    IsWordCloud = ReadXMLBoolean(srData)
                Case "keywords"
                    LoadKeywords(srData)
                Case Else
                    LoadChild(srData)
            End Select
            EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    Public Overrides ReadOnly Property TPQuestionType() As TTQuestionType
        Get
            Return TTQuestionType.ShortAnswer
        End Get
    End Property
    Public Overrides ReadOnly Property BaseQuestionType() As TTQuestionType
        Get
            Return TTQuestionType.ShortAnswer
        End Get
    End Property

    Public Sub New(ByVal oParent As TTSession)
        MyBase.New(oParent)
    End Sub
    Public Overrides Function GetResults() As TTResults
        Return GetResults(Nothing)
    End Function
    ''' <summary>
    ''' Responses are grouped by text, upper-cased unless IsCaseSensitive, so "Paris" and "paris"
    ''' share one result when case is ignored. Each response counts with its VotingWeight. Invalid
    ''' responses are not skipped and no statistics are computed. A result takes its ValueType from
    ''' the first response that created it, and TotalCorrect adds 1 per correct response regardless
    ''' of weight.
    ''' </summary>
    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Dim Results As New SortedList(Of String, TTResult), R As TTResponse, Result As TTResult
        Dim Count As Double = 0, TR As New TTResults
        TR.Title = Me.Text
        Dim S As String = String.Empty
        For Each R In GetRestrictedResponseSet(oList)
            If Me.IsCaseSensitive Then
                S = R.Response
            Else
                S = UCase(R.Response)
            End If
            If Results.ContainsKey(S) = False Then
                Result = New TTResult(S, Nothing, 0)
                Result.Key = S
                Results.Add(S, Result)
                Result.ValueType = R.State
            End If
            Results(S).Count += R.VotingWeight
            Count += R.VotingWeight
            If R.State = TTValueType.Correct Then
                TR.TotalCorrect += 1
            End If
        Next
        For Each Result In Results.Values
            TR.AddResult(Result.Key, Result)
        Next
        TR.CorrectValues = Join(_keywords.ToArray, ";")
        TR.Participants = GetParticipantListCount(oList)
        TR.Responders = CInt(Count)
        TR.Responses = CInt(Count)
        TR.IsCaseSensitive = IsCaseSensitive
        Return TR
    End Function
    ''' <summary>
    ''' With no keywords, every answer gets the outcome named by KeywordValueType, so any text can
    ''' be correct. With keywords, NoValue gives 0 points; otherwise the whole answer must equal one
    ''' keyword, with no substring match, ignoring case unless IsCaseSensitive. With keywords Paris
    ''' and Rome and case ignored, "paris" is Correct but "Paris, France" is Incorrect.
    ''' </summary>
    Friend Overrides Function InternalScore(ByVal response As TTResponse) As Double
        Dim Keyword As String
        If _keywords.Count = 0 Then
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
                Case Else
                    response.State = TTValueType.NoValue
                    response._points = 0
            End Select
            Return response._points
        Else
            If ScoringInfo.KeywordValueType = TTValueType.NoValue Then
                response.State = TTValueType.NoValue
                response._points = 0
                Return response._points
            Else
                For Each Keyword In _keywords
                    If String.Compare(Keyword, response.Response, Not _IsCaseSensitive) = 0 Then
                        response.State = TTValueType.Correct
                        response._points = ScoringInfo.Correct
                        Return response.Points
                    End If
                Next
                response.State = TTValueType.Incorrect
                response._points = ScoringInfo.Incorrect
                Return response.Points
            End If
        End If
    End Function
    Public ReadOnly Property Keywords As IReadOnlyList(Of String)
        Get
            Return _keywords
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for an index outside 0 to KeywordCount-1 instead of throwing.
    ''' </summary>
    Public ReadOnly Property Keywords(ByVal keywordsIndex As Integer) As String
        Get
            If keywordsIndex < 0 OrElse keywordsIndex >= _keywords.Count Then
                Return Nothing
            Else
                Return _keywords.Item(keywordsIndex)
            End If
        End Get
    End Property
    Public ReadOnly Property KeywordCount As Integer
        Get
            Return _keywords.Count
        End Get
    End Property
    ''' <summary>
    ''' Text containing the localized separator is split, and each piece is added by a recursive
    ''' call, so one call can add several keywords. A single keyword is trimmed and added only if no
    ''' existing keyword equals it by StrComp, which compares case-sensitively by default, so
    ''' "Paris" and "paris" are both kept. Blank or Nothing input changes nothing and sends no
    ''' notice. A duplicate adds nothing but still raises QuestionChanged.
    ''' </summary>
    Public Sub AddKeyword(ByVal sKeyword As String)
        Dim I As Integer
        If sKeyword IsNot Nothing AndAlso Trim(sKeyword) <> String.Empty Then
            If sKeyword.Contains(My.Resources.Localization.KeywordSeperator) Then
                Dim Seperators() As String = Split(sKeyword, Trim(My.Resources.Localization.KeywordSeperator))
                For Each sKeyword In Seperators
                    Me.AddKeyword(sKeyword)
                Next
                Parent.RaiseQuestionChanged(Me)
            Else
                sKeyword = sKeyword.Trim
                For I = 0 To _keywords.Count - 1
                    If StrComp(_keywords(I), sKeyword) = 0 Then
                        Parent.RaiseQuestionChanged(Me)
                        Exit Sub
                    End If
                Next
                _keywords.Add(sKeyword)
                Parent.RaiseQuestionChanged(Me)
            End If
        End If
    End Sub
    Public Sub RemoveKeyword(ByVal keywordsIndex As Integer)
        ' RemoveAt throws for an index outside the list, and the change notice is then not sent.
        _keywords.RemoveAt(keywordsIndex)
        Parent.RaiseQuestionChanged(Me)
    End Sub
    Public Sub ClearKeywords()
        _keywords.Clear()
        Parent.RaiseQuestionChanged(Me)
    End Sub
    ''' <summary>
    ''' The list is cleared first and each entry then goes through AddKeyword, which splits, trims
    ''' and de-duplicates it. Nothing leaves the list empty. The Keywords property change is raised
    ''' either way.
    ''' </summary>
    Public Sub SetKeywords(ByVal saKeywords() As String)
        Dim Keyword As String
        _keywords.Clear()

        If saKeywords IsNot Nothing Then
            For Each Keyword In saKeywords
                AddKeyword(Keyword)
            Next
        End If
        Me.NotifyPropertyChanged("Keywords")

    End Sub
    ''' <summary>
    ''' Totals the counts of the results found under each keyword's name, converting each with CInt.
    ''' </summary>
    Public Function GetMatchCount(ByVal results As TTResults) As Integer
        Dim MatchCount As Integer = 0
        Dim S As String
        For Each S In Keywords
            MatchCount += CInt(results.ResultByName(S).Count)
        Next
        Return MatchCount
    End Function
End Class
