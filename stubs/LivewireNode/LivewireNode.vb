' Stand-in for an Axia Livewire device (a node on the Livewire audio network), which can't be had here:
' one terminal with a few sources. Like a node it sends its full advertisement (NEST with ADVT=1, a TERM
' message and one S### message per source) when it starts, when it gets a READ (the NEST/READ the server
' sends to 239.192.255.3:4001, or a READ sent to its own node port 4000) and after each change, and a
' short advertisement (ADVT=2) every 10 seconds. It sends them unicast to the server's node port (a
' socket bound to 127.0.0.1 gets no multicast on Linux). It can also send a tone as Livewire RTP audio
' (48 kHz, 24-bit big-endian stereo) to a source's multicast address, port 5004, through 127.0.0.1.
' The messages are built with the project's own CMsgPacket and RUDPPacket. Run it in a private network
' namespace only:
'   mono LivewireNode.exe <terminal name> <hardware id> <own address> <server address> <name>=<channel> ...
' stdin commands: rename <channel> <new name> | drop <channel> | tone <channel> <seconds> | advertise | quit
Imports System.Net
Imports System.Net.Sockets

Public Class Node
    Public ReadOnly Name As String
    Public ReadOnly HardwareId As Integer
    Public ReadOnly Address As IPAddress
    Public ReadOnly Server As IPEndPoint
    ''' <summary>Source names by Livewire channel number.</summary>
    Public ReadOnly Sources As New SortedDictionary(Of Integer, String)
    Public Version As Integer = 1
    Private ReadOnly _node As UdpClient
    Private ReadOnly _group As New UdpClient()
    Private ReadOnly _timer As Threading.Timer
    Private _tid As UInt32

    Public Sub New(name As String, hardwareId As Integer, address As IPAddress, server As IPEndPoint, sources As IDictionary(Of Integer, String))
        Me.Name = name : Me.HardwareId = hardwareId : Me.Address = address : Me.Server = server
        For Each s In sources : Me.Sources(s.Key) = s.Value : Next
        _node = New UdpClient(New IPEndPoint(address, 4000))
        _group.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        _group.Client.Bind(New IPEndPoint(IPAddress.Any, 4001))
        _group.JoinMulticastGroup(IPAddress.Parse("239.192.255.3"), IPAddress.Loopback)
        For Each c In {_node, _group}
            Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
            t.Start(c)
        Next
        Advertise()
        _timer = New Threading.Timer(Sub() Send(ShortAdvertisement()), Nothing, 10000, 10000)
    End Sub

    Private Sub Listen(state As Object)
        Dim c = DirectCast(state, UdpClient)
        Try
            Do
                Dim ep As IPEndPoint = Nothing
                Dim data = c.Receive(ep)
                Try
                    Dim msg = CMsgPacket.GetCMsg(New RUDPPacket(data).Data)
                    If msg.Id = "NEST" AndAlso msg.Values.ContainsKey("mREAD") Then msg = DirectCast(msg.Values("mREAD"), CMsgPacket)
                    If msg.Id = "READ" AndAlso Convert.ToInt32(msg.Values("bADVD")) = 1 Then Advertise()
                Catch ex As Exception
                    ' not a message for a node
                End Try
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Private Function Terminal() As CMsgPacket
        Dim term As New CMsgPacket("TERM")
        term.Values.Add("ADVV", Version)
        term.Values.Add("HWID", CUShort(HardwareId))
        term.Values.Add("NUMS", CUShort(Sources.Count))
        term.Values.Add("INIP", ToInt32(Address))
        term.Values.Add("UDPC", CUShort(4000))
        term.Values.Add("ATRN", Text.Encoding.UTF8.GetBytes(Name))
        Return term
    End Function

    ''' <summary>The full advertisement: the terminal and every source (multicast address 239.192.hi.lo of its channel).</summary>
    Public Function FullAdvertisement() As CMsgPacket
        Dim nest = ShortAdvertisement()
        nest.Values("ADVT") = CByte(1)
        For Each s In Sources
            Dim key = "S" & (nest.Values.Count - 1).ToString("000")
            Dim src As New CMsgPacket(key)
            src.Values.Add("PSID", s.Key)
            src.Values.Add("FSID", ToInt32(ChannelAddress(s.Key)))
            src.Values.Add("BSID", 0)
            src.Values.Add("PSNM", Text.Encoding.UTF8.GetBytes(s.Value))
            src.Values.Add("FAST", CByte(1))
            nest.Values.Add(key, src)
        Next
        Return nest
    End Function

    Public Function ShortAdvertisement() As CMsgPacket
        Dim nest As New CMsgPacket("NEST")
        nest.Values.Add("ADVT", CByte(2))
        nest.Values.Add("TERM", Terminal())
        Return nest
    End Function

    Public Sub Advertise()
        Send(FullAdvertisement())
    End Sub

    ''' <summary>A changed source list gets a new advertisement version, as on a node.</summary>
    Public Sub Rename(channel As Integer, newName As String)
        Sources(channel) = newName : Version += 1 : Advertise()
    End Sub

    Public Sub Drop(channel As Integer)
        Sources.Remove(channel) : Version += 1 : Advertise()
    End Sub

    ''' <summary>The RUDP datagram a node sends around a message (same header values as the server's).</summary>
    Public Function Datagram(msg As CMsgPacket) As Byte()
        _tid += 1UI
        Return New RUDPPacket(3, 0, 2, 7, _tid, 0, 0, 0, msg.ToBytes()).ToBytes()
    End Function

    Private Sub Send(msg As CMsgPacket)
        Dim d = Datagram(msg)
        SyncLock _node
            _node.Send(d, d.Length, Server)
        End SyncLock
    End Sub

    ''' <summary>Sends a 1 kHz tone on the channel's multicast address: 5 ms RTP packets of 240 frames.</summary>
    Public Sub Tone(channel As Integer, seconds As Double)
        Using s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, IPAddress.Loopback.GetAddressBytes())
            s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 1)
            s.Bind(New IPEndPoint(Address, 0))
            Dim dest As New IPEndPoint(ChannelAddress(channel), 5004)
            Dim clock = Diagnostics.Stopwatch.StartNew()
            Dim frame = 0
            For p = 0 To CInt(seconds * 200) - 1
                Dim pkt(12 + 240 * 6 - 1) As Byte
                pkt(0) = &H80 : pkt(1) = 97
                pkt(2) = CByte((p >> 8) And &HFF) : pkt(3) = CByte(p And &HFF)
                Array.Copy(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(frame)), 0, pkt, 4, 4)
                Array.Copy(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(HardwareId)), 0, pkt, 8, 4)
                For f = 0 To 239
                    Dim v = CInt(Math.Sin(2 * Math.PI * 1000 * (frame + f) / 48000) * &H1FFFFF)
                    For ch = 0 To 1
                        Dim o = 12 + f * 6 + ch * 3
                        pkt(o) = CByte((v >> 16) And &HFF) : pkt(o + 1) = CByte((v >> 8) And &HFF) : pkt(o + 2) = CByte(v And &HFF)
                    Next
                Next
                frame += 240
                s.SendTo(pkt, dest)
                Dim wait = (p + 1) * 5 - CInt(clock.ElapsedMilliseconds)
                If wait > 0 Then Threading.Thread.Sleep(wait)
            Next
        End Using
    End Sub

    Public Shared Function ChannelAddress(channel As Integer) As IPAddress
        Return New IPAddress(New Byte() {239, 192, CByte(channel >> 8), CByte(channel And &HFF)})
    End Function

    Private Shared Function ToInt32(a As IPAddress) As Integer
        Return IPAddress.NetworkToHostOrder(BitConverter.ToInt32(a.GetAddressBytes(), 0))
    End Function

    Public Sub Close()
        _timer.Dispose() : _node.Close() : _group.Close()
    End Sub
End Class

Module Program
    Sub Main(args As String())
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: LivewireNode <terminal name> <hardware id> <own address> <server address> <name>=<channel> ...")
            Environment.Exit(2)
        End If
        Dim sources As New Dictionary(Of Integer, String)
        For Each a In args.Skip(4)
            Dim i = a.LastIndexOf("="c)
            sources(CInt(a.Substring(i + 1))) = a.Substring(0, i)
        Next
        Dim node As New Node(args(0), CInt(args(1)), IPAddress.Parse(args(2)), New IPEndPoint(IPAddress.Parse(args(3)), 4000), sources)
        Console.WriteLine("advertising " & node.Name)
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Dim w = line.Trim().Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 Then Continue Do
            Select Case w(0)
                Case "rename" : node.Rename(CInt(w(1)), w(2))
                Case "drop" : node.Drop(CInt(w(1)))
                Case "tone" : node.Tone(CInt(w(1)), Double.Parse(w(2), Globalization.CultureInfo.InvariantCulture))
                Case "advertise" : node.Advertise()
                Case "quit" : Exit Do
                Case Else : Console.Error.WriteLine("commands: rename <channel> <name> | drop <channel> | tone <channel> <seconds> | advertise | quit")
            End Select
            Console.WriteLine("ok " & line)
        Loop
        node.Close()
    End Sub
End Module
