''' <summary>
''' The JSON the account API answers with.
''' </summary>
Public Class LmsInfo
    Public id As String
    Public name As String
    Public url As String
    ''' <summary>
    ''' Held as a Long while the other identifiers are strings.
    ''' </summary>
    Public integrationVersion As Long
End Class

Public Class License
    Public id As String
    Public product As String
    Public type As String
    Public seats As Integer
    Public isExpired As Boolean
    ''' <summary>
    ''' Date is a value type, so this can never be Nothing; when left unset it holds Date's default
    ''' value.
    ''' </summary>
    Public expirationDate As Date
End Class

''' <summary>
''' A Guid is 16 bytes, and its dashed string form is what GenerateLorvoniaEncryption strips to
''' build a key and vector.
''' </summary>
Public Class EncryptionKeySet
    Public id As Guid
    Public key As Guid
    Public vector As Guid
End Class

Public Class ParticipantListInfo
    Public id As String
    Public name As String
End Class

Public Class ParticipantInfo
    Public id As String
    Public firstName As String
    Public lastName As String
    Public email As String
End Class

''' <summary>
''' Carries the same id and name as ParticipantListInfo, plus the members of the list.
''' </summary>
Public Class ParticipantListData
    Public id As String
    Public name As String
    Public participants As List(Of ParticipantInfo)
End Class

Friend Class GetUserResponse
    ''' <summary>
    ''' Nested because only GetUserResponse refers to it.
    ''' </summary>
    Friend Class OrganizationInfo
        Public id As String
        Public name As String
        Public hasSSO As Boolean
    End Class

    Public id As String
    Public email As String
    Public firstName As String
    Public lastName As String
    Public marketType As String
    Public role As String
    Public lmses As List(Of LmsInfo)
    Public organization As OrganizationInfo
    Public licenses As List(Of License)
End Class

Friend Class GetLMSesResponse
    Public lmses As List(Of LmsInfo)
End Class

Friend Class GetParticipantsListsResponse
    Public participantLists As List(Of ParticipantListInfo)
End Class

''' <summary>
''' Unlike its neighbours this is a request body, holding a url and the ids to look up there.
''' </summary>
Friend Class GetLMSParticipantsRequest
    Public url As String
    Public ids As List(Of String)
End Class

Friend Class GetLMSParticipantsResponse
    Public participants As List(Of ParticipantInfo)
End Class

''' <summary>
''' A request body naming one participant list by its id.
''' </summary>
Friend Class GetListParticipantsRequest
    Public participantListId As String
End Class

Friend Class GetListParticipantsResponse
    Public participants As List(Of ParticipantInfo)
End Class
