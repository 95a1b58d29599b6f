''' <summary>
''' Tallies accepted and skipped questions by question type, numbering the questions in the order
''' they are reported. AddSkipped and AddAccepted both advance one shared counter, so each
''' question's number reflects the interleaved order of both calls. For skipped types it also builds
''' a comma-separated string of those numbers, so skipped calls at numbers 2 and 5 yield "2, 5".
''' </summary>
Public Class QuestionTypeCounts
    Private _skipped As New SortedList(Of TTQuestionType, Integer)
    Private _accepted As New SortedList(Of TTQuestionType, Integer)
    Private _questionCount As Integer
    Private _skippedNumbers As New SortedList(Of TTQuestionType, String)

    Public Sub AddSkipped(oType As TTQuestionType)
        _questionCount += 1
        If Not _skipped.ContainsKey(oType) Then
            _skipped.Add(oType, 1)
            ' The running number is stored as text through implicit conversion, so later numbers
            ' can be appended.
            _skippedNumbers.Add(oType, _questionCount)
        Else
            _skipped(oType) += 1
            _skippedNumbers(oType) &= ", " & _questionCount
        End If
    End Sub

    Public Sub AddAccepted(oType As TTQuestionType)
        _questionCount += 1
        If Not _accepted.ContainsKey(oType) Then
            _accepted.Add(oType, 1)
        Else
            _accepted(oType) += 1
        End If
    End Sub

    Public ReadOnly Property AllAccepted As Integer
        Get
            Dim iReturn As Integer = 0
            For Each iCount As Integer In _accepted.Values
                iReturn += iCount
            Next
            Return iReturn
        End Get
    End Property
    Public ReadOnly Property AllSkipped As Integer
        Get
            Dim iReturn As Integer = 0
            For Each iCount As Integer In _skipped.Values
                iReturn += iCount
            Next
            Return iReturn
        End Get
    End Property

    ''' <summary>
    ''' Types that were never skipped return an empty string rather than Nothing.
    ''' </summary>
    Default Public ReadOnly Property SkippedNumbers(oType As TTQuestionType) As String
        Get
            If _skippedNumbers.ContainsKey(oType) Then
                Return _skippedNumbers(oType)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' The live list is returned, so callers' changes alter these counts and the AllSkipped total.
    ''' </summary>
    Public ReadOnly Property Skipped As SortedList(Of TTQuestionType, Integer)
        Get
            Return _skipped
        End Get
    End Property
    Public ReadOnly Property Accepted As SortedList(Of TTQuestionType, Integer)
        Get
            Return _accepted
        End Get
    End Property

End Class
