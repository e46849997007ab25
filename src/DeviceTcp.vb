' Manages one asynchronous TCP connection to a device and reports its activity through events.
' connect resolves the host and starts BeginConnect. OnConnect then arms a receive loop and sends
' a login sequence that ends with a version request. OnRecievedData logs each chunk it reads into
' the shared byteData buffer. When a chunk contains "VER", it raises HwidUpdate and begins
' disconnecting. The connect, receive and disconnect callbacks reach the socket through the
' ConnectMode object passed as state, and most failures are either logged through RaiseLogEntry or
' swallowed.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Public Class DeviceTcp

    Public Enum Command

        Login
        Logout
        Message
        List
        Null

    End Enum

    Public clientSocket As Socket
    Public ip As String
    Public strName As String
    ''' <summary>
    ''' Single 1000-byte receive buffer shared by every receive; each completed chunk is decoded
    ''' before BeginReceive reuses it.
    ''' </summary>
    Public byteData() As Byte = New Byte(999) {}
    Public bufferedData(6) As String
    Public _livewiresource As String
    Public _connectmode As ConnectMode = New ConnectMode
    Public Event HwidUpdate(ByVal ver As String, ByVal hwid As String, ByVal ip As String)

    Public Event Connected As EventHandler
    Public Event Disconnected As EventHandler
    Public Event RaiseLogEntry(ByVal msg As String)

    Public Event FailedConnect As EventHandler
    Public hwid As String

    Public Sub New(ip As String, hwid As String)
        Me.ip = ip
        clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        _connectmode.sock = clientSocket
        Me.hwid = hwid
    End Sub

    Public Sub disconnect()
        ' Nothing happens when the socket is not connected, so Disconnected is not raised in that
        ' case.
        If clientSocket.Connected Then
            clientSocket.BeginDisconnect(True, AddressOf OnDisconnect, _connectmode)
        End If
    End Sub
    Public Function connect(Optional mode As Integer = 0) As Boolean
        Dim ipAddress As IPAddress = Nothing
        _connectmode.mode = mode
        Try
            ' A literal address is used directly; otherwise the first DNS result is taken, and a
            ' failed lookup leaves ipAddress Nothing, which makes a later line throw so connect
            ' returns False.
            If Not IPAddress.TryParse(ip, ipAddress) Then

                Try
                    ipAddress = Dns.GetHostEntry(ip).AddressList(0)
                Catch ex As Exception

                End Try


            End If
            Dim remoteEP As New IPEndPoint(ipAddress, 93)
            ' Create the callback only once.
            Dim myCallBack As New AsyncCallback(AddressOf OnConnect)
            clientSocket.BeginConnect(ipAddress, 93, myCallBack, _connectmode)
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " TcpAsyncvb - Connect() Failed - " & ex.ToString)
            Return False
        End Try
        ' True only means the attempt started; the outcome arrives later as Connected or
        ' FailedConnect.
        Return True
    End Function

    Public Sub SendMessage(ByVal msg As String)
        Try

            ' Outgoing text is encoded as UTF-8, while received data is decoded as ASCII.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(msg)
            RaiseEvent RaiseLogEntry(ip & " TX - " & msg)
            clientSocket.BeginSend(bytes, 0, bytes.Length, SocketFlags.None, New AsyncCallback(AddressOf OnSend), Nothing)

        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " SendMessage() Failed - " & ex.ToString)
        End Try
    End Sub

    Public Sub OnRecievedData(ByVal ar As IAsyncResult)

        Dim dc As ConnectMode = TryCast(ar.AsyncState, ConnectMode)

        Try

            Dim bytesReceived As Integer = dc.sock.EndReceive(ar)
            ' A zero-byte read means the peer closed the connection, so the socket is shut down
            ' and Disconnected is raised instead of re-arming.
            If bytesReceived > 0 Then
                Dim msg As String = Encoding.ASCII.GetString(byteData, 0, bytesReceived)
                RaiseEvent RaiseLogEntry(ip & " RX - " & msg)
                ' The whole chunk is passed as the version text, disconnect starts, and the
                ' receive below is still re-armed.
                If msg.Contains("VER") Then
                    RaiseEvent HwidUpdate(msg, hwid, ip)
                    disconnect()
                End If
                SetupRecieveCallback(dc)
            Else
                dc.sock.Shutdown(SocketShutdown.Both)
                dc.sock.Close()
                RaiseEvent Disconnected(Me, New EventArgs())
            End If

        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " OnDataReceived() Failed - " & ex.ToString)
        End Try

    End Sub

    Public Sub SetupRecieveCallback(state As ConnectMode)
        Try
            state.sock.BeginReceive(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf OnRecievedData), _connectmode)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnConnect(ar As IAsyncResult)
        Dim dc As ConnectMode = TryCast(ar.AsyncState, ConnectMode)

        Try
            If dc.sock.Connected Then
                ' The receive is armed before the three lines are sent, so their replies have a
                ' pending read.
                SetupRecieveCallback(dc)
                SendMessage(vbCrLf)
                SendMessage("LOGIN user" & vbCrLf)
                SendMessage("VER" & vbCrLf)
                RaiseEvent Connected(Me, New EventArgs())

            Else
                ' A completed attempt that did not connect is reported here; any exception in this
                ' callback is swallowed.
                RaiseEvent FailedConnect(Me, New EventArgs())
            End If

        Catch ex As Exception ' Socket exception is thrown is socket is closed
        End Try
    End Sub

    Public Sub OnDisconnect(ar As IAsyncResult)
        Dim sock As Socket = TryCast(ar.AsyncState, ConnectMode).sock
        Try
            ' Completes the disconnect begun in disconnect, then closes the socket before
            ' reporting Disconnected.
            sock.EndDisconnect(ar)
            sock.Close()
            RaiseEvent Disconnected(Me, New EventArgs())
        Catch ex As Exception

        End Try

    End Sub

    Private Sub OnSend(ByVal ar As IAsyncResult)
        Try

            ' Completes the send; errors, including a disposed socket, are ignored.
            clientSocket.EndSend(ar)
        Catch ex As ObjectDisposedException
        Catch ex As Exception
        End Try
    End Sub


End Class
