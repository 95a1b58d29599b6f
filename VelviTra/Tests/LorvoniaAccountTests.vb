Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports Newtonsoft.Json.Linq
Imports VelviTra

''' <summary>
''' The Shared server, account and store path live for the whole class, and LorvoniaAccount state
''' carries between tests, so each test that reads account data calls SignInOnline itself instead of
''' relying on test order.
''' </summary>
<TestClass>
Public Class LorvoniaAccountTests
    Private Shared server As CloudServer.CloudServer
    Private Shared account As CloudServer.CloudServer.Account
    Private Shared storeFile As String

    <ClassInitialize>
    Public Shared Sub StartServices(context As TestContext)
        server = New CloudServer.CloudServer()
        ' The arguments are email, password, first name, last name, organization name and market
        ' type; the first test reads several of these back through LorvoniaAccount.
        account = server.AddAccount("Teacher@Example.org", "s3cret", "Terry", "Teacher", "Example College", "HIGHER_EDUCATION")
        ' This single LMS entry is what LMSInfo.Single() finds, and its integrationVersion of 1 is
        ' the value HighestIntegrationVersion must report.
        account.lmses.Add(JObject.Parse("{id:'lms1', name:'Campus LMS', url:'https://lms.example.org', integrationVersion:1}"))
        account.participantLists.Add(JObject.Parse("{id:'list1', name:'Biology', participants:[{id:'p1', firstName:'Ada', lastName:'Lovelace', email:'ada@example.org'}]}"))
        ' Only s7 is registered as an LMS participant, so the later request for s7 and s8 returns
        ' one student.
        account.lmsParticipants("s7") = JObject.Parse("{id:'s7', firstName:'Alan', lastName:'Turing', email:'alan@example.org'}")
        ' The store sits in a new folder named by a fresh GUID, so a run never finds a users.json
        ' left by an earlier run.
        storeFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "users.json")
    End Sub

    <ClassCleanup>
    Public Shared Sub StopServices()
        server.Dispose()
    End Sub

    ' The session cookies the sign-in page sets for the account
    Private Shared Function SignInCookies(email As String, password As String) As List(Of Cookie)
        ' The login endpoint takes the email and password as a JSON body. A CookieContainer must
        ' be set on the request, or HttpWebResponse.Cookies comes back empty.
        Dim request As HttpWebRequest = WebRequest.Create(server.BaseUrl & "/account/authenticateApi/login")
        request.Method = "POST"
        request.CookieContainer = New CookieContainer()
        Dim body As Byte() = Encoding.UTF8.GetBytes(New JObject From {{"email", email}, {"password", password}}.ToString())
        Using stream = request.GetRequestStream()
            stream.Write(body, 0, body.Length)
        End Using
        Using response As HttpWebResponse = request.GetResponse()
            Return response.Cookies.Cast(Of Cookie).ToList()
        End Using
    End Function

    Private Shared Sub SignInOnline()
        ' The first URL has a trailing slash here but not in the other tests, so both forms are
        ' exercised.
        LorvoniaAccount.Initialize(server.BaseUrl & "/account/", server.BaseUrl & "/account", "test-app", storeFile)
        ' The result is asserted here, so a failed sign-in stops the calling test at this point.
        Assert.AreEqual(LorvoniaAccount.AuthenticationResult.AUTHENTICATED, LorvoniaAccount.LoginWithCookie(SignInCookies("Teacher@Example.org", "s3cret")))
    End Sub

    <TestMethod>
    Public Sub LoginWithCookies_ReadsTheAccount_ItsLmsesAndKeys()
        SignInOnline()
        Assert.AreEqual("Teacher@Example.org", LorvoniaAccount.Email)
        Assert.AreEqual("Terry", LorvoniaAccount.FirstName)
        Assert.AreEqual("Example College", LorvoniaAccount.OrganizationName)
        Assert.AreEqual("HIGHER_EDUCATION", LorvoniaAccount.MarketType)
        Assert.AreEqual("INSTRUCTOR", LorvoniaAccount.Role)
        ' URL reports the second argument given to Initialize.
        Assert.AreEqual(server.BaseUrl & "/account", LorvoniaAccount.URL)
        Assert.AreEqual("Campus LMS", LorvoniaAccount.LMSInfo.Single().name)
        Assert.AreEqual(1L, LorvoniaAccount.HighestIntegrationVersion)
        ' OriginalKey is compared in the "N" GUID form: 32 hex digits with no dashes.
        Assert.AreEqual(Guid.Parse(account.keySets(account.originalKeySet)("key")).ToString("N"), LorvoniaAccount.OriginalKey)
        Assert.AreEqual(Guid.Parse(account.defaultKeySet), LorvoniaAccount.DefaultEncryptionKeySet.id)
        Assert.IsTrue(LorvoniaAccount.AllowOfflineLogin)
        StringAssert.StartsWith(LorvoniaAccount.AuthCookie.Name, "A_T")
    End Sub

    <TestMethod>
    Public Sub LoginWithCookies_ThatTheServerRefuses_ThrowsAccessDenied()
        ' The store path is Nothing because this test needs only the server's refusal, which must
        ' come as an AccessDenied exception and not as a result value.
        LorvoniaAccount.Initialize(server.BaseUrl & "/account", server.BaseUrl & "/account", "test-app", Nothing)
        Assert.ThrowsException(Of LorvoniaAccountException.AccessDenied)(Function() LorvoniaAccount.LoginWithCookie(New List(Of Cookie) From {New Cookie("A_T", "expired")}))
    End Sub

    <TestMethod>
    Public Sub OfflineLogin_UsesTheStoreWrittenOnline_AndRefusesWrongPasswordsAndUnknownAccounts()
        SignInOnline()
        ' The store is written under the offline password. Terminate then ends the online session,
        ' so the next sign-in must come from the store file.
        Assert.IsTrue(LorvoniaAccount.WriteUserDataToStore("offline-pw"))
        Assert.IsTrue(File.Exists(storeFile))
        LorvoniaAccount.Terminate()

        LorvoniaAccount.Initialize(server.BaseUrl & "/account", Nothing, "test-app", storeFile)
        ' The email is given in lower case, yet the test expects the store written for the
        ' mixed-case account to match.
        Assert.AreEqual(LorvoniaAccount.AuthenticationResult.AUTHENTICATED_LOCAL, LorvoniaAccount.LoginOffline("teacher@example.org", "offline-pw"))
        Assert.IsTrue(LorvoniaAccount.IsOfflineLogin)
        Assert.AreEqual("Terry", LorvoniaAccount.FirstName)
        Assert.AreEqual("offline-pw", LorvoniaAccount.OfflinePassword)
        Assert.AreEqual("Campus LMS", LorvoniaAccount.LMSInfo.Single().name, "the LMS list is kept offline too")

        ' A wrong password and an unknown email give different results, so callers can tell the
        ' two cases apart.
        Assert.AreEqual(LorvoniaAccount.AuthenticationResult.STORE_AUTHENTICATION_FAILED, LorvoniaAccount.LoginOffline("teacher@example.org", "wrong"))
        Assert.AreEqual(LorvoniaAccount.AuthenticationResult.NO_STORE_FOUND, LorvoniaAccount.LoginOffline("nobody@example.org", "offline-pw"))
    End Sub

    <TestMethod>
    Public Sub EncryptionKeySet_IsFetchedById()
        SignInOnline()
        Dim other As String = server.AddKeySet(account)
        ' A key set added after sign-in is still found by its id. Guid.Empty returns a set with an
        ' empty id instead of throwing, while an unknown id throws with a NotFound status code.
        Assert.AreEqual(account.keySets(other)("key").ToObject(Of Guid)(), LorvoniaAccount.GetEncryptionKeySet(Guid.Parse(other)).key)
        Assert.AreEqual(Guid.Empty, LorvoniaAccount.GetEncryptionKeySet(Guid.Empty).id)
        Dim missing = Assert.ThrowsException(Of LorvoniaAccountException)(Function() LorvoniaAccount.GetEncryptionKeySet(Guid.NewGuid()))
        Assert.AreEqual(HttpStatusCode.NotFound, missing.StatusCode)
    End Sub

    <TestMethod>
    Public Sub ParticipantLists_AndLmsParticipants_AreRead()
        SignInOnline()
        Dim lists As List(Of ParticipantListInfo) = Nothing
        ' Results come back through the ByRef argument, and the return value only reports success
        ' or failure.
        Assert.AreEqual(LorvoniaAccount.TASResult.SUCCESS, LorvoniaAccount.GetParticipantLists(lists))
        Assert.AreEqual("Biology", lists.Single().name)

        Dim participants As List(Of ParticipantInfo) = Nothing
        Assert.AreEqual(LorvoniaAccount.TASResult.SUCCESS, LorvoniaAccount.GetListParticipants("list1", participants))
        Assert.AreEqual("Lovelace", participants.Single().lastName)
        Dim data As ParticipantListData = Nothing
        Assert.AreEqual(LorvoniaAccount.TASResult.SUCCESS, LorvoniaAccount.GetListParticipantsV2("list1", data))
        Assert.AreEqual("Biology", data.name)
        ' An unknown list id gives UNKNOWN_ERROR and does not throw.
        Assert.AreEqual(LorvoniaAccount.TASResult.UNKNOWN_ERROR, LorvoniaAccount.GetListParticipants("nope", participants))

        Dim students As List(Of ParticipantInfo) = Nothing
        Assert.AreEqual(LorvoniaAccount.TASResult.SUCCESS, LorvoniaAccount.GetLMSParticipants("https://lms.example.org", New List(Of String) From {"s7", "s8"}, students))
        Assert.AreEqual("Turing", students.Single().lastName)
    End Sub

    <TestMethod>
    Public Sub Licences_AnswerFromTheAccountsLicences()
        SignInOnline()
        ' Before its own store is written, the signed-in account holds no Polling licence.
        Assert.IsFalse(LorvoniaAccount.HasLicense("Polling", "SEAT"), "the stand-in grants no licence")
        Assert.AreEqual(0, LorvoniaAccount.SeatCount("Polling", "SEAT"))

        ' A store the test writes itself, holding licences of its own
        Dim info As New UserStore.AccountInfo With {
            .lorvoniaId = "u-9", .firstName = "Lic", .encryptionKey = Guid.NewGuid().ToString("N"), .initializationVector = Guid.NewGuid().ToString("N"),
            .licenses = New List(Of License) From {
                New License With {.id = "a", .product = "Polling", .type = "SEAT", .seats = 5, .expirationDate = #6/30/2027#},
                New License With {.id = "b", .product = "Polling", .type = "SEAT", .seats = 3, .expirationDate = #1/31/2027#},
                New License With {.id = "c", .product = "Polling", .type = "SEAT", .seats = 100, .isExpired = True, .expirationDate = #1/1/2020#},
                New License With {.id = "d", .product = "Grades", .type = "SITE", .seats = 1, .isExpired = True}}}
        ' The store is written under this email and password, so LoginOffline switches the current
        ' account to one that carries these licences.
        UserStore.SetUserStoreInfo("licensed@example.org", "pw", info)
        Assert.AreEqual(LorvoniaAccount.AuthenticationResult.AUTHENTICATED_LOCAL, LorvoniaAccount.LoginOffline("licensed@example.org", "pw"))

        Assert.IsTrue(LorvoniaAccount.HasLicense("Polling", "SEAT"))
        Assert.IsTrue(LorvoniaAccount.HasValidLicense("Polling", "SEAT"))
        ' Licences a and b are unexpired, so 5 + 3 = 8 seats. The 100 seats of c are left out
        ' because c is expired.
        Assert.AreEqual(8, LorvoniaAccount.SeatCount("Polling", "SEAT"), "expired licences bring no seats")
        ' Of a and b, the earlier end date wins. The date of c is ignored because c is expired.
        Assert.AreEqual(#1/31/2027#, LorvoniaAccount.LicenseExpiration("Polling", "SEAT"), "the earliest unexpired end")
        ' The ids of all three Polling SEAT licences are joined in list order, expired c included,
        ' giving "abc".
        Assert.AreEqual("abc", LorvoniaAccount.LicenseCode("Polling", "SEAT"))
        ' HasLicense counts an expired licence, but HasValidLicense and SeatCount do not.
        Assert.IsTrue(LorvoniaAccount.HasLicense("Grades", "SITE"))
        Assert.IsFalse(LorvoniaAccount.HasValidLicense("Grades", "SITE"))
        Assert.AreEqual(0, LorvoniaAccount.SeatCount("Grades", "SITE"))
        ' Polling exists only as SEAT, so a SITE query finds nothing.
        Assert.IsFalse(LorvoniaAccount.HasValidLicense("Polling", "SITE"))
    End Sub

    <TestMethod>
    Public Sub Store_EncryptionRoundTrip_NeedsThePassword()
        ' Two objects built separately from one password must decrypt each other's output, so the
        ' key depends on the password alone.
        Dim sealed As String = Common.GenerateEncryptionFromPassword("pw").Encrypt("account data")
        Assert.AreNotEqual("account data", sealed)
        Assert.AreEqual("account data", Common.GenerateEncryptionFromPassword("pw").Decrypt(sealed))
        Dim opened As String = Nothing
        ' A wrong password may either throw or return other text; both are accepted, and a throw
        ' leaves opened as Nothing.
        Try
            opened = Common.GenerateEncryptionFromPassword("other").Decrypt(sealed)
        Catch ex As Exception
        End Try
        Assert.AreNotEqual("account data", opened)
    End Sub

End Class
