Option Strict Off
Option Explicit On

Imports Newtonsoft.Json


''' <summary>
''' Results from the performance of a Lorvonia Point Session
''' </summary>
''' <remarks></remarks>
Public Class TTResults

#Region "Construction"
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Sorts the Results by Count
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SortByCount()
        _results.Sort(New CountSorter)
    End Sub

    Private Class CountSorter
        Implements System.Collections.Generic.IComparer(Of TTResult)

        Public Function Compare(ByVal x As TTResult, ByVal y As TTResult) As Integer Implements System.Collections.Generic.IComparer(Of TTResult).Compare
            ' Descending by count; equal counts fall back to ascending name order.
            If (x.Count > y.Count) Then
                Return -1
            ElseIf (x.Count = y.Count) Then
                ' String.Compare here is culture-sensitive and case-sensitive.
                Return String.Compare(x.Name, y.Name)
            Else
                Return 1
            End If
        End Function
    End Class

    ''' <summary>
    ''' Sorts the results by Name
    ''' </summary>
    Public Sub SortByName()
        _results.Sort(New NameSorter)
    End Sub

    Private Class NameSorter
        Implements System.Collections.Generic.IComparer(Of TTResult)


        Public Function Compare(ByVal x As TTResult, ByVal y As TTResult) As Integer Implements System.Collections.Generic.IComparer(Of TTResult).Compare
            Return String.Compare(x.Name, y.Name)
        End Function
    End Class

#Region "Public Properties"

    ''' <summary>
    ''' Title of the Results (this should match the question title)
    ''' </summary>
    Public Property Title As String = String.Empty

    ''' <summary>
    ''' Count of Results that are valid (does NOT include unanswered questions)
    ''' </summary>
    Public Property Responders As Integer = 0
    ''' <summary>
    ''' Number of Participants who answered
    ''' </summary>
    Public Property Participants As Integer = 0
    ''' <summary>
    ''' Count of Results that represent valid responses
    ''' </summary>
    Public Property Responses As Integer = 0
    ''' <summary>
    ''' Indicates if results should be calculated  and displayed case sensitively
    ''' </summary>
    ''' <remarks>This is only relevant for real-answer questions.</remarks>
    Public Property IsCaseSensitive As Boolean = False
    ''' <summary>
    ''' Count of correct responders (if this an right/wrong question)
    ''' </summary>
    Public Property TotalCorrect As Integer = 0

    ''' <summary>
    ''' Average of votes 
    ''' </summary>
    Public Property Mean As Double = 0

    ''' <summary>
    ''' Median of Data
    ''' </summary>
    Public Property Median As Double = 0

    ''' <summary>
    ''' Standard Deviation of data
    ''' </summary>
    Public Property StandardDeviation As Double = 0

    ''' <summary>
    ''' Variance of data
    ''' </summary>
    ''' <value></value>
    ''' <returns>Statistical Variatnce of data</returns>
    ''' <remarks></remarks>
    Public Property Variance As Double = 0


    ''' <summary>
    ''' Number of Results that should be displayed at one time
    ''' </summary>
    ''' <value></value>
    ''' <returns>Number of Results to be shown at one time.</returns>
    ''' <remarks></remarks>
    Public Property PageSize As Integer = 0
    ''' <summary>
    ''' Offset of results retrieval.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns offet value</returns>
    ''' <remarks></remarks>
    Public Property Offset As Integer = 0

    Public Property CorrectValues As String = String.Empty

#End Region

    Public Function GenerateResultsFor(ByVal answers() As String, ByVal includeothers As Boolean) As TTResults
        Dim newResults As TTResults = New TTResults()
        Dim result As TTResult

        ' Built even when includeothers is False; it then only collects counts that are dropped.
        Dim other As TTResult = New TTResult(My.Resources.Localization.Other, Nothing, 0)
        Dim mySet As New SortedList(Of String, TTResult)

        ' Variance, PageSize and Offset are not carried over.
        newResults.Participants = Me.Participants
        newResults.Responders = Me.Responders
        newResults.Responses = Me.Responses
        newResults.Title = Me.Title
        newResults.TotalCorrect = Me.TotalCorrect
        newResults.CorrectValues = Me.CorrectValues
        newResults.Mean = Me.Mean
        newResults.Median = Me.Median
        newResults.StandardDeviation = Me.StandardDeviation
        newResults.IsCaseSensitive = Me.IsCaseSensitive

        For Each answer As String In answers
            result = New TTResult(answer, Nothing, 0)
            ' Entries keep the order of answers. A duplicate answer or Nothing throws from
            ' SortedList.Add.
            mySet.Add(answer, result)
            newResults.AddResult(answer, result)
        Next

        'add up all the counts
        For Each result In Me._results
            ' Matches on Name, case-sensitively. The count is assigned, not added, so if two
            ' results share a name the later one wins.
            If mySet.ContainsKey(result.Name) Then
                mySet.Item(result.Name).Count = result.Count
            Else
                ' Every result whose name is not among answers goes into Other. Example: answers A
                ' and B with counts A 5, B 3, C 2, D 1 give A 5, B 3, Other 3.
                other.Count += result.Count
            End If
        Next

        If includeothers = True Then
            newResults.AddResult(other.Name, other)
        End If
        Return newResults
    End Function

#Region "Saving"
    ''' <summary>
    ''' Saves the results as JSON
    ''' </summary>
    ''' <returns>A JSON string</returns>
    ''' <remarks>JSON Saving is used internally to save the responses for now.</remarks>
    Public Function Save() As String

        ' Highest, Lowest and the indexer are marked JsonIgnore and are not written; Results is
        ' written as a list.
        Return JsonConvert.SerializeObject(Me)


    End Function
#End Region
#Region "Loading"
    Public Shared Function Load(sData As String) As TTResults
        Return JsonConvert.DeserializeObject(Of TTResults)(sData)

    End Function

    ''' <summary>
    ''' Variance, PageSize and Offset are not copied.
    ''' </summary>
    Private Sub CopyTo(ByVal oNewResults As TTResults)
        oNewResults.Participants = Participants
        oNewResults.Responders = Responders
        oNewResults.Responses = Responses
        oNewResults.Title = Title
        oNewResults.TotalCorrect = TotalCorrect
        oNewResults.CorrectValues = CorrectValues
        oNewResults.Mean = Mean
        oNewResults.Median = Median
        oNewResults.StandardDeviation = StandardDeviation
        oNewResults.IsCaseSensitive = IsCaseSensitive
    End Sub

    ''' <summary>
    ''' Returns a results object with results from a given ofset
    ''' </summary>
    ''' <param name="newOffset">The new offset</param>
    ''' <param name="maximumResults">The maximum number of results allowed</param>
    ''' <returns>A New results Object</returns>
    ''' <remarks></remarks>
    Public Function FromOffset(ByVal newOffset As Integer, ByVal maximumResults As Integer) As TTResults
        ' When everything fits, this same instance is returned and newOffset is ignored.
        If Results.Count <= maximumResults Then
            Return Me
        End If

        Dim oRetval As New TTResults()
        Dim oResultList As List(Of TTResult) = New List(Of TTResult)

        CopyTo(oRetval)

        If _results.Count > 0 Then
            ' The first entry counts as highest only if the list is already sorted by count.
            oRetval._highest = _results(0)
        Else
            oRetval._highest = Nothing
        End If

        ' Page size is fixed at 6, independent of maximumResults.
        oRetval.PageSize = 6
        oRetval.Offset = newOffset

        ' Add the appropriate results starting with first element in the array after the offset and up to the offset + maximumResults appropriate 
        '     elements
        For i As Integer = 0 To maximumResults - 1
            ' Positions past the end are skipped, so the last page can be short: 10 results,
            ' offset 8 and maximum 5 give results 8 and 9. A negative offset throws.
            If (_results.Count > i + newOffset) Then
                ' Adds the original objects, not copies, and AddResult overwrites their Key with
                ' their Name.
                oRetval.AddResult(_results(i + newOffset).Name, _results(i + newOffset))
            End If
        Next

        Return oRetval
    End Function

    ''' <summary>
    ''' Shows the Top results out a given size
    ''' </summary>
    ''' <param name="maximumResults">The maximum results to be shown</param>
    ''' <param name="includeOthers">Determines if we assign all extra resutls to the "other" category </param>
    ''' <returns>A shortened results object based on the number given</returns>
    ''' <remarks>If includeOthers is set to false, then other responses are ignored, otherwise they are given to the "Other" category</remarks>
    Public Function ShowTopResults(ByVal maximumResults As Integer, ByVal includeOthers As Boolean) As TTResults
        Dim oRetval As New TTResults()
        Dim oResultList As List(Of TTResult) = New List(Of TTResult)

        CopyTo(oRetval)

        ' Works on copies so sorting does not reorder this instance. SecondaryName is not copied.
        For Each result As TTResult In _results
            oResultList.Add(New TTResult(result.Name, Nothing, 0))
            oResultList(oResultList.Count - 1).Count = result.Count
            oResultList(oResultList.Count - 1).ValueType = result.ValueType
        Next

        oResultList.Sort(New CountSorter)

        Dim iOtherCount As Integer
        ' With exactly maximumResults entries the list is kept as it is.
        If oResultList.Count <= maximumResults Then
            'Do nothing
        ElseIf includeOthers = False Then
            ' Keeps the top maximumResults entries by count.
            While oResultList.Count > maximumResults
                oResultList.RemoveAt(maximumResults)
            End While
        Else 'include the others
            iOtherCount = 0

            ' Keeps maximumResults - 1 entries and folds the rest into Other, so the total stays
            ' at maximumResults. Example: 8 results and a maximum of 5 keep the top 4 plus Other.
            ' maximumResults must be at least 1 here.
            While (oResultList.Count > maximumResults - 1)
                iOtherCount = iOtherCount + oResultList(maximumResults - 1).Count
                oResultList.RemoveAt(maximumResults - 1)
            End While

            Dim result = New TTResult(My.Resources.Localization.Other, Nothing, 0)
            result.Count = iOtherCount
            oResultList.Add(result)

        End If

        oRetval._results.Clear()

        For Each result As TTResult In oResultList
            oRetval.AddResult(result.Name, result)
        Next

        Return oRetval
    End Function

    ''' <summary>
    ''' Loads the Legacy Format for TTQ Files
    ''' </summary>
    ''' <param name="data">Data to be loaded</param>
    ''' <returns>An Object representing the data</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadOldFormat(data As String) As Object
        Dim oRetval As New TTResults()
        oRetval.InternalLoadOldFormat(data)
        Return oRetval
    End Function

    Private Sub InternalLoadOldFormat(ByVal sData As String)
        ' Lines are split on CRLF; if none are found, the separator "[;crlf;]" is tried.
        Dim aTemp() As String = Split(sData, vbCrLf)
        Dim aLine() As String
        Dim oResult As TTResult
        Dim sVal As String

        If aTemp.Length = 1 Then
            aTemp = Split(sData, "[;crlf;]")
        End If

        ' A single line leaves all values at their defaults. Otherwise at least three lines are
        ' required.
        If aTemp.Length > 1 Then
            Me.Title = aTemp(0)


            'Add the info parameters
            aLine = Split(aTemp(1), "[;]")
            ' Second line, fields split on "[;]": responders, participants, responses, case
            ' sensitivity, total correct and correct values. Numbers are parsed with the current
            ' culture.
            Me.Responders = CInt(aLine(0))
            Me.Participants = CInt(aLine(1))
            Me.Responses = CInt(aLine(2))
            Me.IsCaseSensitive = CBool(aLine(3))
            ' Parsed as Double first so a value with a fraction loads; CInt then rounds it.
            Me.TotalCorrect = CInt(CDbl(aLine(4)))
            Me.CorrectValues = CStr(aLine(5))

            'Add the stat parameters
            aLine = Split(aTemp(2), "[;]")
            Me.Mean = CDbl(aLine(0))
            Me.Median = CDbl(aLine(1))
            Me.StandardDeviation = CDbl(aLine(2))
            Me.Variance = CDbl(aLine(3))

            ' From the fourth line on, each result has five fields: count, value type, key, name
            ' and secondary name. Lines with any other field count, such as a trailing blank line,
            ' are skipped.
            For i = 3 To aTemp.Length - 1
                aLine = Split(aTemp(i), "[;]")
                If aLine.Length = 5 Then
                    oResult = New TTResult(aLine(3), Nothing, 0)
                    oResult.SecondaryName = aLine(4)
                    oResult.Count = CDbl(aLine(0))
                    oResult.ValueType = CType(aLine(1), TTValueType)
                    sVal = CStr(aLine(2))
                    Me.AddResult(sVal, oResult)
                End If
            Next

        End If
    End Sub
#End Region
    ''' <summary>
    ''' Returns an array of answers
    ''' </summary>
    ''' <returns>Returns an array of answers</returns>
    ''' <remarks>This may be used to reset the names of the answers for a relable.</remarks>
    Public Function GetAnswers() As String()
        ' An empty list gives a zero-length array.
        Dim newAnswers(_results.Count - 1) As String
        For i = 0 To _results.Count - 1
            newAnswers(i) = _results(i).Name
        Next

        Return newAnswers
    End Function

    ''' <summary>
    ''' Returns an array of counts
    ''' </summary>
    ''' <returns>Array of Counts</returns>
    ''' <remarks></remarks>
    Public Function GetCounts() As Double()
        Dim newCounts(_results.Count - 1) As Double
        For i = 0 To _results.Count - 1
            newCounts(i) = _results(i).Count
        Next
        Return newCounts
    End Function

    ''' <summary>
    ''' Gets a Result based on list index
    ''' </summary>
    ''' <param name="index">Index of the result</param>
    ''' <returns>Result object</returns>
    ''' <remarks></remarks>
    <JsonIgnoreAttribute>
    Default Public ReadOnly Property Result(index As Integer) As TTResult
        Get
            Return _results(index)
        End Get
    End Property

    Friend _results As New List(Of TTResult)

    ''' <summary>
    ''' Gets the Result Collection
    ''' </summary>
    ''' <value>Gets the result collection</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Results As List(Of TTResult)
        Get
            Return _results
        End Get
    End Property

    ''' <summary>
    ''' One shared instance is returned for every miss, so a change to it shows up for all callers.
    ''' </summary>
    Public Shared EmptyResult As New TTResult(String.Empty, Nothing, 0)

    Public Function ResultByName(ByVal sAnswer As String) As TTResult
        Dim i As Integer = 0

        ' Only the query is upper-cased, so case-insensitive lookups match only keys that were
        ' stored in upper case. Matching uses Key, not Name.
        If Me.IsCaseSensitive = False Then
            sAnswer = UCase(sAnswer)
        End If

        For i = 0 To _results.Count - 1
            If _results(i).Key = sAnswer Then
                Return _results(i)
            End If
        Next

        Return EmptyResult
    End Function

    Friend Sub AddResult(ByVal sKey As String, ByVal oResult As TTResult)
        ' Key is set on the passed object itself.
        oResult.Key = sKey
        _results.Add(oResult)
    End Sub

    Friend Sub InsertResult(ByVal sKey As String, ByVal oResult As TTResult, ByVal position As Integer)
        oResult.Key = sKey
        _results.Insert(position, oResult)
    End Sub

    Dim _highest As TTResult = Nothing
    ''' <summary>
    ''' Gets the highest valued response from the set.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Hihest votecout (by count) response</returns>
    ''' <remarks></remarks>
    <JsonIgnoreAttribute>
    Public ReadOnly Property Highest As TTResult
        Get
            ' Computed once and cached, so later changes to the list are not reflected. Ties keep
            ' the earliest entry. An empty list yields Nothing and is retried on the next access.
            If _highest IsNot Nothing Then
                Return _highest
            End If

            For Each result As TTResult In _results
                If _highest Is Nothing Then
                    _highest = result
                ElseIf _highest.Count < result.Count Then
                    _highest = result
                End If
            Next

            Return _highest
        End Get
    End Property

    Dim _lowest As TTResult = Nothing
    ''' <summary>
    ''' Gets the Lowest Voted Response From the set
    ''' </summary>
    ''' <value></value>
    ''' <returns>The Object with the lowest vote response (based on count)</returns>
    ''' <remarks></remarks>
    <JsonIgnoreAttribute>
    Public ReadOnly Property Lowest As TTResult
        Get
            ' Same caching as Highest; ties keep the earliest entry.
            If _lowest IsNot Nothing Then
                Return _lowest
            End If

            For Each oResult As TTResult In _results
                If _lowest Is Nothing Then
                    _lowest = oResult
                ElseIf _lowest.Count > oResult.Count Then
                    _lowest = oResult
                End If
            Next

            Return _lowest
        End Get
    End Property

End Class
