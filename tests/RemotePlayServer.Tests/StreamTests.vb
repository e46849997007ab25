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

    Private Shared Function Connect(url As String, received As BlockingCollection(Of WebSocketSharp.MessageEventArgs), Optional cookie As String = Nothing) As WebSocketSharp.WebSocket
        Dim ws As New WebSocketSharp.WebSocket(url)
        If cookie IsNot Nothing Then ws.SetCookie(New WebSocketSharp.Net.Cookie("JSESSIONID", cookie))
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

    <Fact>
    Public Sub Mp3WriterStreamsTheToneUntilTheListenerGoesThenLeavesTheList()
        Dim list As New List(Of LameMP3FileWriter1)
        Dim srv As New HttpServer(IPAddress.Loopback, 18571)
        AddHandler srv.OnGet, Sub(s, e)
                                  Dim w As New LameMP3FileWriter1(New DordaTroHttpListnerResponse(e.Response), New WaveFormat(48000, 16, 2), LAMEPreset.V9, "239.192.0.7", New ExtendedCookie With {.sessionid = "s1"}, Loopback, list, "64", False)
                                  list.Add(w)
                                  w.Done.WaitOne()
                              End Sub
        srv.Start()
        Try
            SendTone("239.192.0.7", 4)
            Using c As New TcpClient("127.0.0.1", 18571)
                Dim ns = c.GetStream
                Dim req = Text.Encoding.ASCII.GetBytes("GET /src HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:18571" & vbCrLf & vbCrLf)
                ns.Write(req, 0, req.Length)
                ns.ReadTimeout = 5000
                Dim mp3(1919) As Byte, got = 0
                Do While got < mp3.Length
                    got += ns.Read(mp3, got, mp3.Length - got)
                Loop
                Assert.Single(list)
                Assert.Equal("s1", list(0).sessionid)
                ' At 64 kbit/s LAME resamples to 24 kHz: 192-byte MPEG-2 layer III frames, each starting with the sync FF F3.
                For i = 0 To mp3.Length - 1 Step 192
                    Assert.Equal(&HFF, CInt(mp3(i)))
                    Assert.Equal(&HF3, CInt(mp3(i + 1)))
                Next
            End Using
            Dim clock = Diagnostics.Stopwatch.StartNew
            Do While list.Count > 0 AndAlso clock.ElapsedMilliseconds < 3000
                Threading.Thread.Sleep(50)
            Loop
            Assert.Empty(list)
        Finally
            srv.Stop()
        End Try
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

    <Fact>
    Public Sub CookieLoginIsAcknowledgedBeforeTheLicenceRefusal()
        RpServer.EPLicence = If(RpServer.EPLicence, New Licence)
        Using db As New LiteDB.LiteDatabase(New IO.MemoryStream())
            db.GetCollection(Of rpuser)("users").Insert(New rpuser With {.Username = "bob"})
            db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "bob", .SessionID = "s1", .Expirey = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")})
            Dim srv As New WebSocketServer(IPAddress.Loopback, 18574)
            srv.AddWebSocketService(Of rpsocket)("/opus", Function() New rpsocket(New RemoteServerSettings With {.db = db}))
            srv.Start()
            Dim received As New BlockingCollection(Of WebSocketSharp.MessageEventArgs)
            Try
                Using ws = Connect("ws://127.0.0.1:18574/opus", received, "s1")
                    Assert.Equal("Authentication Successful for bob", NextText(received))
                    Assert.Equal("Encoder_Rate=64000", NextText(received))
                    Assert.Equal("Licence=Not Valid", NextText(received))
                End Using
            Finally
                srv.Stop()
            End Try
        End Using
    End Sub
End Class
