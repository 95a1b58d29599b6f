Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The account API's HTTP client: requests go to paths under url, with the application's headers
''' and the session cookies; an HTTP error reaches the caller as a LorvoniaAccountException.
''' </summary>
Friend Class TASRequest
    Implements ITASRequestHandler

    ''' <summary>
    ''' Each of these stays Nothing until Initialize or InitializeLegacy runs, and Instance and
    ''' Legacy hand that Nothing back until then; calling either again replaces the object and drops
    ''' the cookies it held.
    ''' </summary>
    Private Shared _instance As TASRequest
    Private Shared _legacy As TASRequest

    Friend url As String
    Friend proxy As IWebProxy
    ''' <summary>
    ''' The session state of this instance: every Request sends these cookies and stores any the
    ''' server returns, so calls on one instance share a session.
    ''' </summary>
    Friend cookies As New List(Of Cookie)
    Private ReadOnly _applicationId As String

    Private Sub New(ByVal url As String, ByVal applicationId As String)
        Me.url = url
        _applicationId = applicationId
    End Sub

    Friend Shared Sub Initialize(ByVal url As String, ByVal applicationId As String)
        _instance = New TASRequest(url, applicationId)
    End Sub

    ''' <summary>
    ''' The legacy API (participant lists, token refresh) may live under another address.
    ''' </summary>
    Friend Shared Sub InitializeLegacy(ByVal url As String, ByVal applicationId As String)
        _legacy = New TASRequest(url, applicationId)
    End Sub

    Friend Shared ReadOnly Property Instance As TASRequest
        Get
            Return _instance
        End Get
    End Property

    Friend Shared ReadOnly Property Legacy As TASRequest
        Get
            Return _legacy
        End Get
    End Property

    Public Function Request(ByVal uri As String, ByVal version As String, ByVal method As String, ByVal body As String, Optional ByVal timeout As Integer = 10000) As String Implements ITASRequestHandler.Request
        Dim address As New Uri(url & uri)
        Dim webRequest As HttpWebRequest = CType(Net.WebRequest.Create(address), HttpWebRequest)
        webRequest.Method = method
        ' Both are in milliseconds, so the default of 10000 allows 10 seconds to get a response
        ' and 10 seconds for each stream read or write.
        webRequest.Timeout = timeout
        webRequest.ReadWriteTimeout = timeout
        webRequest.Proxy = proxy
        webRequest.ContentType = "application/json"
        webRequest.Accept = "application/json"
        webRequest.Headers.Add("Api-Version", version)
        webRequest.Headers.Add("Application-Id", _applicationId)
        webRequest.Headers.Add("Application-Secret", GetSecret())
        webRequest.CookieContainer = New CookieContainer()
        For Each c As Cookie In cookies
            ' Only name and value are copied, so each cookie is sent to this address whatever
            ' domain or path it first came with.
            webRequest.CookieContainer.Add(address, New Cookie(c.Name, c.Value))
        Next

        If body Is Nothing Then
            ' A request without a body declares a length of zero, and no request stream is opened.
            webRequest.ContentLength = 0
        Else
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            Using stream As Stream = webRequest.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If

        Try
            Using response As HttpWebResponse = CType(webRequest.GetResponse(), HttpWebResponse)
                ' A renewed session cookie replaces the one held
                For Each c As Cookie In response.Cookies
                    ' Matching on name alone means at most one cookie per name is held, whatever
                    ' its domain or path.
                    cookies.RemoveAll(Function(held) held.Name = c.Name)
                    cookies.Add(c)
                Next
                Using reader As New StreamReader(response.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            Throw LorvoniaAccountException.CreateException(CType(ex.Response, HttpWebResponse).StatusCode, address)
        End Try
    End Function

    ' The date-salted secret of the application id, as the account services expect it
    Private Function GetSecret() As String
        ' The "\-" escapes make the dashes literal, so the date text reads month-day-year with
        ' dashes in any culture; it uses local time, so the secret changes at local midnight.
        Dim hash As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(_applicationId & DateTime.Now.ToString("MM\-dd\-yyyy")))
        ' BitConverter gives "AB-CD-…", so this yields 64 lowercase hex digits for the 32-byte
        ' hash.
        Return BitConverter.ToString(hash).Replace("-", "").ToLower()
    End Function
End Class
