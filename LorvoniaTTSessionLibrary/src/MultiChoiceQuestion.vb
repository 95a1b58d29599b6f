' Models a multiple-choice question with up to ten answers. It stores the answers, turns keypad
' keys from devices into stored responses, scores those responses, tallies results and renders
' question HTML. The bullet style decides how a key maps to an answer: under NUMERIC_ZERO key "0"
' is the first answer, and under every other style "1" is the first and "0" the tenth. Valid,
' AnswerLookup, InternalScore, ScoreSingle and GetResults all apply that same mapping. AddResponse
' takes a one-key path through AddSingleResponse when ResponseLimit is 1 and otherwise builds a
' multi-key string; responses are kept in _responses by device ID and in each responder's own
' dictionary by Key. Save and Load/LoadChild/LoadAnswers write and read the same "multichoice" XML
' element, and AddAnswer and RemoveAnswer keep versioned copies of the question in step.
Imports System.Text
Imports System.Xml
Imports RenriBex

Public Class MultiChoiceQuestion
    Inherits TTQuestion
    Implements ITTMultiChoiceQuestion

    ''' <summary>
    ''' Each bullet table holds ten entries, one per answer slot, which matches the ten-answer cap
    ''' in AddAnswer; GetBullet indexes these tables by answer position.
    ''' </summary>
    Protected Shared _bulletNormal() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"}
    Protected Shared _bulletUpperAlpha() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J"}
    Protected Shared _bulletLowerAlpha() As String = {"a", "b", "c", "d", "e", "f", "g", "h", "i", "j"}
    Protected Shared _bulletLowerRoman() As String = {"i", "ii", "iii", "iv", "v", "vi", "vii", "viii", "ix", "x"}
    Protected Shared _bulletUpperRoman() As String = {"I", "II", "III", "IV", "V", "VI", "VII", "VIII", "IX", "X"}
    ''' <summary>
    ''' Shown in rendered HTML for an answer that has neither HTML nor text.
    ''' </summary>
    Protected Shared _emptyAnswerText As String = My.Resources.Localization.EmptyAnswerText

    Public Property AllowDuplicates As Boolean = False
    Public Property BulletStyle As TTBulletStyle = TTBulletStyle.NUMERIC
    Public Property TrueFalse As Boolean = False
    Public Property GroupName As String = String.Empty
    Private _allOrNothingScoring As Boolean = False
    ''' <summary>
    ''' Number of keys a device may hold at once; a value of 1 selects the single-response path. The
    ''' ResponseLimit setter keeps it within 1 to 10.
    ''' </summary>
    Protected _responseLimit As Integer = 1
    ''' <summary>
    ''' A one-slot semaphore, so only one AddResponse call at a time changes the response
    ''' dictionaries.
    ''' </summary>
    Private _ResponseLock As New Threading.Semaphore(1, 1)
    ''' <summary>
    ''' The value -2 marks the cached highest answer as stale, so HighestResponse recomputes it
    ''' through GetResults; -1 means GetResults found no counted key.
    ''' </summary>
    Protected _highestResponse As Integer = -2

    Public Sub New(oParent As TTSession)
        MyBase.New(oParent)
    End Sub

    ''' <summary>
    ''' Writes scoring and display settings as child nodes, then the answers. When bQuestionList is
    ''' set, responses, response history and wager are left out, so the written element carries only
    ''' the question definition.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)
        xWriter.WriteStartElement("multichoice")

        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then
            SaveFiles(xWriter, _files)
        End If

        If Standards.Count > 0 Then
            SaveStandards(xWriter)
        End If

        SimpleNode(xWriter, "correctvalue", _scoringInfo.Correct)
        SimpleNode(xWriter, "incorrectvalue", _scoringInfo.Incorrect)
        SimpleNode(xWriter, "responselimit", _responseLimit)
        ConditionalNode(xWriter, "allowduplicates", AllowDuplicates)
        ConditionalNode(xWriter, "allornothingscoring", _allOrNothingScoring)
        SimpleNode(xWriter, "bulletstyle", CInt(BulletStyle))
        ConditionalNode(xWriter, "correctanswerindicator", UseCorrectAnswerIndicator)
        ConditionalNode(xWriter, "speedscoring", _scoringInfo.SpeedScoring)
        ConditionalNode(xWriter, "demographic", _demographicAssignment)
        ConditionalNode(xWriter, "team", _team)
        ConditionalNode(xWriter, "truefalse", TrueFalse)

        ' Group name and participant-list flag are written only for demographic questions;
        ' LoadChild reads them whenever they are present.
        If _demographicAssignment Then
            SimpleNode(xWriter, "groupname", GroupName)
            ConditionalNode(xWriter, "includeinparticipantlist", IncludeinParticipantList)
        End If

        SaveAnswers(xWriter)
        If Not bQuestionList Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If
        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one "answer" node per answer in list order, so order and bullets survive a reload.
    ''' "manualvalue" is written only for answers whose points were overridden, and LoadAnswers uses
    ''' its presence to decide whether to call SetPoints.
    ''' </summary>
    Protected Sub SaveAnswers(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("answers")

        For Each ans As TTAnswer In _answers
            xWriter.WriteStartElement("answer")
            SimpleNode(xWriter, "guid", ShowGUID(ans.ID))
            SimpleNode(xWriter, "answertext", ans.Text)
            ConditionalNode(xWriter, "answerhtml", ans.HTML)
            SimpleNode(xWriter, "valuetype", CInt(ans.ValueType))

            If ans.IsOverriden Then
                SimpleNode(xWriter, "manualvalue", ans.Points)
            End If

            If ans._files.Count > 0 Then
                SaveFiles(xWriter, ans._files)
            End If

            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Reads a "files" element and returns the path of each "file" child in order; an empty element
    ''' gives an empty list. Each path is read into sPath and added to the list when the closing
    ''' "file" tag is reached.
    ''' </summary>
    Protected Function LoadFiles(ByVal srdata As XmlReader) As List(Of String)
        Dim sPath As String = String.Empty
        Dim oPathList As New List(Of String)
        ' A self-closing element has no children and no end tag, so the reader only steps past it.
        If srdata.IsEmptyElement Then
            srdata.Read()
            Return oPathList
        End If
        srdata.Read()
        EatWhiteSpace(srdata)
        ' Loops until the matching end tag. Unknown children are skipped by DestroyUnknownNode, so
        ' the reader keeps advancing.
        While srdata.NodeType <> XmlNodeType.EndElement OrElse srdata.Name <> "files"
            Select Case srdata.Name
            Case "file"
                If srdata.NodeType = XmlNodeType.EndElement Then
                    oPathList.Add(sPath)
                End If
                srdata.Read()
            Case "path"
                sPath = XMLMethods.XMLUnEscape(ReadXMLString(srdata))
            Case Else
                DestroyUnknownNode(srdata)
            End Select
            EatWhiteSpace(srdata)
        End While
        ' Steps past the closing "files" tag, which leaves the reader on the next sibling for the
        ' caller.
        srdata.Read()
        Return oPathList
    End Function

    ''' <summary>
    ''' Collects the fields of each "answer" into locals and creates the answer only at its end tag,
    ''' so child order inside an answer does not matter. Text, HTML, files and ID are reset after
    ''' each answer. hasValue is reset at both the opening and the closing tag, so a manual value
    ''' never carries over to the next answer.
    ''' </summary>
    Private Sub LoadAnswers(ByVal srData As XmlReader)
        Dim valueType As TTValueType = Nothing
        Dim answerText As String = String.Empty
        Dim value As Double = Nothing
        Dim hasValue As Boolean = False
        Dim idValue As Guid = Nothing
        Dim answerHtml As String = String.Empty
        Dim oPathList As List(Of String) = Nothing

        If srData.IsEmptyElement Then
            srData.Read()
            Return
        End If

        srData.Read()
        EatWhiteSpace(srData)

        While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "answers"
            Select Case srData.Name
                Case "answer"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        ' AddAnswer refuses an eleventh answer and returns Nothing; the question
                        ' is then flagged invalid instead of failing the load.
                        Dim ans As TTAnswer = AddAnswer(answerText, valueType)
                        If ans IsNot Nothing Then
                            ans.ID = idValue
                            ans.HTML = answerHtml
                            If hasValue Then
                                ' SetPoints runs only when "manualvalue" was present; other
                                ' answers' points are left untouched.
                                ans.SetPoints(value)
                            End If
                            If oPathList IsNot Nothing Then
                                For Each sFile As String In oPathList
                                    ans.AddFile(sFile)
                                Next
                            End If
                            answerHtml = String.Empty
                            answerText = String.Empty
                            oPathList = Nothing
                            idValue = Nothing
                        Else
                            IsValid = False
                        End If
                    End If

                    hasValue = False
                    srData.Read()
                Case "answertext"
                    answerText = XMLMethods.XMLUnEscape(ReadXMLString(srData))
                Case "answerhtml"
                    answerHtml = XMLMethods.XMLUnEscape(ReadXMLString(srData))
                Case "manualvalue"
                    value = ReadXMLDouble(srData)
                    hasValue = True
                Case "valuetype"
                    valueType = CType(ReadXMLInteger(srData), TTValueType)
                Case "guid"
                    ' The GUID string is the one written by ShowGUID on save; a malformed string
                    ' makes the Guid constructor throw.
                    idValue = New Guid(ReadXMLString(srData))
                Case "files"
                    oPathList = LoadFiles(srData)
                Case Else
                    DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Handles the child nodes this class adds and hands everything else to the base class; it
    ''' always reports the node as handled.
    ''' </summary>
    Protected Overrides Function LoadChild(ByVal srData As XmlReader) As Boolean
        Select Case srData.Name
            Case "responselimit"
                ' Assigns through the setter, so a stored limit outside 1 to 10 is ignored and the
                ' default of 1 stays.
                ResponseLimit = ReadXMLInteger(srData)
            Case "allowduplicates"
                AllowDuplicates = ReadXMLBoolean(srData)
            Case "allornothingscoring"
                ' Assigns through the property, so a changed value raises QuestionChanged on the
                ' parent during load.
                AllOrNothingScoring = ReadXMLBoolean(srData)
            Case "bulletstyle"
                BulletStyle = CType(ReadXMLInteger(srData), TTBulletStyle)
            Case "truefalse"
                TrueFalse = ReadXMLBoolean(srData)
            Case "includeinparticipantlist"
                IncludeinParticipantList = ReadXMLBoolean(srData)
            Case "groupname"
                GroupName = ReadXMLString(srData)
            Case "answers"
                LoadAnswers(srData)
            Case Else
                MyBase.LoadChild(srData)

        End Select
        Return True
    End Function

    ''' <summary>
    ''' Reads children until the closing "multichoice" tag, then steps past it. A question saved
    ''' with no answers is given one blank NoValue answer, so a loaded question always has at least
    ''' one answer.
    ''' </summary>
    Public Overrides Sub Load(srData As XmlReader)
        srData.Read()
        While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "multichoice"
            LoadChild(srData)
            EatWhiteSpace(srData)
        End While
        srData.Read()
        If _answers.Count = 0 Then
            AddAnswer("", TTValueType.NoValue)
        End If
    End Sub

#Region "Answers"
    Protected _answers As New List(Of TTAnswer)

    Public ReadOnly Property Answers As IReadOnlyList(Of TTAnswer)
        Get
            Return _answers
        End Get
    End Property

    ''' <summary>
    ''' Indexed access that returns Nothing for an index outside the list instead of throwing;
    ''' MoveAnswer relies on this to ignore a bad oldIndex.
    ''' </summary>
    Public ReadOnly Property Answers(ByVal answerIndex As Integer) As TTAnswer
        Get
            If answerIndex >= 0 AndAlso answerIndex < _answers.Count Then
                Return _answers(answerIndex)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property AnswerCount As Integer Implements ITTMultiChoiceQuestion.AnswerCount
        Get
            Return _answers.Count
        End Get
    End Property

    ''' <summary>
    ''' Adds the answer through the two-argument overload, then overrides its points. If ten answers
    ''' already exist, it returns Nothing and sets no points.
    ''' </summary>
    Public Function AddAnswer(ByVal sAnswer As String, ByVal valueType As TTValueType, ByVal dPoints As Double) As TTAnswer
        Dim tmpAns As TTAnswer = AddAnswer(sAnswer, valueType)
        If tmpAns IsNot Nothing Then tmpAns.SetPoints(dPoints)
        Return tmpAns
    End Function

    ''' <summary>
    ''' Caps the list at ten answers, which matches the bullet tables and the ten keys; beyond that
    ''' it returns Nothing. Every session version that contains this question gets the same TTAnswer
    ''' object appended to its versioned copy.
    ''' </summary>
    Public Function AddAnswer(ByVal answerText As String, ByVal valueType As TTValueType) As TTAnswer
        If _answers.Count >= 10 Then Return Nothing
        Dim newAnswer As New TTAnswer(Me, answerText)
        newAnswer.ValueType = valueType
        _answers.Add(newAnswer)
        If Parent IsNot Nothing AndAlso Parent.HasVersions Then
            For Each oVersion As TTVersion In Parent.Versions
                If oVersion.ContainsQuestion(Me) Then
                    DirectCast(oVersion(oVersion.IndexOf(Me)), TTVersionedMultiChoiceQuestion).AddAnswer(newAnswer)
                End If
            Next
        End If

        NotifyPropertyChanged("Answers")

        Return newAnswer
    End Function

    ''' <summary>
    ''' Picks the value type from the current answers: once a correct answer exists, new answers are
    ''' Incorrect; otherwise they are NoValue. For example, with A marked Correct and B Incorrect,
    ''' adding C gives Incorrect.
    ''' </summary>
    Public Function AddAnswer(ByVal answerText As String) As TTAnswer
        If HasCorrectAnswer() Then
            Return AddAnswer(answerText, TTValueType.Incorrect)
        Else
            Return AddAnswer(answerText, TTValueType.NoValue)
        End If
    End Function

    ''' <summary>
    ''' The index is not range-checked here, so List indexing throws on a bad index.
    ''' </summary>
    Public Sub RemoveAnswer(ByVal answerIndex As Integer)
        RemoveAnswer(_answers(answerIndex))
    End Sub

    ''' <summary>
    ''' Removes by reference and mirrors the removal in each version that contains this question.
    ''' Removing an answer that is not in the list leaves the list unchanged but still sends the
    ''' notification.
    ''' </summary>
    Public Sub RemoveAnswer(lookupAnswer As TTAnswer)

        _answers.Remove(lookupAnswer)

        If Parent.HasVersions Then
            For Each oVersion As TTVersion In Parent.Versions
                If oVersion.ContainsQuestion(Me) Then
                    DirectCast(oVersion(oVersion.IndexOf(Me)), TTVersionedMultiChoiceQuestion).RemoveAnswer(lookupAnswer)
                End If
            Next
        End If

        NotifyPropertyChanged("Answers")

    End Sub

    ''' <summary>
    ''' Clears only this question's list; versioned copies are not touched here, unlike in AddAnswer
    ''' and RemoveAnswer.
    ''' </summary>
    Public Sub ClearAnswers()
        _answers.Clear()
        NotifyPropertyChanged("Answers")
    End Sub

    ''' <summary>
    ''' Turns a key number into an answer. Outside NUMERIC_ZERO, (response + 9) Mod 10 shifts keys
    ''' down by one and wraps 0 to the tenth slot: key 1 gives index 0 and key 0 gives index 9. Keys
    ''' past the answer count return Nothing.
    ''' </summary>
    Public Function AnswerLookup(ByVal response As Integer) As TTAnswer
        If BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
            response = (response + 9) Mod 10
        End If
        If response < 0 Or response >= _answers.Count Then
            Return Nothing
        Else
            Return _answers(response)
        End If
    End Function

    ''' <summary>
    ''' newIndex refers to positions after the answer has been taken out, and an out-of-range
    ''' newIndex appends. With four answers, MoveAnswer(0, 3) removes the first, leaving three; 3 is
    ''' then out of range, so the answer is appended last.
    ''' </summary>
    Public Sub MoveAnswer(ByVal oldIndex As Integer, ByVal newIndex As Integer) Implements ITTMultiChoiceQuestion.MoveAnswer
        Dim tmpAns As TTAnswer = Answers(oldIndex)
        If tmpAns IsNot Nothing Then
            _answers.RemoveAt(oldIndex)
            If newIndex >= 0 AndAlso newIndex < _answers.Count Then
                _answers.Insert(newIndex, tmpAns)
            Else
                _answers.Add(tmpAns)
            End If
            NotifyPropertyChanged("Answers")
        End If
    End Sub

    ''' <summary>
    ''' Replaces all answers with plain ones built from the texts. Value types, points and versions
    ''' are not set here, and the ten-answer cap is not applied.
    ''' </summary>
    Public Sub SetAnswers(ByVal saAnswers() As String)
        _answers.Clear()
        If saAnswers IsNot Nothing Then
            For Each sAns As String In saAnswers
                _answers.Add(New TTAnswer(Me, sAns))
            Next
        End If
        NotifyPropertyChanged("Answers")
    End Sub

    ''' <summary>
    ''' With the default -1, it asks whether any answer is Correct; given an index, it asks whether
    ''' some other answer is Correct. With only answer 2 correct, HasCorrectAnswer(2) is False and
    ''' HasCorrectAnswer(0) is True.
    ''' </summary>
    Public Function HasCorrectAnswer(Optional ByVal answerNumber As Integer = -1) As Boolean
        For i As Integer = 0 To _answers.Count - 1
            If _answers(i).ValueType = TTValueType.Correct Then
                If answerNumber = -1 Or (answerNumber > -1 And i <> answerNumber) Then Return True
            End If
        Next
        Return False
    End Function

    Public ReadOnly Property HasAdvancedPoints As Boolean Implements ITTMultiChoiceQuestion.HasAdvancedPoints
        Get
            For Each ans As TTAnswer In _answers
                If ans.IsOverriden Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The keys a device may send for the current answer count. NUMERIC_ZERO starts at "0", so
    ''' three answers allow "012". Other styles start at "1", so three answers allow "123" and ten
    ''' allow "1234567890", with 0 as the tenth.
    ''' </summary>
    Public Overridable ReadOnly Property Valid As String
        Get
            If BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                Return "01234567890".Substring(0, AnswerCount)
            End If
            Return "01234567890".Substring(1, AnswerCount)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Adds a participant-list header named by GroupName, or by the question text when GroupName is
    ''' empty, and reuses an existing header of that name. Each answer becomes a choice. Each
    ''' responder's header value is set to the text of the answer picked by the first key of their
    ''' response; empty responses are skipped.
    ''' </summary>
    Public Overrides Sub AddToParticipantList()
        If IncludeinParticipantList Then
            Dim sHeader As String = GroupName
            If sHeader Is Nothing OrElse sHeader.Length = 0 Then sHeader = Text
            Dim oHead As TTParticipantHeader
            If Not Parent.ParticipantList.HeaderExists(sHeader) Then
                oHead = Parent.ParticipantList.AddGroupHeader(sHeader, False)
            Else
                oHead = Parent.ParticipantList.Header(sHeader)
            End If
            For i As Integer = 0 To AnswerCount - 1
                oHead.AddChoice(Answers(i).Text)
            Next
            For Each oResp As TTResponse In _responses.Values
                If String.IsNullOrEmpty(oResp.Response) Then Continue For
                Dim oPart As TTParticipant = oResp.Responder.Participant
                oPart.Header(sHeader) = AnswerLookup(oResp.Response.Substring(0, 1)).Text
            Next
        End If
    End Sub

    ''' <summary>
    ''' The setter raises the parent's QuestionChanged only when the value actually changes.
    ''' </summary>
    Public Property AllOrNothingScoring As Boolean
        Get
            Return _allOrNothingScoring
        End Get
        Set(value As Boolean)
            If value <> _allOrNothingScoring Then
                _allOrNothingScoring = value
                Parent.RaiseQuestionChanged(Me)
            End If
        End Set
    End Property

    Public Overrides Sub Score()
        MyBase.Score()
    End Sub

    Public Shared ReadOnly Property EmptyAnswerText As String
        Get
            Return _emptyAnswerText
        End Get
    End Property

    ''' <summary>
    ''' Values outside 1 to 10 are dropped silently and raise no change notification.
    ''' </summary>
    Public Overridable Property ResponseLimit As Integer
        Get
            Return _responseLimit
        End Get
        Set(value As Integer)
            If value < 1 OrElse value > 10 Then Return
            _responseLimit = value
            NotifyPropertyChanged("ResponseLimit")
        End Set
    End Property

    Public ReadOnly Property IsRandomized As Boolean Implements ITTMultiChoiceQuestion.IsRandomized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' First-response-only applies only to single-key questions: with a limit above 1, the getter
    ''' reports False and the setter does nothing.
    ''' </summary>
    Public Overrides Property FirstResponseOnly() As Boolean
        Get
            If _responseLimit > 1 Then Return False
            Return MyBase.FirstResponseOnly
        End Get
        Set(ByVal value As Boolean)
            If _responseLimit <> 1 Then Exit Property
            MyBase.FirstResponseOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The reported type follows the limit: 1 gives SingleResponse and anything higher gives
    ''' MultiResponse. BaseQuestionType stays SingleResponse either way.
    ''' </summary>
    Public Overrides ReadOnly Property TPQuestionType As TTQuestionType
        Get
            If ResponseLimit = 1 Then Return TTQuestionType.SingleResponse
            Return TTQuestionType.MultiResponse
        End Get
    End Property

    Public Overrides ReadOnly Property BaseQuestionType As TTQuestionType
        Get
            Return TTQuestionType.SingleResponse
        End Get
    End Property


    ''' <summary>
    ''' Single-key path, called while AddResponse holds the lock. Anything longer than one
    ''' character, or not in Valid, goes to DealWithInvalid. An empty key passes the Valid check,
    ''' because String.Contains accepts the empty string; it logs an entry and removes the device's
    ''' existing response. Repeating the same key logs an entry but returns Nothing, since nothing
    ''' changed.
    ''' </summary>
    Private Function AddSingleResponse(ByVal deviceID As String, ByVal response As String, ByVal timeStamp As DateTime) As TTResponse
        If response Is Nothing Then response = String.Empty
        If response.Length > 1 Then Return DealWithInvalid(deviceID, response, timeStamp)
        If Valid.Contains(response) = False Then Return DealWithInvalid(deviceID, response, timeStamp)
        If String.IsNullOrEmpty(response) Then
            AddResponseEntry(deviceID, response, timeStamp)
            If _responses.ContainsKey(deviceID) Then _responses(deviceID).Remove()
            Return Nothing
        End If

        If _responses.ContainsKey(deviceID) Then
            ' When only the first response counts, a second press is ignored and not logged.
            If FirstResponseOnly Then Return Nothing
            AddResponseEntry(deviceID, response, timeStamp)
            Dim resp = _responses(deviceID)
            If resp.Response = response Then Return Nothing
            resp.Response = response
            resp.Time = timeStamp
            resp.Invalid = False
            Return resp
        End If

        AddResponseEntry(deviceID, response, timeStamp)
        Dim responseObject = GetNewResponseObject()
        responseObject.Responder = AddResponder(deviceID)
        ' If no responder can be made for the device, nothing is stored; the entry was already
        ' logged above.
        If responseObject.Responder Is Nothing Then Return Nothing

        responseObject.Question = Me
        responseObject.Response = response
        responseObject.Time = timeStamp
        _responses.Add(deviceID, responseObject)
        ' The response is registered in this question's dictionary by device and in the
        ' responder's dictionary by this question's Key, so both dictionaries hold the same
        ' object.
        responseObject.Responder._responses.Add(Key, responseObject)
        Return responseObject
    End Function

    Protected Function VerifyResponse(response As String) As String

        Return ""
    End Function

    ''' <summary>
    ''' Entry point for device input. The device ID is passed through LTrimZeros, then the lock is
    ''' taken for the whole update and released in Finally. Every call, whatever its path, resets
    ''' _highestResponse to -2, so the next HighestResponse read recomputes the results.
    ''' </summary>
    Public Overrides Function AddResponse(ByVal deviceID As String, ByVal response As String, ByVal timeStamp As DateTime) As TTResponse
        Asked = True
        Static inAddResponse As Boolean = False
        If inAddResponse Then Debug.Print("Blocked")
        inAddResponse = True

        deviceID = LTrimZeros(deviceID)
        _ResponseLock.WaitOne()
        Try

            ' Single-key questions take their own path and never reach the code below.
            If ResponseLimit = 1 Then
                Return AddSingleResponse(deviceID, response, timeStamp)
            End If

            AddResponseEntry(deviceID, response, timeStamp)

            Dim tempResp As String = String.Empty

            Dim oResp As TTResponse
            ' A Nothing response clears the device's stored keys but keeps its response object; a
            ' device with no stored response gets Nothing back.
            If response Is Nothing Then
                If _responses.ContainsKey(deviceID) Then
                    oResp = _responses(deviceID)
                    oResp.Response = String.Empty
                    oResp.Time = timeStamp
                    Return oResp
                End If
                Return Nothing
            End If

            ' Keeps only keys found in Valid, so "1x5" on a five-answer numeric question becomes
            ' "15". If no key survives, the stored response is left unchanged, although the entry
            ' was already logged.
            For i As Integer = 0 To response.Length - 1
                If Valid.Contains(response(i)) Then tempResp += response(i)
            Next

            If tempResp = String.Empty Then Return Nothing

            If _responses.ContainsKey(deviceID) Then
                oResp = _responses(deviceID)
            Else
                ' Creates a new response object for the device and registers it in both
                ' dictionaries; an existing entry under Key in the responder's dictionary is
                ' replaced.
                If Not Parent._responders.ContainsKey(deviceID) Then AddResponder(deviceID)
                oResp = GetNewResponseObject()
                oResp.Responder = AddResponder(deviceID)
                oResp.Question = Me
                oResp.Response = String.Empty
                _responses.Add(deviceID, oResp)
                If oResp.Responder._responses.ContainsKey(Key) Then
                    oResp.Responder._responses(Key) = oResp
                Else
                    oResp.Responder._responses.Add(Key, oResp)
                End If
            End If

            ' Merges the new keys into the stored ones and keeps the last ResponseLimit
            ' characters. With duplicates allowed, stored "12", new "3" and a limit of 2 give
            ' Right("123", 2) = "23".
            If AllowDuplicates Then
                oResp.Response = Right(oResp.Response + tempResp, ResponseLimit)
            Else
                ' Without duplicates, each new key is moved to the end: stored "123" and new "2"
                ' give "13" + "2" = "132", and a limit of 2 keeps "32".
                Dim currentResponse As String = oResp.Response
                For i As Integer = 0 To tempResp.Length - 1
                    currentResponse = Replace(currentResponse, tempResp(i), "") + tempResp(i)
                Next
                oResp.Response = Right(currentResponse, ResponseLimit)
            End If
            oResp.Time = timeStamp
            Return oResp
        Catch

        Finally
            _ResponseLock.Release()
            inAddResponse = False
            _highestResponse = -2
        End Try
        Return Nothing

    End Function


    ''' <summary>
    ''' Multi-key scoring. Each key adds its answer's points. The state becomes Incorrect as soon as
    ''' any Incorrect answer is picked, and Correct only if at least one Correct answer and no
    ''' Incorrect answer is picked. NoValue answers add their points but do not change the state.
    ''' </summary>
    Friend Overrides Function InternalScore(response As TTResponse) As Double
        If ResponseLimit = 1 Then
            Return ScoreSingle(response)
        End If

        Dim points As Double = 0.0
        Dim tmpState As TTValueType = TTValueType.NoValue
        Dim c As Char
        Dim correctCount As Integer = 0
        For Each c In response.Response
            ' The character code minus 48 gives the digit. Outside NUMERIC_ZERO the digit shifts
            ' down by one and 0 wraps to index 9, as in AnswerLookup.
            Dim iAnswer As Integer = Asc(c) - 48
            If BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
                iAnswer -= 1
                If iAnswer = -1 Then iAnswer = 9
            End If

            If iAnswer >= _answers.Count Then Continue For

            points += _answers(iAnswer).Points

            Select Case _answers(iAnswer).ValueType
                Case TTValueType.Incorrect
                    tmpState = TTValueType.Incorrect
                Case TTValueType.Correct
                    If tmpState = TTValueType.NoValue Then
                        tmpState = TTValueType.Correct
                    End If
                    correctCount += 1
                Case Else
                    Continue For
            End Select


        Next

        ' A Correct state also needs the right number of correct picks. If there are at least as
        ' many correct answers as the limit, exactly ResponseLimit correct picks are needed;
        ' otherwise every correct answer must be picked. With three correct answers and a limit of
        ' 2, picking two of them stays Correct; with a limit of 4 and two correct answers, picking
        ' only one becomes Incorrect.
        If tmpState = TTValueType.Correct Then
            Dim countCorrect As Integer = 0

            For Each ans As TTAnswer In _answers
                If ans.IsCorrect Then countCorrect += 1
            Next

            If countCorrect >= _responseLimit Then
                If correctCount <> _responseLimit Then tmpState = TTValueType.Incorrect
            Else
                If correctCount <> countCorrect Then tmpState = TTValueType.Incorrect
            End If

        End If


        ' All-or-nothing scoring replaces the summed points with the flat ScoringInfo value for
        ' the state; otherwise the summed answer points are kept.
        If AllOrNothingScoring Then
            Select Case tmpState
                Case TTValueType.Correct
                    response._points = ScoringInfo.Correct
                Case TTValueType.Incorrect
                    response._points = ScoringInfo.Incorrect
                Case Else
                    response._points = 0.0
            End Select
        Else
            response._points = points
        End If
        response.State = tmpState

        Return response._points

    End Function


    ''' <summary>
    ''' Scores a one-key response like InternalScore does a longer one: the picked answer gives its
    ''' points and value type (all-or-nothing takes the flat value of that type). A key beyond the
    ''' answer list, or no key, scores nothing.
    ''' </summary>
    Private Function ScoreSingle(response As TTResponse) As Double
        Dim tmpState As TTValueType = TTValueType.NoValue
        Dim points As Double = 0.0
        If Not String.IsNullOrEmpty(response.Response) Then
            Dim iAnswer As Integer = Asc(response.Response.Chars(0)) - 48
            If BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
                iAnswer -= 1
                If iAnswer = -1 Then iAnswer = 9
            End If
            If iAnswer >= 0 AndAlso iAnswer < _answers.Count Then
                points = _answers(iAnswer).Points
                tmpState = _answers(iAnswer).ValueType
            End If
        End If

        If AllOrNothingScoring Then
            Select Case tmpState
                Case TTValueType.Correct
                    points = ScoringInfo.Correct
                Case TTValueType.Incorrect
                    points = ScoringInfo.Incorrect
                Case Else
                    points = 0.0
            End Select
        End If
        response._points = points
        response.State = tmpState
        Return points
    End Function

    ''' <summary>
    ''' Cached index of the highest answer with any count, rebuilt through GetResults when it is
    ''' marked -2. Under NUMERIC_ZERO it returns the index plus one; other styles return the index
    ''' itself.
    ''' </summary>
    Public ReadOnly Property HighestResponse() As Integer
        Get
            If _highestResponse = -2 Then GetResults()
            If BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                Return _highestResponse + 1
            Else
                Return _highestResponse
            End If
        End Get
    End Property

    Public Overrides Function GetResults() As TTResults
        Return GetResults(Nothing)
    End Function

    ''' <summary>
    ''' Tallies every key of every response in the set that GetRestrictedResponseSet returns for
    ''' oList, weighting each by the response's VotingWeight. Results is indexed by key number 0 to
    ''' 10, and a 0 key under non-zero styles is stored as 10. Mean, variance and median are
    ''' computed over these key numbers, not over answer indexes.
    ''' </summary>
    Public Overrides Function GetResults(ByVal oList As ICollection(Of TTParticipant)) As TTResults
        Dim i As Integer
        Dim totalResponses As Long = 0
        Dim totalResponders As Integer = 0
        Dim Mean As Double = 0
        Dim ResultsSum As Long = 0
        Dim medianFound As Boolean = False
        Dim haveMedianFirst As Boolean = False
        Dim iKeyNumber As Integer = 0
        Dim Results(10) As Integer
        Dim item As TTResult
        Dim score As TTResults = New TTResults()
        score.Title = Me.Text

        For Each oResponse As TTResponse In GetRestrictedResponseSet(oList)
            totalResponders += oResponse.VotingWeight
            For i = 0 To oResponse.Response.Length - 1
                iKeyNumber = Val(oResponse.Response(i))

                If iKeyNumber = 0 AndAlso BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then iKeyNumber = 10
                Results(iKeyNumber) += oResponse.VotingWeight
                Mean += iKeyNumber * oResponse.VotingWeight
                totalResponses += oResponse.VotingWeight
            Next


            ' TotalCorrect counts responses, not voting weight.
            If oResponse.State = TTValueType.Correct Then
                score.TotalCorrect += 1
            End If


        Next

        ' Reset to -1, then raised to each answer index with a nonzero count below, so it ends at
        ' the last such index.
        _highestResponse = -1

        If totalResponses > 0 Then score.Mean = Mean / totalResponses
        Mean = 0
        ' Builds one result row per valid key, in answer order. Row i reads the count for its key
        ' number, which is i under NUMERIC_ZERO and i + 1 otherwise, so the tenth row reads slot
        ' 10.
        For i = 0 To Valid.Length - 1
            If Answers IsNot Nothing AndAlso _answers.Count > i Then
                item = New TTResult(_answers(i).Text, GetBullet(i), 0)
            Else
                item = New TTResult(i, GetBullet(i), 0)
            End If
            item.ValueType = _answers(i).ValueType
            If BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                iKeyNumber = i
                item.Count = Results(i)
            Else
                If i = 9 Then
                    iKeyNumber = 10
                    item.Count = Results(10)
                Else
                    iKeyNumber = i + 1
                    item.Count = Results(i + 1)
                End If
            End If
            If item.Count > 0 Then _highestResponse = i
            ' Accumulates the squared distance from the mean, weighted by count; the sum is
            ' divided by total responses below to give the variance.
            Mean += ((iKeyNumber - score.Mean) ^ 2) * item.Count
            ResultsSum += item.Count
            ' The median walks the cumulative count. If the count reaches exactly half the total,
            ' that key is held and averaged with the next key that passes half. With one vote on
            ' key 1 and one on key 2, key 1 brings the sum to 1, exactly half of 2, and key 2 then
            ' gives a median of (1 + 2) / 2 = 1.5.
            If Not medianFound Then
                If (ResultsSum * 2) = totalResponses AndAlso haveMedianFirst = False Then
                    score.Median = iKeyNumber
                    haveMedianFirst = True
                ElseIf (ResultsSum * 2) > totalResponses Then
                    If haveMedianFirst Then
                        score.Median = (score.Median + iKeyNumber) / 2
                    Else
                        score.Median = iKeyNumber
                    End If
                    medianFound = True
                End If
            End If
            ' The result key is the row name followed by its key character, so "Blue" and "3" give
            ' "Blue3".
            score.AddResult(item.Name & Valid(i), item)
        Next

        If totalResponses = 0 Then
            score.Variance = 0
            score.StandardDeviation = 0
        Else
            score.Variance = Mean / totalResponses
            score.StandardDeviation = Math.Sqrt(Mean / totalResponses)
        End If

        score.Participants = GetParticipantListCount(oList)

        score.Responders = totalResponders
        score.Responses = totalResponses
        Return score
    End Function

    ''' <summary>
    ''' Anonymous and group-assignment questions are never graded; otherwise grading needs at least
    ''' one Correct answer.
    ''' </summary>
    Public Overrides ReadOnly Property IsGraded As Boolean Implements ITTMultiChoiceQuestion.IsGraded
        Get
            If Anonymous OrElse GroupAssignment Then Return False
            For Each ans As TTAnswer In _answers
                If ans.ValueType = TTValueType.Correct Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Matches by reference, not by text; an answer that is not in the list gets an empty bullet.
    ''' </summary>
    Public Function GetBullet(lookupAnswer As TTAnswer) As String Implements ITTMultiChoiceQuestion.GetBullet
        For i As Integer = 0 To _answers.Count - 1
            If lookupAnswer Is _answers.Item(i) Then Return GetBullet(i)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' NUMERIC_ZERO uses the index itself, giving "0" for the first answer. Other styles read the
    ''' ten-entry tables, so index 0 gives "1", "A", "a", "i" or "I". A negative index gives an
    ''' empty string, and unknown styles fall back to numeric.
    ''' </summary>
    Public Function GetBullet(bulletIndex As Integer) As String
        If bulletIndex < 0 Then
            Return ""
        End If
        Dim bullet As String
        Select Case BulletStyle
            Case TTBulletStyle.NUMERIC_ZERO
                bullet = bulletIndex
            Case TTBulletStyle.NUMERIC
                bullet = _bulletNormal(bulletIndex)
            Case TTBulletStyle.ROMAN_LOWER
                bullet = _bulletLowerRoman(bulletIndex)
            Case TTBulletStyle.ROMAN_UPPER
                bullet = _bulletUpperRoman(bulletIndex)
            Case TTBulletStyle.ALPHA_LOWER
                bullet = _bulletLowerAlpha(bulletIndex)
            Case TTBulletStyle.ALPHA_UPPER
                bullet = _bulletUpperAlpha(bulletIndex)
            Case Else
                bullet = _bulletNormal(bulletIndex)
        End Select
        Return bullet
    End Function

    ''' <summary>
    ''' Builds the page from the shared start, question and end pieces around this class's answer
    ''' table, then passes the result through ProcessHTMLForFullPath.
    ''' </summary>
    Friend Overridable Function GenerateQuestionHTML(ByVal showCorrectAnswer As Boolean, ByVal displayAnswers As TTAnswer()) As String
        Dim newHtml As New StringBuilder
        BuildHTMLStart(newHtml)
        BuildHTMLQuestion(newHtml)
        BuildHTMLAnswerTable(newHtml, displayAnswers, showCorrectAnswer)
        BuildHTMLEnd(newHtml)
        Return ProcessHTMLForFullPath(newHtml.ToString)
    End Function

    Public Overrides Function GetQuestionHTML(Optional ByVal showCorrectAnswer As Boolean = True) As String
        Return GenerateQuestionHTML(showCorrectAnswer, _answers.ToArray)
    End Function

    Public ReadOnly Property MultichoiceBase() As MultiChoiceQuestion Implements ITTMultiChoiceQuestion.MultichoiceBase
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Font and size come from the session template. Ten answers under NUMERIC get a 2em bullet
    ''' column instead of 1.5em, the one case whose last bullet, "10", has two characters.
    ''' </summary>
    Protected Sub BuildHTMLAnswerTable(ByVal newHtml As StringBuilder, ByVal displayAnswers As TTAnswer(), ByVal showCorrectAnswer As Boolean)
        Dim rowStyle As String = "'padding-left:0.5em; padding-bottom: 14px; font-family: " & Parent.Template.AnswerFont & "; font-size: " & CStr(Parent.Template.AnswerFontSize) & "px;'"
        Dim bulletCellStyle As String
        If displayAnswers.Length = 10 AndAlso BulletStyle = TTBulletStyle.NUMERIC Then
            bulletCellStyle = "'vertical-align: top; text-align:right; font-family: " & Parent.Template.AnswerFont & "; font-size: " & CStr(Parent.Template.AnswerFontSize) & "px;width:2em;'"
        Else
            bulletCellStyle = "'vertical-align: top;  text-align:right; font-family: " & Parent.Template.AnswerFont & "; font-size: " & CStr(Parent.Template.AnswerFontSize) & "px;width:1.5em;'"
        End If

        newHtml.AppendLine("<table style=" & ControlChars.Quote & "width: 100%; table-layout:fixed;" & ControlChars.Quote & ">")
        For i As Integer = 0 To displayAnswers.Length - 1
            newHtml.AppendLine("<tr>")
            ' The check-mark column exists only when showCorrectAnswer is set. Correct answers get
            ' a green check and the others an empty cell of the same width.
            If showCorrectAnswer Then
                If displayAnswers(i).IsCorrect Then
                    newHtml.AppendLine("<td style='color:green;width:1.5em;'>&#x2713;</td>")
                Else
                    newHtml.AppendLine("<td style='color:green;width:1.5em;'/>")
                End If
            End If
            newHtml.AppendLine("<td style=" & bulletCellStyle & ">")
            ' Bullets follow the position in displayAnswers, not the answer's position in
            ' _answers.
            newHtml.AppendLine(GetBullet(i) & ". </td>")

            ' Stored HTML takes priority and is inserted as is; plain text is HTML-encoded; with
            ' neither, the localized empty-answer text is shown.
            If displayAnswers(i).HTML <> String.Empty Then
                newHtml.AppendLine("<td style=" & rowStyle & ">")
                newHtml.Append(displayAnswers(i).HTML)
            ElseIf displayAnswers(i).Text <> String.Empty Then
                newHtml.AppendLine("<td style=" & rowStyle & ">")
                newHtml.Append(System.Net.WebUtility.HtmlEncode(displayAnswers(i).Text))
            Else
                newHtml.AppendLine("<td style=" & rowStyle & ">")
                newHtml.Append(_emptyAnswerText)
            End If

            newHtml.AppendLine("</td>")
            newHtml.AppendLine("</tr>")
        Next
        newHtml.AppendLine("</table>")
    End Sub

    ''' <summary>
    ''' Assembles the same pieces as GenerateQuestionHTML but runs the result through
    ''' ProcessHTMLForResponseWare, and builds the answer table without the check-mark column.
    ''' </summary>
    Friend Overridable Function GenerateResponseWareQuestionHTML(ByVal displayAnswers As TTAnswer(), ByVal showCorrectAnswer As Boolean) As String
        Dim newHtml As New StringBuilder
        BuildHTMLStart(newHtml)
        BuildHTMLQuestion(newHtml)
        BuildHTMLAnswerTable(newHtml, displayAnswers, False)
        BuildHTMLEnd(newHtml)
        Return ProcessHTMLForResponseWare(newHtml.ToString)
    End Function

    Public Overrides Function GetResponseWareQuestionHTML(Optional ByVal showCorrectAnswer As Boolean = True) As String
        Return GenerateResponseWareQuestionHTML(_answers.ToArray, showCorrectAnswer)
    End Function

End Class
