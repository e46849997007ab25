Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports NAudio.Lame
Imports NAudio.Wave
Imports RemotePlayServer.DordaTro.RemotePlay
Imports WebSocketSharp.Server
Imports Xunit

''' <summary>Streaming begins behind the licence check: these call the code it guards with a real RTP tone.</summary>
Public Class StreamTests
    Private Shared ReadOnly Loopback As New RemoteServerSettings With {.axiabind = "127.0.0.1"}

    ''' <summary>A 1 kHz tone at half scale as Livewire RTP (5 ms packets of 240 frames, 24-bit big-endian stereo).</summary>
    Private Shared Sub SendTone(group As String, seconds As Double)
        Dim t As New Threading.Thread(
            Sub()
                Using s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, IPAddress.Loopback.GetAddressBytes())
                    Dim pkt(12 + 240 * 6 - 1) As Byte, n = 0
                    pkt(0) = &H80
                    Dim clock = Diagnostics.Stopwatch.StartNew
                    Do While clock.Elapsed.TotalSeconds < seconds
                        For f = 0 To 239
                            Dim v = CInt(Math.Sin(2 * Math.PI * 1000 * (n + f) / 48000) * &H3FFFFF)
                            For b = 0 To 5
                                pkt(12 + f * 6 + b) = CByte((v >> (16 - 8 * (b Mod 3))) And &HFF)
                            Next
                        Next
                        n += 240
                        s.SendTo(pkt, New IPEndPoint(IPAddress.Parse(group), 5004))
                        Threading.Thread.Sleep(5)
                    Loop
                End Using
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Shared Function Connect(url As String, received As BlockingCollection(Of WebSocketSharp.MessageEventArgs)) As WebSocketSharp.WebSocket
        Dim ws As New WebSocketSharp.WebSocket(url)
        AddHandler ws.OnMessage, Sub(s, e) received.Add(e)
        ws.Connect()
        Return ws
    End Function

    Private Shared Function NextText(received As BlockingCollection(Of WebSocketSharp.MessageEventArgs)) As String
        Dim m As WebSocketSharp.MessageEventArgs = Nothing
        Do
            Assert.True(received.TryTake(m, 5000))
        Loop Until m.IsText
        Return m.Data
    End Function

    Private Shared Function NextBinary(received As BlockingCollection(Of WebSocketSharp.MessageEventArgs)) As Byte()
        Dim m As WebSocketSharp.MessageEventArgs = Nothing
        Do
            Assert.True(received.TryTake(m, 5000))
        Loop Until m.IsBinary
        Return m.RawData
    End Function

    ''' <summary>A test server whose GET starts an MP3 writer of source for the listener (guid from the query) in list.</summary>
    Private Shared Function Mp3Server(port As Integer, source As String, list As List(Of LameMP3FileWriter1)) As HttpServer
        Dim srv As New HttpServer(IPAddress.Loopback, port)
        AddHandler srv.OnGet, Sub(s, e)
                                  Dim cookie As New ExtendedCookie With {.sessionid = "s1", .guid = e.Request.QueryString("guid")}
                                  Dim w As New LameMP3FileWriter1(New DordaTroHttpListnerResponse(e.Response), New WaveFormat(48000, 16, 2), LAMEPreset.V9, source, cookie, Loopback, list, "64", False)
                                  list.Add(w)
                                  w.Done.WaitOne()
                              End Sub
        srv.Start()
        Return srv
    End Function

    Private Shared Function [Get](port As Integer, path As String, Optional cookie As String = "") As NetworkStream
        Dim ns = New TcpClient("127.0.0.1", port).GetStream
        Dim req = Text.Encoding.ASCII.GetBytes($"GET {path} HTTP/1.1{vbCrLf}Host: 127.0.0.1:{port}{vbCrLf}Cookie: JSESSIONID={cookie}{vbCrLf}{vbCrLf}")
        ns.Write(req, 0, req.Length)
        ns.ReadTimeout = 5000
        Return ns
    End Function

    Private Shared Function Read(ns As NetworkStream, count As Integer) As Byte()
        Dim bytes(count - 1) As Byte, got = 0
        Do While got < count
            Dim n = ns.Read(bytes, got, count - got)
            If n = 0 Then Return bytes.Take(got).ToArray
            got += n
        Loop
        Return bytes
    End Function

    Private Shared Sub WaitForEmpty(list As List(Of LameMP3FileWriter1))
        Dim clock = Diagnostics.Stopwatch.StartNew
        Do While list.Count > 0 AndAlso clock.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(50)
        Loop
        Assert.Empty(list)
    End Sub

    <Fact>
    Public Sub SrcAndApiListenersAreConnectedClientsBitrateFollowsTheGuidAndLeavingTheSourceEndsEachOfThem()
        Dim licence = RpServer.EPLicence
        RpServer.EPLicence = New Licence With {.isValid = True}
        Using db As New LiteDB.LiteDatabase(New IO.MemoryStream())
            db.GetCollection(Of rpuser)("users").Insert(New rpuser With {.Username = "bob", .isAdmin = True})
            db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "bob", .SessionID = "s1", .Expirey = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")})
            db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "client1", .SessionID = "t1", .Expirey = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")})
            db.GetCollection(Of RPList)("customlists").Insert(New RPList With {.ListName = "Open", .TreeList = "[""239.192.0.11""]", .AllowedUsers = {}})
            Dim settings As New RemoteServerSettings With {.webservport = 18576, .db = db, .axiabind = "127.0.0.1"}
            Dim http As New Http(New List(Of CCUtilities.TCP_Client), "", db, settings, Nothing, Nothing, False) With {.logger = log4net.LogManager.GetLogger("StreamTests")}
            Dim srv = Mp3Server(18575, "239.192.0.11", http.LameList)
            Dim received As New BlockingCollection(Of WebSocketSharp.MessageEventArgs)
            Try
                SendTone("239.192.0.11", 8)
                ' A source in a list with nobody ticked streams through /src (MPEG-2 frames at 64 kbit/s), until the listener goes.
                Using ns = [Get](18576, "/src?src=239.192.0.11&guid=a&bitrate=64")
                    Dim played = Read(ns, 4096)
                    Assert.Contains(Enumerable.Range(0, played.Length - 1), Function(i) played(i) = &HFF AndAlso played(i + 1) = &HF3)
                End Using
                WaitForEmpty(http.LameList)
                Dim api = Connect("ws://127.0.0.1:18576/api/stream?token=t1&source=239.192.0.1&encoderrate=32000", received)
                Assert.Equal("Authentication Successful for client1", NextText(received))
                Dim a = [Get](18575, "/src?guid=a"), b = [Get](18575, "/src?guid=b")
                Read(a, 192) : Read(b, 192)
                http.UpdateEncoderBitrate(128, "b")
                ' 128 kbit/s keeps 48 kHz: MPEG-1 frames, bitrate index 9.
                Dim mp3 = Read(b, 16384)
                Assert.Contains(Enumerable.Range(0, mp3.Length - 2), Function(i) mp3(i) = &HFF AndAlso mp3(i + 1) = &HFB AndAlso mp3(i + 2) >> 4 = 9)
                Assert.Equal(&HF3, CInt(Read(a, 192)(1)))
                Dim wc As New Net.WebClient
                wc.Headers.Add("Cookie", "JSESSIONID=s1")
                Dim clients = Newtonsoft.Json.Linq.JObject.Parse(wc.DownloadString("http://127.0.0.1:18576/connectedclients"))("settings")(0)("clients")
                Assert.Equal({"a mp3 239.192.0.11", "b mp3 239.192.0.11", "client1 opus 239.192.0.1"},
                             clients.Select(Function(c) $"{If(c("type").ToString = "opus", c("user"), c("guid"))} {c("type")} {c("source")}").OrderBy(Function(x) x))
                api.Close()
                Read([Get](18576, "/leavesrc?src=239.192.0.11", "s1"), 1)
                WaitForEmpty(http.LameList)
                Read(a, 1 << 20) : Read(b, 1 << 20)
            Finally
                srv.Stop()
                http.Stop()
                RpServer.EPLicence = licence
            End Try
        End Using
    End Sub

    Private Class OpusBehindTheCheck
        Inherits rpsocket
        Sub New()
            MyBase.New(Loopback)
        End Sub
        Protected Overrides Sub OnOpen()
            AddMcastReceiver(Context.QueryString("source"))
        End Sub
    End Class

    Private Class PcmBehindTheCheck
        Inherits rpsocketLinear
        Sub New()
            MyBase.New(Loopback)
        End Sub
        Protected Overrides Sub OnOpen()
            AddMcastReciever(Context.QueryString("source"))
        End Sub
    End Class

    <Fact>
    Public Sub OpusSocketMovesToTheToneOnAMessageAndSendsItAsOpusFrames()
        Dim srv As New WebSocketServer(IPAddress.Loopback, 18572)
        srv.AddWebSocketService(Of OpusBehindTheCheck)("/opus", Function() New OpusBehindTheCheck)
        srv.Start()
        Dim received As New BlockingCollection(Of WebSocketSharp.MessageEventArgs)
        Try
            SendTone("239.192.0.8", 4)
            Using ws = Connect("ws://127.0.0.1:18572/opus?source=239.192.0.9", received)
                ws.Send("{""source"":""239.192.0.8"",""audiotype"":1,""encoderrate"":32000}")
                Assert.Equal("Encoder_Updated", NextText(received))
                Assert.Equal("Encoder_Rate=32000", NextText(received))
                Assert.Equal("Source_Updated", NextText(received))
                Dim decoder = Concentus.OpusCodecFactory.CreateDecoder(48000, 2)
                Dim pcm(1919) As Short, peak = 0
                For i = 1 To 25
                    Assert.Equal(960, decoder.Decode(NextBinary(received), pcm, 960, False))
                    peak = Math.Max(peak, pcm.Max(Function(x) Math.Abs(CInt(x))))
                Next
                Assert.InRange(peak, 12000, 20000)
            End Using
        Finally
            srv.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LinearSocketSendsTheToneAsPcm()
        Dim srv As New WebSocketServer(IPAddress.Loopback, 18573)
        srv.AddWebSocketService(Of PcmBehindTheCheck)("/wav", Function() New PcmBehindTheCheck)
        srv.Start()
        Dim received As New BlockingCollection(Of WebSocketSharp.MessageEventArgs)
        Try
            SendTone("239.192.0.10", 3)
            Using ws = Connect("ws://127.0.0.1:18573/wav?source=239.192.0.10", received)
                Assert.Equal("Source_Updated", NextText(received))
                Dim pcm = NextBinary(received)
                Assert.Equal(240 * 4, pcm.Length)
                Dim samples(pcm.Length \ 2 - 1) As Short
                Buffer.BlockCopy(pcm, 0, samples, 0, pcm.Length)
                For i = 0 To samples.Length - 1 Step 2
                    Assert.Equal(samples(i), samples(i + 1))
                Next
                Assert.InRange(samples.Max(Function(x) CInt(x)), 16000, 16400)
            End Using
        Finally
            srv.Stop()
        End Try
    End Sub
End Class
