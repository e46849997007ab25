Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>Streaming begins behind the licence check, which each test passes for its own run: the real Http with a tone from the node stand-in.</summary>
Public Class StreamTests
    Implements IClassFixture(Of PostServer), IDisposable
    ''' <summary>
    ''' The licence in force before the test is kept here and put back in Dispose.
    ''' </summary>
    Private ReadOnly s As PostServer
    Private ReadOnly kept As Licence = RpServer.EPLicence
    Private ReadOnly node As New LivewireNode.Node("Tone", 104, IPAddress.Parse("127.0.0.6"), New IPEndPoint(IPAddress.Parse("127.0.0.9"), 4000), New Dictionary(Of Integer, String))
    ''' <summary>
    ''' Messages from every socket opened by Connect land in this one collection.
    ''' </summary>
    Private ReadOnly received As New BlockingCollection(Of WebSocketSharp.MessageEventArgs)

    ''' <summary>
    ''' xUnit makes a new instance for every test, so each test gets a valid licence and each test's
    ''' Dispose restores the previous one.
    ''' </summary>
    Sub New(server As PostServer)
        s = server
        RpServer.EPLicence = New Licence With {.isValid = True}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        node.Close()
        RpServer.EPLicence = kept
    End Sub

    ''' <summary>
    ''' The message handler is attached before Connect, so messages sent during the handshake are
    ''' not lost.
    ''' </summary>
    Private Function Connect(path As String, Optional session As String = Nothing) As WebSocketSharp.WebSocket
        Dim ws As New WebSocketSharp.WebSocket($"ws://127.0.0.1:{s.Port}{path}")
        If session IsNot Nothing Then ws.SetCookie(New WebSocketSharp.Net.Cookie("JSESSIONID", session))
        AddHandler ws.OnMessage, Sub(sender, e) received.Add(e)
        ws.Connect()
        Return ws
    End Function

    ''' <summary>The next message that matches; the ones before it are skipped.</summary>
    Private Function NextMatch(match As Func(Of WebSocketSharp.MessageEventArgs, Boolean)) As WebSocketSharp.MessageEventArgs
        Dim m As WebSocketSharp.MessageEventArgs = Nothing
        Do
            Assert.True(received.TryTake(m, 5000))
        Loop Until match(m)
        Return m
    End Function

    ''' <summary>
    ''' Sends a raw GET over TCP and returns the open stream without reading the response head. The
    ''' bytes read later therefore include the HTTP headers. An empty JSESSIONID is sent when no
    ''' cookie is given.
    ''' </summary>
    Private Shared Function [Get](port As Integer, path As String, Optional cookie As String = "") As NetworkStream
        Dim ns = New TcpClient("127.0.0.1", port).GetStream
        Dim req = Text.Encoding.ASCII.GetBytes($"GET {path} HTTP/1.1{vbCrLf}Host: 127.0.0.1:{port}{vbCrLf}Cookie: JSESSIONID={cookie}{vbCrLf}{vbCrLf}")
        ns.Write(req, 0, req.Length)
        ns.ReadTimeout = 5000
        Return ns
    End Function

    ''' <summary>
    ''' Reads until count bytes have arrived, or returns fewer once the server closes. A read that
    ''' waits past the 5 s timeout throws.
    ''' </summary>
    Private Shared Function Read(ns As NetworkStream, count As Integer) As Byte()
        Dim bytes(count - 1) As Byte, got = 0
        Do While got < count
            Dim n = ns.Read(bytes, got, count - got)
            If n = 0 Then Return bytes.Take(got).ToArray
            got += n
        Loop
        Return bytes
    End Function

    <Fact>
    Public Sub SrcAndApiListenersAreConnectedClientsBitrateFollowsTheGuidAndGoingOrLeavingTheSourceEndsThem()
        ' A list whose AllowedUsers is empty lets the /src requests below in without a session.
        s.Db.GetCollection(Of RPList)("customlists").Insert(New RPList With {.ListName = "Open", .TreeList = "[""239.192.0.11"",""239.192.0.12""]", .AllowedUsers = {}})
        ' The first argument of Tone matches the last octet of the source address the test then
        ' reads; the tones play in the background.
        Task.Run(Sub() node.Tone(11, 10))
        Task.Run(Sub() node.Tone(12, 10))
        ' Sources in a list with nobody ticked stream through /src (MPEG-2 frames at 64 kbit/s).
        Dim a = [Get](s.Port, "/src?src=239.192.0.11&guid=a&bitrate=64"), b = [Get](s.Port, "/src?src=239.192.0.12&guid=b&bitrate=64")
        For Each listener In {a, b}
            ' BitConverter.ToString joins the bytes with dashes, so the frame sync can be found
            ' anywhere in the 4096 bytes.
            Assert.Contains("FF-F3-", BitConverter.ToString(Read(listener, 4096)))
        Next
        ' The token is a session made for the name client1. The authentication reply names that
        ' user.
        Dim api = Connect($"/api/stream?token={s.Session("client1")}&source=239.192.0.1&encoderrate=32000")
        Assert.Equal("Authentication Successful for client1", NextMatch(Function(m) m.IsText).Data)
        ' The bitrate change is addressed by the listener's guid, with no session.
        s.Send("GET", "/bitrate?src=239.192.0.12&bitrate=128&guid=b")
        ' What b got before the change is skipped. 128 kbit/s keeps 48 kHz: MPEG-1 frames, bitrate index 9.
        Do While b.DataAvailable : b.Read(New Byte(4095) {}, 0, 4096) : Loop
        ' The larger read gives room for a frame that reflects the new rate.
        Assert.Contains("FF-FB-9", BitConverter.ToString(Read(b, 16384)))
        Assert.Contains("FF-F3-", BitConverter.ToString(Read(a, 4096)))
        ' Two mp3 listeners and one opus socket are listed: mp3 entries are keyed by guid, the
        ' opus one by user.
        Dim clients = s.Send("GET", "/connectedclients", session:=s.AdminSession).Json()("settings")(0)("clients")
        Assert.Equal({"a mp3 239.192.0.11", "b mp3 239.192.0.12", "client1 opus 239.192.0.1"},
                     clients.Select(Function(c) $"{If(c("type").ToString = "opus", c("user"), c("guid"))} {c("type")} {c("source")}").OrderBy(Function(x) x))
        Assert.All(clients, Sub(c) Assert.Equal("Unknown", c.Value(Of String)("sourcename")))
        api.Close()
        ' A listener that goes, and one whose source is left, are ended.
        a.Close()
        Read([Get](s.Port, "/leavesrc?src=239.192.0.12", s.UserSession), 1)
        ' Both mp3 listeners must leave LameList within 3 s: a because its connection closed, b
        ' because its source was left.
        Assert.True(Threading.SpinWait.SpinUntil(Function() s.Http.LameList.Count = 0, 3000))
        ' Reading to the end proves b's connection was closed. Fewer bytes come back at close, and
        ' a read still open after 5 s would throw instead.
        Read(b, 1 << 20)
    End Sub

    <Fact>
    Public Sub OpusSocketMovesToTheToneOnAMessageAndSendsItAsOpusFrames()
        Task.Run(Sub() node.Tone(8, 4))
        Using ws = Connect($"/opus?token={s.UserSession}&source=239.192.0.9&encoderrate=32000")
            ' The login and licence check come first, then the query's source and rate.
            NextMatch(Function(m) m.Data = "Encoder_Rate=32000")
            ' Moves the socket to the source where the tone plays. Three replies follow in the
            ' order asserted below.
            ws.Send("{""source"":""239.192.0.8"",""audiotype"":1,""encoderrate"":32000}")
            Assert.Equal("Encoder_Updated", NextMatch(Function(m) m.IsText).Data)
            Assert.Equal("Encoder_Rate=32000", NextMatch(Function(m) m.IsText).Data)
            Assert.Equal("Source_Updated", NextMatch(Function(m) m.IsText).Data)
            Dim decoder = Concentus.OpusCodecFactory.CreateDecoder(48000, 2)
            ' 1920 shorts hold one 960-sample frame for each of 2 channels.
            Dim pcm(1919) As Short, peak = 0
            For i = 1 To 25
                ' Every message decodes to 960 samples per channel, 20 ms at 48 kHz, so 25 frames
                ' cover half a second.
                Assert.Equal(960, decoder.Decode(NextMatch(Function(m) m.IsBinary).RawData, pcm, 960, False))
                peak = Math.Max(peak, pcm.Max(Function(x) Math.Abs(CInt(x))))
            Next
            Assert.InRange(peak, 6000, 10000)
            ' Ending the first of two sessions by its guid closes it alone.
            Using ws2 = Connect($"/opus?token={s.UserSession}&source=239.192.0.9&encoderrate=32000")
                Assert.True(Threading.SpinWait.SpinUntil(Function() s.Http.GetWebsocketSessions().Count = 2, 3000))
                ' The session is chosen by its _guid, and only the socket bound to it closes.
                s.Http.ExpireSession(CType(s.Http.GetWebsocketSessions().First, rpsocket)._guid)
                Assert.True(Threading.SpinWait.SpinUntil(Function() ws.ReadyState = WebSocketSharp.WebSocketState.Closed, 3000))
                Assert.Equal(WebSocketSharp.WebSocketState.Open, ws2.ReadyState)
            End Using
        End Using
        ' With no rate in the query the encoder takes its default.
        Using ws = Connect($"/opus?token={s.UserSession}&source=239.192.0.8")
            ' Without an encoderrate in the query, the reported rate is 64000.
            NextMatch(Function(m) m.Data = "Encoder_Rate=64000")
        End Using
    End Sub

    <Fact>
    Public Sub WebsocketServerExpiresOneOfItsSessionsAndStopsEvenWhenItCouldNotBeMade()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        ' The OS picks a free port for the standalone websocket server.
        l.Start() : Dim port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Dim server As New websocket(port, s.Settings)
        server.listen()
        Dim clients = {0, 1}.Select(Function(i) New WebSocketSharp.WebSocket($"ws://127.0.0.1:{port}/?token={s.UserSession}&source=239.192.0.13&encoderrate=32000")).ToArray
        For Each c In clients : c.Connect() : Next
        Assert.True(Threading.SpinWait.SpinUntil(Function() server.GetWebsocketSessions.Count = 2, 3000))
        server.ExpireSession(CType(server.GetWebsocketSessions(0), rpsocket)._guid)
        ' Checked at once after ExpireSession returns: of the two clients, exactly one is still
        ' open.
        Assert.Equal(1, clients.Count(Function(c) c.ReadyState = WebSocketSharp.WebSocketState.Open))
        server.StopListening()
        ' Port 0 can't be listened on: the server isn't made, and stopping it is no error.
        Dim unmade As New websocket(0, s.Settings)
        unmade.listen()
        unmade.StopListening()
    End Sub

    <Fact>
    Public Sub LinearSocketSendsTheToneAsPcm()
        Task.Run(Sub() node.Tone(10, 3))
        ' Here the session goes as a cookie rather than as a token in the query.
        Using ws = Connect("/wav?source=239.192.0.10&encoderrate=32000", s.UserSession)
            NextMatch(Function(m) m.Data = "Source_Updated")
            Dim pcm = NextMatch(Function(m) m.IsBinary).RawData
            ' 960 bytes are 240 frames of 2 channels with 2 bytes per sample.
            Assert.Equal(240 * 4, pcm.Length)
            Dim samples(pcm.Length \ 2 - 1) As Short
            ' BlockCopy copies bytes in the machine's byte order, giving the 16-bit samples as
            ' sent.
            Buffer.BlockCopy(pcm, 0, samples, 0, pcm.Length)
            For i = 0 To samples.Length - 1 Step 2
                ' Each left sample equals the right one, so the tone is the same on both channels.
                Assert.Equal(samples(i), samples(i + 1))
            Next
            Assert.InRange(samples.Max(Function(x) CInt(x)), 8000, 8200)
        End Using
    End Sub
End Class
