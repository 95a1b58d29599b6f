''' <summary>
''' Records a described event together with the time its object was created and an optional device
''' id.
''' </summary>
Public Class TTEvent
    Public Property Description As String = String.Empty
    Public Property Time As Date = Now()
	Public Property DeviceId As String = Nothing
End Class
