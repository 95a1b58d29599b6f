Imports System.Net
''' <summary>
''' A class that holds server error parameters.  This object is never created directly,  only subclasses of this class are created.  This class 
''' defines base properties for http error codes.  The two substypes that are currently used are AccessDenied and BadRequest.  These two subclasses 
''' are used by the API to indicate expired sessions or a session that is trying to access something that they are not allowed to access.
''' </summary>
Public Class LorvoniaAccountException
    Inherits Exception

    Public StatusCode As HttpStatusCode
    Public Url As Uri

    Public Shared Function CreateException(ByVal code As HttpStatusCode, ByVal serverUrl As Uri) As LorvoniaAccountException
        Select Case code
            Case HttpStatusCode.Unauthorized
                Return New AccessDenied(code, serverUrl)
            Case HttpStatusCode.BadRequest
                Return New BadRequest(code, serverUrl)
            Case Else
                Return New LorvoniaAccountException(code, serverUrl)
        End Select
    End Function

    Protected Sub New(ByVal code As HttpStatusCode, ByVal serverUrl As Uri)
        StatusCode = code
        Url = serverUrl
    End Sub

    Public Class AccessDenied
        Inherits LorvoniaAccountException
        Friend Sub New(ByVal code As HttpStatusCode, ByVal serverUrl As Uri)
            MyBase.New(code, serverUrl)
        End Sub
    End Class

    Public Class BadRequest
        Inherits LorvoniaAccountException
        Friend Sub New(ByVal code As HttpStatusCode, ByVal serverUrl As Uri)
            MyBase.New(code, serverUrl)
        End Sub
    End Class
End Class
