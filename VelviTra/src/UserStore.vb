Imports Newtonsoft
Imports System.IO

Module UserStore
    ''' <summary>
    ''' Set only by LoadUserStore; while it is Nothing, SaveUserStore writes nothing.
    ''' </summary>
    Private _filename As String

    Private ReadOnly _jsonDateConverter As New Json.Converters.IsoDateTimeConverter
    ''' <summary>
    ''' Configured in LoadUserStore, so serialization before that call uses Json.NET defaults.
    ''' </summary>
    Private ReadOnly _jsonSettings As New Json.JsonSerializerSettings

    ''' <summary>
    ''' Removes the account from both collections and rewrites the file; an unknown name changes
    ''' nothing and saves nothing.
    ''' </summary>
    Friend Sub PurgeUserStoreInfo(ByVal accountName As String)
        accountName = LCase(accountName)
        If _lookup.ContainsKey(accountName) Then
            _accounts.Remove(_lookup(accountName))
            _lookup.Remove(accountName)
            SaveUserStore()
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates the lowercased account entry, stores two encrypted values and saves.
    ''' Always returns True.
    ''' </summary>
    Friend Function SetUserStoreInfo(ByVal accountName As String, ByVal password As String, ByVal info As AccountInfo) As Boolean
        Dim ed As AccountData
        Dim encryption As AESEncryption
        Dim encryptedInfo As String

        encryption = GenerateEncryptionFromPassword(password)
        accountName = LCase(accountName)

        If Not _lookup.ContainsKey(accountName) Then
            ' A new record goes into both _lookup and _accounts as the same object, so later edits
            ' through the lookup reach the saved list.
            _lookup.Add(accountName, New AccountData())
            ed = _lookup(accountName)
            ed.accountName = accountName
            _accounts.Add(ed)
        Else
            ed = _lookup(accountName)
        End If

        'Create the offline password (so that we can do the async jobs)
        ed.offlinePassword = GenerateLorvoniaEncryption(info.encryptionKey, info.initializationVector).Encrypt(password)

        'Create the userstore info and encrypt it
        encryptedInfo = Json.JsonConvert.SerializeObject(info, Json.Formatting.None, _jsonSettings)
        ' The info JSON is encrypted with the password-derived key. Only GetUserStoreInfo with a
        ' matching encryption can read it back.
        ed.encryptedData = encryption.Encrypt(encryptedInfo)
        SaveUserStore()
        Return True
    End Function

    ''' <summary>
    ''' Recovers the password stored by SetUserStoreInfo using LorvoniaAccount's key and IV, so no
    ''' typed password is needed. Returns Nothing when the current email has no entry.
    ''' </summary>
    Friend Function GetOfflinePassword() As String
        Dim info As String
        info = Nothing
        Dim accountName As String = LCase(LorvoniaAccount.Email)
        If _lookup.ContainsKey(accountName) Then
            info = GenerateLorvoniaEncryption(LorvoniaAccount.OriginalKey, LorvoniaAccount.OriginalIV).Decrypt(_lookup(accountName).offlinePassword)
        End If
        Return info
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown account. If decryption or JSON parsing throws, it returns an
    ''' empty AccountInfo instead.
    ''' </summary>
    Friend Function GetUserStoreInfo(ByVal accountName As String, ByVal encryption As AESEncryption) As AccountInfo
        Dim info As String
        accountName = LCase(accountName)
        If _lookup.ContainsKey(accountName) Then
            Dim ed As AccountData = _lookup(accountName)
            Dim ai As AccountInfo = Nothing
            Try
                info = encryption.Decrypt(ed.encryptedData)
                ai = DirectCast(Json.JsonConvert.DeserializeObject(info, GetType(AccountInfo), _jsonSettings), AccountInfo)
            Catch ex As Exception
                info = ""
                ai = New AccountInfo
            End Try
            Return ai
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Serializes the whole _accounts list in list order and overwrites the file, creating its
    ''' folder first. Always returns True.
    ''' </summary>
    Public Function SaveUserStore() As Boolean
        If _filename IsNot Nothing Then
            Dim data As String = Json.JsonConvert.SerializeObject((_accounts).ToArray(), Json.Formatting.None, _jsonSettings)
            'Create the directory if it doesn't exist
            If Not Directory.Exists(Path.GetDirectoryName(_filename)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(_filename))
            End If
            IO.File.WriteAllText(_filename, data)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Must run before the other members. It sets the JSON options, records the path that later
    ''' saves use, and fills both collections from the file if it exists.
    ''' </summary>
    Public Sub LoadUserStore(ByVal filename As String)
        _jsonSettings.NullValueHandling = Json.NullValueHandling.Ignore
        _jsonSettings.DefaultValueHandling = Json.DefaultValueHandling.Ignore
        _jsonSettings.Converters.Add(_jsonDateConverter)

        _filename = filename
        If IO.File.Exists(filename) Then
            Dim data As String = IO.File.ReadAllText(filename)
            ' This replaces _accounts, but _lookup is not cleared, so earlier lookup entries stay.
            _accounts = DirectCast(Json.JsonConvert.DeserializeObject(data, GetType(List(Of AccountData)), _jsonSettings), List(Of AccountData))
            For Each ed As AccountData In _accounts
                ed.accountName = LCase(ed.accountName)
                ' Names are lowercased first. If two records differ only in case, the later one
                ' wins in the lookup, but both stay in _accounts and are saved.
                If _lookup.ContainsKey(ed.accountName) Then _lookup.Remove(ed.accountName)
                _lookup.Add(ed.accountName, ed)
            Next
        End If
    End Sub


    'Internal private classes that describe how a user's data is stored on the hard drive
    Private _lookup As New SortedList(Of String, AccountData)
    ''' <summary>
    ''' Holds the persisted records. _lookup maps lowercase names to these same objects for lookups.
    ''' </summary>
    Private _accounts As New List(Of AccountData)
    ''' <summary>
    ''' One on-disk record: the name, the offline password and the encrypted account info.
    ''' </summary>
    Private Class AccountData
        Public Property accountName As String
        Public Property offlinePassword As String
        Public Property encryptedData As String
    End Class
    Friend Class AccountInfo
        Public [lorvoniaId] As String
        Public [firstName] As String
        Public [lastName] As String
        Public [userId] As String
        Public [lastSignInDate] As String
        Public [encryptionKey] As String
        Public [initializationVector] As String
        Public [licenses] As List(Of License)
        Public [lmsInfo] As List(Of LmsInfo)
        Public [marketType] As String
        Public [organizationId] As String
        Public [organizationName] As String
        Public [role] As String
        Public [defaultEncryption] As EncryptionKeySet

    End Class

End Module
