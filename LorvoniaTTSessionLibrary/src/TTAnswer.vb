' Represents one answer option of a multiple-choice question, holding its text, its HTML, attached
' file paths, a case-insensitive set of extra properties and a value type that decides its points.
' Changes to text, value type and points raise PropertyChanged and also notify the owning
' question's parent session through RaiseQuestionChanged. HTML changes raise PropertyChanged only.
' Points follow the question's scoring info unless SetPoints overrides them, and UnsetPoints
' returns the answer to those scoring values.
Imports System.ComponentModel

Public Class TTAnswer
	Implements INotifyPropertyChanged

	Public Property ID As Guid

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private _text As String = String.Empty

    Public Property Text As String
		Get
			Return _text
		End Get
		Set(value As String)
            ' The comparison runs before trimming, so the same text with a trailing CR or LF still
            ' counts as a change. Only leading and trailing CR and LF characters are trimmed.
            If value = _text Then Exit Property
            value = value.Trim(vbCrLf.ToCharArray)
            _text = value
			NotifyPropertyChanged("Text")
			' The owning question and its Parent must both be set, or this line fails.
			_question.Parent.RaiseQuestionChanged(_question)
		End Set
    End Property

    Private _html As String = String.Empty

	Public Property HTML As String
		Get
			Return _html
		End Get
		Set(value As String)
			If value = _html Then Exit Property
			_html = value
            NotifyPropertyChanged("HTML")
		End Set
    End Property

	''' <summary>
	''' Relative image paths in the HTML are resolved against the session's working directory.
	''' </summary>
	Public ReadOnly Property HTMLWithFullImagePaths As String
		Get
			Return ConvertImagePathsToFull(HTML, Question.Parent.WorkingDirectory)
		End Get
	End Property

	''' <summary>
	''' This flag becomes true after SetPoints and makes Points return the stored value instead of
	''' the scoring-info value.
	''' </summary>
	Private _isOverridden As Boolean = False

    Private _valueType As TTValueType = TTValueType.NoValue

    Public Property ValueType As TTValueType
		Get
			Return _valueType
		End Get
		Set(value As TTValueType)
			If _valueType = value Then Exit Property
			_valueType = value
			' While an override is in effect, the manually set points survive value-type changes.
			If Not _isOverridden Then
				Select Case value
					Case TTValueType.Correct
						_points = _question.ScoringInfo.Correct
					Case TTValueType.Incorrect
						_points = _question.ScoringInfo.Incorrect
					Case TTValueType.NoValue
						_points = 0
				End Select
			End If
			NotifyPropertyChanged("ValueType")
			_question.Parent.RaiseQuestionChanged(_question)
		End Set
    End Property

    Friend Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _question As MultiChoiceQuestion

    Public ReadOnly Property Question As MultiChoiceQuestion
        Get
            Return _question
        End Get
    End Property
    Protected _properties As SortedList(Of String, String)
    Friend _files As New List(Of String)
    Public ReadOnly Property Files As IEnumerable(Of String)
        Get
            Return _files
        End Get
    End Property

    Public Sub AddFile(sFile As String)
        ' Paths are trimmed and backslashes become forward slashes, so "a\b.png " and "a/b.png"
        ' count as one entry and duplicates are ignored.
        If _files.Contains(Replace(Trim(sFile), "\", "/")) Then Exit Sub
        _files.Add(Replace(Trim(sFile), "\", "/"))
    End Sub

    Public Sub DeleteFile(sFile As String)
        _files.Remove(Replace(Trim(sFile), "\", "/"))
    End Sub

    Public Sub ClearFiles()
        _files.Clear()
    End Sub

    ''' <summary>
    ''' Keys are upper-cased, so lookups ignore case. "HTMLTEXT" maps to the HTML property, the list
    ''' is created on the first set, and a missing key returns Nothing.
    ''' </summary>
    Default Public Property TTProperty(key As String) As String
        Get
            key = UCase(key)
            If key = "HTMLTEXT" Then
                Return HTML
            ElseIf _properties Is Nothing Then
                Return Nothing
            ElseIf _properties.ContainsKey(key) Then
                Return _properties(key)
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            key = UCase(key)
            If key = "HTMLTEXT" Then
                HTML = value
            ElseIf _properties Is Nothing Then
                _properties = New SortedList(Of String, String)
                _properties.Add(key, value)
            Else
                If _properties.ContainsKey(key) Then
                    _properties(key) = value
                Else
                    _properties.Add(key, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text and HTML are copied through their setters, so their notifications fire. Points, the
    ''' override flag and the value type are copied straight to fields without events. Properties
    ''' are merged into the existing set, files are added with de-duplication, and ID is not copied.
    ''' </summary>
    Friend Sub CopyAnswer(oSource As TTAnswer)
        Text = oSource.Text
        HTML = oSource.HTML
        _points = oSource._points
        _isOverridden = oSource._isOverridden
        _valueType = oSource._valueType
        If _properties Is Nothing Then _properties = New SortedList(Of String, String)
        Dim sTemp As String
        If oSource._properties IsNot Nothing Then
            For Each sTemp In oSource._properties.Keys
                _properties(sTemp) = oSource._properties(sTemp)
            Next
        End If
        For Each sTemp In oSource.Files
            AddFile(sTemp)
        Next
    End Sub

    ReadOnly Property IsCorrect As Boolean
        Get
            If _valueType = TTValueType.Correct Then Return True
            Return False
        End Get
    End Property

	Public ReadOnly Property IsOverriden As Boolean
		Get
			Return _isOverridden
		End Get
	End Property

	''' <summary>
	''' Values are clamped to ±10000, so SetPoints(15000) stores 10000. The call returns early only
	''' when the answer is already overridden and the requested value is unchanged.
	''' </summary>
	Public Sub SetPoints(newPoints As Double)
		If _isOverridden AndAlso newPoints = _points Then Exit Sub
		_isOverridden = True
        If newPoints > 10000 Then
            _points = 10000
        ElseIf newPoints < -10000 Then
            _points = -10000
        Else
            _points = newPoints
        End If
        NotifyPropertyChanged("Points")
		_question.Parent.RaiseQuestionChanged(_question)
	End Sub

	Public Sub UnsetPoints()
        ' The stored value is left in place, but Points ignores it once the flag is cleared.
        If Not _isOverridden Then Exit Sub
        _isOverridden = False
        NotifyPropertyChanged("Points")
        _question.Parent.RaiseQuestionChanged(_question)
    End Sub

    Private _points As Double
    Public ReadOnly Property Points As Double
        Get
            ' When not overridden, the points are read live from the scoring info, so later edits
            ' to Correct or Incorrect show here at once.
            If _isOverridden Then Return _points
            Select Case _valueType
                Case TTValueType.Correct
                    Return _question.ScoringInfo.Correct
                Case TTValueType.Incorrect
                    Return _question.ScoringInfo.Incorrect
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The constructor raises no events, and the starting text is trimmed of CR and LF just as the
    ''' setter does.
    ''' </summary>
    Public Sub New(question As TTQuestion, answerText As String)
        ID = System.Guid.NewGuid()
        answerText = answerText.Trim(vbCrLf.ToCharArray)
        _text = answerText
        _points = 0
        _question = question
        _valueType = TTValueType.NoValue
    End Sub

End Class
