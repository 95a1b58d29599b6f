' A single result option with a display name, a bullet label and a count, plus a comparer that
' ranks options by count.
Imports Newtonsoft.Json

Public Class TTResult


    Public Property Name As String = String.Empty
    Public Property Bullet As String = Nothing
    Public Property SecondaryName As String = String.Empty


    Public Count As Double = 0
    Public Property ValueType As TTValueType = TTValueType.NoValue
    Public Property Key As String = String.Empty

    Public PointResponses As List(Of PointResponse) = Nothing

    ''' <summary>
    ''' Bullet falls back to the name when none is given.
    ''' </summary>
    Public Sub New(sName As String, Optional ByVal sBullet As String = Nothing, Optional ByVal dCount As Double = 0)
        Name = sName
        If sBullet Is Nothing Then
            Bullet = Name
        Else
            Bullet = sBullet
        End If
        Count = dCount
    End Sub

    Public Class TTResultComparer
        Implements IComparer(Of TTResult)
        ''' <summary>
        ''' Sorts the highest count first and orders equal counts by name; for example, counts 5 and
        ''' 3 put the 5 first.
        ''' </summary>
        Function Compare(ByVal x As TTResult, ByVal y As TTResult) _
        As Integer Implements IComparer(Of TTResult).Compare


            If x.Count > y.Count Then
                Return -1
            ElseIf x.Count < y.Count Then
                Return 1
            Else
                Return StrComp(x.Name, y.Name)
            End If

        End Function ' IComparer.Compare


    End Class

End Class
