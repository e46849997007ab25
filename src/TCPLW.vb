' Backs up a networked device's configuration over TCP port 93. The constructor builds an empty
' XML skeleton and starts an asynchronous connect, OnConnect arms the receive loop and sends a
' fixed series of queries, and OnRecievedData splits incoming text into lines that parseMessages
' filters into SResult. Once the reply to the last query is whole, BuildXML files the stored lines
' into the skeleton, the document is saved to a timestamped file, FileUpdate announces it and the
' socket is disconnected. Every socket callback shares _LWConnectMode, which carries the socket,
' and the single byteData buffer. Option Compare Text makes Split and the Left(...) = tests
' case-insensitive, but String.Contains is not affected.
Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports log4net
Public Class TcpLW
    Public clientSocket As Socket
    Public ip As String
    Public strName As String
    ''' <summary>
    ''' Declared with upper bound 8096, so it holds 8097 bytes. Each BeginReceive fills it from
    ''' index 0 over its whole length, and OnRecievedData decodes only the count actually received.
    ''' </summary>
    Public byteData(8096) As Byte
    Public bufferedData(6) As String
    ''' <summary>
    ''' Holds the trailing piece of the last receive that had no CRLF yet. OnRecievedData puts it in
    ''' front of the next chunk so a line split across receives is rebuilt before parsing.
    ''' </summary>
    Dim partLine As String = ""

    Public _livewiresource As String
    ''' <summary>
    ''' Passed as the async state to connect, receive and disconnect, so each callback reaches the
    ''' socket through its sock field. The constructor sets sock and connect sets mode.
    ''' </summary>
    Public _LWConnectMode As New LWConnectMode

    Event Connected As EventHandler
    Event Disconnected As EventHandler
    ''' <summary>
    ''' Shared, so a handler attached once hears every instance. The hwid argument identifies which
    ''' device the saved file name belongs to.
    ''' </summary>
    Shared Event FileUpdate(file As String, hwid As String)
    Event FailedConnect As EventHandler
    Public hwid As String

    Enum Command
        Login
        Logout
        Message
        List
        Null
    End Enum
    ''' <summary>
    ''' Collects filtered reply lines in arrival order across all receives. Nothing in this class
    ''' clears it.
    ''' </summary>
    Public SResult As New List(Of String)
    Dim xml As XmlDocument
    ''' <summary>
    ''' The four sections are created before connecting because BuildXML looks them up by name and
    ''' appends to them. connect() runs last, so every field is set before any callback can use it.
    ''' </summary>
    Public Sub New(ip As String, directory As String, devn As String, dns As String, hwid As String)
        Me.ip = ip
        clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        _LWConnectMode.sock = clientSocket
        Me.dns = dns
        Me.hwid = hwid
        Me.directory = directory
        Me.devn = devn
        xml = New XmlDocument
        Dim root As XmlNode = xml.CreateElement("configuration")
        Dim globalParameters As XmlNode = xml.CreateElement("global")
        Dim globalParameters_att As XmlAttribute = xml.CreateAttribute("description")
        globalParameters_att.Value = "Global Parameters"
        globalParameters.Attributes.Append(globalParameters_att)
        Dim audioSources As XmlNode = xml.CreateElement("audioSources")
        Dim audioSources_att As XmlAttribute = xml.CreateAttribute("description")
        audioSources_att.Value = "Audio Sources"
        audioSources.Attributes.Append(audioSources_att)
        Dim audiodestinations As XmlNode = xml.CreateElement("audioDestinations")
        Dim audioDestinations_att As XmlAttribute = xml.CreateAttribute("description")
        audioDestinations_att.Value = "Audio Destinations"
        audiodestinations.Attributes.Append(audioDestinations_att)
        root.AppendChild(globalParameters)
        root.AppendChild(audioSources)
        root.AppendChild(audiodestinations)
        root.AppendChild(xml.CreateElement("cfgGpo"))
        xml.AppendChild(root)
        connect()
    End Sub
    ''' <summary>
    ''' Acts only while connected. OnDisconnect ends the operation, closes the socket and raises
    ''' Disconnected.
    ''' </summary>
    Public Sub disconnect()
        If clientSocket.Connected = True Then
            clientSocket.BeginDisconnect(True, AddressOf OnDisconnect, _LWConnectMode)
        End If
    End Sub

    ''' <summary>
    ''' A True result means the connect was started, not that it succeeded; the outcome arrives
    ''' later in OnConnect. Only an exception thrown while starting gives False, after it is logged.
    ''' </summary>
    Public Function connect(Optional mode As Integer = 0) As Boolean
        Dim ipAddr As IPAddress = Nothing
        _LWConnectMode.mode = mode
        Try
            Try
                IPAddress.TryParse(ip, ipAddr)
            Catch ex As Exception

            End Try

            Dim endPoint As New IPEndPoint(ipAddr, 93)

            Dim connectCallback = New AsyncCallback(AddressOf OnConnect)
            ' Passing _LWConnectMode as the state lets OnConnect reach the socket.
            clientSocket.BeginConnect(ipAddr, 93, connectCallback, _LWConnectMode)

        Catch ex As Exception
            RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - TCPLW ConnectError - ", ip) + ex.ToString)
            Return False
        End Try
        Return True
    End Function
    Event RaiseLogEntry(msg As String)
    ''' <summary>
    ''' Raises RaiseLogEntry with the outgoing text, then starts a UTF-8 send without waiting.
    ''' OnSend completes it.
    ''' </summary>
    Public Sub SendMessage(msg As String)
        RaiseEvent RaiseLogEntry(ip + " - TX - " + msg)
        Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(msg)
            clientSocket.BeginSend(bytes, 0, bytes.Length, SocketFlags.None, New AsyncCallback(AddressOf OnSend), Nothing)
        Catch ex As Exception
            RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - TCPLW SendMessage Error - ", ip) + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each completed receive. A positive count means data. Zero means the peer closed, so
    ''' the socket is shut down and closed, Disconnected is raised, and no new receive is armed.
    ''' </summary>
    Sub OnRecievedData(ByVal ar As IAsyncResult)
        Dim lwc As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
        Try
            Dim nBytesRec As Integer = lwc.sock.EndReceive(ar)
            If nBytesRec > 0 Then
                Dim sRecieved As String = partLine + Encoding.ASCII.GetString(byteData, 0, nBytesRec)
                RpServer.logger.Info(String.Format("[DeviceBackup] - {0} - TCPLW RX - ", ip) + sRecieved)
                ' One receive can hold several reply lines. Each CRLF-separated piece is filtered
                ' and stored separately. The last piece has no CRLF yet when a line is split across
                ' receives, so it waits for the rest.
                Dim msgs As String() = Split(sRecieved, vbCrLf, -1, CompareMethod.Text)
                ' Stops one short of the last piece. For "SRC 1\r\nSRC 2\r\nDS" the pieces are
                ' "SRC 1", "SRC 2" and "DS": the first two are parsed and "DS" becomes partLine.
                ' When a chunk ends in CRLF the last piece is empty, so partLine resets to "".
                For i As Integer = 0 To msgs.Count - 2
                    parseMessages(msgs(i))
                Next
                partLine = msgs(msgs.Count - 1)
                ' IP is the last query sent in OnConnect, so its reply (IP address:... hostname:...)
                ' is taken to mean every earlier reply has arrived. Only then is the XML built, saved
                ' and the socket disconnected, once that line is whole.
                If sRecieved.Contains(" hostname:") AndAlso Not partLine.Contains(" hostname:") Then
                    BuildXML()
                    Dim settings As XmlWriterSettings = New XmlWriterSettings()
                    settings.Indent = True
                    Dim backupTime As Date = Date.Now
                    ' The month (M) has no leading zero, but the day, hour and minute do. Hyphens
                    ' and an underscore replace colons and spaces so the text works in a file
                    ' name.
                    Dim format As String = "yyyy-M-dd_HH-mm"
                    ' The file is named "<timestamp> [devn] ip.xml" inside directory. The same
                    ' name, without the directory, is passed to FileUpdate.
                    Dim writer As XmlWriter = XmlWriter.Create(directory + "\" + backupTime.ToString(format) + " [" + devn + "] " + ip + ".xml", settings)
                    xml.Save(writer)
                    writer.Close()
                    RaiseEvent FileUpdate(backupTime.ToString(format) + " [" + devn + "] " + ip + ".xml", hwid)
                    disconnect()
                End If
                ' Re-arms the receive for the next chunk into the same byteData buffer, whether or
                ' not a backup was just saved.
                SetupRecieveCallback(lwc)

            Else
                lwc.sock.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                lwc.sock.Close()
                RaiseEvent Disconnected(Me, New EventArgs)
            End If
        Catch ex As Exception

            RpServer.logger.Error(String.Format("[DeviceBackup] - {0}- TCPLW OnDataReceived Error - ", ip) + ex.ToString)
        End Try
    End Sub
    Public dns As String
    Public devn As String
    Public directory As String
    ''' <summary>
    ''' Drops empty lines and any line containing "bad command", "BEGIN" or "END" anywhere. The
    ''' Contains checks are case-sensitive, and every other line is kept.
    ''' </summary>
    Public Sub parseMessages(ByVal str As String)
        If str.Contains("bad command") = True Or str.Contains("BEGIN") Or str.Contains("END") Or str = "" Then
            Exit Sub
        End If
        SResult.Add(str)
    End Sub
    ''' <summary>
    ''' Rewrites each entry in place as &lt;lwrpCommand&gt;text&lt;/lwrpCommand&gt;. Afterwards no
    ''' entry starts with SRC, DST, CFG GPO or SET, so BuildXML would file none of them.
    ''' </summary>
    Public Sub FixMessages()

        For i = 0 To SResult.Count - 1

            SResult(i) = "<lwrpCommand>" + SResult(i) + "</lwrpCommand>"

        Next
    End Sub

    ''' <summary>
    ''' Files each stored line by its leading text: SRC goes to audioSources, DST to
    ''' audioDestinations, CFG GPO to cfgGpo and SET to global. Lines with any other start,
    ''' including the IP reply, are left out. Each filed line becomes an lwrpCommand element holding
    ''' the whole line, and sections are appended to rather than replaced.
    ''' </summary>
    Public Sub BuildXML()
        RpServer.logger.Info(String.Format("[DeviceBackup] - {0} - Building XML Files", ip))
        Try
            For i = 0 To SResult.Count - 1
                If Left(SResult(i), 3) = "SRC" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("audioSources").AppendChild(node)
                ElseIf Left(SResult(i), 3) = "DST" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("audioDestinations").AppendChild(node)
                ElseIf Left(SResult(i), 7) = "CFG GPO" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("cfgGpo").AppendChild(node)
                ElseIf Left(SResult(i), 3) = "SET" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("global").AppendChild(node)
                ElseIf Left(SResult(i), 10) = "IP address" Then
                End If

            Next
        Catch ex As Exception
            RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - TCPLW BuildXML Error - ", ip) + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Always passes _LWConnectMode as the state; every caller in this class hands in that same
    ''' object. If starting the receive fails, the failure is logged and no receive is pending.
    ''' </summary>
    Public Sub SetupRecieveCallback(state As LWConnectMode)
        Try
            state.sock.BeginReceive(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf OnRecievedData), _LWConnectMode)
        Catch ex As Exception
            RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - TCPLW Setup Recieve Callback failed!", ip))
        End Try
    End Sub
    ''' <summary>
    ''' Judges success from sock.Connected. The receive is armed before the first send so no reply
    ''' is missed. IP is sent last because its hostname reply is what OnRecievedData treats as the
    ''' end of the backup, and Connected is raised only after all sends have started.
    ''' </summary>
    Public Sub OnConnect(ByVal ar As IAsyncResult)
        Dim lwc As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
        RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - Succfesully Connected - Sending init Commands", ip))
        Try
            If lwc.sock.Connected = True Then
                SetupRecieveCallback(lwc)
                SendMessage(vbCrLf)
                SendMessage("LOGIN user" + vbCrLf)
                SendMessage("VER" + vbCrLf)
                SendMessage("SET" + vbCrLf)
                SendMessage("SRC" + vbCrLf)
                SendMessage("DST" + vbCrLf)
                SendMessage("CFG GPO" + vbCrLf)
                SendMessage("IP" + vbCrLf)
                RaiseEvent Connected(Me, New EventArgs)
            Else
                RaiseEvent FailedConnect(Me, New EventArgs)
                RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - TCPLW OnConnect Error - Failed to Connect", ip))
            End If
        Catch ex As Exception
            RpServer.logger.Error(String.Format("[DeviceBackup] - {0} - TCPLW OnConnectError - ", ip) + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' An exception while ending or closing is logged without its details, and then Disconnected is
    ''' not raised.
    ''' </summary>
    Public Sub OnDisconnect(ByVal ar As IAsyncResult)
        Dim sock As Socket = TryCast(ar.AsyncState, LWConnectMode).sock

        RpServer.logger.Info(String.Format("[DeviceBackup] - {0} - TcpLW Disconnected", ip))
        Try
            sock.EndDisconnect(ar)
            sock.Close()
            RaiseEvent Disconnected(Me, New EventArgs)
        Catch ex As Exception
            RpServer.logger.Info("[DeviceBackup] - TcpLW Unusual error during Disconnect!")

        End Try

    End Sub
    ''' <summary>
    ''' Ignores ObjectDisposedException, which EndSend throws once the socket has been closed. Any
    ''' other error is logged.
    ''' </summary>
    Private Sub OnSend(ar As IAsyncResult)
        Try
            clientSocket.EndSend(ar)
        Catch ex As ObjectDisposedException

        Catch ex As Exception
            RpServer.logger.Info(String.Format("[DeviceBackup] - OnSend Error: {0}", ex.ToString))
        End Try
    End Sub
End Class
