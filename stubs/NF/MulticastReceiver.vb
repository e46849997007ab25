' Stand-in for the NF multicast/RTP library, which can't be had here. A real UDP receiver: it binds to
' the group address on the port (on Linux a socket bound to IPAddress.Any gets every group the host has
' joined, one bound to 127.0.0.1 gets none), joins the group on the given interface and raises
' DataReceived2 for every datagram. Only the members RemotePlayServer calls.
Imports System.Net
Imports System.Net.Sockets

Namespace NF
    Public Class MulticastReceiver
        Public Event DataReceived2(rx As MulticastReceiver, bytes As Byte())

        Private ReadOnly _bufferSize As Integer
        Private _socket As Socket
        Private _group As IPAddress
        Private _interface As IPAddress

        Public Sub New(bufferSize As Integer)
            _bufferSize = bufferSize
        End Sub

        Public Sub Connect(group As String, port As Integer, reuse As Boolean, interfaceAddress As IPAddress)
            _interface = interfaceAddress
            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, reuse)
            _socket.Bind(New IPEndPoint(IPAddress.Parse(group.Trim()), port))
            Join(group)
            Dim t As New Threading.Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
            t.Start(_socket)
        End Sub

        Private Sub Join(group As String)
            _group = IPAddress.Parse(group.Trim())
            _socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(_group, _interface))
        End Sub

        ''' <summary>Leaves the current group and joins another on a new socket bound to it.</summary>
        Public Sub UpdateMcast(group As String)
            Dim port = CType(_socket.LocalEndPoint, IPEndPoint).Port
            Disconnect()
            Connect(group, port, True, _interface)
        End Sub

        Public Sub DropMcast()
            If _group Is Nothing Then Return
            Try
                _socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership, New MulticastOption(_group, _interface))
            Catch ex As SocketException
            End Try
            _group = Nothing
        End Sub

        Public Sub Disconnect()
            If _socket Is Nothing Then Return
            _socket.Close()
            _socket = Nothing
        End Sub

        Private Sub ReceiveLoop(state As Object)
            Dim s = DirectCast(state, Socket)
            Dim buf(_bufferSize - 1) As Byte
            Try
                Do
                    Dim n = s.Receive(buf)
                    Dim data(n - 1) As Byte
                    Buffer.BlockCopy(buf, 0, data, 0, n)
                    RaiseEvent DataReceived2(Me, data)
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        ''' <summary>
        ''' Turns a Livewire RTP payload (24-bit big-endian stereo PCM) into 16-bit little-endian stereo PCM.
        ''' Only 16 bits per sample are written.
        ''' </summary>
        Public Shared Function RepackStream(data As Byte(), bitsPerSample As Integer, channels As Integer) As Byte()
            Dim frames = data.Length \ 6
            Dim result(frames * channels * 2 - 1) As Byte
            Dim o = 0
            For f = 0 To frames - 1
                Dim l = Sample24(data, f * 6), r = Sample24(data, f * 6 + 3)
                For Each v In {l, r}
                    result(o) = CByte((v >> 8) And &HFF)
                    result(o + 1) = CByte((v >> 16) And &HFF)
                    o += 2
                Next
            Next
            Return result
        End Function

        Private Shared Function Sample24(data As Byte(), i As Integer) As Integer
            Return ((CInt(data(i)) << 24) Or (CInt(data(i + 1)) << 16) Or (CInt(data(i + 2)) << 8)) >> 8
        End Function
    End Class

    ''' <summary>An RTP packet: Data is the payload after the header (CSRC list and extension skipped).</summary>
    Public Class RTPPacket
        Public ReadOnly Property Data As Byte()

        Public Sub New(bytes As Byte())
            Dim offset = 12 + (bytes(0) And &HF) * 4
            If (bytes(0) And &H10) <> 0 Then offset += 4 + ((CInt(bytes(offset + 2)) << 8) Or bytes(offset + 3)) * 4
            Dim length = bytes.Length - offset
            If (bytes(0) And &H20) <> 0 Then length -= bytes(bytes.Length - 1)
            Dim payload(Math.Max(length, 0) - 1) As Byte
            Buffer.BlockCopy(bytes, offset, payload, 0, payload.Length)
            Data = payload
        End Sub
    End Class
End Namespace
