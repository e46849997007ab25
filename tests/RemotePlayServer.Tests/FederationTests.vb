Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports RemotePlayServer.DordaTro.RemotePlay
Imports Xunit

' Federation through the real FederationManager and Http against the FederationPeer stand-in.
Public Class FederationFixture
    Implements IDisposable
    Public ReadOnly PeerPort As Integer = FreePort()
    Public ReadOnly WebPort As Integer = FreePort()
    Public ReadOnly Sid As String = Guid.NewGuid.ToString
    Public ReadOnly PeerDir As String = Path.Combine(Path.GetDirectoryName(GetType(FederationPeer.Peer).Assembly.Location), "data")
    Public ReadOnly SettingsXml As String = Path.Combine(RemotePlayServer.My.MyProject.Application.Info.DirectoryPath, "Settings.xml")
    Public Peer As FederationPeer.Peer = FederationPeer.Peer.Start(PeerPort, PeerDir)
    Public Settings As New RemoteServerSettings
    Public Manager As FederationManager
    Public Web As Http
    Private ReadOnly _dbPath As String = Path.GetTempFileName()
    Private ReadOnly _advd As LivewireAdvertismentClient

    Public Sub New()
        Dim logger = log4net.LogManager.GetLogger("federation-tests")
        File.Delete(_dbPath)
        Settings.logger = logger
        Settings.webservport = WebPort
        Settings.db = New LiteDB.LiteDatabase(_dbPath)
        Settings.db.GetCollection(Of rpuser)("users").Insert(New rpuser With {.Username = "fedadmin", .isAdmin = True})
        Settings.db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "fedadmin", .SessionID = Sid,
            .Expirey = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")})
        _advd = New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Loopback, New List(Of CCUtilities.TCP_Client))
        Manager = New FederationManager(Settings, logger)
        Web = New Http(New List(Of CCUtilities.TCP_Client), "test", Settings.db, Settings, Nothing, New Dictionary(Of String, AxiaDeviceManagementPattern), False)
        Web.logger = logger
        Web.advd = _advd
        Web.federationManager = Manager
    End Sub

    Public Function AddPeer(secret As String) As FederatedServer
        Dim server As New FederatedServer With {.Name = "Peer " & secret, .Url = "http://127.0.0.1:" & PeerPort, .ClientId = "peer-client", .Secret = secret}
        Manager.AddServer(server)
        Return server
    End Function

    Public Function Send(method As String, path As String, Optional withCookie As Boolean = True) As Tuple(Of Integer, String)
        Dim req = DirectCast(WebRequest.Create("http://127.0.0.1:" & WebPort & path), HttpWebRequest)
        req.Method = method
        req.KeepAlive = False
        If withCookie Then req.Headers.Add("Cookie", "JSESSIONID=" & Sid)
        Dim res As HttpWebResponse
        Try
            res = DirectCast(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = DirectCast(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(res.GetResponseStream())
            Return Tuple.Create(CInt(res.StatusCode), reader.ReadToEnd())
        End Using
    End Function

    Public Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = DirectCast(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Peer.Stop()
        Web.Stop()
        _advd.Dispose()
        Settings.db.Dispose()
        File.Delete(_dbPath)
    End Sub
End Class

Public Class FederationTests
    Implements IClassFixture(Of FederationFixture), IDisposable
    Private ReadOnly F As FederationFixture

    Public Sub New(fixture As FederationFixture)
        F = fixture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each state In F.Settings.federatedServers.ToList()
            F.Manager.RemoveServer(state.Server._guid)
        Next
    End Sub

    <Fact>
    Public Sub GetsourcesAndCustomlistsCarryPeerEntriesMarkedRemote()
        Dim server = F.AddPeer("peer-secret")
        ' A second peer, added with a trailing "/", answers once and then stops.
        Dim port = FederationFixture.FreePort()
        Dim stopping = FederationPeer.Peer.Start(port, F.PeerDir)
        Dim stopped As New FederatedServer With {.Name = "Stopped", .Url = "http://127.0.0.1:" & port & "/", .ClientId = "peer-client", .Secret = "peer-secret"}
        F.Manager.AddServer(stopped)
        Assert.Equal(4, JObject.Parse(F.Send("GET", "/getsources").Item2)("devices").Count(Function(d) CBool(d("isRemote"))))
        stopping.Stop()
        Dim devices = JObject.Parse(F.Send("GET", "/getsources").Item2)("devices")
        Dim remote = devices.Where(Function(d) CBool(d("isRemote"))).ToList()
        Assert.Equal({"Peer Studio A", "Peer Playout"}, remote.Select(Function(d) CStr(d("name"))))
        Assert.All(remote, Sub(d) Assert.Equal(server._guid, CStr(d("serverGuid"))))
        Dim lists = JArray.Parse(F.Send("GET", "/customlists").Item2)
        Assert.Equal({"Peer News", "Peer Sport"}, lists.Where(Function(l) CBool(l("isRemote"))).Select(Function(l) CStr(l("ListName"))))
        Dim status = JArray.Parse(F.Send("GET", "/api/federation/servers").Item2).Single(Function(s) CStr(s("guid")) = stopped._guid)
        Assert.False(CBool(status("isOnline")))
    End Sub

    <Fact>
    Public Sub TestMarksPeerOnlineAndWrongSecretOffline()
        Dim good = F.AddPeer("peer-secret")
        Dim bad = F.AddPeer("wrong-secret")
        Dim ok = JObject.Parse(F.Send("GET", "/api/federation/test?server=" & good._guid).Item2)
        Assert.True(CBool(ok("success")))
        Assert.True(CBool(ok("sourcesAvailable")))
        Dim refused = JObject.Parse(F.Send("GET", "/api/federation/test?server=" & bad._guid).Item2)
        Assert.False(CBool(refused("success")))
        Assert.Contains("invalid_client", CStr(refused("error")))
        Dim statuses = JArray.Parse(F.Send("GET", "/api/federation/servers").Item2)
        Dim goodStatus = statuses.Single(Function(s) CStr(s("guid")) = good._guid)
        Assert.True(CBool(goodStatus("isOnline")))
        Assert.True(CBool(goodStatus("hasCachedSources")))
        Dim badStatus = statuses.Single(Function(s) CStr(s("guid")) = bad._guid)
        Assert.False(CBool(badStatus("isOnline")))
        Assert.Contains("Unauthorized", CStr(badStatus("lastError")))
    End Sub

    <Fact>
    Public Sub PerServerSourcesDevicesAndTokenAnswerByGuid()
        Dim server = F.AddPeer("peer-secret")
        Dim sources = JObject.Parse(F.Send("GET", "/api/federation/servers/" & server._guid & "/sources").Item2)
        Assert.True(CBool(sources("isOnline")))
        Assert.Equal(3, sources("devices").SelectMany(Function(d) d("sources")).Count())
        Dim devices = JObject.Parse(F.Send("GET", "/api/federation/servers/" & server._guid & "/devices").Item2)
        Assert.Equal({"name", "ip"}, DirectCast(devices("devices")(0), JObject).Properties().Select(Function(p) p.Name))
        Dim token = JObject.Parse(F.Send("GET", "/api/federation/token?server=" & server._guid).Item2)
        Assert.Matches("^[0-9a-f]+ [A-Za-z0-9]{20} [0-9a-f]{40}$", CStr(token("token")))
        Assert.Equal(server.Url, CStr(token("url")))
    End Sub

    <Fact>
    Public Sub TokenRejectedByRestartedPeerIsRenewedOnce()
        Dim server = F.AddPeer("peer-secret")
        Assert.True(CBool(F.Manager.TestServerAsync(server._guid).Result("success")))
        Dim before = F.Settings.federatedServers.Single().AccessToken
        F.Peer.Stop()
        F.Peer = FederationPeer.Peer.Start(F.PeerPort, F.PeerDir)
        Dim sources = JObject.Parse(F.Send("GET", "/api/federation/servers/" & server._guid & "/sources").Item2)
        Assert.Equal(2, sources("devices").Count())
        Assert.NotEqual(before, F.Settings.federatedServers.Single().AccessToken)
    End Sub

    <Fact>
    Public Sub DeleteRemovesServerFromStatusesAndSettingsXml()
        Dim server = F.AddPeer("peer-secret")
        Dim loaded = RemotePlayService.ReadSettings(F.SettingsXml).federatedServers.Single(Function(s) s.Server._guid = server._guid).Server
        Assert.Equal({server.Url, server.ClientId, server.Secret}, {loaded.Url, loaded.ClientId, loaded.Secret})
        Assert.Equal(200, F.Send("DELETE", "/api/federation/servers?guid=" & server._guid).Item1)
        Assert.DoesNotContain(server._guid, File.ReadAllText(F.SettingsXml))
        Assert.Equal("[]", F.Send("GET", "/api/federation/servers").Item2)
        Assert.DoesNotContain("Peer Studio A", F.Send("GET", "/getsources").Item2)
    End Sub
End Class
