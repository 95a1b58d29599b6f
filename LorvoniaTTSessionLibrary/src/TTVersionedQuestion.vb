' Wraps a base TTQuestion for one TTVersion. Most properties, scoring and HTML generation read
' from and write to _base directly. Responses added through this wrapper are also kept in its own
' _responses, so ResponseCount, TotalCorrect and PercentCorrect reflect only this version. Text,
' HTML and rationale setters raise PropertyChanged only when the value actually changes. The
' overridable members are the places where a subclass can translate between version and base
' formats.
Imports System.Xml
Imports System.ComponentModel

Public Class TTVersionedQuestion
    Implements ITTQuestion

    Friend _version As TTVersion  'Version that owns this question  
    Friend _base As TTQuestion
    ''' <summary>
    ''' This version's share of the base responses, keyed by device ID. SortedList keeps Responses
    ''' and index access in device ID order.
    ''' </summary>
    Friend _responses As SortedList(Of String, TTResponse) = New SortedList(Of String, TTResponse)
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(baseQuestion As TTQuestion, version As TTVersion)
        _base = baseQuestion
        _version = version
    End Sub

    Public Property Text As String Implements ITTQuestion.Text
        Get
            Return _base.Text
        End Get
        Set(value As String)
            ' Comparing before assigning avoids raising PropertyChanged when the value is
            ' unchanged.
            If Not (_base.Text = value) Then
                _base.Text = value
                NotifyPropertyChanged("Text")
            End If
        End Set
    End Property

    Public Property HTML As String Implements ITTQuestion.HTML
        Get
            Return _base.HTML
        End Get
        Set(value As String)
            If Not (_base.HTML = value) Then
                _base.HTML = value
                NotifyPropertyChanged("HTML")
            End If
        End Set
    End Property

    Public Property HTMLRationale As String Implements ITTQuestion.HTMLRationale
        Get
            Return _base.HTMLRationale
        End Get
        Set(value As String)
            If Not (_base.HTMLRationale = value) Then
                _base.HTMLRationale = value
                NotifyPropertyChanged("HTMLRationale")
            End If
        End Set
    End Property

    Public ReadOnly Property HTMLWithFullImagePaths As String Implements ITTQuestion.HTMLWithFullImagePaths
        Get
            ' Relative image paths are made full using the owning session's working directory,
            ' reached through Parent.
            Return Common.ConvertImagePathsToFull(HTML, Parent.BaseSession.WorkingDirectory)
        End Get
    End Property

    Public ReadOnly Property HTMLRationaleWithFullImagePaths As String Implements ITTQuestion.HTMLRationaleWithFullImagePaths
        Get
            Return Common.ConvertImagePathsToFull(HTMLRationale, Parent.BaseSession.WorkingDirectory)
        End Get
    End Property

    Public Property Key As String Implements ITTQuestion.Key
        Get
            Return _base.Key
        End Get
        Set(value As String)
            ' Unlike Text and HTML, this setter writes through without raising PropertyChanged.
            _base.Key = value
        End Set
    End Property

    Public ReadOnly Property TPQuestionType As TTQuestionType Implements ITTQuestion.TPQuestionType
        Get
            Return _base.TPQuestionType
        End Get
    End Property

    Public ReadOnly Property MaxPoints As Double
        Get
            Return _base.MaxPoints
        End Get
    End Property

    Public ReadOnly Property IsVersion As Boolean Implements ITTQuestion.IsVersion
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The base question's position in the owning version's list, found by reference, or -1 when it
    ''' is absent.
    ''' </summary>
    Public ReadOnly Property Index As Integer
        Get
            Dim i As Integer = 0
            For Each q As TTQuestion In Parent.Questions
                If q Is Base Then
                    Return i
                End If
                i = i + 1
            Next
            Return -1
        End Get
    End Property

    Public Property IsPictureQuestion As Boolean Implements ITTQuestion.IsPictureQuestion
        Get
            Return _base.IsPictureQuestion
        End Get
        Set(value As Boolean)
            _base.IsPictureQuestion = value
        End Set
    End Property

#Region "Response Accessors"
    Public Overridable Function AddResponse(deviceID As String, response As String, timeStamp As DateTime) As TTResponse Implements ITTQuestion.AddResponse
        Dim tmp As TTResponse
        tmp = _base.AddResponse(deviceID, response, timeStamp)
        ' A response is cached here only when the base accepted it, and a later response from the
        ' same device replaces the earlier one.
        If tmp IsNot Nothing Then
            If _responses.ContainsKey(deviceID) Then
                _responses(deviceID) = tmp
            Else
                _responses.Add(deviceID, tmp)
            End If
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' The local entry is removed whether or not the base had one; the base's result is what gets
    ''' returned.
    ''' </summary>
    Public Overridable Function RemoveResponse(deviceID As String) As Boolean
        Dim removed As Boolean = _base.RemoveResponse(deviceID)
        _responses.Remove(deviceID)
        Return removed
    End Function

    Public ReadOnly Property ResponseCount As Integer Implements ITTQuestion.ResponseCount
        Get
            Return _responses.Count
        End Get
    End Property

    Public ReadOnly Property Responses As IEnumerable(Of TTResponse)
        Get
            Return _responses.Values
        End Get
    End Property

    Public ReadOnly Property Responses(responseIndex As Integer) As TTResponse
        Get
            If responseIndex >= 0 And responseIndex < _responses.Count Then Return _responses.Values(responseIndex)
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Responses(deviceID As String) As TTResponse
        Get
            ' Leading zeros are trimmed, and the lookup reads the base's responses, so it can
            ' return a response that did not come through this version.
            deviceID = PublicMethods.LTrimZeros(deviceID)
            If _base._responses.ContainsKey(deviceID) Then
                Return _base._responses(deviceID)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property ResponseHistoryEntries(sDeviceID As String) As IEnumerable(Of ResponseEntry) Implements ITTQuestion.ResponseHistoryEntries
        Get
            Return Base.ResponseHistoryEntries(sDeviceID)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Detaches only from the owning version's list; the base question is left in place.
    ''' </summary>
    Public Sub Remove() Implements ITTQuestion.Remove
        _version._questions.Remove(Me)
    End Sub

#Region "Results"
    Public Overridable Function GetResults() As TTResults Implements ITTQuestion.GetResults
        Return GetResults(_version.Participants)
    End Function

    Public Overridable Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults Implements ITTQuestion.GetResults
        If Not IsNothing(oList) Then
            Return _base.GetResults(oList)
        Else
            Return GetResults()
        End If
    End Function

    Public Sub Score() Implements ITTQuestion.Score
        ' Scores every base response, including those from other versions.
        For Each oResp In _base._responses.Values
            _base.Score(oResp)
        Next
    End Sub

    Public Sub Score(response As TTResponse) Implements ITTQuestion.Score
        _base.Score(response)
    End Sub

    ''' <summary>
    ''' Counts only this version's responses, scoring each one first if the base is not marked as
    ''' scored.
    ''' </summary>
    Public Function TotalCorrect() As Integer Implements ITTQuestion.TotalCorrect
        Dim total As Integer = 0
        For Each rsp In _responses.Values
            If Not _base._scored Then
                _base.Score(rsp)
            End If
            If rsp.State = TTValueType.Correct Then
                total = total + 1
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Returns a fraction from 0 to 1, or 0 when there are no responses; for example, 3 correct out
    ''' of 4 gives 0.75.
    ''' </summary>
    Public Function PercentCorrect() As Double Implements ITTQuestion.PercentCorrect
        If _responses.Count > 0 Then
            Return CDbl(TotalCorrect()) / CDbl(_responses.Count)
        End If
        Return 0
    End Function

#End Region


    Public Overridable ReadOnly Property IsGraded As Boolean Implements ITTQuestion.IsGraded
        Get
            Return _base.IsGraded
        End Get
    End Property

    Public ReadOnly Property Base As TTQuestion Implements ITTQuestion.Base
        Get
            Return _base
        End Get
    End Property

    Public ReadOnly Property Parent As ITTQuestionList
        Get
            Return _version
        End Get
    End Property

    Public ReadOnly Property ScoringInfo As TTScoringInfo Implements ITTQuestion.ScoringInfo
        Get
            Return _base.ScoringInfo
        End Get
    End Property

    Public ReadOnly Property Standards As List(Of TTStandard)
        Get
            Return _base.Standards
        End Get
    End Property

    ''' <summary>
    ''' Compares standard IDs with the GUID's string form without regard to case, and returns the
    ''' first match or Nothing.
    ''' </summary>
    Public ReadOnly Property HasStandard(oGUID As System.Guid) As TTStandard
        Get
            For i = 0 To Standards.Count - 1
                If UCase(Standards(i).ID) = UCase(oGUID.ToString) Then
                    Return Standards(i)
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Overridable Function GetQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String Implements ITTQuestion.GetQuestionHTML
        Return _base.GetQuestionHTML(showCorrectAnswer)
    End Function

    Public Overridable Function GetPresentationHTML(Optional showCorrectAnswer As Boolean = True) As String Implements ITTQuestion.GetPresentationHTML
        Return _base.GetPresentationHTML(showCorrectAnswer)
    End Function

    Public Overridable Function GetResponseWareQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String Implements ITTQuestion.GetResponseWareQuestionHTML
        Return _base.GetResponseWareQuestionHTML(showCorrectAnswer)
    End Function

    ''' <summary>
    ''' Writes only the base GUID; subclasses add their own child elements.
    ''' </summary>
    Public Overridable Sub Save(ByRef xWriter As XmlWriter)
        xWriter.WriteStartElement("question")
        XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(_base.GUID))
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Friend so that subclasses in the library can raise change notifications, as the
    ''' answer-editing methods do.
    ''' </summary>
    Friend Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
