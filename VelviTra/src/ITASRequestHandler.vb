''' <summary>
''' Contract for sending a request by URI, version, method and body, returning a string.
''' </summary>
Interface ITASRequestHandler
    Function Request(ByVal uri As String, ByVal version As String, ByVal method As String, ByVal body As String, Optional ByVal timeout As Integer = 10000) As String
End Interface
