' Common contract for a question that can sit in a session or a version. It covers the text and
' HTML forms, identity and scoring settings, and the responses recorded against the question.
' Implementers raise change notifications through INotifyPropertyChanged. Responses are added with
' AddResponse and then scored, and results can be computed for all participants or for a given
' participant collection.
Imports System.ComponentModel

Public Interface ITTQuestion
    Inherits INotifyPropertyChanged

    Property Text As String
    Property HTML As String
    Property HTMLRationale As String
    ReadOnly Property HTMLWithFullImagePaths As String
    ReadOnly Property HTMLRationaleWithFullImagePaths As String

    ''' <summary>
    ''' Each HTML builder takes an optional flag for whether the correct answer is shown, and that
    ''' flag defaults to True.
    ''' </summary>
    Function GetQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String
    Function GetPresentationHTML(Optional showCorrectAnswer As Boolean = True) As String
    Function GetResponseWareQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String

    ReadOnly Property TPQuestionType As TTQuestionType
    Property Key As String
    Property IsPictureQuestion As Boolean
    ReadOnly Property ScoringInfo As TTScoringInfo
    ReadOnly Property IsVersion As Boolean
    ReadOnly Property IsGraded As Boolean
    ReadOnly Property Base As TTQuestion
    ReadOnly Property ResponseCount As Integer

    ReadOnly Property ResponseHistoryEntries(ByVal sDeviceID As String) As IEnumerable(Of ResponseEntry)
    Function AddResponse(ByVal deviceID As String, response As String, timeStamp As Date) As TTResponse 'Vulnerability, meant for internal.
    Function TotalCorrect() As Integer
    Function PercentCorrect() As Double
    Function GetResults() As TTResults
    Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
    Sub Remove()
    Sub Score()
    Sub Score(response As TTResponse)
End Interface
