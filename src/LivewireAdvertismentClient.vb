' Discovers audio terminals on the network and keeps a live table of them and their sources by
' listening for advertisement packets and answering requests. Datagrams arrive two ways: a
' dedicated thread blocks on a multicast socket bound to port 4001, and an asynchronous UdpClient
' bound to port 4000 re-arms itself after each packet. Both unwrap the RUDP frame and dispatch on
' the CMsg id and its bADVT or bADVD value to the full, short or allocation handlers. Those
' handlers update `_Terminals` under `_TerminalsSync` and push XML STATE lines to TCP clients
' through TCP_Client.broadcastmessage. A 15-second timer evicts lapsed terminals, and outgoing
' READ and WRIN messages share one transaction-id counter.
Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
''' <summary>
''' Provides functionality for an advertisng client that can discover 
''' livewire terminals
''' </summary>
''' 
Public Class LivewireAdvertismentClient
    Implements IDisposable


    Dim _MulticastUdp As UdpClient
    Dim _multicastGroup As IPAddress
    Public _LocalIP As IPAddress
    Public _NodeUdp As UdpClient


    ''' <summary>
    ''' Raised when the list of sources changes
    ''' </summary>
    ''' 
    Public Event SourceListChanged As EventHandler


    ''' <summary>
    ''' Raised with Removed = False when a full advertisement adds a terminal or changes its
    ''' sources, and with Removed = True when a lapsed terminal is evicted.
    ''' </summary>
    Public Event TerminalChanged(ByVal sender As Object, ByVal e As TerminalChangeEventArgs)

    ''' <summary>
    ''' Raised when a full adevertisment request is received
    ''' </summary>
    Public Event FullAdvertismentRequestReceived(ByVal sender As Object, ByVal e As StartEventArgs)

    ''' <summary>
    ''' Set to 1 only when the multicast bind and group join in the constructor both succeed;
    ''' otherwise it stays 0.
    ''' </summary>
    Public advdv_version As Integer

    ''' <summary>
    ''' Raised by ProcessSACAdvertisment when a source's busy value first arrives or differs from
    ''' the stored one.
    ''' </summary>
    Public Event SAChanged(ByVal sender As Object, ByVal e As LivewireSourceAllocationChangeEventArgs)

    Public mcastSocket As Socket
    Public Shared ReadOnly DefaultMulticastGroup As IPAddress = IPAddress.Parse("239.192.255.3")
    ''' <summary>
    ''' Keyed by the wHWID value from each terminal's advertisement, so a terminal that
    ''' re-advertises updates its existing entry instead of adding a duplicate.
    ''' </summary>
    Public _Terminals As New SortedList(Of Integer, LivewireTerminal)
    ''' <summary>
    ''' Guards `_Terminals` and each terminal's cached source messages; every path that adds,
    ''' removes or rebuilds sources takes this lock first.
    ''' </summary>
    Dim _TerminalsSync As New Object
    ''' <summary>
    ''' Transaction id stamped on every outgoing RUDP packet, advanced by SendMsg before each send.
    ''' </summary>
    Dim _SendMessageTid As UInt32
    ''' <summary>
    ''' Interval in milliseconds; each tick evicts terminals whose Lapsed check is true.
    ''' </summary>
    Dim _Timer_CheckTerminals As New System.Timers.Timer(15000)

    ''' <summary>
    ''' Set by the listen thread itself when ReceiveFrom fails, which ends its loop and closes the
    ''' multicast socket.
    ''' </summary>
    Public stop_receive As Boolean = False
    Public ListenThread As Thread
    Public sourcecount As Integer = 0
    Public Clients As List(Of TCP_Client)



    ''' <summary>
    ''' Setup runs in a fixed order: bind and join the multicast socket, size the receive buffer,
    ''' start the listen thread, bind the node socket and send the initial READ, then start the
    ''' eviction timer and seed the transaction id. Each network step has its own empty Catch, so a
    ''' failed bind leaves the object constructed with that receive path inactive.
    ''' </summary>
    Public Sub New(ByVal multicastGroup As IPAddress, ByVal LocalIP As IPAddress, ByRef Clients As List(Of TCP_Client))
        Me.Clients = Clients
        'Remember local IP
        _LocalIP = LocalIP
        _multicastGroup = multicastGroup

        mcastSocket = New Socket(LocalIP.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        Try


            ' Create an EndPoint instance to bind the socket to
            Dim mcastEP = New IPEndPoint(LocalIP, 4001)

            ' Turn on the option to reuse the address (i.e. port)
            mcastSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            ' Bind to the multicast port
            mcastSocket.Bind(mcastEP)


            ' Join the multicast group
            Dim multicastOption As MulticastOption
            multicastOption = New MulticastOption(DefaultMulticastGroup, LocalIP)
            mcastSocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, multicastOption)
            advdv_version = 1
        Catch e As Exception

        End Try
        ' Must run before the listen thread starts, because BeginListen reads into this buffer;
        ' ReDim with upper bound 20000 gives 20001 bytes.
        ReDim dataBuffer(bufferlength)
        Try
            ListenThread = New System.Threading.Thread(AddressOf Me.BeginListen)
            ListenThread.Priority = Threading.ThreadPriority.Lowest
            ListenThread.Start()
        Catch e As Exception

        End Try
        Try


            Dim nodeEp As New IPEndPoint(LocalIP, 4000)
            _NodeUdp = New UdpClient
            ' ReuseAddress lets this socket share port 4000 with other listeners on the same host.
            _NodeUdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _NodeUdp.Client.Bind(nodeEp)
            ' The UdpClient itself is passed as the async state so the callback can end and re-arm
            ' the receive on the same client.
            _NodeUdp.BeginReceive(AddressOf ReceiveMulticastCallback, _NodeUdp)
            ' The READ goes out through the node socket, so it is sent once that socket is bound.
            SendInitMsg()
        Catch e As Exception

        End Try


        AddHandler _Timer_CheckTerminals.Elapsed, AddressOf _Timer_CheckTerminals_Elapsed
        ' The handler is removed again in Close, so the timer stops touching the terminal table
        ' after shutdown.
        _Timer_CheckTerminals.Start()

        Dim RandProvider As New Random
        ' Random.Next(1, Int32.MaxValue) returns a value from 1 to Int32.MaxValue - 1, so the
        ' first id after SendMsg increments it is never 0.
        _SendMessageTid = Convert.ToUInt32(RandProvider.Next(1, Int32.MaxValue))



    End Sub
    ''' <summary>
    ''' Lets other code raise FullAdvertismentRequestReceived with any client as the sender, in the
    ''' same way as an incoming READ request.
    ''' </summary>
    Public Sub Raisefullad(client As LivewireAdvertismentClient)

        RaiseEvent FullAdvertismentRequestReceived(client, New StartEventArgs)
    End Sub
    Private Sub ReceiveMulticastCallback(ByVal ar As IAsyncResult)

        Try


            Dim iConnection As UdpClient = CType(ar.AsyncState, UdpClient)


            ' Close sets `_NodeUdp` to Nothing after closing it; a callback that fires afterwards
            ' finds no underlying socket and does not re-arm.
            If iConnection.Client Is Nothing Then
                'We've been stopped!
                Return
            End If

            ' --- Process the data! ---
            Try
                ' --- Fetch the data ---
                ' A receive error (e.g. the reply to a request sent to an unreachable port) also
                ' passes through the Finally below, which re-arms BeginReceive.
                Dim epFromReceive As IPEndPoint = Nothing
                Dim recData() As Byte = iConnection.EndReceive(ar, epFromReceive)

                Try
                    Dim rudpPack As New RUDPPacket(recData)
                    Try
                        'process the packet here
                        Dim cmsg As CMsgPacket = CMsgPacket.GetCMsg(rudpPack.Data)

                        ' Only NEST and READ messages are acted on. For NEST, bADVT 1 goes to the
                        ' full handler, 2 to the short handler, and both 3 and 4 to the allocation
                        ' handler; any other value or id is ignored.
                        Select Case cmsg.Id
                            Case "NEST"
                                Dim bADVT As Object = Nothing
                                If cmsg.Values.TryGetValue("bADVT", bADVT) Then
                                    Select Case Convert.ToInt16(bADVT)
                                        Case 1
                                            ProcessFullAdvertisment(cmsg, _LocalIP.ToString)
                                        Case 2
                                            ProcessShortAdvertisment(cmsg, _LocalIP.ToString)
                                        Case 3
                                            ProcessSACAdvertisment(cmsg)
                                        Case 4
                                            ProcessSACAdvertisment(cmsg)
                                    End Select
                                End If
                            Case "READ"
                                Dim bADVD As Object = Nothing
                                If cmsg.Values.TryGetValue("bADVD", bADVD) Then
                                    Dim val As Int16 = Convert.ToInt16(bADVD)
                                    ' Only a bADVD value of 1 counts as a full advertisement
                                    ' request; other values are dropped silently.
                                    If val = 1 Then
                                        'This is a full advert request
                                        RaiseEvent FullAdvertismentRequestReceived(Me, New StartEventArgs)
                                    End If
                                End If


                            Case Else


                        End Select
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    'Bad data received
                End Try
            Finally
                ' --- Start receiving again ---
                iConnection.BeginReceive(AddressOf Me.ReceiveMulticastCallback, iConnection)
            End Try
        Catch odx As ObjectDisposedException
            'This can occur during shutdown
        Catch ex As Exception
            'Some other, unexpected error
        End Try

    End Sub
    Public dataBuffer As Byte()
    Public bufferlength As Integer = 20000
    ''' <summary>
    ''' Runs on the background listen thread. It blocks in ReceiveFrom until a datagram arrives or
    ''' the socket is closed, and it stops for good after the first failure, because stop_receive is
    ''' never reset.
    ''' </summary>
    Private Sub BeginListen()

        Dim senderInfo As New IPEndPoint(_LocalIP, 0)
        Dim sender As EndPoint = senderInfo


        While Not (stop_receive)


            Try
                ' The sender endpoint starts as the local address with port 0 and is overwritten
                ' by ReceiveFrom with the real source of each datagram.
                Dim receivedDataLength As Integer = mcastSocket.ReceiveFrom(dataBuffer, sender)
                senderInfo = CType(sender, System.Net.IPEndPoint)


                Process_mcast_message(dataBuffer, receivedDataLength, senderInfo.Address.ToString)
            Catch ex As Exception

                ' Closing the socket from Close also reaches this line, so a shutdown is logged
                ' here as a failure as well.
                Console.WriteLine("Multicast ReceiveFrom() failed: " + ex.Message)
                stop_receive = True

            End Try
        End While
        mcastSocket.Close()

    End Sub
    ''' <summary>
    ''' Uses the same dispatch as ReceiveMulticastCallback. Every exception is swallowed so that one
    ''' malformed datagram cannot escape into BeginListen and end the listen loop.
    ''' </summary>
    Private Sub Process_mcast_message(ByVal bteReceiveData() As Byte, ByVal count As Integer, ByVal sender As String)
        Try
            Try
                Try
                    Dim rudpPack As New RUDPPacket(bteReceiveData)
                    Try
                        'process the packet here
                        Dim cmsg As CMsgPacket = CMsgPacket.GetCMsg(rudpPack.Data)

                        Select Case cmsg.Id
                            Case "NEST"
                                Dim bADVT As Object = Nothing
                                If cmsg.Values.TryGetValue("bADVT", bADVT) Then
                                    Select Case Convert.ToInt16(bADVT)
                                        Case 1
                                            ProcessFullAdvertisment(cmsg, _LocalIP.ToString)
                                        Case 2
                                            ProcessShortAdvertisment(cmsg, _LocalIP.ToString)
                                        Case 3
                                            ProcessSACAdvertisment(cmsg)
                                        Case 4
                                            ProcessSACAdvertisment(cmsg)
                                    End Select
                                End If
                            Case "READ"
                                Dim bADVD As Object = Nothing
                                If cmsg.Values.TryGetValue("bADVD", bADVD) Then
                                    Dim val As Int16 = Convert.ToInt16(bADVD)
                                    If val = 1 Then
                                        'This is a full advert request
                                        RaiseEvent FullAdvertismentRequestReceived(Me, New StartEventArgs)
                                    End If
                                End If


                            Case Else


                        End Select
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    'Bad data received
                End Try
            Finally
            End Try
        Catch odx As ObjectDisposedException
            'This can occur during shutdown
        Catch ex As Exception
            'Some other, unexpected error
        End Try
    End Sub
    Private send_lock As New Object
    Private source_lock As New Object
    Public locklist As New Dictionary(Of IPAddress, String)
    ''' <summary>
    ''' Sends a new TCP client the current state: the total source count across all terminals, then
    ''' either a CREATE line per source when term is empty, or a READ request to the terminal whose
    ''' HardwareId equals term. A non-empty term must be numeric text, because CDbl converts it.
    ''' </summary>
    Public Sub SendClientUpdate(ByVal newclient As TCP_Client, Optional term As String = "")
        Dim sourcecnt As Integer = 0
        SyncLock _TerminalsSync


            For Each terminal In _Terminals
                sourcecnt = terminal.Value.Sources.Count + sourcecnt

            Next
            ' Unlike the change notifications elsewhere, which pass Nothing, this passes the
            ' joining client as the second argument.
            TCP_Client.broadcastmessage("<STATE><SRCCOUNT>" & sourcecnt & "</SRCCOUNT></STATE>" & vbCrLf, newclient)

            If term = "" Then
                For Each terminal In _Terminals
                    For Each source In terminal.Value.Sources

                        TCP_Client.broadcastmessage("<STATE><CREATE><TERMID>" & terminal.Value.HardwareId & "</TERMID><TERMNAME>" & XmlText(terminal.Value.TerminalName) & "</TERMNAME><TERMADDR>" & terminal.Value.IpAddress.ToString & "</TERMADDR><SRCNAME>" & XmlText(source.Value.name) & "</SRCNAME><SRCADDR>" & source.Value.sourceaddress.ToString & "</SRCADDR><RTPP>" & source.Value.fast & "</RTPP></CREATE></STATE>" & vbCrLf, newclient)

                    Next
                Next
            Else
                For Each terminal In _Terminals
                    ' Example: term "300" matches only the terminal whose HardwareId is 300, and
                    ' only that terminal receives a READ at its IpAddress and ListenPort.
                    If terminal.Value.HardwareId = CDbl(term) Then
                        Me.RequestFullAdvertisment(New IPEndPoint(terminal.Value.IpAddress, terminal.Value.ListenPort))
                    End If
                Next
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Merges one full-advertisement packet into the terminal table. Source entries are collected
    ''' across packets until their count matches wNUMS. The terminal's source set is then rebuilt:
    ''' stale sources are removed, and new or changed ones are created or updated, each change
    ''' broadcast as an XML STATE line.
    ''' </summary>
    Public Sub ProcessFullAdvertisment(ByVal cMsg As CMsgPacket, ByVal sender As String)
        ' These lookups run before the Try, so a packet without mTERM or its fields throws to the
        ' receive handler, which swallows it.
        Dim mTermMsg As CMsgPacket = CType(cMsg.Values("mTERM"), CMsgPacket)

        Dim dADVV As Integer = Convert.ToInt32(mTermMsg.Values("dADVV"))
        Dim wHWID As Integer = Convert.ToInt32(mTermMsg.Values("wHWID"))

        Dim wNUMS As Int16 = Convert.ToInt16(mTermMsg.Values("wNUMS"))
        Dim dINIP As IPAddress = Common.GetIp(Convert.ToInt32(mTermMsg.Values("dINIP")))
        Dim wUDPC As Int16 = Convert.ToInt16(mTermMsg.Values("wUDPC"))
        Dim bvATRN As String = Common.GetString(DirectCast(mTermMsg.Values("bvATRN"), Byte()))
        Dim changed As Boolean = False
        Dim term As LivewireTerminal = Nothing
        SyncLock _TerminalsSync
            Try
                If _Terminals.TryGetValue(wHWID, term) Then
                    term.UpdateLastContact()

                Else
                    'This is a new terminal

                    term = New LivewireTerminal(wHWID, 0, dINIP, wUDPC, bvATRN, wNUMS)
                    _Terminals.Add(wHWID, term)

                    'RaiseEvent for new terminal added
                    RaiseEvent TerminalChanged(Me, New TerminalChangeEventArgs() With {.Terminal = term, .Removed = False})

                End If


                ' A partial set that has not grown for more than 10 seconds is discarded. Example:
                ' if 2 of 3 entries arrived and the third never came, the next packet after 10
                ' seconds starts counting from zero.
                If term.CachedSourceMessages.Count > 0 AndAlso _
                    DateTime.UtcNow - term.CachedSourceMessagesChanged > TimeSpan.FromSeconds(10) Then


                    term.CachedSourceMessages.Clear()
                    term.ProcessCount = 0


                End If

                ' Full advertisements can arrive split over several packets. Each "mS" entry is
                ' cached under its dFSID address and counted, and the rest of this method runs
                ' only once the count reaches the terminal's wNUMS. A repeated dFSID is neither
                ' cached nor counted again.
                For Each entry In cMsg.Values
                    If entry.Key.StartsWith("mS") Then
                        Dim mSourceMsg As CMsgPacket = DirectCast(entry.Value, CMsgPacket)
                        Dim dPSID As Integer = Convert.ToInt32(mSourceMsg.Values("dPSID"))
                        Dim dfsid As System.Net.IPAddress = Common.GetIp(Convert.ToInt32(mSourceMsg.Values("dFSID")))
                        If Not term.CachedSourceMessages.ContainsKey(dfsid) Then
                            term.ProcessCount += 1
                            term.CachedSourceMessages.Add(dfsid, mSourceMsg)
                            term.CachedSourceMessagesChanged = DateTime.UtcNow
                        End If

                    End If
                Next

                ' Example: with wNUMS = 3, a first packet carrying two new mS entries leaves
                ' ProcessCount at 2 and exits here with the cache kept; a second packet with one
                ' more brings it to 3 and the rebuild runs. Exit Sub inside SyncLock still
                ' releases the lock.
                If term.ProcessCount <> wNUMS Then
                    Exit Sub
                End If

                term.Update(dADVV, dINIP, wUDPC, bvATRN, wNUMS)

                ' Keys are copied to a list first, because Sources.Remove inside the loop would
                ' otherwise change the collection being enumerated.
                Dim currentSources = term.Sources.Keys.ToList
                currentSources.ForEach(
                Function(k)

                    ' A source is removed when its address is missing from the just-completed set
                    ' of cached entries, that is, the terminal no longer advertises it.
                    If Not term.CachedSourceMessages.ContainsKey(k) Then
                        TCP_Client.broadcastmessage("<STATE><TERMID>" & term.HardwareId & "</TERMID><TERMNAME>" & XmlText(term.TerminalName) & "</TERMNAME><TERMADDR>" & term.IpAddress.ToString & "</TERMADDR><REMOVE>" & k.ToString & "</REMOVE></STATE>" & vbCrLf, Nothing)


                        term.Sources.Remove(k)
                        changed = True


                    End If

                End Function)

                For Each entry In term.CachedSourceMessages
                    Dim mSourceMsg As CMsgPacket = entry.Value
                    Dim sourceName As String = Common.GetString(DirectCast(mSourceMsg.Values("bvPSNM"), Byte()))
                    Dim sourceFast As Byte = Convert.ToByte(mSourceMsg.Values("bFAST"))
                    Dim sourceFsId As System.Net.IPAddress = Common.GetIp(Convert.ToInt32(mSourceMsg.Values("dFSID")))
                    Dim sourceBsId = Common.GetIp(Convert.ToInt32(mSourceMsg.Values("dBSID")))

                    Dim oldSource As LivewireSource = Nothing
                    If term.Sources.TryGetValue(sourceFsId, oldSource) Then
                        ' An existing source is rewritten and an UPDATE is broadcast only when
                        ' HasChanged reports a difference for this dADVV.
                        If oldSource.HasChanged(dADVV) Then
                            oldSource.Update(dADVV, sourceName, sourceFast, sourceFsId, sourceBsId)
                            TCP_Client.broadcastmessage("<STATE><UPDATE><TERMID>" & term.HardwareId & "</TERMID><TERMNAME>" & XmlText(term.TerminalName) & "</TERMNAME><TERMADDR>" & term.IpAddress.ToString & "</TERMADDR><SRCNAME>" & XmlText(sourceName) & "</SRCNAME><SRCADDR>" & sourceFsId.ToString & "</SRCADDR><RTPP>" & sourceFast & "</RTPP></UPDATE></STATE>" & vbCrLf, Nothing)
                            changed = True

                        End If
                    Else
                        TCP_Client.broadcastmessage("<STATE><CREATE><TERMID>" & term.HardwareId & "</TERMID><TERMNAME>" & XmlText(term.TerminalName) & "</TERMNAME><TERMADDR>" & term.IpAddress.ToString & "</TERMADDR><SRCNAME>" & XmlText(sourceName) & "</SRCNAME><SRCADDR>" & sourceFsId.ToString & "</SRCADDR><RTPP>" & sourceFast & "</RTPP></CREATE></STATE>" & vbCrLf, Nothing)


                        ' locklist is passed through to every newly created source.
                        term.CreateSource(sourceName, sourceFast, sourceFsId, sourceBsId, locklist)

                        changed = True

                    End If

                Next
                ' Clearing the cache and the count here means the next full advertisement must
                ' gather its entries again from zero.
                term.CachedSourceMessages.Clear()
                term.ProcessCount = 0

                If changed Then
                    RaiseEvent TerminalChanged(Me, New TerminalChangeEventArgs() With {.Terminal = term})
                    OnSourceListChanged()


                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Never changes sources. A known terminal only has its contact time refreshed, while an
    ''' unknown one gets a READ sent to its advertised dINIP:wUDPC so that a full advertisement
    ''' follows.
    ''' </summary>
    Public Sub ProcessShortAdvertisment(ByVal cMsg As CMsgPacket, ByVal sender As String)
        Dim mTermMsg As CMsgPacket = CType(cMsg.Values("mTERM"), CMsgPacket)
        Dim term As LivewireTerminal = Nothing
        Dim wHWID As Integer = Convert.ToInt32(mTermMsg.Values("wHWID"))
        If _Terminals.TryGetValue(wHWID, term) Then
            'An existing terminal
            term.UpdateLastContact()
        Else
            'A new terminal!
            Dim dINIP As IPAddress = Common.GetIp(Convert.ToInt32(mTermMsg.Values("dINIP")))
            Dim wUDPC As UInt16 = Convert.ToUInt16(mTermMsg.Values("wUDPC"))
            Me.RequestFullAdvertisment(New IPEndPoint(dINIP, wUDPC))
        End If
    End Sub


    ''' <summary>
    ''' Applies busy or allocation updates to sources of terminals that are already known; terminals
    ''' and sources that are not in the table are ignored. Each source is located by converting its
    ''' dPSID with Common.ToLivewireAddress.
    ''' </summary>
    Public Sub ProcessSACAdvertisment(ByVal cMsg As CMsgPacket)
        Dim mTermMsg As CMsgPacket = CType(cMsg.Values("mTERM"), CMsgPacket)
        Dim term As LivewireTerminal = Nothing
        Dim wHWID As Integer = Convert.ToInt32(mTermMsg.Values("wHWID"))
        SyncLock _TerminalsSync
            If _Terminals.TryGetValue(wHWID, term) Then
                For Each entry In cMsg.Values
                    If entry.Key.StartsWith("mS") Then
                        Dim mSourceMsg As CMsgPacket = DirectCast(entry.Value, CMsgPacket)

                        Dim source As LivewireSource = Nothing
                        Dim sourceAddress As IPAddress = Common.ToLivewireAddress(Convert.ToInt32(mSourceMsg.Values("dPSID")))
                        If term.Sources.TryGetValue(sourceAddress, source) Then
                            Dim qBUSY As Int64 = Convert.ToInt64(mSourceMsg.Values("qBUSY"))

                            ' Fires on the first allocation message for a source, and afterwards
                            ' only when qBUSY differs from the stored Busy value, so repeated
                            ' identical messages raise no event.
                            If (Not source.AllocationRcvd) OrElse source.Busy <> qBUSY Then
                                source.Busy = qBUSY
                                Dim newAllocatedAddr As IPEndPoint = source.BusyFaderAddress
                                If newAllocatedAddr IsNot Nothing Then
                                    ' The allocated endpoint derived from Busy is turned into a
                                    ' terminal name, or its dotted address when no terminal
                                    ' matches.
                                    source.AllocatedTerminal = Me.ResolveTerminalName(newAllocatedAddr.Address)
                                Else
                                    source.AllocatedTerminal = Nothing
                                End If

                                RaiseEvent SAChanged(Me, New LivewireSourceAllocationChangeEventArgs() With {.Source = source})
                            End If
                        End If
                    End If
                Next
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Sends a READ command to the specified IP endpoint causing that unit to send its full advertisment
    ''' </summary>
    ''' <param name="ep"></param>
    ''' 
    Public Sub RequestFullAdvertisment(ByVal ep As IPEndPoint)
        Dim readMsg As New CMsgPacket("READ")
        readMsg.Values.Add("ADVD", Convert.ToByte(1))
        readMsg.Values.Add("PVER", Convert.ToUInt16(3))
        SendMsg(readMsg, ep)
    End Sub
    ''' <summary>
    ''' Each socket is checked for Nothing before closing, except mcastSocket, which the constructor
    ''' always creates.
    ''' </summary>
    Public Sub Close()
        If _MulticastUdp IsNot Nothing Then
            _MulticastUdp.DropMulticastGroup(_multicastGroup)
            _MulticastUdp.Close()
            _MulticastUdp = Nothing

        End If

        If _NodeUdp IsNot Nothing Then
            _NodeUdp.Close()
            _NodeUdp = Nothing
        End If
        ' Closing the socket ends the blocking ReceiveFrom, so the listen thread stops.
        mcastSocket.Close()
        RemoveHandler _Timer_CheckTerminals.Elapsed, AddressOf _Timer_CheckTerminals_Elapsed
        _Timer_CheckTerminals.Stop()
    End Sub
    Private disposedValue As Boolean = False

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeated Dispose calls close the sockets only once.
        If Not Me.disposedValue Then
            If disposing Then
                Close()
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
    Private Sub _Timer_CheckTerminals_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Try
            SyncLock _TerminalsSync

                ' The terminal list is copied first, so RemoveTerminal can delete entries while
                ' the loop runs; exceptions are swallowed so the timer keeps firing.
                _Terminals.Values.ToList.ForEach(Function(p)
                                                     If p.Lapsed Then
                                                         RemoveTerminal(p)
                                                     End If
                                                 End Function)
            End SyncLock
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Callers must already hold `_TerminalsSync`, because this removes from `_Terminals` without
    ''' locking; both of its callers do.
    ''' </summary>
    Private Sub RemoveTerminal(ByVal terminal As LivewireTerminal)
        _Terminals.Remove(terminal.HardwareId)
        RaiseEvent TerminalChanged(Me, New TerminalChangeEventArgs() With {.Terminal = terminal, .Removed = True})
        OnSourceListChanged()
    End Sub

    Public Function ResolveTerminalName(ByVal busyAddress As IPAddress) As String
        If busyAddress Is Nothing Then
            Return Nothing
        End If


        Dim bytes As Byte() = busyAddress.GetAddressBytes()

        Array.Reverse(bytes)


        Dim hardwareId As UInt16 = BitConverter.ToUInt16(bytes, 0)

        Dim terminal As LivewireTerminal = _Terminals.Values.FirstOrDefault(Function(p) p.HardwareId = hardwareId)


        If terminal Is Nothing Then
            Return busyAddress.ToString()
        Else
            Return terminal.TerminalName
        End If
    End Function

    Public ReadOnly Property SourceList As String
        Get
            Dim builder As New StringBuilder()

            ' Sources already evicts lapsed terminals, so this text lists only live ones, each on
            ' its own line after a leading line break.
            Sources.ToList.ForEach(Function(s)

                                       builder.AppendLine()
                                       builder.AppendFormat("{0} - {1}@{2} - Address: {3} - Allocated: {4}", s.PrimarySourceId, s.SourceName, s.Terminal.TerminalName, s.sourceaddress, s.AllocationText)

                                   End Function)
            Return builder.ToString()
        End Get
    End Property

    Private Sub OnSourceListChanged()
        RaiseEvent SourceListChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Escapes the XML special characters and turns CR and LF into character references, so a name
    ''' cannot break a STATE line, which ends with vbCrLf.
    ''' </summary>
    Private Shared Function XmlText(ByVal value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return System.Security.SecurityElement.Escape(value).Replace(vbCr, "&#13;").Replace(vbLf, "&#10;")
    End Function

    ''' <summary>
    ''' Builds a fresh list on each read and, as a side effect, evicts lapsed terminals and raises
    ''' their change events under the lock.
    ''' </summary>
    Public ReadOnly Property Sources() As List(Of LivewireSource)
        Get
            Dim sourceItems As New List(Of LivewireSource)
            SyncLock _TerminalsSync
                _Terminals.Values.ToList.ForEach(Sub(t)

                                                     If t.Lapsed() Then
                                                         Me.RemoveTerminal(t)
                                                     Else


                                                         t.Sources.Values.ToList.ForEach(Function(s)
                                                                                             sourceItems.Add(s)
                                                                                         End Function)
                                                     End If
                                                 End Sub)
            End SyncLock

            Return sourceItems
        End Get
    End Property
    ''' <summary>
    ''' Returns the same SortedList that the handlers change under `_TerminalsSync`, not a copy.
    ''' </summary>
    Public ReadOnly Property Terminals() As SortedList(Of Integer, LivewireTerminal)
        Get
            Return _Terminals
        End Get
    End Property

    Private Sub SendMsg(ByVal msg As CMsgPacket, ByVal dest As IPEndPoint)
        ' Wraps from UInt32.MaxValue to 1 rather than 0. Example: an id of MaxValue - 1 sends as
        ' MaxValue, and the send after that uses 1.
        If _SendMessageTid = UInt32.MaxValue Then
            _SendMessageTid = 1
        Else
            _SendMessageTid += 1
        End If

        Dim msgBytes() As Byte = msg.ToBytes()

        Dim rudpPack As New RUDPPacket(3, 0, 2, 7, _SendMessageTid, 0, 0, 0, msgBytes)
        Dim pacData() As Byte = rudpPack.ToBytes()


        ' When the node socket is closed or never bound, the message is dropped without any error.
        If _NodeUdp IsNot Nothing Then
            _NodeUdp.Send(pacData, pacData.Length, dest)
        End If
    End Sub
    ''' <summary>
    ''' The initial discovery request: a READ with ADVD 1 and PVER 3, nested inside a NEST and sent
    ''' to the multicast group on port 4001.
    ''' </summary>
    Private Sub SendInitMsg()
        Dim NestMsg As New CMsgPacket("NEST")

        Dim readMsg As New CMsgPacket("READ")
        readMsg.Values.Add("ADVD", Convert.ToByte(1))
        readMsg.Values.Add("PVER", Convert.ToUInt16(3))
        NestMsg.Values.Add("READ", readMsg)
        SendMsg(NestMsg, New System.Net.IPEndPoint(DefaultMulticastGroup, 4001))


    End Sub
#Region "SourceAllocation"
    ''' <summary>
    ''' Tells the node at nodeAddress:4000 that source psid is allocated to allocatedAddress. The
    ''' endpoint is packed into an 8-byte BUSY value by swapping each address byte pair and placing
    ''' the port between them.
    ''' </summary>
    Public Sub SendSourceAllocated(ByVal psid As Integer, ByVal nodeAddress As IPAddress, ByVal allocatedAddress As IPEndPoint)

        Dim NestMsg As New CMsgPacket("NEST")

        Dim inner As New CMsgPacket("WRIN")
        Dim allocatedAddressBytes() As Byte = allocatedAddress.Address.GetAddressBytes


        Dim portBytes() As Byte = BitConverter.GetBytes(Convert.ToUInt16(allocatedAddress.Port))
        'MARK: - Busy offset
        Dim busyValueBytes() As Byte = {allocatedAddressBytes(1), allocatedAddressBytes(0), portBytes(0), portBytes(1), allocatedAddressBytes(3), allocatedAddressBytes(2), 2, 0}
        Dim busyValue As Int64 = BitConverter.ToInt64(busyValueBytes, 0)
        inner.Values.Add("PSID", psid)
        inner.Values.Add("BUSY", busyValue)

        NestMsg.Values.Add("S001", inner)


        SendMsg(NestMsg, New System.Net.IPEndPoint(nodeAddress, 4000))



    End Sub
    ''' <summary>
    ''' Sends BUSY as 0 for the source. The same packed endpoint layout that SendSourceAllocated
    ''' puts in BUSY is carried here as a separate SPECIALTAG2 value on the outer message.
    ''' </summary>
    Public Sub SendSourceReleased(ByVal psid As Integer, ByVal nodeAddress As IPAddress, ByVal allocatedAddress As IPEndPoint)
        Dim NestMsg As New CMsgPacket("NEST")

        Dim inner As New CMsgPacket("WRIN")
        Dim allocatedAddressBytes() As Byte = allocatedAddress.Address.GetAddressBytes


        Dim portBytes() As Byte = BitConverter.GetBytes(Convert.ToUInt16(allocatedAddress.Port))
        'MARK: - Busy offset
        Dim busyValueBytes() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}
        Dim busyValue As Int64 = BitConverter.ToInt64(busyValueBytes, 0)

        Dim subAddressBytes() As Byte = {allocatedAddressBytes(1), allocatedAddressBytes(0), portBytes(0), portBytes(1), allocatedAddressBytes(3), allocatedAddressBytes(2), 2, 0}
        Dim subAddress As Int64 = BitConverter.ToInt64(subAddressBytes, 0)

        inner.Values.Add("PSID", psid)
        inner.Values.Add("BUSY", busyValue)

        NestMsg.Values.Add("S001", inner)
        NestMsg.Values.Add(CMsgPacket.SPECIALTAG2, subAddress)


        SendMsg(NestMsg, New System.Net.IPEndPoint(nodeAddress, 4000))
    End Sub

#End Region
#Region "Inner Classes"

    ''' <summary>
    ''' Value type holding one source's fields. The constructor fills fasm, bast, basm and stpl with
    ''' fixed values instead of taking them as arguments.
    ''' </summary>
    Public Structure Source
        Public primarySourceId As Integer
        Public shareable As Byte
        Public sourceAddress As IPAddress
        Public fast As Byte
        Public fasm As Byte
        Public backfeedAddress As IPAddress
        Public bast As Byte
        Public basm As Byte
        Public lwProtocolId As Integer
        Public stpl As Byte
        Public sourceName As String

        Public Sub New(ByVal primarySourceId As Integer, ByVal shareable As Byte, ByVal sourceAddress As IPAddress, ByVal fast As Byte, ByVal backfeedAddress As IPAddress,
                       ByVal lwProtocolId As Integer, ByVal sourceName As String)
            Me.primarySourceId = primarySourceId
            Me.shareable = shareable
            Me.sourceAddress = sourceAddress
            Me.fast = fast
            Me.fasm = 2
            Me.backfeedAddress = backfeedAddress
            Me.bast = 1
            Me.basm = 0
            Me.lwProtocolId = lwProtocolId
            Me.stpl = 0
            Me.sourceName = sourceName

        End Sub

    End Structure

#End Region

End Class
