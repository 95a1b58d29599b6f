Option Explicit On


Imports System.Web

''' <summary>
''' Class containing a Response from a DraleZa Response
''' </summary>
''' <remarks></remarks>
Public Class TTResponse
    Implements IComparable(Of TTResponse)

#Region "Construction"

    ''' <summary>
    ''' Friend, so responses are created only within this library.
    ''' </summary>
    Friend Sub New()

    End Sub
#End Region
#Region "Private Varaibles"
    ''' <summary>
    ''' The Value type of the response
    ''' </summary>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public State As TTValueType = TTValueType.NoValue

    ''' <summary>
    ''' The Timestamp of the response
    ''' </summary>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Time As Date = Now

    ''' <summary>
    ''' Response Value
    ''' </summary>
    ''' <remarks></remarks>
    Friend myResponse As String = Nothing

    ''' <summary>
    ''' The Unparsed Response Value
    ''' </summary>
    ''' <remarks></remarks>
    Friend _rawResponse As String = Nothing

    ''' <summary>
    ''' The response matches that were found in the correct response
    ''' </summary>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public GoodMatches As Integer = 0

    ''' <summary>
    ''' Determines if response is already tallied or not
    ''' </summary>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public AlreadyScored As Boolean = False

    ''' <summary>
    ''' Determines if an answer was unanswered, illegally answered, or otherwise discefited
    ''' </summary>
    ''' <remarks>If this is set to True, then it should not be scored as a response, or counted as a response at all.</remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Property Invalid As Boolean = False

    ''' <summary>
    ''' The TTResponder object of the responding device that generated this response
    ''' </summary>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Public Responder As TTResponder

    ''' <summary>
    ''' The TTQuestion object to which this question responds.
    ''' </summary>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Question As TTQuestion

    ''' <summary>
    ''' The response of the ReeResponder, adjusted to the converted response
    ''' </summary>
    ''' <value></value>
    ''' <returns>The ResponderResponse if the objects response as been adjusted, otherwise returns the response value</returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Overridable Property Response As String
        Get
            Return myResponse
        End Get
        Friend Set(value As String)
            myResponse = value
        End Set
    End Property

    ''' <summary>
    ''' The Reported Response by the Responder
    ''' </summary>
    ''' <value></value>
    ''' <returns>The raw Response String</returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Overridable ReadOnly Property ReportResponse As String
        Get
            Return myResponse
        End Get
    End Property

    ''' <summary>
    ''' The Stored Response, used for storing the response in the ttq
    ''' </summary>
    ''' <value></value>
    ''' <returns>String of stored response</returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public Overridable ReadOnly Property StoredResponse As String
        Get
            ' Goes through the overridable Response, so a subclass that overrides Response changes
            ' what is stored as well.
            Return Response
        End Get
    End Property

    ''' <summary>
    ''' A copy of the student's input for a multiple choice question, with the response number replaced with the answer text
    ''' </summary>
    ''' <param name="adjustBulletsForVersion">Determines if the returned string adjusts the answer bullet for the version of the question</param>
    ''' <param name="htmlFormatted">Determines if the answer is formatted for display in HTML</param>
    ''' <param name="bulletsOnly">return only the bullets.  Only applies if htmlFormatted is true</param>
    ''' <param name="includeBullets">indicates whether  bullets should be included in the array element; defaults to True</param>
    ''' <returns>The resulting string; returns an empty string if the question is not a multiple choice question.</returns>
    ''' <remarks>
    ''' <para>
    ''' Overloaded indexer (array property) for the TTResponse class.
    ''' </para>
    ''' <para>
    ''' Returns an array of strings representing the answer(s) selected by the responder.  Depending on
    ''' the value of the includeBullets parameter, the bullets may or may not be included.
    ''' </para>
    ''' </remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Default Public ReadOnly Property Answers(ByVal adjustBulletsForVersion As Boolean, Optional ByVal htmlFormatted As Boolean = False, Optional ByVal bulletsOnly As Boolean = False, Optional ByVal includeBullets As Boolean = True) As String()
        Get
            ' Each character of Response is read as one answer number, so a response of "31"
            ' yields two entries. Response must not be Nothing, since its length is read outside
            ' the Try.
            Dim qAnswerableQuestion As MultiChoiceQuestion
            Dim rValue() As String
            Dim iValue As Integer
            Dim iActual As Integer
            Dim sAnswerText As String
            Dim sBullet As String
            Dim iBullet As Integer

            ' Only multiple choice questions can be converted.
            Select Case Question.TPQuestionType
                Case TTQuestionType.MultipleChoice,
                     TTQuestionType.TrueFalse,
                     TTQuestionType.Matching,
                     TTQuestionType.PriorityRanking
                    ' Assumes these four types are MultiChoiceQuestion instances; otherwise
                    ' DirectCast throws.
                    qAnswerableQuestion = DirectCast(Question, MultiChoiceQuestion)
                    ReDim rValue(Me.Response.Length - 1)

                    For i As Integer = 0 To Me.Response.Length - 1
                        Try
                            ' A non-digit character throws here and is caught below.
                            iValue = CInt(Me.Response.Substring(i, 1))
                            If includeBullets Then
                                If adjustBulletsForVersion Then
                                    ' Version conversion changes only the bullet shown; the answer
                                    ' text still comes from the unconverted number iValue.
                                    iActual = CInt(DirectCast(Me.Responder.Version(Me.Question.Key), TTVersionedMultiChoiceQuestion).ConvertResponseForVersion(Me.Response).Substring(i, 1))
                                Else
                                    iActual = iValue
                                End If
                                If Not bulletsOnly Then
                                    sAnswerText = qAnswerableQuestion.AnswerLookup(iValue).Text
                                    sBullet = ". "
                                Else
                                    sAnswerText = String.Empty
                                    sBullet = String.Empty
                                End If
                                If qAnswerableQuestion.BulletStyle <> TTBulletStyle.NUMERIC_ZERO Then
                                    ' Shifts numbering so answer 1 uses bullet 0: 1 becomes 0, 9
                                    ' becomes 8, and 0 becomes 9.
                                    iBullet = (iActual + 9) Mod 10
                                Else
                                    iBullet = iActual
                                End If
                                If Not htmlFormatted Then
                                    sAnswerText = qAnswerableQuestion.GetBullet(iBullet) & sBullet & sAnswerText
                                Else
                                    ' Only the answer text is HTML-encoded; the bullet and
                                    ' separator are inserted as they are.
                                    sAnswerText = String.Format("<b>{0}{1}</b>{2}", qAnswerableQuestion.GetBullet(iBullet), sBullet, Web.HttpUtility.HtmlEncode(sAnswerText))
                                End If
                                rValue(i) = sAnswerText
                            Else
                                ' Without bullets the text is returned unencoded, even when
                                ' htmlFormatted is True.
                                rValue(i) = qAnswerableQuestion.AnswerLookup(iValue).Text
                            End If
                        Catch
                            ' Any failure for this character, such as a non-digit, a missing
                            ' answer or a failed version conversion, shows the raw character
                            ' instead.
                            rValue(i) = Me.Response.Substring(i, 1)
                        End Try
                        ' Caps each entry at 32 characters plus "...", so a 40-character entry
                        ' becomes 35 characters. With htmlFormatted the markup characters count
                        ' toward the 32.
                        If rValue(i).Length > 32 Then
                            rValue(i) = String.Format("{0}...", rValue(i).Substring(0, 32))
                        End If
                    Next
                Case Else
                    ' Other question types give one entry, HTML-encoded with spaces as &nbsp;,
                    ' whatever htmlFormatted says.
                    ReDim rValue(0)
                    rValue(0) = Web.HttpUtility.HtmlEncode(Me.Response).Replace(" ", "&nbsp;")
            End Select

            Return rValue
        End Get
    End Property

    ''' <summary>
    ''' A copy of the student's input for a multiple choice question, with the response number replaced with the answer text
    ''' </summary>
    ''' <returns>The resulting List of TTAnswer objects; returns an empty List of Answer if the question is not a multiple choice question.</returns>
    ''' <remarks>
    ''' Returns a List of TTAnswer objects(s) answer selected by the responder. 
    ''' </remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public ReadOnly Property MultiChoiceAnswers() As List(Of TTAnswer)
        Get
            Dim qAnswerableQuestion As MultiChoiceQuestion
            Dim iValue As Integer
            Dim rValue As New List(Of TTAnswer)

            ' Only multiple choice questions can be converted.
            Select Case Question.TPQuestionType
                Case TTQuestionType.MultipleChoice,
                 TTQuestionType.TrueFalse,
                 TTQuestionType.Matching,
                 TTQuestionType.PriorityRanking

                    qAnswerableQuestion = DirectCast(Question, MultiChoiceQuestion)

                    ' Characters that are not digits or have no matching answer are skipped, so
                    ' the list can be shorter than Response. Other question types give an empty
                    ' list.
                    For i As Integer = 0 To Me.Response.Length - 1
                        Try
                            iValue = CInt(Me.Response.Substring(i, 1))
                            Dim ta As TTAnswer = qAnswerableQuestion.AnswerLookup(iValue)
                            If ta IsNot Nothing Then
                                rValue.Add(ta)
                            End If

                        Catch
                            ' Do nothing
                        End Try
                    Next
            End Select

            Return rValue
        End Get
    End Property

    ''' <summary>
    ''' The raw response string from the stick.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns the response string from the stick, for display purposes.</returns>
    ''' <remarks>
    ''' This differs from the Response property in that this retains the mapping bullet values for questions
    ''' where a translation is performed on the answer.
    ''' 
    ''' For example, on a question with five options, where the stick delivers the result for option 2 as "3":
    ''' <list>
    ''' <item>The Response property will return 2</item>
    ''' <item>The RawResponse property will return 3</item>
    ''' </list>
    ''' </remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public ReadOnly Property RawResponse As String
        Get
            ' Falls back to Response when no raw value was recorded.
            If _rawResponse Is Nothing Then
                Return Me.Response
            End If

            Return _rawResponse
        End Get
    End Property

    ''' <summary>
    ''' The Points awared to a response
    ''' </summary>
    ''' <value></value>
    ''' <returns>A Double with the points</returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    Public ReadOnly Property Points As Double
        Get
            Return _points
        End Get
    End Property

    Friend _points As Double = 0
    Friend _manualPoints As Boolean = False
    ''' <summary>
    ''' Sets, and locks the points awarded
    ''' </summary>
    ''' <param name="dPts">The Points</param>
    ''' <remarks></remarks>
    Public Sub SetPoints(ByVal dPts As Double)
        ' The flag records that the points were set by hand.
        _points = dPts
        _manualPoints = True
    End Sub

    ''' <summary>
    ''' Used to reset the points to adjust their value based on the relative value of a student's responce.  For example
    ''' responder's with a higher weight value earn more points for an identical response than those with a lower weight value.
    ''' </summary>
    ''' <param name="dPts">The value of the point adjustment, received by the question object.</param>
    ''' <remarks></remarks>
    Public Sub UnsetPoints(ByVal dPts As Double)
        ' The flag is cleared before Question.Score runs, so rescoring sees the points as no
        ' longer set by hand.
        _manualPoints = False
        Question.Score(Me)
    End Sub

    ''' <summary>
    ''' Allows a user to remove a score
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Remove()
        ' Removes the response from the responder, from the responder's version of the question if
        ' there is one, and from the question. Response history is kept.
        Responder._responses.Remove(Question.Key)
        ' A responder may have no versions, or none for this question.
        If Responder.Version IsNot Nothing AndAlso Responder.Version.Item(Question.Key) IsNot Nothing Then
            Responder.Version.Item(Question.Key)._responses.Remove(Responder.DeviceID)
        End If
        Question._responses.Remove(Responder.DeviceID)

    End Sub

    ''' <summary>
    ''' Removes a score and all of its history
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveWithHistory()
        Responder._responses.Remove(Question.Key)
        If Responder.Version IsNot Nothing AndAlso Responder.Version.Item(Question.Key) IsNot Nothing Then
            Responder.Version.Item(Question.Key)._responses.Remove(Responder.DeviceID)
        End If
        Question._responses.Remove(Responder.DeviceID)
        ' Unlike Remove, also clears the device's response history for this question.
        Question._responseHistory.Remove(Responder.DeviceID)
    End Sub


    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Public ReadOnly Property VotingWeight As Double
        Get
            ' Defaults to a weight of 1 when the response has no responder or participant.
            If Me.Responder Is Nothing OrElse Me.Responder.Participant Is Nothing Then
                Return 1
            End If
            Return Me.Responder.Participant.VotingWeight
        End Get
    End Property

    Public Function CompareTo(other As TTResponse) As Integer Implements IComparable(Of TTResponse).CompareTo
        ' Orders by time only, and Time defaults to the moment of construction. other must not be
        ' Nothing.
        Return Me.Time.CompareTo(other.Time)
    End Function

#End Region
End Class
