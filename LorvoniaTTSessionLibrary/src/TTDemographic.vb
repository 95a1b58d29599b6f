''' <summary>
''' Splits a participant list into named groups, either by the choices of a participant header or by
''' the answers to a question. For single-response questions it can also add correct and incorrect
''' groups. RefreshData builds three parallel lists at construction: _names, _participantList and
''' _groupOptions, where index k in each refers to the same group. The indexers and lookups read
''' those lists by position or by name, and GetGroupResults hands one group's participants to a
''' question to compute results. HasSameOrigin tells whether two instances were built from the same
''' header or question.
''' </summary>
Public Class TTDemographic

#Region "Public Enumerations"
    Public Enum TTDemographicType
        ParticipantListHeader
        Question
    End Enum
#End Region

#Region "Private Internal State"
    Private _ParentList As List(Of TTParticipant)
    Private _Header As TTParticipantHeader
    Private _Question As TTQuestion
    'created based on base demographic stuff....
    Private _names As New List(Of String)()
    Private _participantList As New List(Of List(Of TTParticipant))()
    Private _groupOptions As New List(Of TTDemographicGroupOption)()
    Private _DemographicType As TTDemographicType = TTDemographicType.ParticipantListHeader
    Private _displayName As String

#End Region


    ''' <summary>
    ''' Set once by whichever private constructor ran, and never changed after that.
    ''' </summary>
    Public ReadOnly Property DemographicType As TTDemographicType
        Get
            Return _DemographicType
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a null question, and also for one that is neither single-response nor
    ''' graded. Callers must handle Nothing because those questions have nothing to group by.
    ''' suppressGradeGroups only stops the trailing correct and incorrect groups from being added.
    ''' </summary>
    Public Shared Function MakeDemographic(ByVal participants As List(Of TTParticipant), ByVal question As TTQuestion, Optional suppressGradeGroups As Boolean = False) As TTDemographic
        If question Is Nothing Then Return Nothing

        If question.BaseQuestionType = TTQuestionType.SingleResponse Then
            'only return single response questions
            Return New TTDemographic(participants, question, suppressGradeGroups)
            'return grades.
        ElseIf question.IsGraded Then
            Return New TTDemographic(participants, question, suppressGradeGroups)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Header-based demographics are always built, but groups are filled only when the header's
    ''' Group flag is set; otherwise GroupCount is 0.
    ''' </summary>
    Public Shared Function MakeDemographic(ByVal oList As List(Of TTParticipant), ByVal oHeader As TTParticipantHeader) As TTDemographic
        Return New TTDemographic(oList, oHeader)
    End Function


    ''' <summary>
    ''' Union that keeps order: every item of oList1 in its order, including any duplicates it
    ''' holds, then each item of oList2 not already present. Example: {A,B} and {B,C} give {A,B,C}.
    ''' Contains makes this quadratic in list size.
    ''' </summary>
    Public Shared Function MergeInclusive(oList1 As List(Of TTParticipant), oList2 As List(Of TTParticipant)) As List(Of TTParticipant)
        Dim oList As New List(Of TTParticipant)()
        For Each p In oList1
            oList.Add(p)
        Next


        For Each p In oList2
            If Not (oList.Contains(p)) Then
                oList.Add(p)
            End If
        Next

        Return oList

    End Function

    ''' <summary>
    ''' Intersection in oList1's order: {A,B,C} and {C,A} give {A,C}. Duplicates in oList1 that are
    ''' also in oList2 are kept.
    ''' </summary>
    Public Shared Function MergeExclusive(oList1 As List(Of TTParticipant), oList2 As List(Of TTParticipant)) As List(Of TTParticipant)
        Dim oList As New List(Of TTParticipant)()

        For Each p In oList1
            If oList2.Contains(p) Then
                oList.Add(p)
            End If
        Next

        Return oList

    End Function

#Region "Constructors"

    Private Sub New(oParent As List(Of TTParticipant), oHeader As TTParticipantHeader)
        _ParentList = oParent
        _Header = oHeader
        _DemographicType = TTDemographicType.ParticipantListHeader
        ' Without the Group flag RefreshData is skipped, so the name and option lists stay empty.
        If _Header.Group Then
            RefreshData()
        End If
    End Sub

    Private Sub New(parent As List(Of TTParticipant), question As TTQuestion, suppressGradeGroups As Boolean)
        _ParentList = parent
        _Header = Nothing
        _Question = question
        _DemographicType = TTDemographicType.Question
        RefreshData(suppressGradeGroups)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Precedence: the header name first, then a non-empty GroupName of a single-response question,
    ''' then the question text. One of _Header or _Question is always set by the constructors.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If Not (_Header Is Nothing) Then
                Return _Header.Name
            ElseIf _Question.BaseQuestionType = TTQuestionType.SingleResponse Then
                With CType(_Question, MultiChoiceQuestion)
                    If .GroupName <> String.Empty Then
                        Return .GroupName
                    End If
                End With
            End If
            Return _Question.Text
        End Get
    End Property

    ''' <summary>
    ''' Nothing means "not overridden", so the getter falls back to Name. Assigning Nothing restores
    ''' that fallback, but an empty string is returned as-is.
    ''' </summary>
    Public Property DisplayName() As String
        Get
            If (IsNothing(_displayName)) Then Return Name
            Return _displayName
        End Get
        Set(ByVal value As String)
            _displayName = value
        End Set
    End Property

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Appends to _participantList and _groupOptions without clearing them, while _names is
    ''' cleared. The three lists only line up because this runs once, from a constructor.
    ''' </summary>
    Private Sub RefreshData(Optional ByVal suppressGradeGroups As Boolean = False)

        'create data structures to group by demographic
        Dim correctParticipants As New List(Of TTParticipant)()
        Dim incorrectParticipants As New List(Of TTParticipant)()

        'group by header if it is one
        If Not (_Header Is Nothing) Then
            Dim i, j As Integer

            _names.Clear()

            ' One group per header choice, in choice order. A participant lands in a group when
            ' its value for this header exactly equals that choice's text, so a participant whose
            ' value matches no choice is in no group.
            For i = 0 To _Header.ChoiceCount - 1
                _names.Add(_Header(i))
                Dim oList As New List(Of TTParticipant)()
                oList.Clear()
                _participantList.Add(oList)

                For j = 0 To _ParentList.Count - 1
                    If _ParentList(j).Header(_Header.Name) = _Header(i) Then
                        oList.Add(_ParentList(j))
                    End If
                Next j
            Next i
            'if we have a question and its a single-response question
        ElseIf Not (_Question Is Nothing) AndAlso (_Question.BaseQuestionType = TTQuestionType.SingleResponse) Then
            Dim oMCQ As MultiChoiceQuestion = CType(_Question, MultiChoiceQuestion)

            _names.Clear()

            Dim i As Integer, same As Integer, name As String

            ' One group per answer, in answer order, so the group index equals the answer's
            ' position.
            For i = 0 To oMCQ.AnswerCount - 1

                name = oMCQ.Answers(i).Text

                same = 1

                ' Makes group names unique so GetGroup and GroupList can find each one by name. A
                ' repeated answer text is reformatted with a counter starting at 1, and the
                ' counter rises until the formatted name is unused.
                While _names.Contains(name)
                    name = DisplayString(My.Resources.Localization.DuplicateAnswerTextSpecifier, oMCQ.Answers(i).Text, same)
                    same += 1
                End While

                _names.Add(name)
                Dim oList As New List(Of TTParticipant)()
                oList.Clear()
                _participantList.Add(oList)
            Next i

            For i = 0 To _ParentList.Count - 1
                Dim sDeviceID As String = _ParentList(i).AssignedDeviceID
                ' Participants without an assigned device can't have responded and are left out of
                ' every group.
                If (Not (sDeviceID Is Nothing)) AndAlso sDeviceID <> String.Empty Then
                    Dim oResponse As TTResponse = _ParentList(i).Responses(CInt(oMCQ.Key))
                    'answer may be blank if the participant leaves this session
                    If Not (oResponse Is Nothing) Then
                        'choices might be multi-select, so check for all choices
                        For Each oChar In oResponse.Response
                            Dim oList As List(Of TTParticipant)
                            ' Maps the character to a group index. For zero-based bullets, '0'
                            ' goes to index 0. Otherwise '1' goes to index 0 and '3' goes to index
                            ' 2.
                            If oMCQ.BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                                oList = _participantList(Val(oChar))
                            Else
                                'treat zero like ten. This is a horrible hack, but it is what
                                'is necessary. We cannot handle > 10 answers in a nice way.
                                'this item will be special and there is nothing we can do about it.
                                If Val(oChar) = 0 Then
                                    oList = _participantList(9)
                                Else
                                    oList = _participantList(Val(oChar) - 1)
                                End If
                            End If
                            ' Participants are processed one at a time, so if the last entry
                            ' already is this participant, it was added for an earlier character
                            ' of the same response. This stops a repeated choice from adding the
                            ' same participant twice.
                            If (oList.Count = 0) OrElse (oList(oList.Count - 1) IsNot _ParentList(i)) Then
                                oList.Add(_ParentList(i))
                            End If
                        Next
                        ' Responses that are neither Correct nor Incorrect count toward the answer
                        ' groups but toward neither grade group.
                        If oResponse.State = TTValueType.Correct Then
                            correctParticipants.Add(_ParentList(i))
                        ElseIf oResponse.State = TTValueType.Incorrect Then
                            incorrectParticipants.Add(_ParentList(i))
                        End If
                    End If
                End If

            Next

        ElseIf Not (_Question Is Nothing) AndAlso _Question.IsGraded Then
            'guess what? We have graded MCQ based response groups too.
            Dim i As Integer

            For i = 0 To _ParentList.Count - 1
                Dim sDeviceID As String = _ParentList(i).AssignedDeviceID
                If Not (sDeviceID Is Nothing) AndAlso sDeviceID <> String.Empty Then
                    ' Graded questions that aren't single-response only feed the correct and
                    ' incorrect lists, so they produce no answer groups.
                    Dim oResponse As TTResponse = _ParentList(i).Responses(CInt(_Question.Key))
                    'answer may be blank if the participant leaves this session
                    If Not (oResponse Is Nothing) Then
                        If oResponse.State = TTValueType.Correct Then
                            correctParticipants.Add(_ParentList(i))
                        ElseIf oResponse.State = TTValueType.Incorrect Then
                            incorrectParticipants.Add(_ParentList(i))
                        End If
                    End If
                End If
            Next

        End If

        ' Grade groups are added only when at least one response was graded, and always as a pair
        ' after the answer groups. Example: with 4 answers, Correct is index 4 and Incorrect is
        ' index 5, even if one of them is empty.
        If Not (suppressGradeGroups) Then

            If correctParticipants.Count > 0 OrElse incorrectParticipants.Count > 0 Then
                _names.Add(My.Resources.Localization.Correct)
                _participantList.Add(correctParticipants)
                _names.Add(My.Resources.Localization.Incorrect)
                _participantList.Add(incorrectParticipants)
            End If

        End If

        Dim j1 As Integer

        ' Each option is given the same list instance as _participantList, so the option and the
        ' demographic see the same members.
        For j1 = 0 To _names.Count - 1
            _groupOptions.Add(New TTDemographicGroupOption(_names(j1), _participantList(j1), Me))
        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing when the name is absent, while GroupList(String) returns a new empty list in
    ''' that case.
    ''' </summary>
    Public Function GetGroup(ByVal lookupName As String) As List(Of TTParticipant)

        Dim k As Integer

        For k = 0 To _names.Count - 1
            If lookupName = _names(k) Then
                Return _participantList(k)
            End If
        Next

        Return Nothing

    End Function

#End Region

#Region "Collection Accessors By Group"

    ''' <summary>
    ''' Out-of-range reads give String.Empty and out-of-range writes are ignored. A rename changes
    ''' only _names, so GetGroup and GroupList find the new name, while
    ''' DemographicGroupOptions(String) still matches the option's own Name.
    ''' </summary>
    Default Public Property GroupName(ByVal index As Integer) As String
        Get
            If index > -1 AndAlso index < _names.Count Then
                Return _names(index)
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            If index > -1 AndAlso index < _names.Count Then
                _names(index) = value
            End If
        End Set
    End Property

    Public ReadOnly Property GroupList(ByVal sName As String) As List(Of TTParticipant)
        Get
            Dim i As Integer

            For i = 0 To _names.Count - 1
                If _names(i) = sName Then Return _participantList(i)
            Next
            ' The empty list returned here is new and not stored, so adding to it changes no
            ' group.
            Return New List(Of TTParticipant)()
        End Get
    End Property

    Public ReadOnly Property GroupList(ByVal index As Integer) As List(Of TTParticipant)
        Get
            If index > -1 AndAlso index < _names.Count Then
                Return _participantList(index)
            Else
                Return New List(Of TTParticipant)()
            End If
        End Get
    End Property

    Public ReadOnly Property GroupCount As Integer
        Get
            Return _names.Count
        End Get
    End Property

    Public ReadOnly Property DemographicGroupOptions As List(Of TTDemographicGroupOption)
        Get
            Return _groupOptions
        End Get
    End Property

    Public ReadOnly Property DemographicGroupOptions(ByVal index As Integer) As TTDemographicGroupOption
        Get
            ' Only the upper bound is checked before indexing.
            If index >= _groupOptions.Count Then Return Nothing
            Return _groupOptions(index)
        End Get
    End Property

    ''' <summary>
    ''' Matches against each option's Name, not against _names.
    ''' </summary>
    Public ReadOnly Property DemographicGroupOptions(ByVal specificGroup As String) As TTDemographicGroupOption
        Get
            For g = 0 To _groupOptions.Count - 1
                If specificGroup = _groupOptions(g).Name Then
                    Return _groupOptions(g)
                End If
            Next

            Return Nothing
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Function HasSameOrigin(demographic As TTDemographic) As Boolean
        ' Header demographics match on Name. Question demographics match on question Key, so two
        ' lists grouped by the same question compare as equal.
        If demographic.DemographicType = _DemographicType Then
            If _DemographicType = TTDemographicType.ParticipantListHeader Then
                Return demographic.Name = Name
            Else
                If Not (IsNothing(_Question)) Then
                    Return demographic._Question.Key = _Question.Key
                Else
                    Return False
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' specificGroupName must match an option's Name, because the option found is used without a
    ''' null check.
    ''' </summary>
    Public Function GetGroupResults(ByVal specificGroupName As String, oQuestion As ITTQuestion) As TTResults
        Dim oGroupOption As TTDemographicGroupOption = DemographicGroupOptions(specificGroupName)
        Return oQuestion.GetResults(oGroupOption.Participants)

    End Function

    Public Function GetGroupResults(ByVal specificGroupIndex As Integer, ByVal oQuestion As ITTQuestion) As TTResults
        Dim oGroupOption As TTDemographicGroupOption = DemographicGroupOptions(specificGroupIndex)
        Return oQuestion.GetResults(oGroupOption.Participants)

    End Function

#End Region

End Class
