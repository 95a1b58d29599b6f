' Models a matching question, in which each match item is paired with one of the inherited
' answers, and a response is a string of bullet characters with one character per match, in list
' order. The match list is kept the same length as ResponseLimit: the setter pads or trims it, and
' DeleteMatch and LoadMatches bring the limit back in line. AddResponse gathers each device's
' characters under a semaphore. InternalScore and GetResults then compare each character's answer
' with the answer expected at that position. Save and Load write and read everything inside a
' "matching" XML element, and the HTML builders show matches and answers in two side-by-side
' columns.
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class MatchingQuestion
    Inherits MultiChoiceQuestion

    ''' <summary>
    ''' One match item: the text and HTML shown for it, the answer it must be paired with, and an
    ''' optional score that replaces the question-wide value; changes to Text, HTML and Answer raise
    ''' a "Matches" change on the owning question.
    ''' </summary>
    Public Class MatchAnswer

#Region "Variables"
        Private ReadOnly _parent As TTQuestion = Nothing
        Private _text As String = String.Empty
        Private _html As String = String.Empty
        Private _answer As TTAnswer = Nothing
        Private _advScore As Double = 0
        Private _isOverridden As Boolean = False

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Friend, so items are only created inside the library; parent must be set, because the
        ''' setters, Score and HTMLWithFullImagePaths all dereference it.
        ''' </summary>
        Friend Sub New(parent As TTQuestion, Optional text As String = "", Optional html As String = "")
            _parent = parent
            _text = text
            _html = html
        End Sub

#End Region

#Region "Properties"
        Public Property Text As String
            Set(value As String)
                ' VB string comparison treats Nothing and "" as equal, so switching between them
                ' raises no notification.
                If _text <> value Then
                    _text = value
                    _parent.NotifyPropertyChanged("Matches")
                End If
            End Set
            Get
                Return _text
            End Get
        End Property

        Public Property HTML As String
            Set(value As String)
                If _html <> value Then
                    _html = value
                    _parent.NotifyPropertyChanged("Matches")
                End If
            End Set
            Get
                Return _html
            End Get
        End Property

        Public ReadOnly Property HTMLWithFullImagePaths
            Get
                ' Reads the working directory through the owning question's Parent, so the
                ' question must be attached before this is read.
                Return ConvertImagePathsToFull(HTML, _parent.Parent.WorkingDirectory)
            End Get
        End Property

        Public Property Answer As TTAnswer
            Set(value As TTAnswer)
                ' Reference comparison, so assigning the same TTAnswer object again raises no
                ' notification.
                If _answer IsNot value Then
                    _answer = value
                    _parent.NotifyPropertyChanged("Matches")
                End If
            End Set
            Get
                Return _answer
            End Get
        End Property

        Public ReadOnly Property IsOverriden As Boolean
            Get
                Return _isOverridden
            End Get
        End Property

        ''' <summary>
        ''' Only the flag decides whether the override applies; UnsetOverride clears the flag and
        ''' leaves the stored value in place.
        ''' </summary>
        Public Sub SetOverride(dScore As Double)
            _advScore = dScore
            _isOverridden = True
        End Sub

        Public Sub UnsetOverride()
            _isOverridden = False
        End Sub

        Public ReadOnly Property Score As Double
            Get
                ' Example: with ScoringInfo.Correct at 10 this returns 10, and after
                ' SetOverride(4) it returns 4 until UnsetOverride is called.
                If _isOverridden Then
                    Return _advScore
                Else
                    Return _parent.ScoringInfo.Correct
                End If
            End Get
        End Property

        ''' <summary>
        ''' Friend, so LoadMatches can swap in a whole loaded list and SaveMatches can write it
        ''' directly.
        ''' </summary>
        Friend _files As List(Of String) = New List(Of String)
        Public ReadOnly Property Files() As IEnumerable(Of String)
            Get
                Return _files
            End Get
        End Property

        Public Sub AddFile(sFile As String)
            ' Paths are trimmed and backslashes turned into forward slashes before the duplicate
            ' check, so " img\a.png" and "img/a.png" count as one file.
            If Not _files.Contains(Replace(Trim(sFile), "\", "/")) Then
                _files.Add(Replace(Trim(sFile), "\", "/"))
            End If
        End Sub

        Public Sub DeleteFile(sFile As String)
            ' Uses the same normalization, so a path added in either form can be removed.
            _files.Remove(Replace(Trim(sFile), "\", "/"))
        End Sub

#End Region

    End Class

#Region "Variables"
    ''' <summary>
    ''' Stays Nothing until the ResponseLimit setter first runs; every member that reads Count
    ''' depends on that having happened.
    ''' </summary>
    Private _matches As List(Of MatchAnswer)
    ''' <summary>
    ''' A single-slot semaphore, so only one AddResponse call at a time updates the response
    ''' dictionaries for this question.
    ''' </summary>
    Private oResponseLock As Semaphore
    ''' <summary>
    ''' Shared across all instances and read once from localized resources; it serves as the
    ''' placeholder text for padded matches and in HTML when a match has neither HTML nor text.
    ''' </summary>
    Protected Shared _emptyMatchText As String = My.Resources.Localization.EmptyMatchText
#End Region

#Region "Constructors"
    Public Sub New(oParent As TTSession)
        MyBase.New(oParent)
        oResponseLock = New Semaphore(1, 1)
    End Sub
#End Region


#Region "Properties"
    Public ReadOnly Property EmptyMatchText As String
        Get
            Return _emptyMatchText
        End Get
    End Property

    '!I do not like this ResponseLimit change the way it pads on match count change
    Public Overrides Property ResponseLimit As Integer
        Get
            Return MyBase.ResponseLimit
        End Get
        Set(value As Integer)
            ' Grows the list with placeholder matches that have no answer, or trims from the end,
            ' so the count equals the limit; e.g. 4 matches set to 6 gains two placeholders, and
            ' set to 3 loses the last match.
            If _matches Is Nothing Then
                _matches = New List(Of MatchAnswer)
            End If

            While _matches.Count < value
                _matches.Add(New MatchAnswer(Me, _emptyMatchText, ""))
            End While

            While _matches.Count > value
                _matches.RemoveAt(_matches.Count - 1)
            End While

            MyBase.ResponseLimit = value
        End Set
    End Property
#End Region

#Region "Load Routines"

    ''' <summary>
    ''' Only "matches" is handled here; every other child goes to the base loader, and the result is
    ''' always True.
    ''' </summary>
    Protected Overrides Function LoadChild(srData As XmlReader) As Boolean
        Select Case srData.Name
            Case "matches"
                LoadMatches(srData)
            Case Else
                MyBase.LoadChild(srData)
        End Select
        Return True
    End Function

    Public Overrides Sub Load(srData As XmlReader)
        ' Steps past the opening "matching" tag, dispatches children until its closing tag, then
        ' consumes that closing tag.
        srData.Read()
        While (srData.NodeType <> XmlNodeType.EndElement) OrElse (srData.Name <> "matching")
            LoadChild(srData)
            EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

#End Region

#Region "Match Methods"
    Default Public ReadOnly Property Match(matchIndex As Integer) As MatchAnswer
        Get
            ' Out-of-range indexes yield Nothing rather than throwing, which keeps Me(Index) safe
            ' to call for 0 through MatchCount - 1.
            If (matchIndex < 0) OrElse (matchIndex >= _matches.Count) Then Return Nothing
            Return _matches(matchIndex)
        End Get
    End Property

    Friend ReadOnly Property Matches() As IEnumerable(Of MatchAnswer)
        Get
            Return _matches
        End Get
    End Property

    Public ReadOnly Property MatchCount As Integer
        Get
            Return _matches.Count
        End Get
    End Property
#End Region

#Region "Set Match"
    Public Function SetMatch(matchIndex As Integer, sText As String, sHTML As String, ByVal oAnswer As TTAnswer) As Boolean
        ' Only fills existing slots and never grows the list; each property assignment can raise a
        ' "Matches" notification.
        If (matchIndex < 0) OrElse (matchIndex >= _matches.Count) Then Return False
        _matches(matchIndex).Text = sText
        _matches(matchIndex).HTML = sHTML
        _matches(matchIndex).Answer = oAnswer
        Return True
    End Function
#End Region

#Region "Delete Match"
    Public Function DeleteMatch(matchIndex As Integer) As Boolean
        ' Refuses when two or fewer matches remain, so at least two always stay; it writes
        ' MyBase.ResponseLimit directly to skip the padding setter, e.g. deleting one of 5 leaves
        ' 4 and sets the limit to 4.
        If (_matches.Count <= 2) OrElse (matchIndex < 0) OrElse (matchIndex >= _matches.Count) Then Return False
        _matches.RemoveAt(matchIndex)
        MyBase.ResponseLimit = _matches.Count
        Return True
    End Function
#End Region

    Public Sub ClearMatches()
        ' Leaves ResponseLimit untouched, so the count and the limit can differ until the limit is
        ' set again.
        _matches.Clear()
    End Sub

    Public Overrides ReadOnly Property MaxPoints As Double
        Get
            Dim dBasePoints As Double = 0
            ' All-or-nothing uses the larger of Correct and Incorrect, floored at zero; e.g.
            ' Correct 10 and Incorrect -2 give 10.
            If AllOrNothingScoring Then
                dBasePoints = IIf(ScoringInfo.Correct > ScoringInfo.Incorrect, ScoringInfo.Correct, ScoringInfo.Incorrect)
                Return IIf(dBasePoints > 0, dBasePoints, 0)
            End If

            ' Otherwise adds, for each match, the larger of its score and Incorrect; e.g. three
            ' matches scoring 10, 10 and an override of 4 with Incorrect -2 give 24.
            For Each oMatch As MatchAnswer In _matches
                dBasePoints += IIf(oMatch.Score > _scoringInfo.Incorrect, oMatch.Score, _scoringInfo.Incorrect)
            Next
            Return IIf(dBasePoints > 0, dBasePoints, 0)
        End Get
    End Property

#Region "Results Routines"

    Public Overrides ReadOnly Property TPQuestionType As TTQuestionType
        Get
            Return TTQuestionType.Matching
        End Get
    End Property

    Public Overrides Function AddResponse(deviceID As String, response As String, timeStamp As Date) As TTResponse
        Asked = True
        ' Static locals in an instance method persist per object; this flag only drives a debug
        ' print when a call arrives while another call for this question is still inside.
        Static responseBlock As Boolean = False
        If responseBlock Then
            Debug.Print("Blocked")
        Else
            responseBlock = True
        End If

        ' Leading zeros are stripped, so "007" and "7" key the same response and responder.
        deviceID = LTrimZeros(deviceID)
        ' Taken before any response work and released in the Finally below, which every return
        ' inside the Try passes through.
        oResponseLock.WaitOne()

        ' Records the raw input before validation, so null and invalid responses reach it too.
        AddResponseEntry(deviceID, response, timeStamp)

        Try
            Dim tpResponse As TTResponse
            Dim index As Integer
            Dim sFixed As String = String.Empty

            'Deal with null response
            If response Is Nothing Then
                ' A null response blanks an existing device's answer string and updates its time;
                ' unknown devices get no object, and the caller gets Nothing either way.
                If _responses.ContainsKey(deviceID) Then
                    tpResponse = _responses(deviceID)
                    tpResponse.Response = String.Empty
                    tpResponse.Time = timeStamp
                End If
                Return Nothing
            End If
            For index = 0 To response.Length - 1
                ' Any character outside Valid hands the whole response to DealWithInvalid, and the
                ' valid characters gathered so far are discarded.
                If Valid.Contains(response.Chars(index)) Then
                    sFixed &= response.Chars(index)
                Else
                    Return DealWithInvalid(deviceID, response, timeStamp)
                End If
            Next
            If sFixed = String.Empty Then Return Nothing

            'Get response object
            If _responses.ContainsKey(deviceID) Then
                tpResponse = _responses(deviceID)
            Else
                ' For a new device, registers the responder with the session and builds a response
                ' object linked both ways: under the device ID in this question, and under this
                ' question's Key in the responder, replacing any old entry.
                If Not Parent._responders.ContainsKey(deviceID) Then
                    AddResponder(deviceID)
                End If
                tpResponse = GetNewResponseObject()
                tpResponse.Responder = AddResponder(deviceID)
                tpResponse.Question = Me
                tpResponse.Response = String.Empty
                _responses.Add(deviceID, tpResponse)
                If tpResponse.Responder._responses.ContainsKey(Key) Then tpResponse.Responder._responses(Key) = tpResponse Else tpResponse.Responder._responses.Add(Key, tpResponse)
            End If
            ' New characters append to earlier ones, and Right keeps only the last ResponseLimit;
            ' e.g. with limit 3, "12" plus "34" gives "1234", which becomes "234".
            tpResponse.Response = Right(tpResponse.Response & sFixed, ResponseLimit)
            tpResponse.Time = timeStamp
            Return tpResponse
        Catch
        Finally
            oResponseLock.Release()
            responseBlock = False
        End Try
        ' Reached only when an exception was caught in the Try block.
        Return Nothing
    End Function

    Friend Overrides Function InternalScore(response As TTResponse) As Double
        Dim sResp As Char
        Dim dPoints As Double = 0
        Dim state As TTValueType = TTValueType.NoValue
        Dim responseIndex As Integer
        Dim matchIndex As Integer = 0
        Dim correct As Integer = 0

        ' Each character is turned into an answer index; under any style other than NUMERIC_ZERO,
        ' '1' maps to 0 and '0' maps to 9 for the tenth bullet. The character at position i is
        ' checked against match i.
        For Each sResp In response.Response
            responseIndex = Asc(sResp) - Asc("0")
            If Me.BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
                responseIndex -= 1
                If responseIndex = -1 Then responseIndex = 9
            End If

            ' An index outside the answer list marks the whole response invalid and scores 0 at
            ' once.
            If responseIndex < 0 OrElse responseIndex > _answers.Count - 1 Then
                response.Invalid = True
                response._points = 0
                response.State = TTValueType.NoValue
                Return 0
            End If

            ' A response with more characters than there are matches is treated the same way.
            If (matchIndex >= _matches.Count) Then
                'There is a response but we have already processed in all answers.  Invalid!
                response.Invalid = True
                response._points = 0
                response.State = TTValueType.NoValue
                Return 0
            End If

            ' Reference equality with the answer object; state turns Correct only on the first
            ' hit, and any miss fixes it as Incorrect.
            If _matches(matchIndex).Answer Is _answers(responseIndex) Then
                correct += 1
                dPoints += _matches(matchIndex).Score

                If state = TTValueType.NoValue Then state = TTValueType.Correct
            Else
                state = TTValueType.Incorrect
                dPoints += _scoringInfo.Incorrect
            End If
            matchIndex += 1

        Next
        ' Positions the response left unfilled count as misses; e.g. with 3 matches and one
        ' correct character, the score is that match's Score plus 2 × Incorrect, and the state is
        ' Incorrect.
        Do While matchIndex < _matches.Count
            state = TTValueType.Incorrect
            dPoints += _scoringInfo.Incorrect
            matchIndex += 1
        Loop


        ' All-or-nothing awards Correct only when every position matched; with no matches the
        ' state stays NoValue, and _points is not set here.
        If AllOrNothingScoring Then
            If state = TTValueType.Correct Then
                response._points = _scoringInfo.Correct
            ElseIf state = TTValueType.Incorrect Then
                response._points = _scoringInfo.Incorrect
            End If
        Else
            response._points = dPoints
        End If

        response.State = state
        ' Counts correct positions whatever the scoring mode.
        response.GoodMatches = correct
        Return response._points
    End Function

    Public Overrides Function GetResults() As TTResults
        Return GetResults(Nothing)
    End Function

    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Dim totalResponses As Integer = 0
        Dim totalResponders As Double = 0
        Dim result As TTResults = New TTResults()
        result.Title = Me.Text
        Dim iAns As Integer
        Dim Index As Integer
        ' Adds one result row per match, keyed by its text and labelled with the bullet of its
        ' expected answer, so row i lines up with response position i.
        For Index = 0 To _matches.Count - 1
            Dim sBullet As String = GetBullet(_answers.IndexOf(Match(Index).Answer))
            result.AddResult(Match(Index).Text, New TTResult("(" & sBullet & ") " & Match(Index).Text))
        Next
        For Each tpResponse As TTResponse In GetRestrictedResponseSet(oList)
            iAns = 0
            ' Adds the response's voting weight to row i for each correctly matched position;
            ' unlike InternalScore, extra characters or out-of-range characters are skipped rather
            ' than making the response invalid.
            For Each sChar As Char In tpResponse.Response
                Index = Asc(sChar) - Asc("0")
                If Me.BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
                    Index -= 1
                    If Index = -1 Then Index = 9
                End If

                If (iAns < _matches.Count) AndAlso (Index < _answers.Count) Then
                    If _matches(iAns).Answer Is _answers(Index) Then
                        result(iAns).Count += tpResponse.VotingWeight
                    End If
                End If
                iAns += 1
            Next
            totalResponders += tpResponse.VotingWeight
            ' Counts each responder as ResponseLimit responses, scaled by weight, whatever number
            ' of characters they actually sent.
            totalResponses += tpResponse.VotingWeight * ResponseLimit
        Next
        result.Participants = GetParticipantListCount(oList)
        result.Responders = totalResponders
        result.Responses = totalResponses
        Return result
    End Function

    Public Overrides ReadOnly Property IsGraded As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Save Routines"
    ''' <summary>
    ''' Writes matches in list order, because position is what ties a match to a response character;
    ''' an unset Answer is assigned the first answer before writing, which changes the question and
    ''' needs at least one answer.
    ''' </summary>
    Private Sub SaveMatches(ByRef xWriter As XmlWriter)
        Dim iPtr As Integer
        xWriter.WriteStartElement("matches")

        For iPtr = 0 To _matches.Count - 1
            xWriter.WriteStartElement("match")
            SimpleNode(xWriter, "matchtext", _matches.Item(iPtr).Text)
            SimpleNode(xWriter, "matchhtml", _matches.Item(iPtr).HTML)
            If _matches(iPtr).Answer Is Nothing Then
                _matches(iPtr).Answer = _answers(0)
                SimpleNode(xWriter, "answer", ShowGUID(_matches(iPtr).Answer.ID))
            Else
                SimpleNode(xWriter, "answer", ShowGUID(_matches(iPtr).Answer.ID))
            End If

            ' Always written as 1; "manualvalue" follows only for overridden matches, and Score
            ' then returns the override.
            SimpleNode(xWriter, "valuetype", 1)
            If _matches(iPtr).IsOverriden Then
                SimpleNode(xWriter, "manualvalue", _matches(iPtr).Score)
            End If

            If _matches(iPtr)._files.Count > 0 Then SaveFiles(xWriter, _matches(iPtr)._files)
            xWriter.WriteEndElement()
        Next

        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Gathers one match's fields until its end tag, commits them through SetMatch at the next
    ''' index, then resets; entries past the current list length are dropped because SetMatch
    ''' returns False.
    ''' </summary>
    Private Sub LoadMatches(ByVal srData As XmlReader)
        Dim sText As String = String.Empty
        Dim sHTML As String = String.Empty
        Dim oAns As TTAnswer = Nothing
        Dim index As Integer = 0
        Dim answer As String
        Dim bManual As Boolean = False
        Dim dMan As Double = 0
        Dim oFiles As New List(Of String)

        srData.Read()
        EatWhiteSpace(srData)
        While (srData.NodeType <> XmlNodeType.EndElement) OrElse (srData.Name <> "matches")
            Select Case srData.Name
                Case "match"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        ' A missing answer GUID, or one that matches no loaded answer, falls back
                        ' to the first answer.
                        If oAns Is Nothing Then oAns = _answers(0)

                        If SetMatch(index, sText, sHTML, oAns) Then
                            If bManual Then Me.Match(index).SetOverride(dMan)
                            ' The loaded file list replaces the match's list outright instead of
                            ' being merged through AddFile.
                            Me.Match(index)._files = oFiles
                        End If
                        oFiles = New List(Of String)
                        oAns = Nothing
                        sText = String.Empty
                        sHTML = String.Empty
                        bManual = False
                        dMan = 0
                        index += 1
                    End If
                    srData.Read()
                Case "matchtext"
                    sText = XMLUnEscape(ReadXMLString(srData))
                Case "matchhtml"
                    sHTML = XMLUnEscape(ReadXMLString(srData))
                Case "valuetype"
                    ReadXMLInteger(srData)      'Not doing this anymore but keeping for backward compatibility. as of 3/27/2003 type is always 1
                Case "manualvalue"
                    bManual = True
                    dMan = ReadXMLDouble(srData)
                Case "answer"
                    answer = XMLUnEscape(ReadXMLString(srData))
                    ' The GUID is resolved against answers that are already loaded, which is why
                    ' Save writes the answers before the matches.
                    For iIndex As Integer = 0 To _answers.Count - 1
                        If answer = ShowGUID(_answers(iIndex).ID) Then
                            oAns = _answers(iIndex)
                            Exit For
                        End If
                    Next
                Case "files"
                    oFiles = LoadFiles(srData)
                Case Else
                    DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        End While
        srData.Read()

        'make sure match count matches limit
        If _matches.Count <> ResponseLimit Then
            ' Sets the backing field directly, bypassing the setter, so the limit follows the
            ' loaded matches without any padding or trimming.
            _responseLimit = _matches.Count
        End If
    End Sub

    Public Overrides Sub Save(ByRef xWriter As XmlWriter, Optional ByVal bQuestionList As Boolean = False)
        ' Child order matters on reload: answers must precede matches for the GUID lookup; passing
        ' bQuestionList leaves out responses, history and wager.
        xWriter.WriteStartElement("matching")
        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then SaveFiles(xWriter, _files)
        If Standards.Count > 0 Then SaveStandards(xWriter)
        SimpleNode(xWriter, "correctvalue", _scoringInfo.Correct)
        SimpleNode(xWriter, "incorrectvalue", _scoringInfo.Incorrect)
        ConditionalNode(xWriter, "speedscoring", _scoringInfo.SpeedScoring)
        SimpleNode(xWriter, "responselimit", ResponseLimit)
        ConditionalNode(xWriter, "allowduplicates", AllowDuplicates)
        SimpleNode(xWriter, "bulletstyle", BulletStyle)
        ConditionalNode(xWriter, "allornothingscoring", AllOrNothingScoring)
        SaveAnswers(xWriter)
        SaveMatches(xWriter)
        If Not bQuestionList Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If
        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
    End Sub
#End Region

#Region "Export"

    ''' <summary>
    ''' Builds the same markup as the ResponseWare variant; only the final path processing differs.
    ''' </summary>
    Friend Overrides Function GenerateQuestionHTML(showCorrectAnswer As Boolean, displayAnswers As TTAnswer()) As String
        Dim htmlOutput As New StringBuilder
        BuildHTMLStart(htmlOutput)
        BuildHTMLQuestion(htmlOutput)
        BuildHTMLMatching(htmlOutput, showCorrectAnswer)
        BuildHTMLEnd(htmlOutput)
        Return ProcessHTMLForFullPath(htmlOutput.ToString())
    End Function

    Friend Overrides Function GenerateResponseWareQuestionHTML(displayAnswers As TTAnswer(), showCorrectAnswer As Boolean) As String
        Dim htmlOutput As New StringBuilder
        BuildHTMLStart(htmlOutput)
        BuildHTMLQuestion(htmlOutput)
        BuildHTMLMatching(htmlOutput, showCorrectAnswer)
        BuildHTMLEnd(htmlOutput)
        Return ProcessHTMLForResponseWare(htmlOutput.ToString())
    End Function

    ''' <summary>
    ''' Builds two left-floated columns, each 45% wide: a table of bulleted matches on the left and
    ''' the answer table on the right.
    ''' </summary>
    Protected Sub BuildHTMLMatching(htmlOutput As StringBuilder, showCorrectAnswer As Boolean)
        'Write out matches
        Dim sCellStyle As String
        Dim sBulleCellStyle As String
        htmlOutput.AppendLine("<div style=""float: left; width: 45%; padding-right: 10px;"">")
        htmlOutput.AppendLine("<table style=""width: 100%; table-layout:fixed;"">")

        sCellStyle = "'padding-left:0.5em; padding-bottom: 14px; font-family: " & Parent.Template.AnswerFont & "; font-size: " & Parent.Template.AnswerFontSize & "px;'"
        ' Widens the bullet cell from 1.3em to 1.8em only when there are exactly ten matches and
        ' the style is not NUMERIC_ZERO.
        If MatchCount = 10 AndAlso BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
            sBulleCellStyle = "'vertical-align: top; text-align:right; font-size: " & Parent.Template.AnswerFontSize & "px;width:1.8em;'"
        Else
            sBulleCellStyle = "'vertical-align: top; text-align:right; font-size: " & Parent.Template.AnswerFontSize & "px;width:1.3em;'"
        End If

        For Index As Integer = 0 To MatchCount - 1
            htmlOutput.AppendLine("<tr>")
            htmlOutput.AppendLine("<td style=" & sBulleCellStyle & ">")
            htmlOutput.AppendLine(GetMatchBullet(Index) & ". </td>")
            ' Shows the first non-empty of HTML and Text, and falls back to the shared placeholder
            ' text when both are empty.
            If Me(Index).HTML <> String.Empty Then
                htmlOutput.AppendLine("<td style=" & sCellStyle & ">")
                htmlOutput.AppendLine(Me(Index).HTML)
            ElseIf Me(Index).Text <> String.Empty Then
                htmlOutput.AppendLine("<td style=" & sCellStyle & ">")
                htmlOutput.AppendLine(Me(Index).Text)
            Else
                htmlOutput.AppendLine("<td style=" & sCellStyle & ">")
                htmlOutput.AppendLine(_emptyMatchText)
            End If
            htmlOutput.AppendLine("</td>")
            htmlOutput.AppendLine("</tr>")
        Next

        htmlOutput.AppendLine("</table>")
        htmlOutput.AppendLine("</div>")


        'Write out answers



        htmlOutput.AppendLine("<div class='TPAnswer' style=""float: left; width: 45%;"">")
        BuildHTMLAnswerTable(htmlOutput, _answers.ToArray(), False)
        htmlOutput.AppendLine("</div>")
    End Sub

    Public Overrides Function GetQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String
        Return GenerateQuestionHTML(showCorrectAnswer, _answers.ToArray())
    End Function

    Public Function GetMatchBullet(matchIndex As Integer) As String
        ' Uses _bulletNormal for the two alpha answer styles and _bulletUpperAlpha for every other
        ' style, indexed by match position.
        If BulletStyle = TTBulletStyle.ALPHA_UPPER OrElse BulletStyle = TTBulletStyle.ALPHA_LOWER Then
            GetMatchBullet = _bulletNormal(matchIndex)
        Else
            GetMatchBullet = _bulletUpperAlpha(matchIndex)
        End If
    End Function

#End Region

End Class
