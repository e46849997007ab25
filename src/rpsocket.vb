Option Compare Text
Imports System.Globalization
Imports System.IO
Imports System.Linq.Expressions
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports FragLabs.Aural.Encoding
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One instance serves one WebSocket connection. PCM from multicast RTP streams or a sound card
''' goes into a 48 kHz stereo mixer. The mixed audio is encoded into Opus frames, and each frame is
''' pushed to the client as a binary message. On open the client must authenticate. After that, JSON
''' messages can switch the source or the bitrate.
''' </summary>
Public Class rpsocket
    Inherits WebSocketSharp.Server.WebSocketBehavior

    Sub New()
    End Sub

    ''' <summary>
    ''' Samples per channel in one Opus frame; at 48 kHz, 960 samples is 20 ms.
    ''' </summary>
    Private _segmentFrames As Int32

    ''' <summary>
    ''' Size in bytes of one PCM input frame for the encoder; Encode cuts its data into chunks of
    ''' exactly this size.
    ''' </summary>
    Private _bytesPerSegment As Int32

    ''' <summary>
    ''' Running total of Opus bytes produced by Encode; nothing here reads or resets it.
    ''' </summary>
    Private _bytesSent As System.UInt64

    Public _encoder As FragLabs.Aural.Encoding.OpusEncoder

    Public _wavein As NAudio.Wave.WaveInEvent

    ''' <summary>
    ''' Name of the active source: the multicast address list or the sound card product name, set
    ''' whenever the source is switched.
    ''' </summary>
    Public currentsource As String = "239.192.0.1"

    Public settings As RemoteServerSettings

    ''' <summary>
    ''' Holds 16-bit 48 kHz stereo PCM from the sound card or from RecieveRTPBytes until Encode
    ''' pulls it through the mixer.
    ''' </summary>
    Public buffer As NAudio.Wave.BufferedWaveProvider

    ''' <summary>
    ''' Mixes every input as IEEE float; Encode reads it back as 16-bit PCM, so each input must
    ''' match 48 kHz stereo.
    ''' </summary>
    Public mixer As SampleProviders.MixingSampleProvider

    Public upconvert As Wave16ToFloatProvider

    Public downconvert As WaveFloatTo16Provider


    ''' <summary>
    ''' Stays empty when the login used username and password, because no cookie record exists then.
    ''' </summary>
    Public sessionid As String = ""

    Public user As rpuser = Nothing

    Public cuser As DordaTro.RemotePlay.CookieUser = Nothing

    ''' <summary>
    ''' Set only by SetupSession, once one of the authentication methods succeeds.
    ''' </summary>
    Public isLoggedIn As Boolean = False



    Public _guid As String = Guid.NewGuid.ToString

    Public Event DropMcast(mcast As String)

    ''' <summary>
    ''' Tail bytes from the last Encode call that were too few for a whole frame; they are put in
    ''' front of the next read. Starts empty.
    ''' </summary>
    Private _notEncodedBuffer As [Byte]() = New [Byte](-1) {}


    ''' <summary>
    ''' Wires the buffer into the mixer as its first input, then sets up the Opus encoder at 64 kbps
    ''' with 960-sample frames.
    ''' </summary>
    Public Sub New(settings As RemoteServerSettings)
        Me.settings = settings
        buffer = New BufferedWaveProvider(New WaveFormat(48000, 16, 2))
        mixer = New SampleProviders.MixingSampleProvider(NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))
        ' The buffer stays an input only until a source switch calls RemoveAllMixerInputs;
        ' AddSoundCardReceiver adds it back.
        mixer.AddMixerInput(buffer.ToSampleProvider)

        _encoder = OpusEncoder.Create(48000, 2, FragLabs.Aural.Encoding.Opus.Application.Audio)
        _bytesSent = 0
        _segmentFrames = 960
        _encoder.Bitrate = 64000
        ' Computed once here; a later bitrate change does not alter the PCM bytes needed per
        ' frame.
        _bytesPerSegment = _encoder.FrameByteCount(_segmentFrames)
    End Sub

    ''' <summary>
    ''' Array.Clear zeroes the leftover bytes but keeps the array's length, so the next Encode still
    ''' prepends that many bytes, now silent.
    ''' </summary>
    Public Sub eraseBuffers()
        System.Array.Clear(_notEncodedBuffer, 0, _notEncodedBuffer.Length)

        buffer.ClearBuffer()
    End Sub

    ''' <summary>
    ''' Pulls length bytes of mixed 16-bit PCM, prepends the leftover tail, encodes every whole
    ''' frame and sends each one, then keeps the remainder for the next call.
    ''' </summary>
    Private Sub Encode(length As Integer)
        ' Any exception ends this call quietly. The leftover tail may already have been replaced
        ' by then, and frames not yet sent in this pass are dropped.
        Try
            Dim src = New [Byte](length - 1) {}
            ' Reading the mixer through a 16-bit wrapper gives the encoder the same sample format
            ' that _bytesPerSegment was computed for.
            mixer.ToWaveProvider16.Read(src, 0, length)

            Dim data = New [Byte](length + _notEncodedBuffer.Length - 1) {}

            For i = 0 To _notEncodedBuffer.Length - 1
                data(i) = _notEncodedBuffer(i)
            Next

            For i = 0 To length - 1
                data(i + _notEncodedBuffer.Length) = src(i)
            Next

            Dim frameByteSize As Integer = _bytesPerSegment
            ' Example with a 3840-byte frame: 1000 leftover bytes plus 7680 new bytes make 8680.
            ' That gives 2 segments, segmentsEnd of 7680, and 1000 bytes carried over.
            Dim segmentCount = Convert.ToInt32(Math.Floor(New Decimal(data.Length) / New Decimal(frameByteSize)))
            Dim segmentsEnd = segmentCount * frameByteSize
            Dim notEncodedCount = data.Length - segmentsEnd
            ' When the data divides evenly, notEncodedCount is 0 and this becomes an empty array,
            ' matching the initial state.
            _notEncodedBuffer = New [Byte](notEncodedCount - 1) {}

            For i = 0 To notEncodedCount - 1
                _notEncodedBuffer(i) = data(segmentsEnd + i)
            Next ' iterate and encode

            For i = 0 To segmentCount - 1
                ' Gather up bytes for this segment.
                Dim frame = New [Byte](frameByteSize - 1) {}

                For f = 0 To frame.Length - 1
                    frame(f) = data(i * frameByteSize + f)
                Next ' Encode the frame.

                Dim encodedLength As Int32
                ' The returned array can be longer than the packet, so only the first
                ' encodedLength bytes are copied out before sending.
                Dim encoded = _encoder.Encode(frame, frame.Length, encodedLength)
                _bytesSent += CType(encodedLength, System.UInt64)


                Dim ready = New [Byte](encodedLength - 1) {}
                Array.Copy(encoded, ready, encodedLength)

                ' Without a context, frames are still encoded and counted but nothing is sent.
                If Context IsNot Nothing Then
                    Context.WebSocket.Send(ready)
                End If
            Next
        Catch e As Exception
        End Try
    End Sub

    Public ReadOnly Property EndPoint As String
        Get
            Return Context.UserEndPoint.ToString()
        End Get
    End Property
    ''' <summary>
    ''' Shuts down everything this connection owns. RTP inputs drop their multicast membership and
    ''' disconnect, then all mixer inputs are removed, recording stops, and the socket closes.
    ''' OnClose, OnError and rejected logins all call it.
    ''' </summary>
    Public Sub Dispose()
        If mixer IsNot Nothing Then



            For index = 0 To mixer.MixerInputs.Count - 1
                ' Under Option Compare Text this type-name test ignores case.
                If (mixer.MixerInputs(index)).GetType.Name = "RTPStream" Then
                    TryCast(mixer.MixerInputs(index), RTPStream).DropMcast()
                    TryCast(mixer.MixerInputs(index), RTPStream).Disconnect()
                End If


            Next

            mixer.RemoveAllMixerInputs()


        End If
        If Me._wavein IsNot Nothing Then
            Me._wavein.StopRecording()
            Me._wavein.Dispose()
            Me._wavein = Nothing
        End If
        Context.WebSocket.Close()

    End Sub

    ''' <summary>
    ''' Changes the live encoder bitrate and reports it with two text messages. The reported rate is
    ''' read back from the encoder, so it shows what the encoder holds.
    ''' </summary>
    Public Sub updateEncodingRate(Optional rate As Integer = 64000)
        _encoder.Bitrate = rate
        Context.WebSocket.Send("Encoder_Updated")
        Context.WebSocket.Send("Encoder_Rate=" + _encoder.Bitrate.ToString)
    End Sub
    ''' <summary>
    ''' A locked switch is applied only for an admin user; for anyone else nothing changes and no
    ''' message is sent. Unlocked switches are always applied.
    ''' </summary>
    Public Sub UpdateSourceMcast(Source As String, lock As Boolean)

        If lock Then 'Only Administrators can take over locked

            If user IsNot Nothing AndAlso user.isAdmin Then


                GetAddress(Source)

                ' Existing RTP streams must be told to drop and disconnect before
                ' RemoveAllMixerInputs loses the references to them.
                Me.RemoveMcastReciever()

                currentsource = Source
                mixer.RemoveAllMixerInputs()
                AddMcastReceiver(Source)


            End If

        Else

            GetAddress(Source)

            Me.RemoveMcastReciever()

            currentsource = Source
            mixer.RemoveAllMixerInputs()
            AddMcastReceiver(Source)

        End If

        ' Send Success
        If mixer.MixerInputs.Count > 0 Then
            ' Success is reported only if at least one stream was added, so an address list that
            ' yields no valid addresses sends nothing.
            Context.WebSocket.Send("Source_Updated")
        End If


    End Sub

    ''' <summary>
    ''' Splits a comma-separated source string and keeps only entries that Utils.IsValidIPAddress
    ''' accepts. Entries are not trimmed, and a null source is treated as an empty string.
    ''' </summary>
    Function GetAddress(source As String) As List(Of String)
        Dim addresses As New List(Of String)
        Dim sources() As String = If(source, "").Split(",")

        For i = 0 To sources.Count - 1
            If Utils.IsValidIPAddress(sources(i)) Then
                addresses.Add(sources(i))

            End If
        Next

        Return addresses
    End Function

    ''' <summary>
    ''' AddSoundCardReceiver does nothing while _wavein exists, so any running capture is stopped
    ''' and disposed first.
    ''' </summary>
    Public Sub UpdateSourceSoundCard(Source As Integer)
        If _wavein IsNot Nothing Then
            _wavein.StopRecording()
            currentsource = GetSoundCardName(Source)
            _wavein.Dispose()
            _wavein = Nothing

            AddSoundCardReceiver(Source)
        Else

            AddSoundCardReceiver(Source)

        End If

    End Sub

    ''' <summary>
    ''' Replaces all mixer inputs with one RTPStream per valid address. Only the first stream's
    ''' DataReceived event drives Encode; the other streams are mixed in whenever that read happens.
    ''' </summary>
    Public Sub AddMcastReceiver(source As Object)
        eraseBuffers()

        ' Any sound card capture is stopped first, so the two kinds of source never feed the mixer
        ' at the same time.
        RemoveSoundCardReceiver()

        Dim addresses As List(Of String) = GetAddress(source)

        mixer.RemoveAllMixerInputs()

        For i = 0 To addresses.Count - 1

            If Utils.IsValidIPAddress(addresses.Item(i)) Then

                Dim stream As New RTPStream(addresses.Item(i), settings.axiabind)

                mixer.AddMixerInput(stream)

                ' Hooking only one stream gives one Encode call per packet interval instead of one
                ' per stream.
                If i = 0 Then
                    AddHandler stream.DataReceived, Sub(length As Integer)


                                                         Encode(length)
                                                     End Sub
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Turns one raw RTP packet into 16-bit stereo PCM, queues it in the buffer, and encodes the
    ''' same number of bytes from the mixer.
    ''' </summary>
    Public Sub RecieveRTPBytes(rx As NF.MulticastReceiver, bytes() As Byte)

        Dim rtpPacket As New NF.RTPPacket(bytes)
        Dim pcm() As Byte = NF.MulticastReceiver.RepackStream(rtpPacket.Data, 16, 2)
        Dim length As Integer = pcm.Length

        buffer.AddSamples(pcm, 0, length)
        Encode(length)

    End Sub

    ''' <summary>
    ''' Opens capture on the given device at 48 kHz, 16-bit stereo, and feeds it into the mixer
    ''' through the buffer. A missing or non-numeric index falls back to device 0.
    ''' </summary>
    Public Sub AddSoundCardReceiver(Optional ByVal ind As Object = 0)

        eraseBuffers()
        Try
            ind = Int16.Parse(ind)

        Catch ex As Exception
            ind = 0
        End Try
        If _wavein Is Nothing Then
            _wavein = New WaveInEvent()

            _wavein.DeviceNumber = ind
            currentsource = GetSoundCardName(ind)
            _wavein.WaveFormat = New NAudio.Wave.WaveFormat(48000, 16, 2)
            ' This clears every mixer input, including the buffer, so the buffer has to be added
            ' again on the next line.
            RemoveMcastReciever()
            mixer.AddMixerInput(New Wave16ToFloatProvider(buffer))
            ' Each capture callback queues the recorded bytes and runs Encode, so the sound card's
            ' timing drives output.
            AddHandler _wavein.DataAvailable, AddressOf RecieveSoundCardBytes

            _wavein.StartRecording()
            ' Sent only when a new capture was started; if one already exists the call changes
            ' nothing.
            Context.WebSocket.Send("Source_Updated")
        End If

    End Sub

    ''' <summary>
    ''' Clears all mixer inputs, not just the sound card path, before releasing the capture device.
    ''' </summary>
    Public Sub RemoveSoundCardReceiver()
        If _wavein IsNot Nothing Then
            mixer.RemoveAllMixerInputs()
            RemoveHandler _wavein.DataAvailable, AddressOf RecieveSoundCardBytes
            _wavein.StopRecording()
            _wavein.Dispose()
            _wavein = Nothing

        End If
    End Sub

    Public Sub RemoveMcastReciever()
        If mixer IsNot Nothing Then

            For index = 0 To mixer.MixerInputs.Count - 1
                If (mixer.MixerInputs(index)).GetType.Name = "RTPStream" Then
                    TryCast(mixer.MixerInputs(index), RTPStream).DropMcast()
                    TryCast(mixer.MixerInputs(index), RTPStream).Disconnect()
                End If


            Next

            mixer.RemoveAllMixerInputs()


        End If
    End Sub

    ''' <summary>
    ''' Queues exactly BytesRecorded bytes, since the capture buffer may be larger than the data in
    ''' it.
    ''' </summary>
    Public Sub RecieveSoundCardBytes(sender As Object, args As WaveInEventArgs)

        buffer.AddSamples(args.Buffer, 0, args.BytesRecorded)

        Encode(args.BytesRecorded)
    End Sub

    ''' <summary>
    ''' The scan starts at -1 so the device number NAudio uses for the default mapper can also be
    ''' named. An index outside the device range returns an empty string.
    ''' </summary>
    Public Function GetSoundCardName(indx As Integer) As String
        For i = -1 To WaveIn.DeviceCount - 1
            If i = indx Then
                Return WaveIn.GetCapabilities(i).ProductName
            End If
        Next
        Return ""
    End Function

#Region " Websocket Event Callbacks "

    ' -------------------------------------------------------------------------
    Protected Overrides Sub OnOpen()
        ' The methods run in order, and AndAlso stops at the first that returns True. Some of them
        ' return True after rejecting and disposing, which ends the chain without this generic
        ' failure message.
        If Not TryAuthenticateWithCookie() AndAlso
           Not TryAuthenticateWithUsernamePassword() AndAlso
           Not TryAuthenticateWithAuthorizationHeader() AndAlso
           Not TryAuthenticateWithAuthorizationCookie() AndAlso
           Not TryAuthenticateWithQueryToken() Then
            Context.WebSocket.Send("Authentication failed.")
            Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a session id from the "token" query value; it must name a stored cookie record that
    ''' is not expired.
    ''' </summary>
    Private Function TryAuthenticateWithQueryToken() As Boolean
        Dim sessionId = Context.QueryString.Get("token")
        If String.IsNullOrWhiteSpace(sessionId) Then
            Return False
        End If

        ' Validate the session ID

        Dim rpcookie As RPCookie = Utils.getTokenBySessionID(settings.db, sessionId)

        If rpcookie Is Nothing Then
            Return False
        End If
        Dim expiry As DateTime
        ' The expiry must be in exact ISO form with a trailing Z; any other form rejects the token
        ' rather than guessing a format.
        If Not DateTime.TryParseExact(rpcookie.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture,
                                      DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, expiry) Then

            Return False
        End If

        If expiry <= DateTime.UtcNow OrElse rpcookie.IsExpired Then
            Return False
        End If

        Dim dbuser = Utils.getUserFromSessionID(settings.db, rpcookie.SessionID)

        ' A session that does not map to a user may map to an AD group record instead; either one
        ' is passed to SetupSession.
        If dbuser Is Nothing Then
            dbuser = Utils.getAdGroupFromSessionID(settings.db, rpcookie.SessionID)
        End If
        Context.WebSocket.Send("Authentication Successful for " & rpcookie.Username)
        SetupSession(dbuser, rpcookie)
        Return True
    End Function

    ''' <summary>
    ''' Checks the JSESSIONID cookie. An expired record is marked expired and saved, and the
    ''' connection is closed. True is returned then, so no other method is tried.
    ''' </summary>
    Private Function TryAuthenticateWithCookie() As Boolean
        Dim sessionCookie = Context.CookieCollection("JSESSIONID")
        If sessionCookie Is Nothing Then Return False

        Dim sessionId = sessionCookie.Value
        ' Validate the session ID

        Dim rpcookie As RPCookie = Utils.getTokenBySessionID(settings.db, sessionId)

        If rpcookie Is Nothing Then
            Return False
        End If
        Dim expiry As DateTime
        If Not DateTime.TryParseExact(rpcookie.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture,
                                      DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, expiry) Then

            Return False
        End If

        If expiry <= DateTime.UtcNow OrElse rpcookie.IsExpired Then
            rpcookie.IsExpired = True
            settings.db.GetCollection(Of RPCookie)("cookies").Update(rpcookie)


            Dispose()
            Return True
        End If

        Dim dbuser = Utils.getUserFromSessionID(settings.db, rpcookie.SessionID)

        If dbuser Is Nothing Then
            dbuser = Utils.getAdGroupFromSessionID(settings.db, rpcookie.SessionID)
        End If

        SetupSession(dbuser, rpcookie)
        Context.WebSocket.Send("Authentication Successful for " & rpcookie.Username)
        Return True
    End Function

    ''' <summary>
    ''' Matches username and password from the query string. A missing user or a wrong password
    ''' closes the connection and returns True, ending the chain in OnOpen.
    ''' </summary>
    Private Function TryAuthenticateWithUsernamePassword() As Boolean
        Dim username = Context.QueryString.Get("username")
        Dim password = Context.QueryString.Get("password")

        If String.IsNullOrWhiteSpace(username) OrElse
           String.IsNullOrWhiteSpace(password) Then
            Return False
        End If

        ' Validate credentials
        Dim dbusers = settings.db.GetCollection(Of rpuser)("users")
        ' Makes sure the users collection is indexed on Username before the lookup by name.
        dbusers.EnsureIndex(Function(x) x.Username)

        Dim dbuser = dbusers.Find(Function(x) x.Username.Equals(username)).FirstOrDefault()

        If dbuser Is Nothing Then
            Context.WebSocket.Send("User Unable to Authenticate - No User Found")
            Dispose()
            Return True
        End If
        ' The stored password is decoded and compared ordinally, so the case must match exactly.
        If Not String.Equals(PasswordHash.Decode(dbuser.Password), password, StringComparison.Ordinal) Then
            Context.WebSocket.Send("User Unable to Authenticate - Bad Password")
            Dispose()
            Return True
        End If
        Context.WebSocket.Send("Authentication Successful for " & dbuser.Username)
        SetupSession(dbuser, Nothing)
        Return True
    End Function

    Private Function TryAuthenticateWithAuthorizationHeader() As Boolean
        Dim authHeader = Context.Headers("Authorization")

        If String.IsNullOrWhiteSpace(authHeader) OrElse Not authHeader.StartsWith("Bearer ") Then
            Return False
        End If

        ' Everything after the "Bearer " prefix, with spaces trimmed, is used as the session id.
        Dim sessionId = authHeader.Substring("Bearer ".Length).Trim()

        ' Validate the session ID

        Dim rpcookie As RPCookie = Utils.getTokenBySessionID(settings.db, sessionId)

        If rpcookie Is Nothing Then
            Return False
        End If
        Dim expiry As DateTime
        If Not DateTime.TryParseExact(rpcookie.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture,
                                      DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, expiry) Then

            Return False
        End If

        If expiry <= DateTime.UtcNow OrElse rpcookie.IsExpired Then
            Return False
        End If

        Dim dbuser = Utils.getUserFromSessionID(settings.db, rpcookie.SessionID)

        If dbuser Is Nothing Then
            dbuser = Utils.getAdGroupFromSessionID(settings.db, rpcookie.SessionID)
        End If
        Context.WebSocket.Send("Authentication Successful for " & rpcookie.Username)
        SetupSession(dbuser, rpcookie)
        Return True
    End Function

    ''' <summary>
    ''' Same token check as the header path, but the bearer value is read from an "Authorization"
    ''' cookie.
    ''' </summary>
    Private Function TryAuthenticateWithAuthorizationCookie() As Boolean
        Dim sessionId = DecodeBearerTokenFromCookie(Context.CookieCollection)

        If String.IsNullOrWhiteSpace(sessionId) Then
            Return False
        End If

        ' Validate the session ID
        Dim rpcookie As RPCookie = Utils.getTokenBySessionID(settings.db, sessionId)

        If rpcookie Is Nothing Then
            Return False
        End If
        Dim expiry As DateTime
        If Not DateTime.TryParseExact(rpcookie.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture,
                                      DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, expiry) Then

            Return False
        End If

        If expiry <= DateTime.UtcNow OrElse rpcookie.IsExpired Then
            Return False
        End If

        Dim dbuser = Utils.getUserFromSessionID(settings.db, rpcookie.SessionID)
        If dbuser Is Nothing Then
            dbuser = Utils.getAdGroupFromSessionID(settings.db, rpcookie.SessionID)
        End If

        Context.WebSocket.Send("Authentication Successful for " & rpcookie.Username)
        SetupSession(dbuser, rpcookie)
        Return True
    End Function

    ''' <summary>
    ''' Returns the token from a percent-encoded "Bearer " cookie value, or Nothing. For example,
    ''' "Bearer%20abc" unescapes to "Bearer abc" and yields "abc".
    ''' </summary>
    Private Function DecodeBearerTokenFromCookie(cookies As WebSocketSharp.Net.CookieCollection) As String
        Dim authCookie = cookies?("Authorization")?.Value
        If String.IsNullOrWhiteSpace(authCookie) Then Return Nothing

        Dim decoded = Uri.UnescapeDataString(authCookie.Trim())
        If Not decoded.StartsWith("Bearer ") Then Return Nothing

        Dim token = decoded.Substring("Bearer ".Length).Trim()
        Return If(String.IsNullOrWhiteSpace(token), Nothing, token)
    End Function


    ''' <summary>
    ''' Records who logged in, sends the current bitrate, and checks the licence and the lock rule.
    ''' It then opens the source and sets the bitrate from the query string.
    ''' </summary>
    Private Sub SetupSession(user As rpuser, rpcookie As RPCookie)
        ' Begin authenticated session setup
        Me.user = user
        Me.isLoggedIn = True
        Me.sessionid = If(rpcookie IsNot Nothing, rpcookie.SessionID, "")
        ' A cookie user object is built only for cookie or token logins; a password login leaves
        ' cuser as Nothing.
        Me.cuser = If(rpcookie Is Nothing, Nothing, New DordaTro.RemotePlay.CookieUser() With {.cookie = rpcookie, .isExpiryDateVerified = True, .isLoggedIn = True})


        Context.WebSocket.Send("Encoder_Rate=" + _encoder.Bitrate.ToString)


        ' The licence is checked after the credentials, so a valid user can still be disconnected
        ' here.
        If Not EPLicence.isValid Then
            Context.WebSocket.Send("Licence=Not Valid")
            Me.Dispose()
            Exit Sub

        End If

        Dim lock As String = Context.QueryString("sourcelocked")
        ' Option Compare Text makes this test ignore case, so "TRUE" also counts as locked.
        If lock = "true" AndAlso Not (user IsNot Nothing AndAlso user.isAdmin) Then
            Context.WebSocket.Send("Access denied: Source is locked.")
            Dispose()
            Exit Sub


        End If

        ' Audio type "4" or "soundcard" in any case selects the sound card; any other value,
        ' including none, selects multicast.
        Dim sourcetype As String = Context.QueryString("audiotype")
        If sourcetype = "4" OrElse sourcetype = "soundcard" Then
            AddSoundCardReceiver(Context.QueryString("source"))
        Else
            AddMcastReceiver(Context.QueryString("source"))
        End If
        Dim rate As Integer
        ' A missing, non-numeric or non-positive encoderrate falls back to 64000.
        If Integer.TryParse(Context.QueryString("encoderrate"), rate) AndAlso rate > 0 Then updateEncodingRate(rate) Else updateEncodingRate()
    End Sub

    ''' <summary>
    ''' Takes JSON objects of two shapes. One with both source and audiotype switches the whole
    ''' source. Any other object is handled one property at a time as separate commands.
    ''' </summary>
    Protected Overrides Sub OnMessage(e As WebSocketSharp.MessageEventArgs)
        Try
            Dim message = DirectCast(JsonConvert.DeserializeObject(e.Data), JObject)

            Dim msg_source As String
            Dim msg_audiotype As Integer

            ' Validate required properties
            If message.ContainsKey("source") AndAlso message.ContainsKey("audiotype") Then
                msg_source = message("source").ToString()
                If Not Integer.TryParse(message("audiotype").ToString(), msg_audiotype) Then
                    SendError("Invalid audiotype format.")
                    Return
                End If

                ' A missing encoderrate becomes -1, which the next check ignores.
                Dim msg_encoderrate = If(message.ContainsKey("encoderrate"), message("encoderrate").ToObject(Of Integer)(), -1)

                If msg_encoderrate > 0 Then updateEncodingRate(msg_encoderrate)

                Select Case msg_audiotype
                    Case 1 ' Multicast
                        RemoveSoundCardReceiver()
                        UpdateSourceMcast(msg_source, message.Value(Of Boolean?)("lock").GetValueOrDefault(False))

                    Case 4 ' Soundcard
                        RemoveMcastReciever()
                        ' A non-numeric source throws here and ends up in the generic handler as
                        ' an internal server error.
                        UpdateSourceSoundCard(CType(msg_source, Integer))


                    Case Else
                        SendError("Unsupported audiotype.")
                End Select

                Return
            End If

            ' Handle partial update commands
            For Each prop In message.Properties()
                Select Case prop.Name
                    Case "encodingrate"
                        ' The JSON value is converted to Integer implicitly; a value that cannot
                        ' convert goes to the generic handler.
                        updateEncodingRate(prop.Value)

                    Case "rtpsource"
                        RemoveSoundCardReceiver()
                        UpdateSourceMcast(CType(prop.Value, String), message.Value(Of Boolean?)("lock").GetValueOrDefault(False))


                    Case "soundcardsource"
                        RemoveMcastReciever()
                        UpdateSourceSoundCard(CType(prop.Value, Integer))

                    Case Else
                        SendError("Unsupported command: " & prop.Name)
                End Select
            Next

        Catch ex As JsonReaderException
            ' JSON parse errors are caught before the general handler. Valid JSON that is not an
            ' object fails the DirectCast and gets the generic message.
            SendError("Malformed JSON message.")
        Catch ex As Exception
            SendError("Internal server error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Errors go back to the client as plain text messages, not as JSON.
    ''' </summary>
    Private Sub SendError(message As String)
        Context.WebSocket.Send(message)
    End Sub


    ''' <summary>
    ''' Disposing on close releases capture devices and multicast memberships.
    ''' </summary>
    Protected Overrides Sub OnClose(e As WebSocketSharp.CloseEventArgs)
        Dispose()
    End Sub

    Protected Overrides Sub OnError(e As WebSocketSharp.ErrorEventArgs)
        Dispose()
    End Sub

#End Region  ' Websocket Event Callbacks

End Class
