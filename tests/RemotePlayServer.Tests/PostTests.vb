Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq
Imports RemotePlayServer.DordaTro.RemotePlay
Imports Xunit

''' <summary>
''' The real Http on a free loopback port, with a temp LiteDB database and a Settings.xml in the program
''' folder; an admin "admin"/"pw" and a user "bob"/"bobpw" are stored, each with a session.
''' </summary>
Public Class PostServer
    Implements IDisposable
    Public Http As Http
    Public Port As Integer
    Public Db As LiteDB.LiteDatabase
    Public Settings As New RemoteServerSettings
    ''' <summary>
    ''' The folder holding the server assembly. Settings.xml and every file the server writes during
    ''' the tests (email settings, certificates, firmware) live here.
    ''' </summary>
    Public Folder As String = Path.GetDirectoryName(GetType(Http).Assembly.Location)
    Public AdminSession As String, UserSession As String
    Public Events As New List(Of String)
    ''' <summary>
    ''' GetTempFileName creates an empty file, which LiteDB then opens as its database. Dispose
    ''' deletes it.
    ''' </summary>
    Private ReadOnly dbFile As String = Path.GetTempFileName
    Public ReadOnly SettingsFile As String = Path.Combine(Folder, "Settings.xml")
    Private ReadOnly settingsKept As String = File.ReadAllText(SettingsFile)

    Sub New()
        ' Binding to port 0 lets the OS pick a free port. The listener is stopped at once so that
        ' Http can bind the same port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        ' A minimal Settings.xml with the chosen port and SSL off, which tests later edit through
        ' /serversettings and read back with XPath.
        File.WriteAllText(SettingsFile, "<configuration><globalSettings><webPort>" & Port &
            "</webPort><siteName>test</siteName><useSSL>False</useSSL><sslCertPath></sslCertPath><sslCertPass></sslCertPass></globalSettings></configuration>")
        Settings.logger = log4net.LogManager.GetLogger("PostTests")
        Settings.webservport = Port : Settings.site = "test" : Settings.axiabind = "127.0.0.1"
        ' RpServer holds shared statics. They are set before Http is built, and StreamTests swaps
        ' RpServer.EPLicence for each of its own tests.
        RpServer.settings = Settings : RpServer.logger = Settings.logger
        RpServer.EPLicence = New Licence()
        Db = New LiteDB.LiteDatabase(dbFile) : Settings.db = Db
        Http = New Http(New List(Of CCUtilities.TCP_Client), "test", Db, Settings, Nothing, New Dictionary(Of String, AxiaDeviceManagementPattern), False)
        Http.logger = Settings.logger
        Http.backupserver = New deviceBackup(False, Nothing, 3, Db)
        Http.federationManager = New FederationManager(Settings, Settings.logger)
        ' Each handler turns a raised event into a string, so tests can compare the whole
        ' sequence. The list is shared by every test, which is why tests clear it first.
        AddHandler Http.ReloadWebService, Sub() Events.Add("reload")
        AddHandler Http.requestDeviceUpdate, Sub(ip, kind, payload, t) Events.Add($"update {ip} {kind} {payload}")
        AddHandler Http.requestDeviceDownload, Sub(ip, t) Events.Add("download " & ip)
        AddHandler Http.runDeviceUpdate, Sub(ip) Events.Add("run " & ip)
        AddUser("admin", "pw", True)
        AddUser("bob", "bobpw", False)
        ' Sessions are inserted straight into the cookies collection, so no login request is
        ' needed to get AdminSession and UserSession.
        AdminSession = Session("admin")
        UserSession = Session("bob")
    End Sub

    Sub AddUser(name As String, password As String, admin As Boolean, Optional adUser As Boolean = False)
        ' Passwords go through PasswordHash.Encode. Tests read them back with PasswordHash.Decode
        ' to check exactly what was stored.
        Db.GetCollection(Of rpuser)("users").Insert(New rpuser With {.Username = name, .Password = PasswordHash.Encode(password), .isAdmin = admin, .adUser = adUser})
    End Sub

    ''' <summary>A stored session for the user, as a login makes it.</summary>
    Function Session(name As String) As String
        ' Each call makes a new id, so one user can hold several live sessions, as the login and
        ' user-change tests need.
        Dim sid = Guid.NewGuid.ToString
        ' The expiry is one day ahead in UTC, written in a fixed invariant-culture format so it
        ' does not depend on the machine's locale.
        Db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = name, .SessionID = sid, .Expirey = Date.UtcNow.AddDays(1).ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)})
        Return sid
    End Function

    Public Class Answer
        Public Status As Integer, Body As String, SetCookie As String
        Function Json() As JToken
            Return JToken.Parse(Body)
        End Function
    End Class

    ''' <summary>
    ''' Builds one request per call. A session becomes a JSESSIONID cookie, auth fills the
    ''' Authorization header, and only POST sends a body.
    ''' </summary>
    Function Send(method As String, path As String, Optional body As Object = Nothing, Optional session As String = Nothing,
                  Optional contentType As String = "application/json", Optional auth As String = Nothing) As Answer
        Dim req = CType(WebRequest.Create($"http://127.0.0.1:{Port}{path}"), HttpWebRequest)
        req.Method = method
        ' Without keep-alive, each request opens a fresh connection, so no test reuses a socket
        ' left open by another.
        req.KeepAlive = False
        If session IsNot Nothing Then req.Headers.Add("Cookie", "JSESSIONID=" & session)
        If auth IsNot Nothing Then req.Headers.Add("Authorization", auth)
        If method = "POST" Then
            ' Byte arrays go out unchanged, as with certificates and firmware. Anything else is
            ' sent as the UTF-8 of its ToString, so a JObject goes as its JSON, and Nothing goes
            ' as an empty body.
            Dim bytes = If(TypeOf body Is Byte(), DirectCast(body, Byte()), Text.Encoding.UTF8.GetBytes(If(body, "").ToString))
            req.ContentType = contentType
            req.ContentLength = bytes.Length
            Using s = req.GetRequestStream : s.Write(bytes, 0, bytes.Length) : End Using
        End If
        Dim res As HttpWebResponse
        ' A non-2xx status throws a WebException that still carries the response. Catching it lets
        ' tests assert on 400, 401 and 404 like any other answer. A failure with no response at
        ' all still throws.
        Try
            res = CType(req.GetResponse, HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = CType(ex.Response, HttpWebResponse)
        End Try
        Using r As New StreamReader(res.GetResponseStream)
            ' StatusCode converts to its number, and SetCookie is Nothing when the server sets no
            ' cookie.
            Return New Answer With {.Status = res.StatusCode, .Body = r.ReadToEnd, .SetCookie = res.Headers("Set-Cookie")}
        End Using
    End Function

    Function Post(path As String, body As Object, Optional session As String = Nothing) As Answer
        Return Send("POST", path, body, session)
    End Function

    ''' <summary>
    ''' Undoes what the fixture and the tests changed: the server is stopped, the temp database
    ''' deleted, Settings.xml restored, and the files written by the certificate, email and firmware
    ''' tests removed.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Http.Stop()
        Db.Dispose()
        File.Delete(dbFile)
        File.WriteAllText(SettingsFile, settingsKept)
        For Each made In {"EmailSettings.json", "site.pfx", "firmware/xnode.bin"}
            File.Delete(Path.Combine(Folder, made))
        Next
    End Sub
End Class

''' <summary>
''' xUnit builds one PostServer for all tests in this class and disposes it after the last one, so
''' users, sessions and settings carry over between tests.
''' </summary>
Public Class PostTests
    Implements IClassFixture(Of PostServer)
    Private ReadOnly s As PostServer

    Sub New(server As PostServer)
        s = server
    End Sub

    <Fact>
    Public Sub LoginGuestLoginAndLogout()
        ' Posts a body already URL-encoded, as a browser's login form would send it.
        Dim form = Function(body As String) s.Send("POST", "/login.html", body, contentType:="application/x-www-form-urlencoded")
        Dim log As New log4net.Appender.MemoryAppender
        ' A memory appender records every log event from here on, so the end of the test can
        ' search the log for session ids.
        log4net.Config.BasicConfigurator.Configure(log)
        ' The login ends the user's live sessions, here two.
        Dim older = s.Session("admin")
        ' A successful login answers 200 with the logged-in page, identified by its logout
        ' element, and a Set-Cookie header.
        Dim ok = form("member_name=admin&member_password=pw&remember=on")
        Assert.Equal(200, ok.Status)
        Assert.Contains("id=""logout""", ok.Body)
        ' The session id is the JSESSIONID value before the first ";" of the Set-Cookie header.
        Dim sid = ok.SetCookie.Split(";"c)(0).Replace("JSESSIONID=", "")
        Assert.Equal("admin", Utils.getTokenBySessionID(s.Db, sid).Username)
        ' The session made just before the login is now marked expired; the logout below removes
        ' its token entirely instead.
        Assert.True(Utils.getTokenBySessionID(s.Db, older).IsExpired)
        ' The browser encodes a password's "&" and "=" as %26 and %3D, and a space as "+".
        s.AddUser("eve", "p&q= r", False)
        ' %26, %3D and + must decode to "&", "=" and a space for the stored password p&q= r to
        ' match.
        Assert.Contains("id=""logout""", form("member_name=eve&member_password=p%26q%3D+r").Body)
        ' The three error texts separate a wrong password, a missing field, and an unknown user.
        Assert.Contains("Error Wrong Password", form("member_name=admin&member_password=nope").Body)
        Assert.Contains("Error in Form", form("member_name=admin").Body)
        Assert.Contains("Error in Username or Password", form("member_name=nobody&member_password=x").Body)
        ' A directory user: no directory here (WMI throws under Mono), so the login form shows the error.
        s.AddUser("dirk", "", False, adUser:=True)
        ' The form name carries a domain prefix, while the stored user is plain "dirk" with the
        ' directory flag set.
        Dim ad = form("member_name=CORP\dirk&member_password=x")
        Assert.Equal(200, ad.Status)
        Assert.Contains("frmLogin", ad.Body)
        ' A failed directory login sets no cookie, although the status is 200.
        Assert.Null(ad.SetCookie)

        Dim guest = s.Post("/guestlogin", "")
        Assert.Contains("id=""logout""", guest.Body)
        ' A guest session gets the logged-in page but without the settings menu.
        Assert.DoesNotContain("menu_settings", guest.Body)
        Assert.NotNull(guest.SetCookie)
        ' The flag is turned back on straight after, because the shared settings object is seen by
        ' later tests.
        s.Settings.allowGuestLogin = False
        Assert.Contains("Guest Login Disabled", s.Post("/guestlogin", "").Body)
        s.Settings.allowGuestLogin = True

        Dim out = s.Post("/logout", "", sid)
        Assert.Contains("frmLogin", out.Body)
        ' After logout the token is gone from the database, not merely marked expired.
        Assert.Null(Utils.getTokenBySessionID(s.Db, sid))
        ' No session id reaches the log.
        log4net.LogManager.ResetConfiguration()
        ' Every captured event is searched, so neither the new session id nor the expired one may
        ' appear in any log message.
        Assert.DoesNotContain(log.GetEvents, Function(e) e.RenderedMessage.Contains(sid) OrElse e.RenderedMessage.Contains(older))
    End Sub

    <Fact>
    Public Sub RefusesWithoutLoginOrAdmin()
        ' The federation route needs an admin: a plain user's session gets 401, the same as having
        ' no session at all.
        Assert.Equal(401, s.Post("/api/federation/servers", "{}", s.UserSession).Status)
        Assert.Equal(401, s.Post("/getuserpresets", "[]").Status)
        Assert.Equal(401, s.Post("/api/setmetadata", "{}").Status)
        ' Basic credentials are checked in full. A wrong password and the right one in different
        ' case both get 401, and only the exact bob:bobpw gets 200.
        Assert.Equal(401, s.Send("POST", "/api/setmetadata", "{}", auth:="Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("bob:wrong"))).Status)
        Assert.Equal(401, s.Send("POST", "/api/setmetadata", "{}", auth:="Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("bob:BOBPW"))).Status)
        Assert.Equal(200, s.Send("POST", "/api/setmetadata", "{}", auth:="Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("bob:bobpw"))).Status)
        ' An unknown route answers 404 even to an admin.
        Assert.Equal(404, s.Post("/nosuchroute", "{}", s.AdminSession).Status)
    End Sub

    <Fact>
    Public Sub UsersAddChangeDelete()
        Dim added = s.Post("/users", "{""action"":""add"",""Username"":""carol"",""Password"":""c1"",""localSources"":true}", s.AdminSession)
        Assert.Equal(200, added.Status)
        ' The add answer returns the new record's Id, used below to find it in the database.
        Dim id = added.Json()("Id").Value(Of Integer)
        Dim carol = s.Db.GetCollection(Of rpuser)("users").FindById(id)
        Assert.Equal("c1", PasswordHash.Decode(carol.Password))
        Assert.True(carol.localSources)
        Assert.Contains("""carol""", s.Send("GET", "/users", session:=s.AdminSession).Body)

        ' A change keeps an unsent password and ends the user's sessions (all of them).
        Dim sessions = {s.Session("carol"), s.Session("carol")}
        ' An empty Password in an update leaves the stored password as it was, while isAdmin is
        ' changed.
        Assert.Equal(200, s.Post("/users", "{""action"":""update"",""Id"":" & id & ",""isAdmin"":true,""Password"":""""}", s.AdminSession).Status)
        carol = s.Db.GetCollection(Of rpuser)("users").FindById(id)
        Assert.True(carol.isAdmin)
        Assert.Equal("c1", PasswordHash.Decode(carol.Password))
        ' Both of carol's sessions are removed by that single change.
        Assert.All(sessions, Sub(sid) Assert.Null(Utils.getTokenBySessionID(s.Db, sid)))

        ' A user without a Username is refused with 400, and so is a body that is not JSON.
        Assert.Equal(400, s.Post("/users", "{""action"":""add"",""Password"":""x""}", s.AdminSession).Status)
        Assert.Equal(400, s.Post("/users", "not json", s.AdminSession).Status)
        Assert.Equal(200, s.Post("/users", "{""action"":""delete"",""Id"":" & id & "}", s.AdminSession).Status)
        ' Deleting the same Id a second time gives 404 because the record is already gone.
        Assert.Equal(404, s.Post("/users", "{""action"":""delete"",""Id"":" & id & "}", s.AdminSession).Status)
    End Sub

    <Fact>
    Public Sub CustomListsAndPresets()
        Dim bob = s.Db.GetCollection(Of rpuser)("users").FindOne(Function(x) x.Username.Equals("bob"))
        ' AllowedUsers holds user _guid values, not names. The JObject body goes out as its JSON
        ' text through Send.
        Dim added = s.Post("/customlists", New JObject From {{"action", "add"}, {"ListName", "Bob only"}, {"TreeList", "239.192.0.1"}, {"AllowedUsers", New JArray(bob._guid)}}, s.AdminSession)
        Dim id = added.Json()("Id").Value(Of Integer)
        Dim lists = s.Send("GET", "/customlists", session:=s.UserSession).Json()
        Assert.Equal(bob._guid, lists.Single(Function(x) x("Id").Value(Of Integer) = id)("AllowedUsers")(0).ToString)
        ' A single list is addressed by its _guid in the query, not by its numeric Id.
        Dim url = "/customlists?list=" & s.Db.GetCollection(Of RPList)("customlists").FindById(id)._guid
        Assert.Contains("Bob only", s.Send("GET", url, session:=s.UserSession).Body)
        ' A user not in AllowedUsers, and a request with no session, get the login page instead.
        s.AddUser("eve", "evepw", False)
        ' Nothing here means no Cookie header at all.
        For Each other In {s.Session("eve"), Nothing}
            Assert.Contains("frmLogin", s.Send("GET", url, session:=other).Body)
        Next
        ' These statuses are not checked; the update and the delete are verified in the database
        ' instead.
        s.Post("/customlists", "{""action"":""update"",""Id"":" & id & ",""ListName"":""Renamed""}", s.AdminSession)
        Assert.Equal("Renamed", s.Db.GetCollection(Of RPList)("customlists").FindById(id).ListName)
        s.Post("/customlists", "{""action"":""delete"",""Id"":" & id & "}", s.AdminSession)
        Assert.Null(s.Db.GetCollection(Of RPList)("customlists").FindById(id))

        ' A JSON array of presets is stored and returned byte for byte, while an object in its
        ' place is refused with 400.
        Assert.Equal(200, s.Post("/getuserpresets", "[{""src"":""239.192.0.1""}]", s.UserSession).Status)
        Assert.Equal("[{""src"":""239.192.0.1""}]", s.Send("GET", "/getuserpresets", session:=s.UserSession).Body)
        Assert.Equal(400, s.Post("/getuserpresets", "{}", s.UserSession).Status)
    End Sub

    <Fact>
    Public Sub ServerSettingsAndEmail()
        s.Events.Clear()
        ' The email settings carry an invalid mailTo, which is still accepted here. The format is
        ' only rejected when a test email is sent.
        Dim answer = s.Post("/serversettings", "{""sitename"":""Studio 2"",""purgeLogs"":7,""allowGuestLogin"":false,""emailSettings"":{""Server"":{""server"":""127.0.0.1"",""mailTo"":""not an address""},""emailGroups"":[]}}", s.AdminSession)
        Assert.Equal(200, answer.Status)
        Dim xml As New Xml.XmlDocument
        xml.Load(Path.Combine(s.Folder, "Settings.xml"))
        Assert.Equal("Studio 2", xml.SelectSingleNode("/configuration/globalSettings/siteName").InnerText)
        ' Both values are written to Settings.xml; the in-memory settings change too.
        Assert.Equal("7", xml.SelectSingleNode("/configuration/globalSettings/purgeLogs").InnerText)
        Assert.Equal("Studio 2", s.Settings.site)
        ' Saving these settings raises none of the recorded events, so no reload is asked for.
        Assert.Empty(s.Events)
        Assert.Equal("not an address", RpServer.mailsettings.Server.mailTo)
        Assert.Contains("not an address", File.ReadAllText(Path.Combine(s.Folder, "EmailSettings.json")))
        Assert.Contains("Invalid email format", s.Post("/testemail", "", s.AdminSession).Body)
        ' With auth on, the logged SMTP exchange shows the credentials masked.
        Dim port = FederationFixture.FreePort()
        ' A Python aiosmtpd server on a free port accepts any login without TLS. It prints one
        ' line once it is listening and then lives for 60 s.
        Dim smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-c ""import time; from aiosmtpd.controller import Controller; from aiosmtpd.handlers import Sink; from aiosmtpd.smtp import AuthResult; " &
            $"Controller(Sink(), '127.0.0.1', {port}, authenticator=lambda *a: AuthResult(success=True), auth_require_tls=False).start(); print(1, flush=True); time.sleep(60)""") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim kept = RpServer.mailsettings, log As New log4net.Appender.MemoryAppender
        log4net.Config.BasicConfigurator.Configure(log)
        Try
            ' Blocks until that line arrives, so the test email is not sent before the SMTP server
            ' is up.
            smtp.StandardOutput.ReadLine()
            ' The email settings are replaced with auth turned on. The earlier ones are kept aside
            ' and restored in Finally.
            RpServer.mailsettings = New EmailSettings With {.Server = New EmailServerSettings With {.server = "127.0.0.1", .port = CStr(port),
                .auth = True, .user = "mailer", .pass = "mail-secret", .mailFrom = "rp@example.test", .mailTo = "admin@example.test"}}
            Assert.Equal("Email Sent Successfully", s.Post("/testemail", "", s.AdminSession).Body)
            Dim logged = String.Join(vbLf, log.GetEvents().Select(Function(e) e.RenderedMessage))
            ' The AUTH PLAIN line is logged with its credential part replaced by asterisks.
            Assert.Contains("AUTH PLAIN ********", logged)
        Finally
            log4net.LogManager.ResetConfiguration()
            RpServer.mailsettings = kept
            smtp.Kill()
        End Try
        ' Undoes the guest-login change made by the settings post at the start of this test.
        s.Post("/serversettings", "{""allowGuestLogin"":true}", s.AdminSession)
    End Sub

    <Fact>
    Public Sub CertificateUploadAndActivate()
        Dim pfx = MakePfx("pfxpw")
        ' A PFX that cannot be opened with the given password is refused with 400.
        Assert.Equal(400, s.Send("POST", "/getcerts?name=site.pfx&password=wrong", pfx, s.AdminSession, "application/octet-stream").Status)
        Dim up = s.Send("POST", "/getcerts?name=site.pfx&password=pfxpw", pfx, s.AdminSession, "application/octet-stream")
        Assert.Equal(200, up.Status)
        ' CommonName is read from the uploaded certificate's subject, here CN=127.0.0.1.
        Assert.Equal("127.0.0.1", up.Json()("CommonName").ToString)
        Assert.True(File.Exists(Path.Combine(s.Folder, "site.pfx")))
        s.Events.Clear()
        Assert.Equal(200, s.Post("/getcerts?activate=" & up.Json()("Id").ToString, "", s.AdminSession).Status)
        ' The reload is raised once the answer has gone out.
        Threading.SpinWait.SpinUntil(Function() s.Events.Count > 0, 5000)
        ' After activation, exactly one event has been raised, and it is a reload.
        Assert.Equal({"reload"}, s.Events.ToArray)
        Assert.NotNull(Utils.TryLoadCert(s.Settings))
        Assert.True(s.Db.GetCollection(Of sslcertificates)("sslcertificates").FindAll.Single(Function(c) c.isActive).Filename = "site.pfx")
        ' Turns SSL off again and saves, so later tests and the restored Settings.xml are not left
        ' pointing at the uploaded certificate.
        s.Settings.usessl = False : s.Settings.sslcertpath = "" : s.Http.SaveSettings()
    End Sub

    ''' <summary>
    ''' Returns a self-signed RSA 2048 certificate whose issuer and subject are both CN=127.0.0.1.
    ''' It is valid from a day ago for a year, signed with SHA-256, and saved with its key as a
    ''' PKCS#12 store under alias "k", protected by the given password.
    ''' </summary>
    Private Shared Function MakePfx(password As String) As Byte()
        Dim gen As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        gen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 2048))
        Dim kp = gen.GenerateKeyPair()
        Dim cg As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        Dim cn As New Org.BouncyCastle.Asn1.X509.X509Name("CN=127.0.0.1")
        ' Using the current tick count gives each generated certificate a different serial number.
        cg.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(Date.UtcNow.Ticks))
        cg.SetIssuerDN(cn) : cg.SetSubjectDN(cn)
        cg.SetNotBefore(Date.UtcNow.AddDays(-1)) : cg.SetNotAfter(Date.UtcNow.AddYears(1))
        cg.SetPublicKey(kp.Public)
        Dim cert = cg.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", kp.Private))
        Dim store = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build()
        store.SetKeyEntry("k", New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(kp.Private), {New Org.BouncyCastle.Pkcs.X509CertificateEntry(cert)})
        Using ms As New MemoryStream()
            store.Save(ms, password.ToCharArray(), New Org.BouncyCastle.Security.SecureRandom())
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub ApiClientTokenOpensApiSources()
        ' Adding a client returns its generated Secret, which is needed for the token request
        ' below.
        Dim client = s.Post("/getapikeys", "{""action"":""add"",""ClientID"":""encoder1"",""Read"":true}", s.AdminSession).Json()
        Dim secret = client("Secret").ToString
        ' The secret is escaped because the form body is URL-encoded.
        Dim form = Function(id As String, sec As String) "grant_type=client_credentials&client_id=" & id & "&client_secret=" & Uri.EscapeDataString(sec)
        Dim token = s.Send("POST", "/oauth/token", form("encoder1", secret), contentType:="application/x-www-form-urlencoded")
        Assert.Equal(200, token.Status)
        ' Tokens are issued with a lifetime of 3600 seconds.
        Assert.Equal(3600, token.Json()("expires_in").Value(Of Integer))
        Dim bearer = "Bearer " & token.Json()("access_token").ToString
        Assert.Equal(200, s.Send("GET", "/api/sources", auth:=bearer).Status)
        Assert.Equal(200, s.Send("GET", "/api/devices", auth:=bearer).Status)
        ' A bearer value that was never issued gets 401.
        Assert.Equal(401, s.Send("GET", "/api/sources", auth:="Bearer nothing").Status)
        ' A read-only client may not write through the API.
        Assert.Equal(401, s.Send("POST", "/api/setmetadata", "{}", auth:=bearer).Status)

        ' A wrong secret gets 401, while a request with no secret at all is malformed and gets
        ' 400.
        Assert.Equal(401, s.Send("POST", "/oauth/token", form("encoder1", "wrong"), contentType:="application/x-www-form-urlencoded").Status)
        Assert.Equal(400, s.Send("POST", "/oauth/token", "grant_type=client_credentials&client_id=encoder1", contentType:="application/x-www-form-urlencoded").Status)
    End Sub

    <Fact>
    Public Sub FederatedServerAddAndChange()
        ' The server is added disabled, and its answer carries the guid that later updates use as
        ' key.
        Dim added = s.Post("/api/federation/servers", "{""name"":""Peer"",""url"":""http://127.0.0.1:1"",""clientId"":""c"",""secret"":""s"",""enabled"":false}", s.AdminSession)
        Dim guid = added.Json()("guid").ToString
        Assert.Contains("""Peer""", s.Send("GET", "/api/federation/servers", session:=s.AdminSession).Body)
        s.Post("/api/federation/servers", "{""guid"":""" & guid & """,""name"":""Peer 2"",""enabled"":false}", s.AdminSession)
        ' The update changes the in-memory list and is also written to Settings.xml under
        ' remoteServers, keyed by guid.
        Assert.Equal("Peer 2", s.Settings.federatedServers.Single(Function(x) x.Server._guid = guid).Server.Name)
        Dim xml As New Xml.XmlDocument
        xml.Load(Path.Combine(s.Folder, "Settings.xml"))
        Assert.Equal("Peer 2", xml.SelectSingleNode("/configuration/remoteServers/server[guid='" & guid & "']/name").InnerText)
        ' An update with an unknown guid gets 404, while an add without a url gets 400.
        Assert.Equal(404, s.Post("/api/federation/servers", "{""guid"":""nope"",""name"":""x""}", s.AdminSession).Status)
        Assert.Equal(400, s.Post("/api/federation/servers", "{""name"":""No url""}", s.AdminSession).Status)
        ' Removes the test's server so other tests do not see it in the shared settings.
        s.Send("DELETE", "/api/federation/servers?guid=" & guid, session:=s.AdminSession)
    End Sub

    <Fact>
    Public Sub DeviceCredentialsFirmwareAndTasks()
        s.Post("/getdevicebackup", "{""action"":""add"",""DeviceIP"":""127.0.0.5"",""DeviceName"":""xnode"",""User"":""user"",""Password"":""devpw""}", s.AdminSession)
        Dim listed = s.Send("GET", "/getdevicebackup", session:=s.AdminSession).Json()(0)
        ' The listing returns the device password as Base64 of the plain text.
        Assert.Equal("devpw", Text.Encoding.UTF8.GetString(Convert.FromBase64String(listed("Password").ToString)))

        Dim fw = Text.Encoding.ASCII.GetBytes("firmware image")
        Assert.Equal(200, s.Send("POST", "/getFirmware?name=xnode.bin", fw, s.AdminSession, "application/octet-stream").Status)
        Assert.Contains("""xnode.bin""", s.Send("GET", "/getFirmware", session:=s.AdminSession).Body)
        ' An upload without a name query is refused with 400.
        Assert.Equal(400, s.Send("POST", "/getFirmware", fw, s.AdminSession, "application/octet-stream").Status)

        s.Events.Clear()
        s.Post("/getdeviceschedules", "{""action"":""update"",""ip"":""127.0.0.5"",""kind"":""firmware"",""payload"":""xnode.bin""}", s.AdminSession)
        s.Post("/getdeviceschedules", "{""action"":""download"",""ip"":""127.0.0.5"",""startTime"":""2030-01-01T10:00:00""}", s.AdminSession)
        s.Post("/getdeviceschedules", "{""action"":""run"",""ip"":""127.0.0.5""}", s.AdminSession)
        ' The three schedule actions raise their events in the same order they were posted.
        Assert.Equal({"update 127.0.0.5 firmware xnode.bin", "download 127.0.0.5", "run 127.0.0.5"}, s.Events)
        ' A kind of "bios" is refused, and so is a run request without an ip.
        Assert.Equal(400, s.Post("/getdeviceschedules", "{""action"":""update"",""ip"":""127.0.0.5"",""kind"":""bios"",""payload"":""x""}", s.AdminSession).Status)
        Assert.Equal(400, s.Post("/getdeviceschedules", "{""action"":""run""}", s.AdminSession).Status)

        ' A plain user's delete leaves the firmware in place, as the next line checks; only the
        ' admin's delete removes it.
        s.Send("DELETE", "/deletefirmware?name=xnode.bin", session:=s.UserSession)
        Assert.Contains("""xnode.bin""", s.Send("GET", "/getFirmware", session:=s.AdminSession).Body)
        s.Send("DELETE", "/deletefirmware?name=xnode.bin", session:=s.AdminSession)
        Assert.DoesNotContain("""xnode.bin""", s.Send("GET", "/getFirmware", session:=s.AdminSession).Body)
    End Sub
End Class
