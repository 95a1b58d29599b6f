''' <summary>
''' Groups one session's participants into a team and scores the team per question by averaging
''' members' response points. Members sit in an ordered list that the add, insert and remove methods
''' edit in place. Every scoring method looks up a member's response on a question by the member's
''' assigned device ID. The session given to the constructor supplies the question list TeamScore
''' walks, and per-question averages are summed across questions, not averaged again.
''' </summary>
Public Class TTTeam
    Dim sTeamName As String
    Dim oParticipants As List(Of TTParticipant)
    ''' <summary>
    ''' Owning session; only TeamScore reads it, for the full question list.
    ''' </summary>
    Dim oParent As TTSession

#Region "Construction"

    Public Sub New(ByVal sName As String, oSession As TTSession)
        sTeamName = sName
        oParticipants = New List(Of TTParticipant)
        oParent = oSession
    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property TeamName() As String
        Get
            Return sTeamName
        End Get
    End Property

    Public ReadOnly Property Participants() As IEnumerable(Of TTParticipant)
        Get
            Return oParticipants
        End Get
    End Property

    ''' <summary>
    ''' An index at or above the member count gives Nothing instead of an exception.
    ''' </summary>
    Public ReadOnly Property Participants(index As Integer) As TTParticipant
        Get
            If index < oParticipants.Count Then
                Return oParticipants.Item(index)
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParticipantCount As Integer
        Get
            Return oParticipants.Count
        End Get
    End Property


#End Region
#Region "Modificaiton"

    ''' <summary>
    ''' Nothing is rejected with False; no duplicate check is made, so one participant can be added
    ''' twice.
    ''' </summary>
    Public Function AddParticipant(ByVal oParticipant As TTParticipant) As Boolean
        If oParticipant IsNot Nothing Then
            oParticipants.Add(oParticipant)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Inserts a Participant into the team at the given index.
    ''' </summary>
    ''' <param name="participant">The participant to insert</param>
    ''' <param name="index">The index at which to insert the Paritipant in the team</param>
    Public Function InsertParticipantAtIndex(participant As TTParticipant, index As Integer) As Boolean
        ' The index must be below the current count, so inserting at the end, or into an empty
        ' team, returns False; AddParticipant appends.
        If (participant IsNot Nothing) AndAlso (index < oParticipants.Count) Then
            oParticipants.Insert(index, participant)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False when the participant is not a member; List.Remove drops only the first
    ''' occurrence of a participant added twice.
    ''' </summary>
    Public Function RemoveParticipant(oParticipant As TTParticipant) As Boolean
        For i As Integer = 0 To oParticipants.Count - 1
            ' Matches by reference. Relorvonia right after Remove keeps the loop off the shortened
            ' list.
            If oParticipants.Item(i) Is oParticipant Then
                oParticipants.Remove(oParticipant)
                Return True
            End If
        Next
        Return False
    End Function

    Public Function RemoveParticipantAtIndex(index As Integer) As Boolean
        If index < oParticipants.Count Then
            oParticipants.RemoveAt(index)
            Return True
        End If

        Return False
    End Function

#End Region

#Region "Scoring"
    ''' <summary>
    ''' Each question adds its own team average, so averages of 3 and 2 give 5.
    ''' </summary>
    Public Function TeamScore(Optional ByVal includeNonResponders As Boolean = False) As Double
        Dim dRetval As Double = 0

        For Each oQuestion As TTQuestion In oParent.Questions
            dRetval += TeamScoreForQuestion(oQuestion, includeNonResponders)
        Next

        Return dRetval
    End Function

    Public Function TeamScoreForQuestion(ByVal oQuestion As TTQuestion, Optional ByVal includeNonResponders As Boolean = False) As Double
        If oQuestion IsNot Nothing Then
            Dim dRetval As Double = 0
            Dim iCount As Integer = 0
            Dim oResp As TTResponse

            ' A member with a response adds its Points and one to the divisor; with
            ' includeNonResponders, a member without one still counts in the divisor if they
            ' answered anything else, lowering the average.
            For Each oPart As TTParticipant In oParticipants
                oResp = oQuestion.Responses(oPart.AssignedDeviceID)
                If oResp IsNot Nothing Then
                    iCount += 1
                    dRetval += oResp.Points
                Else
                    If includeNonResponders Then
                        If oPart.ResponseCount > 0 Then
                            iCount += 1
                        End If
                    End If
                End If
            Next

            ' Example: two members answering with 4 and 2 points plus one who answered only other
            ' questions give 6/2 = 3, or 6/3 = 2 with includeNonResponders; nobody counted gives
            ' 0.
            If iCount > 0 Then
                Return dRetval / iCount
            End If
            Return 0
        End If

        Return 0
    End Function

    Public Function TeamScoreForQuestions(ByVal oQuestions As List(Of TTQuestion)) As Double
        If oQuestions IsNot Nothing Then
            Dim dRetval As Double = 0

            For Each question In oQuestions
                ' Uses includeNonResponders False for every question.
                dRetval += TeamScoreForQuestion(question)
            Next

            Return dRetval
        End If

        Return 0
    End Function

    Public Function ResponseCountForQuestion(ByVal oQuestion As TTQuestion) As Integer
        If oQuestion IsNot Nothing Then
            Dim iCount As Integer = 0

            For Each oPart As TTParticipant In oParticipants
                If oQuestion.Responses(oPart.AssignedDeviceID) IsNot Nothing Then
                    iCount += 1
                End If
            Next

            Return iCount
        End If

        Return 0
    End Function

    Public Function GetResults(ByVal oQuestion As TTQuestion) As TTResults
        Return oQuestion.GetResults(oParticipants)
    End Function

    Public Function GetTeamMVP() As TTParticipant
        If oParticipants.Count = 0 Then
            Return Nothing
        End If

        ' On equal RunningPoints the member whose DisplayName compares greater with StrComp wins,
        ' so "Ben" beats "Ana".
        Dim oRetval As TTParticipant = oParticipants.Item(0)

        For Each oPart As TTParticipant In oParticipants
            If (oRetval.RunningPoints() < oPart.RunningPoints()) Then
                oRetval = oPart
            ElseIf (oRetval.RunningPoints = oPart.RunningPoints) Then
                If (StrComp(oRetval.DisplayName, oPart.DisplayName) < 0) Then
                    oRetval = oPart
                End If
            End If
        Next

        Return oRetval
    End Function

    Public Function GetTeamMVP(ByVal oQuestion As TTQuestion) As TTParticipant
        ' Double.MinValue lets the first responding member replace the seed; if nobody responded,
        ' the first member is returned. Ties follow the DisplayName rule above.
        Dim dPoints As Double = Double.MinValue
        Dim oRetval As TTParticipant

        If oParticipants.Count = 0 Then
            Return Nothing
        End If

        oRetval = oParticipants.Item(0)

        For Each oPart As TTParticipant In oParticipants
            Dim oResp As TTResponse = oQuestion.Responses(oPart.AssignedDeviceID)

            If oResp IsNot Nothing Then
                If (dPoints < oResp.Points) Then
                    oRetval = oPart
                    dPoints = oResp.Points
                ElseIf (dPoints = oResp.Points) Then
                    If (StrComp(oRetval.DisplayName, oPart.DisplayName) < 0) Then
                        oRetval = oPart
                        dPoints = oResp.Points
                    End If
                End If
            End If
        Next

        Return oRetval
    End Function

#End Region

End Class
