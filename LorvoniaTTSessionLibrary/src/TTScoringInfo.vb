''' <summary>
''' Holds the point values a question awards: correct and incorrect values, a keyword value and its
''' value type, and a speed-scoring flag. Each setter ignores an unchanged value. Otherwise it
''' reports the change to the owning question's parent session through RaiseQuestionChanged, so that
''' question needs a parent before any property is set. Answers read Correct and Incorrect live when
''' computing their points.
''' </summary>
Public Class TTScoringInfo
    Private _question As TTQuestion
    ''' <summary>
    ''' By default a correct answer is worth 100 points and an incorrect one 0.
    ''' </summary>
    Private _correct As Double = 100

    Public Property Correct As Double
        Get
            Return _correct
        End Get
        Set(value As Double)
            If value = _correct Then Exit Property
            _correct = value
            _question.Parent.RaiseQuestionChanged(_question)
        End Set
    End Property

    Private _incorrect As Double = 0

    Public Property Incorrect As Double
        Get
            Return _incorrect
        End Get
        Set(value As Double)
            If value = _incorrect Then Exit Property
            _incorrect = value
            _question.Parent.RaiseQuestionChanged(_question)
        End Set
    End Property


    Private _speedscoring As Boolean = False

    Public Property SpeedScoring As Boolean
        Get
            Return _speedscoring
        End Get
        Set(value As Boolean)
            If value = _speedscoring Then Exit Property
            _speedscoring = value
            _question.Parent.RaiseQuestionChanged(_question)
        End Set
    End Property

    ''' <summary>
    ''' By default the keyword value type is NoValue and the keyword value is 100.
    ''' </summary>
    Private _keywordValueType As TTValueType = TTValueType.NoValue
    Public Property KeywordValueType As TTValueType
        Get
            Return _keywordValueType
        End Get
        Set(value As TTValueType)
            If value = _keywordValueType Then Exit Property
            _keywordValueType = value
            _question.Parent.RaiseQuestionChanged(_question)
        End Set
    End Property

    Private _keywordValue As Double = 100
    Public Property KeywordValue As Double
        Get
            Return _keywordValue
        End Get
        Set(value As Double)
            If value = _keywordValue Then Exit Property
            _keywordValue = value
            _question.Parent.RaiseQuestionChanged(_question)
        End Set
    End Property

    Public Sub New(question As TTQuestion)
        ' The constructor only records the question and raises no change events.
        _question = question
    End Sub
End Class
