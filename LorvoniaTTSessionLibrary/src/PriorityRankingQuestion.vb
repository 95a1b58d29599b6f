''' <summary>
''' Models a multiple-choice question in which a respondent ranks up to ResponseLimit answers. Each
''' rank position carries a weight from a ten-slot table, which by default runs from 10 down to 1.
''' Save writes a "priorityranking" element, and the weights go in a nested "responseweights"
''' element. Load walks the child elements and hands each one to LoadChild, which routes the weights
''' to LoadWeights and every other element to the base class. GetResults credits each answer with
''' the weights of the positions it was ranked at, scaled by voting weight. It then derives the
''' mean, median and variance of answer numbers from those totals.
''' </summary>
Public Class PriorityRankingQuestion
	Inherits MultiChoiceQuestion

	''' <summary>
	''' These bounds are shared by every instance and enforced only by the ResponseWeight setter.
	''' </summary>
	Public Shared MaxWeight As Integer = 10000
	Public Shared MinWeight As Integer = -10000

	''' <summary>
	''' Index 0 is the weight of a respondent's first choice. There are ten slots to match
	''' ResponseLimit's ceiling of 10.
	''' </summary>
	Private iaWeights() As Integer = New Integer() {10, 9, 8, 7, 6, 5, 4, 3, 2, 1}

	Public Sub New(oParent As TTSession)
        MyBase.New(oParent)
		' Assigning through MyBase skips the range check in the override below.
		MyBase.ResponseLimit = 3
	End Sub

	Public Overrides Property ResponseLimit As Integer
        Get
            Return MyBase.ResponseLimit
        End Get
        Set(value As Integer)
			' Out-of-range values are silently ignored, which keeps the limit within the ten-slot
			' weight table.
			If value < 1 OrElse value > 10 Then Exit Property
            MyBase.ResponseLimit = value
        End Set
    End Property

    Public Overrides ReadOnly Property TPQuestionType As TTQuestionType
        Get
            Return TTQuestionType.PriorityRanking
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so GetResults reads it as Me(i). An index outside 0 to 9 reads
    ''' as weight 0.
    ''' </summary>
    Default Public Property ResponseWeight(weightIndex As Integer) As Integer
		Get
			If weightIndex < 0 OrElse weightIndex > 9 Then
				Return 0
			Else
				Return iaWeights(weightIndex)
			End If
		End Get
		Set(value As Integer)
			If weightIndex < 0 OrElse weightIndex > 9 Then Exit Property
            ' A value outside MinWeight..MaxWeight leaves the stored weight unchanged, with no
            ' error raised.
            If value > MaxWeight OrElse value < MinWeight Then Exit Property
			iaWeights(weightIndex) = value
		End Set
    End Property

    Protected Overrides Function LoadChild(srData As Xml.XmlReader) As Boolean
        Select Case srData.Name
            Case "responseweights"
                ' A missing "responseweights" element leaves the default weights in place.
                LoadWeights(srData)
            Case Else
                MyBase.LoadChild(srData)
        End Select
        Return True
    End Function

    Private Sub LoadWeights(srData As System.Xml.XmlReader)
        Dim sTemp As String = 0
        Dim iCount As Integer = 0
        ' An empty element is stepped over and the current weights are kept.
        If srData.IsEmptyElement Then
            srData.Read()
            Return
        End If
        srData.Read()
		EatWhiteSpace(srData)
		' Weights fill slots 0, 1, 2 and so on in document order. A sixth or later surplus beyond
		' slot 9 is dropped by the setter, and unknown child nodes are discarded.
		Do Until srData.NodeType = Xml.XmlNodeType.EndElement AndAlso srData.Name = "responseweights"
			Select Case srData.Name
				Case "weight"
					sTemp = XMLUnEscape(ReadXMLString(srData))
					' The string is converted implicitly to Integer.
					ResponseWeight(iCount) = sTemp
					iCount += 1
				Case Else
					DestroyUnknownNode(srData)
			End Select
			EatWhiteSpace(srData)
		Loop
        srData.Read()
    End Sub

    Private Sub SaveWeights(ByRef xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("responseweights")
        Dim iWeight As Integer
        ' Only the first ResponseLimit weights are written. Slots beyond that revert to their
        ' defaults on the next load.
        For i As Integer = 0 To ResponseLimit - 1
            If i > iaWeights.Length Then
                SimpleNode(xWriter, "weight", 1)
            Else
                iWeight = iaWeights(i)
                SimpleNode(xWriter, "weight", iWeight)
            End If
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Passing bQuestionList omits responses, response history and the wager, so only the question
    ''' definition is written.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As Xml.XmlWriter, Optional bQuestionList As Boolean = False)
        xWriter.WriteStartElement("priorityranking")
        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then SaveFiles(xWriter, _files)
        If Standards.Count > 0 Then SaveStandards(xWriter)
        SimpleNode(xWriter, "correctvalue", _scoringInfo.Correct)
        SimpleNode(xWriter, "incorrectvalue", _scoringInfo.Incorrect)
        ConditionalNode(xWriter, "correctanswerindicator", UseCorrectAnswerIndicator)
        ConditionalNode(xWriter, "speedscoring", _scoringInfo.SpeedScoring)
        SimpleNode(xWriter, "responselimit", MyBase.ResponseLimit)
        ConditionalNode(xWriter, "allowduplicates", AllowDuplicates)
        SimpleNode(xWriter, "bulletstyle", CInt(BulletStyle))

        SaveAnswers(xWriter)
		SaveWeights(xWriter)
		If Not bQuestionList Then
			SaveResponses(xWriter)
			SaveResponseHistory(xWriter)
			SaveWager(xWriter)
		End If

        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
	End Sub

	Public Overrides Sub Load(srData As Xml.XmlReader)
		' Assumes the reader is on the "priorityranking" start tag. Each LoadChild call must
		' consume its own node, or the loop never reaches the closing tag.
		srData.Read()
		Do Until srData.NodeType = Xml.XmlNodeType.EndElement AndAlso srData.Name = "priorityranking"
			LoadChild(srData)
			EatWhiteSpace(srData)
		Loop
		srData.Read()
	End Sub

    Public Overrides Function GetResults() As TTResults
        Return GetResults(Nothing)
    End Function

    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Dim iTotal As Integer = 0
        Dim iResponders As Integer = 0
        Dim iVariance As Double = 0
        Dim iCurrentCount As Long = 0
        Dim bRunning As Boolean = False
        Dim bIsDone As Boolean = False
        Dim iResponse As Integer = 0
        ' There are eleven slots, indices 0 to 10, because answer numbers run 0 to 9 in the
        ' NUMERIC_ZERO style and 1 to 10 otherwise.
        Dim iByRank() As Integer = New Integer(10) {}
        Dim i As Integer
        Dim oResults As New TTResults()
        oResults.Title = Text
        For Each oResponse As TTResponse In GetRestrictedResponseSet(oList)
            iResponders += oResponse.VotingWeight
            For i = 0 To oResponse.Response.Length - 1
                ' Response(i) holds the number of the answer placed at rank i. In non-zero styles
                ' a "0" stands for the tenth answer.
                iResponse = Val(oResponse.Response(i))
                If iResponse = 0 AndAlso BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then iResponse = 10
                iByRank(iResponse) += Me(i) * oResponse.VotingWeight
                iTotal += Me(i) * oResponse.VotingWeight
                ' Despite its name, iVariance first accumulates the weight-scaled sum of answer
                ' numbers for the mean. For example, a response "31" with default weights gives
                ' answer 3 ten points and answer 1 nine points, so the mean is (30+9)/19, about
                ' 2.05. The variable is reset below for the real variance.
                iVariance = iVariance + ((iResponse * Me(i)) * oResponse.VotingWeight)
            Next
            If oResponse.State = TTValueType.Correct Then
                oResults.TotalCorrect += oResponse.VotingWeight
            End If
        Next
        _highestResponse = -1
        If iTotal = 0 Then
            oResults.Mean = 0
        Else
            oResults.Mean = iVariance / iTotal
        End If
        iVariance = 0.0
        Dim i2 As Integer
        ' Answer index i maps to answer number i2: i itself in the NUMERIC_ZERO style, otherwise
        ' i+1, so index 9 maps to 10.
        For i = 0 To Valid.Length - 1
            Dim oResult As TTResult
            If Answers IsNot Nothing AndAlso _answers.Count > i Then
                oResult = New TTResult(_answers(i).Text, GetBullet(i), 0)
            Else
                oResult = New TTResult(i, GetBullet(i), 0)
            End If
            oResult.ValueType = _answers(i).ValueType
            If BulletStyle = TTBulletStyle.NUMERIC_ZERO Then
                i2 = i
                oResult.Count = iByRank(i)
            ElseIf i = 9 Then
                i2 = 10
                oResult.Count = iByRank(10)
            Else
                i2 = i + 1
                oResult.Count = iByRank(i + 1)
            End If

            ' After the loop this holds the last answer index that received any weight, or -1 if
            ' none did.
            If oResult.Count > 0 Then _highestResponse = i

            iVariance += ((i2 - oResults.Mean) ^ 2) * oResult.Count
            iCurrentCount += oResult.Count
            ' The median is the first answer number at which the cumulative weight passes half the
            ' total. If the total is hit exactly, that number is averaged with the next answer
            ' that has weight. For example, 10 points on answer 1 and 10 on answer 3 give a median
            ' of (1+3)/2 = 2.
            If Not bIsDone Then
                If iCurrentCount * 2 = iTotal AndAlso Not bRunning Then
                    oResults.Median = i2
                    bRunning = True
                ElseIf iCurrentCount * 2 > iTotal Then
                    If bRunning Then
                        oResults.Median = (oResults.Median + i2) / 2
                    Else
                        oResults.Median = i2
                    End If
                    bIsDone = True
                End If
            End If
            oResults.AddResult(oResult.Name & Valid(i), oResult)
        Next
        ' A total of zero means no ranked weight was recorded, so both measures are set to 0 to
        ' avoid dividing by zero.
        If iTotal = 0 Then
            oResults.Variance = 0
            oResults.StandardDeviation = 0
        Else
            oResults.Variance = iVariance / iTotal
            oResults.StandardDeviation = Math.Sqrt(iVariance / iTotal)
        End If
        oResults.Participants = GetParticipantListCount(oList)
        oResults.Responders = iResponders
        ' Responses is the sum of applied weights, not the number of respondents.
        oResults.Responses = iTotal
        Return oResults
    End Function

End Class
