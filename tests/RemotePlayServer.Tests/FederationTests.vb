Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' Federation through the real FederationManager and Http against the FederationPeer stand-in.
Public Class FederationFixture
    Inherits PostServer
    ''' <summary>
    ''' A port number freed just before use. The peer binds it straight away.
    ''' </summary>
    Public ReadOnly PeerPort As Integer = FreePort()
    ''' <summary>
    ''' The peer serves the "data" directory that sits beside its own assembly.
    ''' </summary>
    Public ReadOnly PeerDir As String = Path.Combine(Path.GetDirectoryName(GetType(FederationPeer.Peer).Assembly.Location), "data")
    ''' <summary>
    ''' This field is not read-only, so a test can replace the peer with a restarted one on the same
    ''' port.
    ''' </summary>
    Public Peer As FederationPeer.Peer = FederationPeer.Peer.Start(PeerPort, PeerDir)
    ''' <summary>
    ''' This is the same manager the HTTP endpoints use, so servers added here appear in the
    ''' responses the tests read.
    ''' </summary>
    Public ReadOnly Manager As FederationManager = Http.federationManager
    Private ReadOnly _advd As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Loopback, New List(Of CCUtilities.TCP_Client))

    Public Sub New()
        Http.advd = _advd
    End Sub

    Public Function AddPeer(secret As String) As FederatedServer
        ' The secret is part of the name, which keeps peers with different secrets apart. They all
        ' share the client id "peer-client".
        Dim server As New FederatedServer With {.Name = "Peer " & secret, .Url = "http://127.0.0.1:" & PeerPort, .ClientId = "peer-client", .Secret = secret}
        Manager.AddServer(server)
        Return server
    End Function

    ''' <summary>A request with the admin's session: the status and the body.</summary>
    Public Overloads Function Send(method As String, path As String) As Tuple(Of Integer, String)
        Dim answer = Send(method, path, session:=AdminSession)
        Return Tuple.Create(answer.Status, answer.Body)
    End Function

    Public Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ' Binding port 0 lets the system pick a free port. The listener is stopped so the caller
        ' can bind it.
        FreePort = DirectCast(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Overrides Sub Dispose()
        ' The peer is stopped and the advertisement client disposed before the base class cleans
        ' up.
        Peer.Stop()
        _advd.Dispose()
        MyBase.Dispose()
    End Sub
End Class

Public Class FederationTests
    Implements IClassFixture(Of FederationFixture), IDisposable
    Private ReadOnly F As FederationFixture

    ''' <summary>
    ''' The fixture is shared by every test in the class, so one peer and one settings file serve
    ''' them all.
    ''' </summary>
    Public Sub New(fixture As FederationFixture)
        F = fixture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList takes a copy first, because RemoveServer changes federatedServers. The copy lets
        ' the next test start with no servers.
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
        ' Each peer serves two devices, so both peers give four remote devices. That includes the
        ' peer whose URL ends in "/".
        Assert.Equal(4, JObject.Parse(F.Send("GET", "/getsources").Item2)("devices").Count(Function(d) CBool(d("isRemote"))))
        stopping.Stop()
        Dim devices = JObject.Parse(F.Send("GET", "/getsources").Item2)("devices")
        Dim remote = devices.Where(Function(d) CBool(d("isRemote"))).ToList()
        ' Once the second peer is stopped, only the first peer's two devices are left, in the
        ' peer's order.
        Assert.Equal({"Peer Studio A", "Peer Playout"}, remote.Select(Function(d) CStr(d("name"))))
        Assert.All(remote, Sub(d) Assert.Equal(server._guid, CStr(d("serverGuid"))))
        Dim lists = JArray.Parse(F.Send("GET", "/customlists").Item2)
        Assert.Equal({"Peer News", "Peer Sport"}, lists.Where(Function(l) CBool(l("isRemote"))).Select(Function(l) CStr(l("ListName"))))
        Dim status = JArray.Parse(F.Send("GET", "/api/federation/servers").Item2).Single(Function(s) CStr(s("guid")) = stopped._guid)
        ' The stopped peer is still listed, but as offline.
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
        ' The wrong secret is refused at the peer's token request with the error invalid_client.
        Assert.Contains("invalid_client", CStr(refused("error")))
        Dim statuses = JArray.Parse(F.Send("GET", "/api/federation/servers").Item2)
        Dim goodStatus = statuses.Single(Function(s) CStr(s("guid")) = good._guid)
        Assert.True(CBool(goodStatus("isOnline")))
        Assert.True(CBool(goodStatus("hasCachedSources")))
        Dim badStatus = statuses.Single(Function(s) CStr(s("guid")) = bad._guid)
        Assert.False(CBool(badStatus("isOnline")))
        ' The failed test leaves Unauthorized as the server's last error.
        Assert.Contains("Unauthorized", CStr(badStatus("lastError")))
    End Sub

    <Fact>
    Public Sub PerServerSourcesDevicesAndTokenAnswerByGuid()
        Dim server = F.AddPeer("peer-secret")
        Dim sources = JObject.Parse(F.Send("GET", "/api/federation/servers/" & server._guid & "/sources").Item2)
        Assert.True(CBool(sources("isOnline")))
        ' The three sources are spread across the peer's devices.
        Assert.Equal(3, sources("devices").SelectMany(Function(d) d("sources")).Count())
        Dim devices = JObject.Parse(F.Send("GET", "/api/federation/servers/" & server._guid & "/devices").Item2)
        ' Each device entry carries only a name and an ip, in that order.
        Assert.Equal({"name", "ip"}, DirectCast(devices("devices")(0), JObject).Properties().Select(Function(p) p.Name))
        Dim token = JObject.Parse(F.Send("GET", "/api/federation/token?server=" & server._guid).Item2)
        Assert.Matches("^[0-9a-f]+ [A-Za-z0-9]{20} [0-9a-f]{40}$", CStr(token("token")))
        Assert.Equal(server.Url, CStr(token("url")))
    End Sub

    <Fact>
    Public Sub TokenRejectedByRestartedPeerIsRenewedOnce()
        Dim server = F.AddPeer("peer-secret")
        ' A successful test gets and stores an access token, which is recorded below.
        Assert.True(CBool(F.Manager.TestServerAsync(server._guid).Result("success")))
        Dim before = F.Settings.federatedServers.Single().AccessToken
        F.Peer.Stop()
        ' The restarted peer no longer knows the stored token.
        F.Peer = FederationPeer.Peer.Start(F.PeerPort, F.PeerDir)
        Dim sources = JObject.Parse(F.Send("GET", "/api/federation/servers/" & server._guid & "/sources").Item2)
        Assert.Equal(2, sources("devices").Count())
        ' The request still answers, and the stored token has changed, so the rejected token was
        ' renewed.
        Assert.NotEqual(before, F.Settings.federatedServers.Single().AccessToken)
    End Sub

    <Fact>
    Public Sub DeleteRemovesServerFromStatusesAndSettingsXml()
        Dim server = F.AddPeer("peer-secret")
        ' Reading the settings file straight after AddServer shows the new server was written to
        ' disk at once.
        Dim loaded = RemotePlayService.ReadSettings(F.SettingsFile).federatedServers.Single(Function(s) s.Server._guid = server._guid).Server
        Assert.Equal({server.Url, server.ClientId, server.Secret}, {loaded.Url, loaded.ClientId, loaded.Secret})
        Assert.Equal(200, F.Send("DELETE", "/api/federation/servers?guid=" & server._guid).Item1)
        Assert.DoesNotContain(server._guid, File.ReadAllText(F.SettingsFile))
        ' The list is empty because Dispose removed the other tests' servers and this test deleted
        ' its own.
        Assert.Equal("[]", F.Send("GET", "/api/federation/servers").Item2)
        Assert.DoesNotContain("Peer Studio A", F.Send("GET", "/getsources").Item2)
    End Sub
End Class
