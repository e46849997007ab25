' Opens a TCP connection to port 93 at a given IP address, logs in, sends the text of every
' lwrpCommand element in a supplied XML document as a CRLF-terminated line, then disconnects.
' Construction drives the whole run: the constructor loads the XML and calls connect, whose
' callback OnConnect arms a receive loop, sends the commands synchronously on the same socket and
' starts the disconnect. Progress is reported through Status, which raises the shared
' StatusChanged event. Received bytes are only logged, and an LWConnectMode instance carries the
' socket to each asynchronous callback.
Imports System.Net.Sockets
Imports System.Xml
Imports System.Text
Imports System.Net

Public Class TcpLWSendConfig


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
   ''' Receive buffer of 8097 bytes, because VB arrays include the upper bound. It is reused by
   ''' every receive, so only one receive may be pending at a time.
   ''' </summary>
   Public byteData(8096) As Byte
   Public bufferedData(6) As String

   Public _livewiresource As String

   Public _LWConnectMode As New LWConnectMode

   Public Event Connected As EventHandler
   Public Event Disconnected As EventHandler

   Public Shared Event FileUpdate(file As String, hwid As String)

   Public Event FailedConnect As EventHandler

   Public SResult As New List(Of String)
   Dim xml As XmlDocument

   Public Shared Event StatusChanged As EventHandler(Of TaskStatusChangedEventArgs)
   Private _status As TaskStatus

   ''' <summary>
   ''' The caller's status is first copied into Status, and then the caller's variable is set to
   ''' InProgress. The constructor returns before the connection completes. Only an unparsable
   ''' address makes it fail synchronously.
   ''' </summary>
   Public Sub New(ip As String, xmlContent As String, ByRef status As TaskStatus)
       Me.ip = ip

       clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream,
           ProtocolType.Tcp)

       _LWConnectMode.sock = clientSocket
       xml = New XmlDocument()
       xml.LoadXml(xmlContent)
       Me.Status = status
       status = TaskStatus.InProgress
       Me.connect()
   End Sub

   Public Property Status As TaskStatus
       Get
           Return _status
       End Get
       Set(ByVal value As TaskStatus)
           ' An ended send keeps its status: the receive error that the own disconnect causes, or a
           ' Completed after a failed send, changes nothing.
           If _status = TaskStatus.Completed OrElse _status = TaskStatus.Failed Then Return
           _status = value
           ' Raised on every other assignment, even when the value does not change.
           RaiseEvent StatusChanged(Me, New TaskStatusChangedEventArgs(value))
       End Set
   End Property

   Public Sub connect(Optional mode As Integer = 0)
       Try
           Dim ipAddress As IPAddress = Nothing
           ' Check if ip is a valid IP address
           If Not IPAddress.TryParse(ip, ipAddress) Then

               Throw New Exception("Invalid IP address format.")
           End If

           ' The port is fixed. An address that parses but is not IPv4 fails when connecting,
           ' because the socket is InterNetwork.
           Dim remoteEP As New IPEndPoint(ipAddress, 93)
           clientSocket.BeginConnect(remoteEP, AddressOf OnConnect, _LWConnectMode)

       Catch ex As Exception

           RpServer.logger.Error("[TcpLWSendConfig] - " & ip & " - TCPLW ConnectError - " & ex.ToString)
           Me.Status = TaskStatus.Failed
       End Try
   End Sub

   Public Sub disconnect()
       ' If the socket is not connected, no disconnect starts and Disconnected is never raised.
       If clientSocket.Connected Then
           clientSocket.BeginDisconnect(True, AddressOf OnDisconnect, _LWConnectMode)
       End If
   End Sub
   ''' <summary>
   ''' A zero-byte read means the peer closed the connection, so the loop is not re-armed. The
   ''' ObjectDisposedException raised once OnDisconnect has closed the socket is swallowed, so the
   ''' status is left unchanged.
   ''' </summary>
   Public Sub OnRecievedData(ar As IAsyncResult)
       Dim lwcm As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
       Try
           Dim bytesRead As Integer = lwcm.sock.EndReceive(ar)
           If bytesRead > 0 Then
               Dim receivedData As String = System.Text.Encoding.ASCII.GetString(byteData, 0, bytesRead)
               ' Log the received data
               RpServer.logger.Info("[TcpLWSendConfig] - [RX] - " & ip & " - " & receivedData)
               SetupRecieveCallback(lwcm)
           End If
       Catch ex As ObjectDisposedException
       Catch ex As Exception
           Me.Status = TaskStatus.Failed
           RpServer.logger.Error("[TcpLWSendConfig] - " & ip & "- TCPLW OnDataReceived Error - " & ex.ToString)
       End Try

   End Sub

   Public Sub SetupRecieveCallback(state As LWConnectMode)
       Try
           ' The class's own _LWConnectMode is passed as state instead of the argument. Both refer
           ' to the same object here.
           state.sock.BeginReceive(byteData, 0, byteData.Length, SocketFlags.None, AddressOf OnRecievedData, _LWConnectMode)
       Catch ex As Exception
           Me.Status = TaskStatus.Failed
           RpServer.logger.Error("[TcpLWSendConfig] - " & ip & " - TCPLW Setup Recieve Callback failed!")
       End Try
   End Sub

   Public Sub OnConnect(ar As IAsyncResult)
       Dim lwcm As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
       Try
           If lwcm.sock.Connected = True Then
               SetupRecieveCallback(lwcm)
               ' Commands are sent inside the connect callback. Connected is raised only after
               ' every send has finished and the disconnect has begun.
               SendInitialCommands()
               RaiseEvent Connected(Me, New EventArgs)
           Else
               RaiseEvent FailedConnect(Me, New EventArgs)
               lwcm.sock.Close()
               Me.Status = TaskStatus.Failed
               RpServer.logger.Error("[TcpLWSendConfig] - " & ip & " - Failed to Connect")
           End If

       Catch ex As Exception
           Me.Status = TaskStatus.Failed
           RpServer.logger.Error("[TcpLWSendConfig] - " & ip & " - OnConnectError - " & ex.ToString)
       End Try
   End Sub

   Private Sub SendInitialCommands()
       Try
           ' The leading CRLF puts LOGIN on a fresh line of its own.
           SendMessage(vbCrLf & "LOGIN user" & vbCrLf)
           For Each lwrpCommand As XmlNode In xml.SelectNodes("//lwrpCommand")
               ' A failed send only sets Failed and is logged. The loop still attempts the
               ' remaining commands, and the later Completed is ignored.
               SendMessage(lwrpCommand.InnerText & vbCrLf)
           Next
           ' Completed means every command has been sent; replies are not awaited.
           Me.Status = TaskStatus.Completed
           Me.disconnect()

       Catch ex As Exception
           Me.Status = TaskStatus.Failed
           RpServer.logger.Error("[TcpLWSendConfig] - " & ip & " - SendInitialCommands Error - " + ex.ToString)
       End Try
   End Sub

   Public Sub SendMessage(ByVal msg As String)
       Try

           Dim byteDataToSend As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)
           ' Send is synchronous and blocks the caller until the data is handed to the socket.
           clientSocket.Send(byteDataToSend)

           RpServer.logger.Info("[TcpLWSendConfig] - [TX] - " & ip & " - " & msg)

       Catch ex As Exception
           Me.Status = TaskStatus.Failed
           RpServer.logger.Error("[TcpLWSendConfig] - " & ip & " - TCPLW SendMessage Error - " + ex.ToString)
       End Try
   End Sub

   Public Sub OnDisconnect(ar As IAsyncResult)
       Dim sock As Socket = TryCast(ar.AsyncState, LWConnectMode).sock
       RpServer.logger.Info("[TcpLWSendConfig] - " & ip & " - TcpLW Disconnected")
       Try
           ' Completed is set before EndDisconnect runs. If EndDisconnect throws, the Failed
           ' assignment has no effect, since the status has already ended.
           Me.Status = TaskStatus.Completed
           sock.EndDisconnect(ar)
           sock.Close()
           RaiseEvent Disconnected(Me, New EventArgs)
       Catch ex As Exception
           Me.Status = TaskStatus.Failed
           RpServer.logger.Info("[TcpLWSendConfig] - TcpLW Unusual error during Disconnect!")
       End Try
   End Sub


End Class

''' <summary>
''' Holds the socket that is passed as async state to each callback.
''' </summary>
Public Class LWConnectMode
   Public mode As Integer = 0
   Public sock As Socket
End Class
