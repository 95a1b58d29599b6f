''' <summary>
''' Records a response as a timeline of changes, each pairing a response value with the period it
''' took effect, stored as a doubly linked chain of M2MChange nodes running from _head to _last.
''' AddChange extends or overwrites the tail, Changes and AnswerChanges walk the chain from the
''' head, and ValueAtPeriod finds the value in force at a given period using a cursor (_current)
''' that is kept between calls.
''' </summary>
Public Class M2MResponse
    Inherits TTResponse

    Public Class M2MChange
        Public Response As Integer
        Public Period As Integer
        Private _next As M2MChange = Nothing
        Private _prev As M2MChange = Nothing

        Public Sub New(ByVal iResponse As Integer, ByVal iPeriod As Integer)
            Response = iResponse
            Period = iPeriod
        End Sub

        Friend Sub CreateNext(ByVal iResponse As Integer, ByVal iPeriod As Integer)
            _next = New M2MChange(iResponse, iPeriod)
            _next.SetPrev(Me)
        End Sub

        Protected Sub SetPrev(ByVal oSetPrev As M2MChange)
            _prev = oSetPrev
        End Sub

        Friend ReadOnly Property NextChange As M2MChange
            Get
                Return _next
            End Get
        End Property

        Friend ReadOnly Property PrevChange As M2MChange
            Get
                Return _prev
            End Get
        End Property


    End Class
    Friend _head As M2MChange
    ''' <summary>
    ''' Cursor kept across ValueAtPeriod calls, so lookups for increasing periods resume from the
    ''' last match instead of rescanning from the head.
    ''' </summary>
    Private _current As M2MChange
    Private _last As M2MChange
    Private dFade As Double = 0

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only the tail is compared, so the chain stays in period order only if periods are added in
    ''' non-decreasing order. A repeated period overwrites the tail: AddChange(2, 5) followed by
    ''' AddChange(4, 5) leaves one node, with response 4 at period 5.
    ''' </summary>
    Public Sub AddChange(ByVal iResponse As Integer, ByVal iPeriod As Integer)
        If _head Is Nothing Then
            _head = New M2MChange(iResponse, iPeriod)
            _last = _head
            _current = _head
        ElseIf _last.Period = iPeriod Then
            _last.Response = iResponse
        Else
            _last.CreateNext(iResponse, iPeriod)
            _last = _last.NextChange
        End If

    End Sub
    ''' <summary>
    ''' Builds a new list on every read by following NextChange links from the head; an empty chain
    ''' gives an empty list.
    ''' </summary>
    Public ReadOnly Property Changes As List(Of M2MChange)
        Get
            Dim ret As New List(Of M2MChange)
            Dim mNext As M2MChange = _head

            Do Until mNext Is Nothing
                ret.Add(mNext)
                mNext = mNext.NextChange
            Loop

            Return ret
        End Get
    End Property

    Private Function ValueWithFade(ByVal oCurrent As M2MChange, ByVal iperiod As Integer) As Double
        Dim d As Double

        ' With dFade at 0 this branch is skipped and the stored response is returned unchanged.
        If dFade > 0 Then
            If oCurrent.Response = 3 Then Return 3
            If oCurrent.Response > 3 Then
                d = (iperiod - oCurrent.Period - 2) * dFade
                If d <= 0 Then Return oCurrent.Response
                If oCurrent.Response - d < 3 Then Return 3
                Return oCurrent.Response - d
            Else
                d = (iperiod - oCurrent.Period - 2) * dFade
                If d <= 0 Then Return oCurrent.Response
                If oCurrent.Response + d > 3 Then Return 3
                Return oCurrent.Response + d
            End If
        End If
        Return oCurrent.Response
    End Function

    ''' <summary>
    ''' Returns 3 when nothing has been recorded. A request earlier than the cursor restarts from
    ''' the head, and then the cursor advances while the next change starts at or before iPeriod.
    ''' For changes at periods 0, 5 and 9, asking for 7 stops on the period-5 node. A period before
    ''' the head's period still returns the head's value.
    ''' </summary>
    Public Function ValueAtPeriod(ByVal iPeriod As Integer) As Double
        If _head Is Nothing Then Return 3
        If _current.Period > iPeriod Then
            _current = _head
        End If
        If _current.NextChange Is Nothing Then Return ValueWithFade(_current, iPeriod)
        Do While _current.NextChange.Period <= iPeriod

            _current = _current.NextChange
            If _current.NextChange Is Nothing Then Return ValueWithFade(_current, iPeriod)

        Loop
        Return ValueWithFade(_current, iPeriod)
    End Function

    Public ReadOnly Property AnswerChanges As String()
        Get
            Dim i As Integer
            ' Each Changes access rebuilds the list, so this getter walks the chain once per use.
            ' Each integer Response is converted to its text form, in chain order.
            Dim ret(Changes.Count - 1) As String
            For i = 0 To Changes.Count - 1
                ret(i) = Changes(i).Response
            Next
            Return ret
        End Get

    End Property

End Class
