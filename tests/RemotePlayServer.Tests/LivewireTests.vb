Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports LivewireNode
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class LivewireTests
    ''' <summary>
    ''' The endpoint the nodes of the first test are told to send to; the server side listens here
    ''' on loopback.
    ''' </summary>
    Private Shared ReadOnly Server As New IPEndPoint(IPAddress.Loopback, 4000)

    ''' <summary>
    ''' Lines before the first one containing part are thrown away. Nothing comes back once the
    ''' stream ends, so the caller's assertion fails instead of looping.
    ''' </summary>
    Private Shared Function NextLine(r As StreamReader, part As String) As String
        Do
            Dim line = r.ReadLine()
            If line Is Nothing OrElse line.Contains(part) Then Return line
        Loop
    End Function

    <Fact>
    Public Sub NodeAdvertisementsReachRoutesAndWindowsClients()
        ' The nodes are up before the server: they answer the READ it sends to the group when it starts.
        Dim a As New Node("Studio A", 101, IPAddress.Parse("127.0.0.2"), Server, New Dictionary(Of Integer, String) From {{1, "Mic 1"}, {2, "Mic 2"}})
        ' The name "Line <3>" checks both encodings: it stays raw in the JSON (studioB sources
        ' name) and arrives escaped as &lt;3&gt; in the XML pushed to TCP clients.
        Dim b As New Node("Studio B", 102, IPAddress.Parse("127.0.0.3"), Server, New Dictionary(Of Integer, String) From {{300, "Line <3>"}})
        ' The client list starts empty; the only client is handed over later through
        ' SendClientUpdate.
        Dim advd As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Loopback, New List(Of CCUtilities.TCP_Client))
        Dim listener As New TcpListener(IPAddress.Loopback, 18462)
        Using db As New LiteDB.LiteDatabase(New MemoryStream())
            Dim http As New DordaTro.RemotePlay.Http(Nothing, "test", db, New RemoteServerSettings With {.webservport = 18461}, Nothing, Nothing, False) With {.advd = advd, .logger = log4net.LogManager.GetLogger("test")}
            Try
                ' Three sources are expected: two from Studio A and one from Studio B. The wait
                ' allows up to 5 s for the nodes' answers to arrive.
                Assert.True(Threading.SpinWait.SpinUntil(Function() advd.Sources.Count = 3, 5000))

                Dim sources = JObject.Parse(New WebClient().DownloadString("http://127.0.0.1:18461/getsources"))("devices")
                Dim studioB = sources.Single(Function(d) d("name").ToString = "Studio B")
                Assert.Equal("127.0.0.3", studioB("ip").ToString)
                Assert.Equal("Line <3>", studioB("sources")(0)("name").ToString)
                ' Source number 300 is 1*256+44, which matches the last two octets of the asserted
                ' group address; sources 1, 2, 5 and 6 elsewhere follow the same pattern as
                ' 239.192.0.n.
                Assert.Equal("239.192.1.44", studioB("sources")(0)("mcastnumber").ToString)
                Assert.Equal(300, CInt(studioB("sources")(0)("sourcenumber")))
                ' Sorting makes the check independent of the order in which the server lists a
                ' device's sources.
                Assert.Equal({"Mic 1", "Mic 2"}, sources.Single(Function(d) d("name").ToString = "Studio A")("sources").Select(Function(s) s("name").ToString).OrderBy(Function(n) n))
                Dim devices = JObject.Parse(New WebClient().DownloadString("http://127.0.0.1:18461/getdevicelist"))("devices")
                Assert.Equal({"Studio A 127.0.0.2", "Studio B 127.0.0.3"}, devices.Select(Function(d) d("name").ToString & " " & d("ip").ToString).OrderBy(Function(n) n))

                ' The test connects to its own listener. The accepted end is wrapped as a
                ' TCP_Client and given to advd, and the TcpClient end reads what advd writes to
                ' it.
                listener.Start()
                Using tcp As New TcpClient("127.0.0.1", 18462), r As New StreamReader(tcp.GetStream())
                    tcp.ReceiveTimeout = 5000
                    advd.SendClientUpdate(New CCUtilities.TCP_Client(listener.AcceptTcpClient()))
                    ' The first line carries the source count. It is followed by one CREATE line
                    ' per source, and their order is not asserted, hence Contains on the three
                    ' that follow.
                    Assert.Equal("<STATE><SRCCOUNT>3</SRCCOUNT></STATE>", r.ReadLine())
                    Dim creates = {r.ReadLine(), r.ReadLine(), r.ReadLine()}
                    Assert.Contains("<STATE><CREATE><TERMID>102</TERMID><TERMNAME>Studio B</TERMNAME><TERMADDR>127.0.0.3</TERMADDR><SRCNAME>Line &lt;3&gt;</SRCNAME><SRCADDR>239.192.1.44</SRCADDR><RTPP>1</RTPP></CREATE></STATE>", creates)

                    ' Renaming source 2 makes the node re-advertise. The pushed line keeps the
                    ' address derived from number 2, so a rename changes only SRCNAME.
                    a.Rename(2, "Guest")
                    Assert.Contains("<SRCNAME>Guest</SRCNAME><SRCADDR>239.192.0.2</SRCADDR>", NextLine(r, "Guest"))
                    ' Dropping source 1 yields a REMOVE line carrying that source's group address
                    ' rather than its name.
                    a.Drop(1)
                    Assert.Equal("<STATE><TERMID>101</TERMID><TERMNAME>Studio A</TERMNAME><TERMADDR>127.0.0.2</TERMADDR><REMOVE>239.192.0.1</REMOVE></STATE>", NextLine(r, "REMOVE"))
                End Using
                ' After the rename and the drop, advd holds two sources: Studio A's renamed one
                ' and Studio B's.
                Assert.Equal({"Guest", "Line <3>"}, advd.Sources.Select(Function(s) s.name).OrderBy(Function(n) n))
            Finally
                ' Cleanup runs whether or not an assertion failed, so the ports and sockets are
                ' freed for the next test.
                listener.Stop() : http.Stop() : advd.Dispose() : a.Close() : b.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The advertisement is fed in by hand, one source per packet, to check that nothing is added
    ''' until every source of the terminal has been seen.
    ''' </summary>
    <Fact>
    Public Sub FullAdvertisementSplitOverPacketsAddsSourcesWhenComplete()
        ' Its own advertisements go to an address nobody listens on; this test hands the packets over.
        Dim node As New Node("Split", 40103, IPAddress.Parse("127.0.0.4"), New IPEndPoint(IPAddress.Parse("127.0.0.9"), 4000), New Dictionary(Of Integer, String) From {{5, "One"}, {6, "Two"}})
        Dim advd As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Parse("127.0.0.5"), New List(Of CCUtilities.TCP_Client))
        Try
            ' The full message has a TERM value plus one value per source, keyed S001 and S002;
            ' each packet below copies TERM and a single source key.
            Dim full = node.FullAdvertisement()
            ' The first round loses S002 and is 11 s old when the next one comes, whose S001 is sent twice.
            Dim keys = {"S001", "S001", "S001", "S002"}
            For i = 0 To keys.Length - 1
                Dim key = keys(i)
                ' Checked before every packet, including the last one, so the sources may appear
                ' only after the fourth packet, the one carrying S002.
                Assert.Empty(advd.Sources)
                Dim part As New LivewireNode.CMsgPacket("NEST")
                part.Values.Add("ADVT", CByte(1)) : part.Values.Add("NULL", Nothing) : part.Values.Add("WARR", New Short() {1, 2})
                part.Values.Add("TERM", full.Values("TERM")) : part.Values.Add(key, full.Values(key))
                ' Datagram wraps the message for the wire, and RUDPPacket unwraps it again, so
                ' data is the message bytes exactly as a node would send them.
                Dim data = New RUDPPacket(node.Datagram(part)).Data
                ' Parsing and re-serialising must give back identical bytes, with terminal id
                ' 40103 being above Short.MaxValue.
                Assert.Equal(data, CMsgPacket.GetCMsg(data).ToBytes()) ' a HWID over 32767 too
                advd.ProcessFullAdvertisment(CMsgPacket.GetCMsg(data), "")
                ' Trace: packet 0 caches S001, and its timestamp is pushed 11 s back. Packets 1
                ' and 2 repeat S001 as a new round, and packet 3 brings S002, completing the set.
                If i = 0 Then advd.Terminals(40103).CachedSourceMessagesChanged = DateTime.UtcNow.AddSeconds(-11)
            Next
            ' Addresses follow source numbers 5 and 6; the names come from the source values of
            ' the full advertisement.
            Assert.Equal({"239.192.0.5 One", "239.192.0.6 Two"}, advd.Sources.Select(Function(s) s.sourceaddress.ToString & " " & s.name).OrderBy(Function(n) n))
            Assert.Equal("Split", advd.Terminals(40103).TerminalName)
        Finally
            advd.Dispose() : node.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SourceReleasedSendsTheAddressUnderItsOwnTag()
        Dim advd As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Parse("127.0.0.5"), New List(Of CCUtilities.TCP_Client))
        Using node As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.6"), 4000))
            Try
                node.Client.ReceiveTimeout = 5000
                advd.SendSourceReleased(7, IPAddress.Parse("127.0.0.6"), New IPEndPoint(IPAddress.Parse("239.192.0.7"), 5004))
                ' Receive(Nothing) accepts a datagram from any sender; the payload is then
                ' unwrapped from its RUDP framing.
                Dim data = New RUDPPacket(node.Receive(Nothing)).Data
                ' The message ends with the tag FF FF FF FE and a 64-bit value.
                Assert.Equal(New Byte() {255, 255, 255, 254, 9}, data.Skip(data.Length - 13).Take(5))
            Finally
                advd.Dispose()
            End Try
        End Using
    End Sub
End Class
