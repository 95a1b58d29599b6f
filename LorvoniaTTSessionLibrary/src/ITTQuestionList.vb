' Common contract for an ordered list of questions together with its participants, implemented by
' both master lists and versions. Questions can be fetched by position or key, and participants by
' position or device ID. The nested enum tells the two list kinds apart.
Imports System.Runtime.CompilerServices

Public Interface ITTQuestionList
    ReadOnly Property Text As String
    ReadOnly Property QuestionListType As TTQuestionListType
    ReadOnly Property Questions As IEnumerable(Of ITTQuestion)
    ReadOnly Property Question(ByVal index As Integer) As ITTQuestion
    ReadOnly Property Question(key As String) As ITTQuestion
    ReadOnly Property QuestionCount(ByVal questionType As TTQuestionType) As Integer
    ReadOnly Property ParticipantCount As Integer
    ReadOnly Property Participants As IEnumerable(Of TTParticipant)
    ReadOnly Property Participant(ByVal index As Integer) As TTParticipant
    ReadOnly Property Participant(ByVal deviceID As String) As TTParticipant
    ReadOnly Property ActiveParticipants As IEnumerable(Of TTParticipant)
    ReadOnly Property ActiveParticipantsCount As Integer
    ReadOnly Property AverageScore As Double
    ReadOnly Property BaseSession As TTSession
    ReadOnly Property IsMasterList As Boolean
    Function ContainsQuestion(oQuestion As ITTQuestion) As Boolean
    Function BuildDemographics() As List(Of TTDemographic)
    Sub MoveQuestion(originalIndex As Integer, newIndex As Integer)
    Sub MakeDirty()

    ''' <summary>
    ''' Session and Version carry the fixed codes 1000 and 2000, and Unknown takes the default 0.
    ''' </summary>
    Enum TTQuestionListType
        Unknown
        Session = 1000
        Version = 2000
    End Enum
End Interface
