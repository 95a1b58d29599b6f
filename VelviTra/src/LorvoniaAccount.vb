Imports System.Net.WebRequestMethods
Imports System.Security.Cryptography
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Converters

Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Keeps the signed-in account for the whole process in module-level fields and exposes them
''' through read-only properties. Initialize must run first: it points two request handlers,
''' TASRequest.Instance and TASRequest.Legacy, at their servers and sets up the JSON settings. It
''' can also load the local user store. Online sign-in takes cookies from the WinINet cookie store
''' (or from the caller), copies them into both handlers, and runs CompleteLogin to fill the fields
''' from the server. Offline sign-in fills the same fields from UserStore instead. License queries
''' read a lookup keyed "product::type", and participant calls go through the Legacy handler after
''' ValidateToken.
''' </summary>
Public Module LorvoniaAccount
    ''' <summary>
    ''' Used by Initialize when it is given a null or empty url.
    ''' </summary>
    Public Const DEFAULT_URL As String = "https://account.vendor.example/account"

    Private _email As String

    Private _firstName As String = ""
    Private _lastName As String = ""
    Private _lorvoniaId As String
    Private _offlinePassword As String
    Private _marketType As String = ""
    Private _role As String = ""
    Private _organizationId As String = ""
    Private _organizationName As String = ""
    Private _hasSSO As Boolean = False

    ''' <summary>
    ''' Filled from the user response, then extended by GetOrganizationLMS, or restored from the
    ''' store on offline sign-in; Terminate sets it to Nothing.
    ''' </summary>
    Private _lmsInfo As List(Of LmsInfo)

    ''' <summary>
    ''' Set to True by LoginOffline whether or not the store check succeeded, and set to False after
    ''' every LoginWithCookie.
    ''' </summary>
    Private _offlineLogin As Boolean = False
    ''' <summary>
    ''' GetUserInfo sets this to True unless the organization has SSO, and UpdateUserStore uses it
    ''' to choose between rewriting and purging the stored record.
    ''' </summary>
    Private _allowOfflineLogin As Boolean = False

    ''' <summary>
    ''' Key and IV held with dashes removed; WriteUserDataToStore saves them upper-cased.
    ''' </summary>
    Friend _originalKey As String = Nothing
    Friend _originalIV As String = Nothing
    Friend _defaultEncryptionKeySet As EncryptionKeySet = Nothing

    Private _licenses As List(Of License)
    ''' <summary>
    ''' Maps "product::type" to every license with that pair, so several licenses can share one key;
    ''' LoginOffline and GetUserInfo rebuild it.
    ''' </summary>
    Private _licenseLookup As New SortedList(Of String, List(Of License))

    ''' <summary>
    ''' Set only by Initialize and never reset, not even by Terminate; LoginWithCookie throws while
    ''' it is False.
    ''' </summary>
    Private _initialized As Boolean = False

    Private ReadOnly _jsonDateConverter As New IsoDateTimeConverter
    ''' <summary>
    ''' Used only to serialize request bodies; after Initialize, null and default-valued members are
    ''' left out and dates go through the ISO converter.
    ''' </summary>
    Private ReadOnly _jsonSettings As New JsonSerializerSettings

    Private Const GETSECRETKEYS_URI As String = "/users/secret/"
    Private Const GETUSER_URI As String = "/users/"
    ''' <summary>
    ''' The {id} placeholder is replaced with the current organization id in GetOrganizationLMS.
    ''' </summary>
    Private Const GETORGANIZATIONLMSES_URI As String = "/organizations/{id}/lmses"
    Private Const REFRESHTOKEN_URI As String = "/authenticateApi/continueSession"

    Private Const GET_PARTICIPANTS_URI As String = "/participantApi/list"
    Private Const GET_LMS_PARTICIPANTS_URI As String = "/userApi/getLms"

    Private Const GET_PARTICIPANT_LISTS As String = "/participantListApi/list"

    ''' <summary>
    ''' WinINet flag passed to InternetGetCookieEx so that HttpOnly cookies are returned as well.
    ''' </summary>
    Private Const INTERNET_COOKIE_HTTPONLY As Integer = 8192

    ''' <summary>
    ''' The handler reports the user's choice by writing to the ByRef argument; if no handler is
    ''' attached, the value stays at DialogResult.None, and ValidateToken treats that as a cancel.
    ''' </summary>
    Public Event DisplayReauthenticatePrompt(ByRef result As DialogResult)
    Private Function RaiseDisplayReauthenticatePrompt() As DialogResult
        Dim result As DialogResult
        RaiseEvent DisplayReauthenticatePrompt(result)
        Return result
    End Function

    Public Event EventLog(ByVal text As String, ByVal Details As String)

    Public Sub Initialize(ByVal url As String, ByVal legacyUrl As String, ByVal applicationId As String, ByVal userStoreFile As String)
        If String.IsNullOrEmpty(url) Then
            url = DEFAULT_URL
        Else
            ' Trimming comes first so that a trailing space cannot hide the slash; only one slash
            ' is removed, so "x//" becomes "x/".
            url = Trim(url)
            If url.EndsWith("/") Then
                url = url.Substring(0, url.Length - 1)
            End If
        End If
        TASRequest.Initialize(url, applicationId)
        TASRequest.InitializeLegacy(legacyUrl, applicationId)

        TASRequest.Instance.proxy = WebRequest.DefaultWebProxy
        TASRequest.Legacy.proxy = WebRequest.DefaultWebProxy

        _jsonSettings.NullValueHandling = NullValueHandling.Ignore
        _jsonSettings.DefaultValueHandling = DefaultValueHandling.Ignore

        _jsonSettings.Converters.Add(_jsonDateConverter)
        _initialized = True

        ' With a Nothing file name, no store is loaded here, and any later offline or store call
        ' depends on whatever UserStore already holds.
        If userStoreFile IsNot Nothing Then
            UserStore.LoadUserStore(userStoreFile)
        End If
    End Sub

    ''' <summary>
    ''' Clears the account and key fields so a later login starts empty; _initialized, the handlers'
    ''' cookies and the JSON settings are kept, so a new login does not need Initialize again.
    ''' </summary>
    Public Sub Terminate()
        _lorvoniaId = Nothing
        _firstName = ""
        _lastName = ""
        _email = ""
        _organizationId = ""
        _hasSSO = False
        _marketType = ""
        _role = ""
        _organizationName = ""

        _defaultEncryptionKeySet = Nothing

        _lmsInfo = Nothing
        _licenseLookup.Clear()
        _licenses = Nothing
        _originalKey = Nothing
        _originalIV = Nothing
        _offlinePassword = Nothing

        _offlineLogin = False
        _allowOfflineLogin = False
    End Sub

    Public ReadOnly Property LorvoniaId() As String
        Get
            Return _lorvoniaId
        End Get
    End Property

    Public ReadOnly Property Email() As String
        Get
            Return _email
        End Get
    End Property

    Public ReadOnly Property FirstName() As String
        Get
            Return _firstName
        End Get
    End Property

    Public ReadOnly Property LastName() As String
        Get
            Return _lastName
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            Return TASRequest.Instance.url
        End Get
    End Property

    Public ReadOnly Property OfflinePassword As String
        Get
            Return _offlinePassword
        End Get
    End Property

    Public ReadOnly Property OriginalKey() As String
        Get
            Return _originalKey
        End Get
    End Property

    Public ReadOnly Property OriginalIV() As String
        Get
            Return _originalIV
        End Get
    End Property

    Public ReadOnly Property DefaultEncryptionKeySet() As EncryptionKeySet
        Get
            Return _defaultEncryptionKeySet
        End Get
    End Property

    Public ReadOnly Property IsOfflineLogin() As Boolean
        Get
            Return _offlineLogin
        End Get
    End Property

    Public ReadOnly Property AllowOfflineLogin() As Boolean
        Get
            Return _allowOfflineLogin
        End Get
    End Property

    Public ReadOnly Property OrganizationId() As String
        Get
            Return _organizationId
        End Get
    End Property

    Public ReadOnly Property OrganizationName() As String
        Get
            Return _organizationName
        End Get
    End Property

    Public ReadOnly Property HasSSO() As Boolean
        Get
            Return _hasSSO
        End Get
    End Property

    Public ReadOnly Property MarketType() As String
        Get
            Return _marketType
        End Get
    End Property

    Public ReadOnly Property Role() As String
        Get
            Return _role
        End Get
    End Property

    Public ReadOnly Property LMSInfo() As IList(Of LmsInfo)
        Get
            Return _lmsInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when there is no LMS list or it is empty; otherwise the largest
    ''' integrationVersion, so versions 0 and 1 give 1.
    ''' </summary>
    Public ReadOnly Property HighestIntegrationVersion() As Long
        Get
            Dim res As Long = -1
            If _lmsInfo IsNot Nothing Then
                For Each lms As LmsInfo In _lmsInfo
                    If lms.integrationVersion > res Then
                        res = lms.integrationVersion
                    End If
                Next
            End If
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Values grouped by kind: success below 10, user outcomes 10-20, server problems 100+, local
    ''' store problems 200+.
    ''' </summary>
    Public Enum AuthenticationResult
        AUTHENTICATED = 1
        AUTHENTICATED_LOCAL = 2
        AUTHENTICATION_FAILED = 10
        CANCELED = 20

        SERVER_NOT_REACHABLE = 100
        SERVER_ERROR = 101

        NO_STORE_FOUND = 200
        STORE_AUTHENTICATION_FAILED = 201
    End Enum

    ''' <summary>
    ''' Outcome of the participant calls; CANCEL also covers sign-in outcomes other than
    ''' AUTHENTICATED.
    ''' </summary>
    Public Enum TASResult
        SUCCESS = 0
        CANCEL = 1
        UNKNOWN_ERROR = 100
    End Enum

    ''' <summary>
    ''' Reads the current WinINet cookies for URL and signs in with them; the initial value is
    ''' always replaced by the overload's result.
    ''' </summary>
    Public Function LoginWithCookie() As AuthenticationResult
        Dim res As AuthenticationResult = AuthenticationResult.SERVER_NOT_REACHABLE
        res = LoginWithCookie(GetCookies)
        Return res
    End Function

    ''' <summary>
    ''' Both handlers get the same cookie set, replacing what they held before. Failing server steps
    ''' inside CompleteLogin rethrow, so this can end in an exception as well as in a returned
    ''' result.
    ''' </summary>
    Public Function LoginWithCookie(ByVal cookies As List(Of Cookie)) As AuthenticationResult
        If _initialized = False Then
            Throw New Exception("LorvoniaAccount was not initialized.")
        End If
        RaiseEvent EventLog("Attempting authentication with cookies", Nothing)
        Dim res As AuthenticationResult = AuthenticationResult.SERVER_NOT_REACHABLE

        TASRequest.Instance.cookies.Clear()
        TASRequest.Instance.cookies.AddRange(cookies)
        TASRequest.Legacy.cookies.Clear()
        TASRequest.Legacy.cookies.AddRange(cookies)
        res = CompleteLogin()

        If res = AuthenticationResult.AUTHENTICATED OrElse res = AuthenticationResult.AUTHENTICATED_LOCAL Then
            RaiseEvent EventLog("Authentication Success", Nothing)
        End If
        ' Reset whatever the outcome, so a cookie login always marks the session as online.
        _offlineLogin = False

        Return res
    End Function

    ''' <summary>
    ''' The password is turned into a store key by Common.GenerateEncryptionFromPassword before the
    ''' lookup. No record gives NO_STORE_FOUND, and a record with an empty id gives
    ''' STORE_AUTHENTICATION_FAILED. Otherwise the fields are restored, _email is taken from the
    ''' user argument, and _hasSSO and _allowOfflineLogin are left untouched.
    ''' </summary>
    Public Function LoginOffline(ByVal user As String, ByVal password As String) As AuthenticationResult
        Dim acInfo = UserStore.GetUserStoreInfo(user, Common.GenerateEncryptionFromPassword(password))
        Dim authRes As AuthenticationResult

        If acInfo Is Nothing Then
            authRes = AuthenticationResult.NO_STORE_FOUND
            RaiseEvent EventLog("No Store Found", Nothing)
        ElseIf String.IsNullOrEmpty(acInfo.lorvoniaId) Then
            authRes = AuthenticationResult.STORE_AUTHENTICATION_FAILED
            RaiseEvent EventLog("Local authentication failed", Nothing)
        Else
            _lorvoniaId = acInfo.lorvoniaId
            _firstName = acInfo.firstName
            _lastName = acInfo.lastName
            _email = user
            _marketType = acInfo.marketType
            _role = acInfo.role
            _organizationId = acInfo.organizationId
            _organizationName = acInfo.organizationName
            _defaultEncryptionKeySet = acInfo.defaultEncryption
            _lmsInfo = acInfo.lmsInfo
            _licenseLookup.Clear()
            _licenses = acInfo.licenses

            ' Groups licenses by product and type, so two licenses with product "P" and type "T"
            ' both end up in the list under "P::T".
            For Each l As License In _licenses
                If Not _licenseLookup.ContainsKey(l.product + "::" + l.type) Then
                    _licenseLookup.Add((l.product + "::" + l.type), New List(Of License))
                End If
                _licenseLookup((l.product + "::" + l.type)).Add(l)
            Next

            _originalKey = acInfo.encryptionKey
            _originalIV = acInfo.initializationVector

            ' If the stored offline password cannot be read, the given password is used instead,
            ' and the record is rewritten under it with the data just loaded.
            Try
                _offlinePassword = UserStore.GetOfflinePassword()
            Catch ex As Exception
                _offlinePassword = password
                WriteUserDataToStore(password)
            End Try

            authRes = AuthenticationResult.AUTHENTICATED_LOCAL
        End If
        _offlineLogin = True
        Return authRes
    End Function

    ''' <summary>
    ''' Builds a snapshot of the current account fields with lastSignInDate set to local now, stores
    ''' it under Email with the given password, and remembers that password as the offline password.
    ''' It always returns True, and errors from SetUserStoreInfo pass through to the caller.
    ''' </summary>
    Public Function WriteUserDataToStore(ByVal password As String) As Boolean
        Dim newAcInfo As New UserStore.AccountInfo
        newAcInfo.lorvoniaId = _lorvoniaId
        newAcInfo.firstName = _firstName
        newAcInfo.lastName = _lastName
        newAcInfo.lastSignInDate = Now()
        newAcInfo.encryptionKey = UCase(_originalKey)
        newAcInfo.initializationVector = UCase(_originalIV)
        newAcInfo.licenses = _licenses
        newAcInfo.lmsInfo = _lmsInfo
        newAcInfo.marketType = _marketType
        newAcInfo.role = _role
        newAcInfo.organizationId = _organizationId
        newAcInfo.organizationName = _organizationName
        _offlinePassword = password
        newAcInfo.defaultEncryption = _defaultEncryptionKeySet

        UserStore.SetUserStoreInfo(Email, password, newAcInfo)
        Return True
    End Function

    ''' <summary>
    ''' With offline login allowed, the record is rewritten under the stored offline password;
    ''' nothing is written when that password is Nothing. If reading it throws, the record for
    ''' _email is purged, and an SSO organization always purges it. The outer catch only logs, so
    ''' this never throws into CompleteLogin.
    ''' </summary>
    Private Sub UpdateUserStore()
        Try
            If _allowOfflineLogin = True Then
                Dim pw As String = Nothing
                Try
                    pw = UserStore.GetOfflinePassword
                    If pw IsNot Nothing Then
                        WriteUserDataToStore(pw)
                    End If
                Catch ex As Exception
                    UserStore.PurgeUserStoreInfo(_email)
                End Try
            Else
                UserStore.PurgeUserStoreInfo(_email)
            End If
        Catch ex As Exception
            RaiseEvent EventLog("UpdateUserStore failed", ex.Message & vbCrLf & ex.StackTrace.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' GetUserInfo runs first because the later steps depend on it. GetOrganizationLMS needs
    ''' _organizationId and appends to the _lmsInfo list it fills, and GetOriginalSecretKeys falls
    ''' back to _lorvoniaId. The store is updated last so it receives the keys and the default set.
    ''' SERVER_ERROR is returned only when a step returns False instead of throwing.
    ''' </summary>
    Private Function CompleteLogin() As AuthenticationResult
        Dim success As AuthenticationResult = AuthenticationResult.AUTHENTICATED

        If GetUserInfo() = False Then
            success = AuthenticationResult.SERVER_ERROR
        End If

        If Not String.IsNullOrEmpty(_organizationId) AndAlso GetOrganizationLMS() = False Then
            success = AuthenticationResult.SERVER_ERROR
        End If

        If GetOriginalSecretKeys() = False Then
            success = AuthenticationResult.SERVER_ERROR
        End If

        If GetDefaultKeySet() = False Then
            success = AuthenticationResult.SERVER_ERROR
        End If

        UpdateUserStore()
        Return success
    End Function

    ''' <summary>
    ''' Fetches the user and replaces the profile fields. _organizationId is cleared first so that a
    ''' previous organization does not carry over, while _organizationName and _hasSSO keep their
    ''' old values when the response has no organization. The license lookup is rebuilt only when
    ''' the response carries licenses.
    ''' </summary>
    Private Function GetUserInfo() As Boolean
        Dim res As Boolean = False
        Dim uResponse As GetUserResponse = Nothing
        Try
            Dim reqRes As String = TASRequest.Instance.Request(GETUSER_URI, "03", "GET", Nothing, 10000)
            uResponse = JsonConvert.DeserializeObject(reqRes, GetType(GetUserResponse))
            _lorvoniaId = uResponse.id
            _email = uResponse.email
            _firstName = uResponse.firstName
            _lastName = uResponse.lastName
            _marketType = uResponse.marketType
            _lmsInfo = uResponse.lmses
            _role = uResponse.role
            _allowOfflineLogin = True
            _organizationId = Nothing

            If uResponse.organization IsNot Nothing Then
                _organizationId = uResponse.organization.id
                _organizationName = uResponse.organization.name
                _hasSSO = uResponse.organization.hasSSO

                If _hasSSO Then
                    _allowOfflineLogin = False
                End If
            End If

            If uResponse.licenses IsNot Nothing Then
                _licenseLookup.Clear()
                _licenses = uResponse.licenses

                For Each l As License In _licenses
                    If Not _licenseLookup.ContainsKey(l.product + "::" + l.type) Then
                        _licenseLookup.Add((l.product + "::" + l.type), New List(Of License))
                    End If
                    _licenseLookup((l.product + "::" + l.type)).Add(l)
                Next
            End If

            res = True
        Catch ex As Exception
            res = False
            RaiseEvent EventLog("GetUserInfo failed", Nothing)
            ' The failure is logged, then rethrown so the caller sees it.
            Throw ex
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Merges the organization's LMSes into _lmsInfo by id and skips ones already there: a user
    ''' list {a} and an organization list {a, b} gives {a, b}. It relies on _lmsInfo having been set
    ''' by GetUserInfo.
    ''' </summary>
    Private Function GetOrganizationLMS() As Boolean
        Dim res As Boolean = False
        Dim uResponse As GetLMSesResponse = Nothing
        Try
            Dim reqRes As String = TASRequest.Instance.Request(Replace(GETORGANIZATIONLMSES_URI, "{id}", _organizationId), "02", "GET", Nothing, 10000)
            uResponse = JsonConvert.DeserializeObject(reqRes, GetType(GetLMSesResponse))

            Dim exists As Boolean = False
            For Each lms As LmsInfo In uResponse.lmses
                exists = False
                For Each existingLms As LmsInfo In _lmsInfo
                    If existingLms.id = lms.id Then : exists = True : Exit For : End If
                Next
                If Not exists Then
                    _lmsInfo.Add(lms)
                End If
            Next

            res = True
        Catch ex As Exception
            res = False
            RaiseEvent EventLog("GetUserInfo failed", Nothing)
            Throw ex
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Asks for the original key set and stores key and vector as strings with their dashes
    ''' removed.
    ''' </summary>
    Private Function GetOriginalSecretKeys() As Boolean
        Dim res As Boolean = False
        Dim keys As EncryptionKeySet = Nothing
        Try
            Dim reqRes As String = TASRequest.Instance.Request(GETSECRETKEYS_URI & "?requireOriginal=true", "02", "GET", Nothing, 10000)
            keys = JsonConvert.DeserializeObject(reqRes, GetType(EncryptionKeySet))
            _originalKey = Replace(keys.key.ToString, "-", "")
            _originalIV = Replace(keys.vector.ToString, "-", "")
            res = True
        Catch ex As LorvoniaAccountException
            ' A 404 means there is no original key on the server; the user id, with its dashes
            ' removed, is then used as both key and IV, and the step still counts as successful.
            If ex.StatusCode = HttpStatusCode.NotFound Then
                'Try to use the userId as the original key
                _originalKey = Replace(_lorvoniaId, "-", "")
                _originalIV = Replace(_lorvoniaId, "-", "")
                res = True
            Else
                res = False
                RaiseEvent EventLog("GetSecretKeys failed", Nothing)
                Throw ex
            End If
        Catch ex As Exception
            res = False
            RaiseEvent EventLog("GetSecretKeys failed", Nothing)
            Throw ex
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Requests the user's default key set with no id; the result is Nothing when the server
    ''' answers with an empty id.
    ''' </summary>
    Private Function GetDefaultKeySet() As Boolean
        Dim res As Boolean = False
        Try
            _defaultEncryptionKeySet = GetSecretKeys(TASRequest.Instance, Nothing)
            res = True
        Catch ex As Exception
            RaiseEvent EventLog("GetSecretKeys02 failed", Nothing)
            Throw ex
        End Try
        Return res
    End Function

    ''' <summary>
    ''' An empty Guid returns a new, blank set without a request (comparing a Guid to Nothing is the
    ''' same as comparing it to Guid.Empty). Any other Guid is fetched from the server and can still
    ''' come back as Nothing.
    ''' </summary>
    Public Function GetEncryptionKeySet(ByVal identifier As Guid) As EncryptionKeySet
        If identifier = Nothing OrElse identifier = Guid.Empty Then
            Return New EncryptionKeySet
        Else
            Return GetSecretKeys(TASRequest.Instance, identifier)
        End If
    End Function

    ''' <summary>
    ''' With no id the request goes to the bare secret path; with an id, the Guid text in its dashed
    ''' form is appended to the path. Any handler passed in can be used, and failures are logged,
    ''' then rethrown.
    ''' </summary>
    Friend Function GetSecretKeys(ByVal requestHandler As ITASRequestHandler, ByVal id As Guid?) As EncryptionKeySet
        Dim result As EncryptionKeySet = Nothing
        Dim response As String = Nothing
        Dim keys As EncryptionKeySet = Nothing
        Try
            If Not id.HasValue Then
                response = requestHandler.Request(GETSECRETKEYS_URI, "02", "GET", Nothing, 10000)
            Else
                response = requestHandler.Request(GETSECRETKEYS_URI & id.ToString, "02", "GET", Nothing, 10000)
            End If


            result = JsonConvert.DeserializeObject(response, GetType(EncryptionKeySet))
            ' A set whose id is Guid.Empty is treated as no key set at all.
            If result.id = Guid.Empty Then : result = Nothing : End If
        Catch ex As Exception
            RaiseEvent EventLog("GetSecretKeys02 failed", Nothing)
            Throw ex
        End Try
        Return result
    End Function

#Region "Cookies"
    ''' <summary>
    ''' Returns the first cookie on the main handler whose name starts with "A_T", or Nothing when
    ''' there is none.
    ''' </summary>
    Public ReadOnly Property AuthCookie() As Cookie
        Get
            For Each c As Cookie In TASRequest.Instance.cookies
                If c.Name.StartsWith("A_T") Then : Return c : End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same search with the "I_T" prefix.
    ''' </summary>
    Public ReadOnly Property IdentCookie() As Cookie
        Get
            For Each c As Cookie In TASRequest.Instance.cookies
                If c.Name.StartsWith("I_T") Then : Return c : End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uses the two-call pattern: the first call, with no buffer, writes the needed size into size,
    ''' and the second fills a buffer of that capacity. It returns Nothing when the call fails or
    ''' yields an empty string.
    ''' </summary>
    Private Function GetGlobalCookies() As String
        Dim uri As String = URL
        'get buffer size
        Dim size As UInteger = 0
        InternetGetCookieEx(uri, Nothing, Nothing, size, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero)
        Dim sb As New Text.StringBuilder(CInt(size))
        If InternetGetCookieEx(uri, Nothing, sb, size, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) AndAlso sb.Length > 0 Then
            Return sb.ToString
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits the cookie header on ';' and each entry on its first '=' only, so "A_T1=ab=c" gives
    ''' name "A_T1" and value "ab=c". Entries without '=' are skipped. An exception, for example
    ''' from a name the Cookie constructor rejects, ends the loop and returns the cookies parsed so
    ''' far.
    ''' </summary>
    Private Function GetCookies() As List(Of Cookie)
        Dim s As String = GetGlobalCookies()
        If s Is Nothing Then Return New List(Of Cookie)
        Dim cookiesArray As String() = s.Split(New Char() {";"c})
        Dim cookiesList As New List(Of Cookie)
        Dim baseUri As Uri = New Uri(URL)
        Dim parts As String()
        Try
            For Each c As String In cookiesArray
                parts = Split(c, "=", 2)
                If parts.Length = 2 Then cookiesList.Add(New Cookie(Trim(parts(0)), Trim(parts(1))))
            Next
        Catch ex As Exception
        End Try
        Return cookiesList
    End Function


    ''' <summary>
    ''' pcchCookieData is ByRef so that the first call in GetGlobalCookies can report the required
    ''' size back.
    ''' </summary>
    Private Declare Auto Function InternetGetCookieEx Lib "wininet.dll" Alias "InternetGetCookieEx" (ByVal pchURL As String, ByVal pchCookieName As String, ByVal pchCookieData As System.Text.StringBuilder, ByRef pcchCookieData As UInteger, ByVal dwFlags As Integer, ByVal lpReserved As IntPtr) As Boolean
#End Region

#Region "License Info Properties"
    ''' <summary>
    ''' True for any license under the key, expired or not.
    ''' </summary>
    Public ReadOnly Property HasLicense(ByVal ProductName As String, ByVal Type As String) As Boolean
        Get
            Dim lookup As String = ProductName & "::" & Type
            If _licenseLookup.ContainsKey(lookup) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the ids of every matching license with no separator, in stored order, so ids "X1" and
    ''' "Y2" give "X1Y2"; it returns Nothing when there is no match.
    ''' </summary>
    Public ReadOnly Property LicenseCode(ByVal ProductName As String, ByVal Type As String) As String
        Get
            Dim lookup As String = ProductName & "::" & Type
            If _licenseLookup.ContainsKey(lookup) Then
                Dim s As String = Nothing
                For Each l As License In _licenseLookup(lookup)
                    s += l.id
                Next
                Return s
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only if at least one license under the key is not expired.
    ''' </summary>
    Public Function HasValidLicense(ByVal ProductName As String, ByVal Type As String) As Boolean
        Dim lookup As String = ProductName & "::" & Type
        If _licenseLookup.ContainsKey(lookup) Then
            For Each l As License In _licenseLookup(lookup)
                If Not l.isExpired Then
                    Return True
                End If
            Next
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds up seats of non-expired licenses only: 5 seats valid plus 3 expired gives 5; an unknown
    ''' key gives 0.
    ''' </summary>
    Public Function SeatCount(ByVal ProductName As String, ByVal Type As String) As Integer
        Dim lookup As String = ProductName & "::" & Type
        If _licenseLookup.ContainsKey(lookup) Then
            Dim s As Integer = 0
            For Each l As License In _licenseLookup(lookup)
                If Not l.isExpired Then
                    s += l.seats
                End If
            Next
            Return s
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the earliest expiration among non-expired licenses, using Date.MaxValue as a marker.
    ''' When no valid license exists, it returns Nothing, which for a Date is its default value.
    ''' </summary>
    Public Function LicenseExpiration(ByVal ProductName As String, ByVal Type As String) As Date
        Dim lookup As String = ProductName & "::" & Type
        If _licenseLookup.ContainsKey(lookup) Then
            Dim s As Date = Date.MaxValue
            For Each l As License In _licenseLookup(lookup)
                If Not l.isExpired Then
                    ' IIf evaluates both arguments and returns Object, which is converted back to
                    ' Date on assignment.
                    s = IIf(s > l.expirationDate, l.expirationDate, s)
                End If
            Next
            If s < Date.MaxValue Then
                Return s
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Participant Lists"
    ''' <summary>
    ''' Any sign-in outcome other than AUTHENTICATED maps to CANCEL. On an exception the result is
    ''' UNKNOWN_ERROR and participantLists is left as it was.
    ''' </summary>
    Public Function GetParticipantLists(ByRef participantLists As List(Of ParticipantListInfo)) As TASResult
        Dim res As TASResult = TASResult.UNKNOWN_ERROR
        Dim response As GetParticipantsListsResponse = Nothing

        Try
            Dim successfulAuth As AuthenticationResult = ValidateToken()
            If successfulAuth = AuthenticationResult.AUTHENTICATED Then
                Dim reqRes As String = TASRequest.Legacy.Request(GET_PARTICIPANT_LISTS, "01", "POST", Nothing, 10000)
                response = JsonConvert.DeserializeObject(reqRes, GetType(GetParticipantsListsResponse))
                participantLists = response.participantLists

                res = TASResult.SUCCESS
            Else
                res = TASResult.CANCEL
            End If
        Catch ex As Exception
            res = TASResult.UNKNOWN_ERROR
            RaiseEvent EventLog("GetParticipantLists failed", Nothing)
        End Try
        Return res
    End Function
#End Region

#Region "Participants"
    ''' <summary>
    ''' The body is serialized with _jsonSettings, so null members are omitted, and this call gets
    ''' 120000 as its timeout argument where the others use 10000. Unlike the list calls, it maps
    ''' CANCELED to CANCEL and every other failure to UNKNOWN_ERROR.
    ''' </summary>
    Public Function GetLMSParticipants(ByVal lmsUrl As String, ByVal ids As List(Of String), ByRef participants As List(Of ParticipantInfo)) As TASResult
        Dim res As TASResult = TASResult.UNKNOWN_ERROR
        Dim requestData As New GetLMSParticipantsRequest
        Dim response As GetLMSParticipantsResponse = Nothing
        requestData.url = lmsUrl
        requestData.ids = ids

        Try
            Dim successfulAuth As AuthenticationResult = ValidateToken()

            If successfulAuth = AuthenticationResult.AUTHENTICATED Then
                Dim jsonData As String = JsonConvert.SerializeObject(requestData, Formatting.None, _jsonSettings)
                Dim reqRes As String = TASRequest.Legacy.Request(GET_LMS_PARTICIPANTS_URI, "03", "POST", jsonData, 120000)
                response = JsonConvert.DeserializeObject(reqRes, GetType(GetLMSParticipantsResponse))
                participants = response.participants

                res = TASResult.SUCCESS
            ElseIf successfulAuth = AuthenticationResult.CANCELED Then
                res = TASResult.CANCEL
            Else
                res = TASResult.UNKNOWN_ERROR
            End If
        Catch ex As Exception
            res = TASResult.UNKNOWN_ERROR
            RaiseEvent EventLog("GetLMSParticipants failed", Nothing)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Same endpoint and body as GetListParticipants, but with "02" as the second request argument
    ''' and the whole response returned as ParticipantListData.
    ''' </summary>
    Public Function GetListParticipantsV2(ByVal listId As String, ByRef participantList As ParticipantListData) As TASResult
        Dim res As TASResult = TASResult.UNKNOWN_ERROR

        Dim requestData As New GetListParticipantsRequest
        Dim response As ParticipantListData = Nothing

        requestData.participantListId = listId

        Try
            If ValidateToken() = AuthenticationResult.AUTHENTICATED Then
                Dim jsonData As String = JsonConvert.SerializeObject(requestData, Formatting.None, _jsonSettings)

                Dim reqRes As String = TASRequest.Legacy.Request(GET_PARTICIPANTS_URI, "02", "POST", jsonData, 10000)
                response = JsonConvert.DeserializeObject(reqRes, GetType(ParticipantListData))
                participantList = response

                res = TASResult.SUCCESS
            Else
                res = TASResult.CANCEL
            End If
        Catch ex As Exception
            res = TASResult.UNKNOWN_ERROR
            RaiseEvent EventLog("GetListParticipants failed", Nothing)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns only the participants member of the response; the ByRef argument is set only on
    ''' success.
    ''' </summary>
    Public Function GetListParticipants(ByVal listId As String, ByRef participants As List(Of ParticipantInfo)) As TASResult
        Dim res As TASResult = TASResult.UNKNOWN_ERROR
        Dim requestData As New GetListParticipantsRequest
        Dim response As GetListParticipantsResponse = Nothing
        requestData.participantListId = listId

        Try
            If ValidateToken() = AuthenticationResult.AUTHENTICATED Then
                Dim jsonData As String = JsonConvert.SerializeObject(requestData, Formatting.None, _jsonSettings)

                Dim reqRes As String = TASRequest.Legacy.Request(GET_PARTICIPANTS_URI, "01", "POST", jsonData, 10000)
                response = JsonConvert.DeserializeObject(reqRes, GetType(GetListParticipantsResponse))
                participants = response.participants

                res = TASResult.SUCCESS
            Else
                res = TASResult.CANCEL
            End If
        Catch ex As Exception
            res = TASResult.UNKNOWN_ERROR
            RaiseEvent EventLog("GetListParticipants failed", Nothing)
        End Try

        Return res
    End Function
#End Region

#Region "Token Refresh"
    ''' <summary>
    ''' Posts to the session-continue endpoint on the Legacy handler and ignores the response body;
    ''' any exception counts as an invalid token.
    ''' </summary>
    Private Function VerifyToken() As Boolean
        Dim res As Boolean = False
        Try
            TASRequest.Legacy.Request(REFRESHTOKEN_URI, "01", "POST", Nothing, 10000)
            res = True
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' If the check fails, the reauthenticate prompt is raised; OK is reported as AUTHENTICATED
    ''' without checking again, and any other choice as CANCELED. It therefore never returns
    ''' AUTHENTICATION_FAILED.
    ''' </summary>
    Private Function ValidateToken() As AuthenticationResult
        Dim success As AuthenticationResult = AuthenticationResult.AUTHENTICATION_FAILED

        If VerifyToken() = False Then
            success = AuthenticationResult.AUTHENTICATION_FAILED
        Else
            success = AuthenticationResult.AUTHENTICATED
        End If

        If success = AuthenticationResult.AUTHENTICATION_FAILED Then
            If RaiseDisplayReauthenticatePrompt() = DialogResult.OK Then
                success = AuthenticationResult.AUTHENTICATED
            Else
                success = AuthenticationResult.CANCELED
            End If
        End If

        Return success
    End Function
#End Region

    Public Enum IntegrationVersion
        DirectIntegration = 0
        BelviTroIntegration = 1
    End Enum

End Module
