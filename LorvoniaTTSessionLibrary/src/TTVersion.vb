' Represents one version of a session: an ordered selection of the session's questions plus the
' responders assigned to it. Each question is wrapped so the version can have its own question
' order and answer order. Statistics walk the owning session's participants and responders and
' keep only those whose version reference is this instance. Load and Save read and write a
' <version> element holding a code and a <questions> list. Questions are resolved against the
' session by GUID, so the session's questions must be loaded before its versions. Randomize
' reshuffles questions and answers, but only while the session has no responses.
Imports System.ComponentModel
Imports System.Resources
Imports System.Web.HttpUtility
Imports System.Xml

Public Class TTVersion
    Implements ITTQuestionList

    ''' <summary>
    ''' Owning session, assigned only in the constructor; participant lookups, statistics, GUID
    ''' resolution during Load and MakeDirty all go through it.
    ''' </summary>
    Private _Session As TTSession
    ''' <summary>
    ''' Versioned wrappers in this version's presentation order; Randomize replaces this list object
    ''' rather than reordering it in place.
    ''' </summary>
    Friend _questions As New List(Of TTVersionedQuestion)
    Property Code As String = String.Empty
    ''' <summary>
    ''' Responders assigned to this version; the positional Participant lookup and the participant
    ''' counts use this list, not the session's.
    ''' </summary>
    Friend _responders As New List(Of TTResponder)

    Public ReadOnly Property Text As String Implements ITTQuestionList.Text
        Get
            ' Fills the localized version-name pattern with Code.
            Return DisplayString(My.Resources.Localization.VersionName, Me.Code)
        End Get
    End Property

    ''' <summary>
    ''' Fraction of performance points earned, averaged over the session participants whose
    ''' ValidVersionRef is this version; e.g. two such participants with 8 and 6 points against 10
    ''' performance points give 14 / 10 / 2 = 0.7.
    ''' </summary>
    Public ReadOnly Property AveragePerformanceScore As Double
        Get
            Dim TotalPoints As Double = 0
            Dim ParticipantsFound As Integer = 0
            For Each Participant As TTParticipant In BaseSession.ParticipantList.Participants
                If Participant.ValidVersionRef Is Me Then
                    TotalPoints += Participant.PerformancePoints
                    ParticipantsFound += 1
                End If
            Next
            ' Both divisors are guarded, so a version with no points or no matching participants
            ' reports 0 instead of dividing by zero.
            If PerformancePoints = 0 Or ParticipantsFound = 0 Then Return 0
            Return TotalPoints / PerformancePoints / ParticipantsFound
        End Get
    End Property

    ''' <summary>
    ''' Same calculation as AveragePerformanceScore, but it uses CalculatedPoints both for each
    ''' participant's points and for the total.
    ''' </summary>
    Public ReadOnly Property AverageCalculatedScore As Double
        Get
            Dim TotalPoints As Double = 0
            Dim ParticipantsFound As Integer = 0
            For Each Participant As TTParticipant In BaseSession.ParticipantList.Participants
                If Participant.ValidVersionRef Is Me Then
                    TotalPoints += Participant.CalculatedPoints
                    ParticipantsFound += 1
                End If
            Next
            If CalculatedPoints = 0 Or ParticipantsFound = 0 Then Return 0
            Return TotalPoints / CalculatedPoints / ParticipantsFound
        End Get
    End Property

    ''' <summary>
    ''' Average of the participants' TotalPoints over this version's responders, as a fraction of
    ''' the session's TotalPoints; it is 0 when this version has no calculated points or no
    ''' responders.
    ''' </summary>
    Public ReadOnly Property AverageScore As Double Implements ITTQuestionList.AverageScore
        Get
            Dim totalScore As Double = 0
            ' ActiveParticipants returns a new List built from _responders, so the count below is
            ' the number of responders to this version.
            Dim oList As List(Of TTParticipant) = ActiveParticipants
            For Each oParticipant As TTParticipant In oList
                totalScore += oParticipant.TotalPoints
            Next
            If CalculatedPoints = 0 Or oList.Count = 0 Then Return 0
            Return totalScore / oList.Count / BaseSession.TotalPoints
        End Get
    End Property

    ''' <summary>
    ''' Total "Performance" Points defined for the linked quiz
    ''' </summary>
    Public ReadOnly Property PerformancePoints As Double
        Get
            ' When quiz metadata is present, the session-wide performance total is used; otherwise
            ' the sum of this version's question maxima is used.
            If _Session.MetaData IsNot Nothing Then Return _Session.PerformancePoints
            Return CalculatedPoints
        End Get
    End Property

    ''' <summary>
    ''' Total "Calculated" points based on contained questions
    ''' </summary>
    Public ReadOnly Property CalculatedPoints As Double
        Get
            ' Sums MaxPoints over every wrapper in _questions; an empty version gives 0, which
            ' makes the averaging properties return 0.
            Dim result As Double = 0
            For Each question As TTVersionedQuestion In _questions
                result += question.MaxPoints
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property AverageResponseCountPerResponder As Double
        Get

            ' A session with no responders at all gives no average.
            If BaseSession._responders.Count = 0 Then
                Return 0
            End If

            Dim response_count As Integer = 0
            Dim valid_responder_count As Integer = 0

            Dim responder As TTResponder
            ' Walks the session's responder collection by key and keeps the responders whose
            ' participant references this version; e.g. three matches with 4, 5 and 6 responses
            ' give 15 / 3 = 5.
            For Each key In BaseSession._responders.Keys
                responder = BaseSession._responders.Item(key)
                If responder.Participant.ValidVersionRef Is Me Then
                    response_count += responder.ResponseCount
                    valid_responder_count += 1
                End If
            Next
            ' Responders exist, but none of them belong to this version.
            If valid_responder_count = 0 Then
                Return 0
            End If
            Return response_count / valid_responder_count
        End Get
    End Property

    Public ReadOnly Property HighestResponseCount As Double
        Get
            ' Counts the distinct device IDs that answered at least one question in this version;
            ' a device that answers several questions is counted once, and the count is returned
            ' as a Double.
            Dim Responders As New List(Of String)
            For Each version_question In Questions
                For Each Response In version_question.Responses
                    If Not Responders.Contains(Response.Responder.DeviceID) Then
                        Responders.Add(Response.Responder.DeviceID)
                    End If
                Next
            Next

            Return Responders.Count
        End Get
    End Property

    Public ReadOnly Property Responders As IEnumerable(Of TTResponder)
        Get
            Return _responders
        End Get

    End Property

    ''' <summary>
    ''' Positional lookup over _responders; an index outside 0 to ParticipantCount - 1 returns
    ''' Nothing rather than throwing.
    ''' </summary>
    Private ReadOnly Property Participant(ByVal index As Integer) As TTParticipant Implements ITTQuestionList.Participant
        Get
            If (index >= 0) AndAlso (index < _responders.Count) Then
                Return _responders.Item(index).Participant
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property Participant(ByVal deviceID As String) As TTParticipant Implements ITTQuestionList.Participant
        Get
            ' Looks the device up across the whole session, then returns it only if its responder
            ' is assigned to this version; unknown devices, devices without a responder, and
            ' devices in other versions all give Nothing.
            Dim oParticipant As TTParticipant = _Session.ParticipantList.Participants(deviceID)
            If (Not IsNothing(oParticipant)) AndAlso (Not IsNothing(oParticipant._responder)) Then
                If oParticipant._responder.Version Is Me Then
                    Return oParticipant
                End If
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Participants As IEnumerable(Of TTParticipant) Implements ITTQuestionList.Participants
        Get
            ' Builds a new list on each call, in _responders order, so callers can't change the
            ' version's responder list through it.
            Dim oList As New List(Of TTParticipant)
            For Each oParticipant In _responders
                oList.Add(oParticipant.Participant)
            Next
            Return oList
        End Get
    End Property

    Public ReadOnly Property ParticipantCount As Integer Implements ITTQuestionList.ParticipantCount
        Get
            Return _responders.Count
        End Get
    End Property

    Public ReadOnly Property ActiveParticipants As IEnumerable(Of TTParticipant) Implements ITTQuestionList.ActiveParticipants
        Get
            ' No activity filter is applied: every responder's participant is included, so the
            ' result matches Participants.
            Return Participants
        End Get
    End Property

    Public ReadOnly Property ActiveParticipantsCount As Integer Implements ITTQuestionList.ActiveParticipantsCount
        Get
            Return ParticipantCount
        End Get
    End Property

    Public ReadOnly Property BaseSession As TTSession Implements ITTQuestionList.BaseSession
        Get
            Return Me._Session
        End Get
    End Property

    Public ReadOnly Property IsMasterList As Boolean Implements ITTQuestionList.IsMasterList
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Wraps a session question for this version: single-response questions get the multi-choice
    ''' wrapper, which carries its own answer order, and other questions get the plain wrapper. The
    ''' wrapper is appended at the end.
    ''' </summary>
    Public Function AddQuestion(ByVal question As TTQuestion) As TTVersionedQuestion
        Dim oVersionQuestion As TTVersionedQuestion

        If question.BaseQuestionType = TTQuestionType.SingleResponse Then
            oVersionQuestion = New TTVersionedMultiChoiceQuestion(question, Me)
        Else
            oVersionQuestion = New TTVersionedQuestion(question, Me)
        End If

        _questions.Add(oVersionQuestion)
        Return oVersionQuestion
    End Function

    ''' <summary>
    ''' Appends an already built wrapper unchanged, without wrapping it again.
    ''' </summary>
    Public Function AddQuestion(oVersionedQuestion As TTVersionedQuestion) As TTVersionedQuestion
        _questions.Add(oVersionedQuestion)
        Return oVersionedQuestion
    End Function

    Public ReadOnly Property Questions As IEnumerable(Of TTVersionedQuestion)
        Get
            ' Returns the live internal list, so changing the version while a caller enumerates it
            ' makes that enumeration throw.
            Return _questions
        End Get
    End Property

    ''' <summary>
    ''' The version's question at a position, or with a key; Nothing when there is none.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As TTVersionedQuestion
        Get
            ' Resolves to the bounds-checked Questions(index) overload below, not to the
            ' enumerable.
            Return Questions(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As String) As TTVersionedQuestion
        Get
            ' Matches by Key through the private interface lookup, so the first wrapper with an
            ' equal Key wins.
            Return Question(key)
        End Get
    End Property

    Public ReadOnly Property Questions(ByVal index As Integer) As TTVersionedQuestion
        Get
            If (index >= 0) AndAlso (index < _questions.Count) Then
                Return _questions.Item(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property QuestionCount() As Integer
        Get
            Return _questions.Count
        End Get
    End Property

    Public ReadOnly Property QuestionCount(ByVal questionType As TTQuestionType) As Integer Implements ITTQuestionList.QuestionCount
        Get
            Dim Results As Integer = 0
            For x As Integer = 0 To _questions.Count - 1
                If _questions.Item(x).TPQuestionType = questionType Then
                    Results += 1
                End If
            Next
            Return Results
        End Get
    End Property

    ''' <summary>
    ''' Counts the same thing as QuestionCount(questionType), using a For Each instead of an index
    ''' loop.
    ''' </summary>
    Public ReadOnly Property QuestionCountByType(ByVal oType As TTQuestionType) As Integer
        Get
            Dim Results As Integer = 0
            For Each q As TTVersionedQuestion In _questions
                If q.TPQuestionType = oType Then Results += 1
            Next
            Return Results
        End Get
    End Property

    ''' <summary>
    ''' Expects the reader on the &lt;version&gt; start tag. The first Read steps inside, and the
    ''' loop handles child elements until &lt;/version&gt;. The final Read moves past that end tag,
    ''' so the caller's loop resumes on the next sibling.
    ''' </summary>
    Public Sub Load(ByVal srData As XmlReader)
        srData.Read()
        Do Until ((srData.NodeType = XmlNodeType.EndElement) AndAlso (srData.Name = "version"))
            Select Case srData.Name
                Case "code"
                    ' Writes the backing field of Code directly.
                    _Code = ReadXMLString(srData)
                Case "questions"
                    LoadQuestionList(srData)
                Case Else
                    ' Unknown children are skipped whole, subtree included.
                    DestroyUnknownNode(srData)
            End Select
            ' Whitespace between children is skipped so the loop test and the Select see the next
            ' element or the closing tag.
            EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    ''' <summary>
    ''' Reads one &lt;question&gt; element: its &lt;guid&gt; picks the session question to wrap and
    ''' append, and an optional &lt;answermap&gt; then sets the wrapper's answer order. The guid
    ''' must come before the answermap, because the map needs the question the guid resolved.
    ''' </summary>
    Private Sub LoadQuestion(ByVal srData As XmlReader)

        Dim GuidEncoding As String = String.Empty
        Dim oQuestion As TTQuestion = Nothing
        Dim oVersionedQuestion As TTVersionedQuestion = Nothing
        Dim oMultiChoiceVersionedQuestion As TTVersionedMultiChoiceQuestion = Nothing

        Dim q As Integer = 0

        srData.Read()
        Do Until ((srData.NodeType = XmlNodeType.EndElement) AndAlso (srData.Name = "question"))
            Select Case srData.Name
                Case "guid"
                    GuidEncoding = ReadXMLString(srData)

                    ' The GUID text is resolved against the session's questions; text that isn't a
                    ' valid GUID makes the Guid constructor throw.
                    oQuestion = _Session.FindQuestionByID(New Guid(GuidEncoding))

                    ' An unknown GUID adds nothing, and any answermap that follows is then
                    ' discarded.
                    If oQuestion Is Nothing Then
                        Exit Select
                    End If

                    oVersionedQuestion = AddQuestion(oQuestion)

                    ' Cleared first, so it is set only when the resolved question is
                    ' single-response.
                    oMultiChoiceVersionedQuestion = Nothing

                    If oQuestion.BaseQuestionType = TTQuestionType.SingleResponse Then
                        ' AddQuestion built the multi-choice wrapper for this type, so the
                        ' narrowing assignment holds.
                        oMultiChoiceVersionedQuestion = oVersionedQuestion
                    End If
                ' An answermap applies only to single-response questions, which are the ones with
                ' the multi-choice wrapper set above.
                Case "answermap"
                    If oQuestion Is Nothing Then
                        DestroyUnknownNode(srData)
                        Exit Select
                    End If

                    Dim Answer As String

                    ' Starts as the identity order 0 to 9, so positions the map doesn't list keep
                    ' their own index; the array holds ten positions, so a map may list at most
                    ' ten answers.
                    Dim OrderArray(9) As Integer
                    Dim i As Integer
                    OrderArray(0) = 0
                    OrderArray(1) = 1
                    OrderArray(2) = 2
                    OrderArray(3) = 3
                    OrderArray(4) = 4
                    OrderArray(5) = 5
                    OrderArray(6) = 6
                    OrderArray(7) = 7
                    OrderArray(8) = 8
                    OrderArray(9) = 9
                    ' q is the position being filled, counting <answer> elements in file order.
                    q = 0

                    Dim oMultichoiceQuestion As MultiChoiceQuestion = oQuestion
                    If Not (srData.IsEmptyElement) Then
                        srData.Read()
                        Do Until ((srData.NodeType = XmlNodeType.EndElement) AndAlso (srData.Name = "answermap"))
                            Select Case srData.Name
                                Case "answer"
                                    Answer = ReadXMLString(srData)

                                    ' Finds which base answer has the listed ID, comparing against
                                    ' ShowGUID's text form; e.g. base answers A, B, C listed as C,
                                    ' A, B yield 2, 0, 1, 3, 4 through 9.
                                    For i = 0 To oMultichoiceQuestion.AnswerCount - 1
                                        If ShowGUID(oMultichoiceQuestion.Answers(i).ID) = Answer Then
                                            OrderArray(q) = i
                                            Exit For
                                        End If
                                    Next
                                    ' Advances even when no ID matched, which leaves that position
                                    ' at its identity value.
                                    q += 1
                                Case Else
                                    DestroyUnknownNode(srData)
                            End Select
                            EatWhiteSpace(srData)
                        Loop
                        ' Hands the finished order to the wrapper; an empty <answermap/> skips
                        ' this and leaves the default order.
                        oMultiChoiceVersionedQuestion.MapAnswers(OrderArray)
                    End If
                    ' Consumes </answermap>, or the empty element itself.
                    srData.Read()
                Case Else
                    DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        Loop
        ' Steps past </question>.
        srData.Read()

    End Sub

    Private Sub LoadQuestionList(ByVal srData As XmlReader)
        ' An empty <questions/> has no children and no end tag, so only the trailing Read runs;
        ' otherwise that Read consumes </questions>.
        If Not (srData.IsEmptyElement) Then
            srData.Read()
            Do Until ((srData.NodeType = XmlNodeType.EndElement) AndAlso (srData.Name = "questions"))
                Select Case srData.Name
                    Case "question"
                        LoadQuestion(srData)
                    Case Else
                        DestroyUnknownNode(srData)
                End Select
                EatWhiteSpace(srData)
            Loop
        End If
        srData.Read()
    End Sub

    ''' <summary>
    ''' Writes the layout Load reads: &lt;version&gt; with &lt;code&gt; then &lt;questions&gt;. An
    ''' empty Code is written as an empty element, which Load reads back as an empty string.
    ''' </summary>
    Public Sub Save(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("version")
        SimpleNode(xWriter, "code", _Code)
        SaveQuestions(xWriter)
        xWriter.WriteEndElement()
    End Sub

    Private Sub SaveQuestions(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("questions")
        ' Each wrapper writes its own element in the current order, so the saved file keeps this
        ' version's question order.
        For Each oQuestion As TTVersionedQuestion In _questions
            oQuestion.Save(xWriter)
        Next
        xWriter.WriteEndElement()
    End Sub

    Public ReadOnly Property HasResponses As Boolean
        Get
            ' Delegates to the session, so it is not limited to responses from this version.
            Return _Session.HasResponses
        End Get
    End Property

    ReadOnly Property QuestionListType As ITTQuestionList.TTQuestionListType Implements ITTQuestionList.QuestionListType
        Get
            Return ITTQuestionList.TTQuestionListType.Version
        End Get
    End Property

    Private ReadOnly Property Questions1 As IEnumerable(Of ITTQuestion) Implements ITTQuestionList.Questions
        Get
            ' Copies into a new List(Of ITTQuestion), so interface callers get their own list
            ' typed to the interface.
            Dim oList As New List(Of ITTQuestion)
            For Each q As ITTQuestion In Me.Questions
                oList.Add(q)
            Next
            Return oList
        End Get
    End Property

    Private ReadOnly Property Question(ByVal index As Integer) As ITTQuestion Implements ITTQuestionList.Question
        Get
            ' Unlike Questions(index), this indexes the list directly, so an out-of-range index
            ' throws ArgumentOutOfRangeException.
            Return _questions(index)
        End Get
    End Property

    Private ReadOnly Property Question(ByVal key As String) As ITTQuestion Implements ITTQuestionList.Question
        Get
            ' Linear search by Key that returns the first match, or Nothing if none matches.
            For qIndex As Integer = 0 To _questions.Count - 1
                If _questions.Item(qIndex).Key = key Then Return _questions.Item(qIndex)
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Compares Keys, not object references, so any question whose Key matches a wrapper's Key
    ''' counts as contained.
    ''' </summary>
    Friend Function ContainsQuestion(ByVal question As ITTQuestion) As Boolean
        For qIndex As Integer = 0 To _questions.Count - 1
            If _questions.Item(qIndex).Key = question.Key Then Return True
        Next
        Return False
    End Function

    Private Function ContainsQuestion1(question As ITTQuestion) As Boolean Implements ITTQuestionList.ContainsQuestion
        Return Me.ContainsQuestion(question)
    End Function


    ''' <summary>
    ''' Friend, so versions are created only inside this library, each bound to the session passed
    ''' here.
    ''' </summary>
    Friend Sub New(ByVal oSession As TTSession)
        _Session = oSession
    End Sub

    ''' <summary>
    ''' The version keeps no dirty flag of its own, so changes are recorded on the session.
    ''' </summary>
    Public Sub MakeDirty() Implements ITTQuestionList.MakeDirty
        _Session.MakeDirty()
    End Sub

    ''' <summary>
    ''' Position of the first wrapper whose Key equals the question's Key, or -1 if there is none.
    ''' </summary>
    Public Function IndexOf(question As TTQuestion) As Integer
        For index As Integer = 0 To _questions.Count - 1
            If _questions(index).Key = question.Key Then
                Return index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Moves one question, treating newIndex as a position counted before removal. Negative,
    ''' out-of-range or equal indexes do nothing.
    ''' </summary>
    Public Sub MoveQuestion(originalIndex As Integer, newIndex As Integer) Implements ITTQuestionList.MoveQuestion
        If originalIndex < 0 OrElse originalIndex >= _questions.Count Then Exit Sub
        If newIndex < 0 OrElse newIndex = originalIndex Then Exit Sub

        'If dest will be last in list, add at end
        If (newIndex >= _questions.Count - 1) Then
            ' Any newIndex from the last position upward sends the question to the end; e.g. in A,
            ' B, C, D, E, moving 1 to 4 or to 9 gives A, C, D, E, B.
            Dim q = _questions(originalIndex)
            _questions.RemoveAt(originalIndex)
            _questions.Add(q)
        Else
            Dim q = _questions(originalIndex)
            _questions.RemoveAt(originalIndex)

            ' Removal shifted later items down by one, hence the -1; e.g. in A, B, C, D, E, moving
            ' 1 to 3 gives A, C, B, D, E, while moving 3 to 1 gives A, D, B, C, E.
            If newIndex >= originalIndex Then
                _questions.Insert(newIndex - 1, q)
            Else
                _questions.Insert(newIndex, q)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing when HasResponses is true; otherwise it shuffles as
    ''' requested and returns True.
    ''' </summary>
    Public Function Randomize(doQuestions As Boolean, doAnswers As Boolean) As Boolean

        Dim Generator As New Random

        If HasResponses Then
            Return False
        End If

        If doQuestions Then
            'Randomizes questions
            Dim oList As New List(Of TTVersionedQuestion)
            Dim x As Integer
            ' Repeatedly moves a randomly chosen remaining question to the new list, so every
            ' ordering is equally likely; the old list ends up empty.
            While _questions.Count > 0
                x = Generator.Next(_questions.Count)
                oList.Add(_questions.Item(x))
                _questions.RemoveAt(x)
            End While
            ' _questions now refers to a new list, and an enumerable obtained earlier from
            ' Questions still points at the old, emptied one.
            _questions = oList
        End If

        If doAnswers Then
            'Randomizes answers
            Dim ma As TTVersionedMultiChoiceQuestion
            For x As Integer = 0 To _questions.Count - 1
                ' Only single-response questions get their answers shuffled, and true/false ones
                ' keep their fixed order.
                If _questions.Item(x).Base.BaseQuestionType = TTQuestionType.SingleResponse Then
                    ma = _questions.Item(x)
                    If Not ma.MultichoiceBase.TrueFalse Then
                        Dim oList As New List(Of TTAnswer)
                        Dim y As Integer
                        ' The same draw-and-remove shuffle is applied to the wrapper's answer
                        ' list.
                        While ma._answers.Count > 0
                            y = Generator.Next(ma._answers.Count)
                            oList.Add(ma._answers.Item(y))
                            ma._answers.RemoveAt(y)
                        End While
                        ma._answers = oList
                    End If
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Participant-list groupings come first, then question-based ones, and the result keeps that
    ''' order.
    ''' </summary>
    Public Function BuildDemographics() As List(Of TTDemographic) Implements ITTQuestionList.BuildDemographics
        Dim oList As New List(Of TTDemographic)
        GetDemographicsFromParticipantList(oList)
        GetDemographicsFromQuestions(oList)
        Return oList
    End Function

    Private Sub GetDemographicsFromParticipantList(ByRef oList As List(Of TTDemographic))
        Dim oDemo As TTDemographic
        For Each oHeader As TTParticipantHeader In Me.BaseSession.ParticipantList.Headers
            ' Only headers flagged as groups produce a demographic, computed over this version's
            ' participants.
            If oHeader.Group Then
                oDemo = TTDemographic.MakeDemographic(Me.Participants, oHeader)
                oDemo.DisplayName = DisplayString(My.Resources.Localization.ParticipantListDemographicSpecifier, oDemo.Name)
                oList.Add(oDemo)
            End If
        Next
    End Sub

    Private Sub GetDemographicsFromQuestions(ByRef oList As List(Of TTDemographic))
        Dim oDemo As TTDemographic
        Dim oQuestion As TTVersionedQuestion

        For q As Integer = 0 To Me.QuestionCount - 1
            oQuestion = _questions(q)
            ' A question demographic needs group assignment enabled, a non-anonymous question and
            ' a single- or multi-response type.
            If oQuestion.Base.GroupAssignment Then
                If (Not oQuestion.Base.Anonymous AndAlso (oQuestion.TPQuestionType = TTQuestionType.SingleResponse OrElse oQuestion.TPQuestionType = TTQuestionType.MultiResponse)) Then
                    oDemo = TTDemographic.MakeDemographic(Me.Participants, oQuestion.Base, False) 'This mimics the old TU 3.3 logic universally.
                    ' The label uses the question's 1-based position in this version, e.g. its
                    ' third question shows as 3, so the numbering follows this version's order.
                    oDemo.DisplayName = DisplayString(My.Resources.Localization.QuestionDemographicSpecifier, oDemo.Name, q + 1)
                    oList.Add(oDemo)
                End If
            End If
        Next
    End Sub

End Class
