Imports System.Net
Imports VelviTra

' Example: signs in at an account server with the session cookies the sign-in program printed
' ("A_T=...; I_T=..."), shows the account and its licences, and keeps it for offline sign-in.
Module Program
    Function Main(args As String()) As Integer
        ' Missing arguments give exit code 2. A completed run gives 0 whatever the sign-in result.
        If args.Length < 2 Then
            Console.WriteLine("usage: AccountExample.exe <account server url> ""<login cookies>"" [offline password]")
            Return 2
        End If
        Dim cookies As New List(Of Cookie)
        For Each pair As String In args(1).Split(";"c)
            ' Each piece is split at its first "=" only, so a cookie value that contains "=" stays
            ' whole. Pieces without "=" are skipped.
            Dim parts = pair.Split(New Char() {"="c}, 2)
            If parts.Length = 2 Then cookies.Add(New Cookie(parts(0).Trim(), parts(1).Trim()))
        Next

        LorvoniaAccount.Initialize(args(0), args(0), "account-example", IO.Path.Combine(IO.Path.GetTempPath(), "AccountExample", "users.json"))
        Dim result = LorvoniaAccount.LoginWithCookie(cookies)
        Console.WriteLine("Sign-in: " & result.ToString())
        Console.WriteLine(LorvoniaAccount.FirstName & " " & LorvoniaAccount.LastName & " <" & LorvoniaAccount.Email & ">, " & LorvoniaAccount.OrganizationName)
        Console.WriteLine("Polling licence: " & LorvoniaAccount.HasValidLicense("Polling", "SEAT") & ", seats " & LorvoniaAccount.SeatCount("Polling", "SEAT"))
        If args.Length > 2 Then
            ' The email is read before Terminate, so the offline sign-in does not depend on
            ' account state after the session ends.
            Dim email As String = LorvoniaAccount.Email
            LorvoniaAccount.WriteUserDataToStore(args(2))
            LorvoniaAccount.Terminate()
            Console.WriteLine("Offline sign-in: " & LorvoniaAccount.LoginOffline(email, args(2)).ToString())
        End If
        Return 0
    End Function
End Module
