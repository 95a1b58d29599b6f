' Shows a multiple-choice base question with its answers in a version-specific order. _answers
' holds the base's own answer objects in this version's order, _answerMap turns a version position
' into a base position, and _reverseAnswerMap does the reverse; MapAnswers and MoveAnswer keep all
' three in step. Incoming responses are translated by ConvertAnswer into base numbering and then
' stored on the base. Results and response history are translated back so they read in the
' version's order. Saving writes only the base GUID and the answer IDs in version order.
Imports System.Xml

Public Class TTVersionedMultiChoiceQuestion
    Inherits TTVersionedQuestion
    Implements ITTMultiChoiceQuestion

    ''' <summary>
    ''' Same object as _base, held as a MultiChoiceQuestion for answer and bullet access; the maps
    ''' cover at most ten answer slots.
    ''' </summary>
    Private _multichoiceBase As MultiChoiceQuestion
    ''' <summary>
    ''' Indexed by version position, holding a base answer index; identity until remapped.
    ''' </summary>
    Private _answerMap() As Integer = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9} ' Internal map of answers that are different between this version and the base version

    ' Version's Answers List
    Private _reverseAnswerMap() As Integer = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9} ' Internal map of answers that are different between this version and the base version
    ''' <summary>
    ''' Shares answer instances with the base, so reference comparisons (Is) can locate an answer's
    ''' base index.
    ''' </summary>
    Friend _answers As List(Of TTAnswer) = New List(Of TTAnswer)

    Friend Sub New(baseQuestion As TTQuestion, version As TTVersion)
        MyBase.New(baseQuestion, version)

        _multichoiceBase = baseQuestion
        _answers.Clear()
        ' Answers are copied only for a SingleResponse base. Otherwise the list stays empty, and
        ' Answers returns Nothing until MapAnswers or AddAnswer fills it.
        If _base.BaseQuestionType = TTQuestionType.SingleResponse Then
            Dim scq As MultiChoiceQuestion = _base
            For Each answer In scq.Answers
                _answers.Add(answer)
            Next
        End If
    End Sub

    Public ReadOnly Property IsRandomized As Boolean Implements ITTMultiChoiceQuestion.IsRandomized
        Get
            ' All ten slots are checked, including slots beyond the answer count.
            For i = 0 To _answerMap.Length - 1
                If _answerMap(i) <> i Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each character is read as an answer position. With NUMERIC_ZERO a digit is already 0-based;
    ''' otherwise 1–9 become 0–8 and 0 becomes 9, the tenth answer. Letters A–J and a–j give 0–9.
    ''' The forward map goes from version to base, and bReverse goes from base to version. Example
    ''' with one-based bullets and _answerMap {2, 0, 1, ...}: "1" gives position 0, then map slot 0
    ''' gives 2, which is written as "3".
    ''' </summary>
    Private Function ConvertAnswer(sResponse As String, Optional bReverse As Boolean = False) As String
        Dim oMap() As Integer
        If bReverse Then
            oMap = _reverseAnswerMap
        Else
            oMap = _answerMap
        End If
        Dim q As MultiChoiceQuestion = _base
        Dim sRV As String = ""
        Dim c As Char
        Dim iResponse As Integer = 0

        For Each c In sResponse
            iResponse = -1
            ' Version-specific question, convert answers; 0 based.
            If Char.IsNumber(c) Then
                ' Response is a number
                If q.BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                    iResponse = Val(c)
                Else
                    If Val(c) = 0 Then
                        iResponse = 9
                    Else
                        iResponse = Val(c) - 1
                    End If
                End If
            ElseIf c >= "A"c AndAlso c <= "J"c Then
                iResponse = Asc(c) - Asc("A"c)
            ElseIf c >= "a"c AndAlso c <= "j"c Then
                iResponse = Asc(c) - Asc("a"c)
            End If

            ' Characters that are unrecognized or beyond this version's answer count are dropped
            ' from the result.
            If iResponse > -1 AndAlso iResponse < _answers.Count Then
                If q.BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                    iResponse = oMap(iResponse)
                Else
                    iResponse = oMap(iResponse) + 1
                    ' In one-based style the tenth answer is written as digit 0, so 10 wraps
                    ' around.
                    If iResponse = 10 Then iResponse = 0
                End If
                ' The result is always digits, even when the input used letters.
                sRV = sRV & iResponse
            End If
        Next

        Return sRV
    End Function

    ''' <summary>
    ''' The base stores the response translated into base numbering. The untranslated input is then
    ''' put back into _rawResponse, and the response is cached for this version, replacing any
    ''' earlier one from the same device.
    ''' </summary>
    Public Overrides Function AddResponse(deviceID As String, response As String, timeStamp As DateTime) As TTResponse
        Dim oResponse As TTResponse
        Dim sResponse As String = ConvertAnswer(response)

        oResponse = _base.AddResponse(deviceID, sResponse, timeStamp)
        ' If there's a response, get it into our format if it's different
        If Not IsNothing(oResponse) Then
            oResponse._rawResponse = response

            If _responses.ContainsKey(deviceID) Then
                _responses(deviceID) = oResponse
            Else
                _responses.Add(deviceID, oResponse)
            End If
        End If
        Return oResponse
    End Function


    Public Overrides Function GetResults() As TTResults
        Return GetResults(_version.Participants)
    End Function

    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        If IsNothing(oList) Then Return GetResults()

        Dim res As TTResults
        Dim basR As TTResults
        Dim baseResult As TTResult

        ' Matching questions are returned in base order without remapping.
        If Base.TPQuestionType = TTQuestionType.Matching Then
            Return Base.GetResults(oList)
        Else
            basR = Base.GetResults(oList)
            res = New TTResults

            ' Entry i, in version order, is the base result at _answerMap(i), keyed by its name
            ' joined to _multichoiceBase.Valid(i). The participant count comes from the list
            ' passed in, while responder and response counts come from the base results.
            For i = 0 To _answers.Count - 1
                baseResult = basR._results(_answerMap(i))

                res.AddResult(baseResult.Name & _multichoiceBase.Valid(i), baseResult)

            Next
            res.Participants = oList.Count
            res.Responders = basR.Responders
            res.Responses = basR.Responses
            res.Title = basR.Title


        End If
        Return res

    End Function

    Public Overloads Overrides ReadOnly Property ResponseHistoryEntries(sDeviceID As String) As IEnumerable(Of ResponseEntry)
        Get
            Dim list As New List(Of ResponseEntry)
            Dim baseList As IEnumerable(Of ResponseEntry) = Base.ResponseHistoryEntries(sDeviceID)

            If Not IsNothing(baseList) Then
                For Each entry In baseList
                    ' History stored in base numbering is translated back to this version's
                    ' numbering through the reverse map.
                    list.Add(New ResponseEntry(ConvertAnswer(entry.Response, True), entry.TimeStamp))
                Next
            End If

            Return list
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt from _answers by reference search, not read from _answerMap. Slots past the answer
    ''' count, or answers not found in the base, map to themselves. For example, _answers [base 2,
    ''' base 0, base 1] gives {2, 0, 1, 3, 4, ..., 9}.
    ''' </summary>
    Public ReadOnly Property AnswerMap As Integer()
        Get
            Dim oRet(9) As Integer
            For i = 0 To 9
                oRet(i) = -1
                If i < _answers.Count Then
                    Dim answer As TTAnswer
                    answer = _answers(i)
                    For j = 0 To _multichoiceBase.AnswerCount - 1
                        If answer Is _multichoiceBase.Answers(j) Then
                            oRet(i) = j
                            Exit For
                        End If
                    Next
                    If oRet(i) = -1 Then
                        oRet(i) = i
                    End If
                Else
                    oRet(i) = i
                End If
            Next
            Return oRet
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds _answers and both maps from oMap, and slots beyond oMap's length become identity.
    ''' Only base indexes below AnswerCount add an answer. For example, oMap {1, 0} with three base
    ''' answers gives [base 1, base 0, base 2].
    ''' </summary>
    Public Sub MapAnswers(oMap() As Integer)
        _answers.Clear()
        For i = 0 To 9
            If i < oMap.Length Then
                _answerMap(i) = oMap(i)
                _reverseAnswerMap(oMap(i)) = i
            Else
                _answerMap(i) = i
                _reverseAnswerMap(i) = i
            End If
            If _answerMap(i) < _multichoiceBase.AnswerCount Then
                _answers.Add(_multichoiceBase.Answers(_answerMap(i)))
            End If
        Next

    End Sub

    Public ReadOnly Property Answers As IEnumerable(Of TTAnswer)
        Get
            If _answers.Count = 0 Then Return Nothing
            Return _answers
        End Get
    End Property

    Public Function AnswerLookup(response As Integer) As TTAnswer
        If Not (_multichoiceBase.BulletStyle = TTBulletStyle.NUMERIC_ZERO) Then
            ' Converts a one-based bullet digit to a position: 1 becomes 0 and 0 becomes 9, since
            ' (0 + 9) Mod 10 = 9.
            response = (response + 9) Mod 10
        End If
        If response < 0 Or response >= _answers.Count Then Return Nothing
        Return _answers(response)
    End Function

    Public ReadOnly Property Answers(answerIndex As Integer) As TTAnswer
        Get
            If answerIndex < 0 OrElse answerIndex >= _answers.Count Then
                Return Nothing
            Else
                Return _answers(answerIndex)
            End If

        End Get
    End Property

    Friend Sub AddAnswer(oAnswer As TTAnswer)
        _answers.Add(oAnswer)
        NotifyPropertyChanged("Answers")
    End Sub

    Friend Sub RemoveAnswer(oAnswer As TTAnswer)
        _answers.Remove(oAnswer)
        NotifyPropertyChanged("Answers")
    End Sub

    ''' <summary>
    ''' A version position in range is translated to its base index. Any other argument, including
    ''' the default -1, is passed to the base unchanged.
    ''' </summary>
    Public Function HasCorrectAnswer(Optional answerNumber As Integer = -1) As Boolean
        If answerNumber >= 0 AndAlso answerNumber < _answers.Count Then
            Return MultichoiceBase.HasCorrectAnswer(FindBaseAnswerIndex(_answers(answerNumber)))
        End If
        Return MultichoiceBase.HasCorrectAnswer(answerNumber)
    End Function

    Public ReadOnly Property HasAdvancedPoints As Boolean Implements ITTMultiChoiceQuestion.HasAdvancedPoints
        Get
            Return MultichoiceBase.HasAdvancedPoints
        End Get
    End Property

    Public ReadOnly Property AnswerCount As Integer Implements ITTMultiChoiceQuestion.AnswerCount
        Get
            Return _answers.Count
        End Get
    End Property

    Public Sub MoveAnswer(oldIndex As Integer, newIndex As Integer) Implements ITTMultiChoiceQuestion.MoveAnswer
        Dim answer As TTAnswer = _answers.Item(oldIndex)
        If answer Is Nothing Then Exit Sub

        ' newIndex counts positions after the removal, and an index out of range appends. For
        ' example, moving 0 to 2 in [A, B, C] leaves [B, C]; 2 is not below 2, so the result is
        ' [B, C, A].
        _answers.RemoveAt(oldIndex)
        If newIndex >= 0 AndAlso newIndex < _answers.Count Then
            _answers.Insert(newIndex, answer)
        Else
            _answers.Add(answer)
        End If

        ' Re-map answers
        For i = 0 To AnswerCount - 1
            _answerMap(i) = FindBaseAnswerIndex(_answers.Item(i))
            _reverseAnswerMap(_answerMap(i)) = i
        Next
        NotifyPropertyChanged("Answers")
    End Sub

    ''' <summary>
    ''' The bullet comes from the answer's position in this version, not its base position. An
    ''' answer not in this version gives "".
    ''' </summary>
    Public Function GetBullet(oAnswer As TTAnswer) As String Implements ITTMultiChoiceQuestion.GetBullet
        For i = 0 To _answers.Count - 1
            If oAnswer Is _answers(i) Then
                Return MultichoiceBase.GetBullet(i)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' An answer not found among the base answers resolves to index 0.
    ''' </summary>
    Private Function FindBaseAnswerIndex(oAnswer As TTAnswer) As Integer
        For i = 0 To MultichoiceBase.AnswerCount - 1
            If oAnswer Is MultichoiceBase.Answers(i) Then
                Return i
            End If
        Next
        Return 0
    End Function

    Public Overrides Function GetQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String
        Return MultichoiceBase.GenerateQuestionHTML(showCorrectAnswer, _answers.ToArray())
    End Function

    Public Overrides Function GetResponseWareQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String
        Return MultichoiceBase.GenerateResponseWareQuestionHTML(_answers.ToArray(), showCorrectAnswer)
    End Function

    ''' <summary>
    ''' Writes the base GUID and the answer IDs in version order, in the element layout the base
    ''' class uses.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("question")
        XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(_base.GUID))
        xWriter.WriteStartElement("answermap")
        For i = 0 To _answers.Count - 1
            XMLMethods.SimpleNode(xWriter, "answer", PublicMethods.ShowGUID(_answers(i).ID))
        Next
        xWriter.WriteEndElement()
        xWriter.WriteEndElement()
    End Sub

    Public ReadOnly Property MultichoiceBase As MultiChoiceQuestion Implements ITTMultiChoiceQuestion.MultichoiceBase
        Get
            Return _multichoiceBase
        End Get
    End Property

    ''' <summary>
    ''' Translates a response in base numbering into this version's numbering.
    ''' </summary>
    Public Function ConvertResponseForVersion(sResponse As String) As String
        Return ConvertAnswer(sResponse, True)
    End Function
End Class
