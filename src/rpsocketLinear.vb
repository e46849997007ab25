Option Compare Text

Imports FragLabs.Aural.Encoding
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NF
Imports NAudio
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Globalization
Imports System.Text
Imports WebSocketSharp
Imports WebSocketSharp.Server

''' <summary>
''' One instance serves one WebSocket connection. After cookie authentication it feeds a sound card
''' capture or one or more RTP multicast streams into a mixer. The mixed audio goes to the client as
''' binary frames of 16-bit 48 kHz stereo PCM, and text frames report state changes.
''' </summary>
Public Class rpsocketLinear
    Inherits WebSocketBehavior

    Private _segmentFrames As Integer
    Private _bytesPerSegment As Integer
    Private _bytesSent As ULong
    Public _encoder As OpusEncoder
    Public _wavein As WaveInEvent
    Public Event DropMcast(ByVal mcast As String)
    Public currentsource As String = "239.192.0.1"
    Public settings As RemoteServerSettings
    Public buffer As BufferedWaveProvider
    Public mixer As MixingSampleProvider
    Public upconvert As Wave16ToFloatProvider
    Public downconvert As WaveFloatTo16Provider
    Public sessionid As String = ""
    Public user As rpuser = Nothing
    Public cuser As DordaTro.RemotePlay.CookieUser = Nothing
    Public isLoggedIn As Boolean = False
    Public _guid As String = Guid.NewGuid.ToString

    Sub New()

    End Sub

    Sub New(ByVal settings As RemoteServerSettings)
        Me.settings = settings

        ' The buffer holds 16-bit stereo PCM pushed by the receive or capture handlers. The mixer
        ' works in float, so the buffer joins it through a sample view; source switching later
        ' removes this input.
        Me.buffer = New BufferedWaveProvider(New WaveFormat(48000, 16, 2))

        Me.mixer = New MixingSampleProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))

        Me.mixer.AddMixerInput(Me.buffer.ToSampleProvider)

        Me._encoder = OpusEncoder.Create(48000, 2, FragLabs.Aural.Encoding.Opus.Application.Audio)
        Me._bytesSent = 0
        ' 960 frames is 20 ms at 48 kHz; _bytesPerSegment keeps the encoder's byte size for one
        ' such segment.
        Me._segmentFrames = 960
        Me._encoder.Bitrate = 64000

        Me._bytesPerSegment = Me._encoder.FrameByteCount(Me._segmentFrames)

    End Sub

    ''' <summary>
    ''' Drops queued PCM so audio from a previous source is not mixed into the next; each source
    ''' change starts with it.
    ''' </summary>
    Public Sub eraseBuffers()
        Array.Clear(Me._notEncodedBuffer, 0, Me._notEncodedBuffer.Length)
        buffer.ClearBuffer()
    End Sub

    Private _notEncodedBuffer As Byte() = New Byte() {}

    Private Sub Encode(ByVal length As Integer)
        Try

            Dim data As Byte()

            ' ReDim yields a zeroed array, so anything the read leaves unfilled goes out as
            ' silence. Input and output are both 16-bit stereo, so the bytes sent span the same
            ' time as the bytes that arrived; for example, 3840 bytes is 960 frames, or 20 ms.
            ReDim data(length - 1)
            mixer.ToWaveProvider16().Read(data, 0, length)

            ' Audio is only sent while a session context exists. The empty Catch keeps read or
            ' send errors out of the capture or receive callback that called Encode.
            If MyBase.Context Is Nothing = False Then MyBase.Context.WebSocket.Send(data)

        Catch ex As Exception

        End Try

    End Sub

    Public ReadOnly Property EndPoint() As String
        Get
            Return Me.Context.UserEndPoint.ToString()
        End Get
    End Property


    ''' <summary>
    ''' Dispose of me
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose()
        ' Each RTPStream input, matched by runtime type name, leaves its group and disconnects
        ' before all inputs are cleared. Close, error and every failed authentication path end
        ' here, and the socket is closed last.
        If mixer Is Nothing = False Then
            For i = 0 To mixer.MixerInputs.Count - 1
                If mixer.MixerInputs(i).GetType.Name = "RTPStream" Then
                    TryCast(mixer.MixerInputs(i), RTPStream).DropMcast()
                    TryCast(mixer.MixerInputs(i), RTPStream).Disconnect()
                End If
            Next
            mixer.RemoveAllMixerInputs()
        End If

        If _wavein Is Nothing = False Then
            _wavein.StopRecording()
            _wavein.Dispose()
            _wavein = Nothing
        End If
        Me.Context.WebSocket.Close()
    End Sub

    ''' <summary>
    ''' Updates the encoding rate for the instance
    ''' </summary>
    ''' <param name="rate">The rate eg 64kb</param>
    ''' <remarks>The rate is 64000 by default</remarks>
    Public Sub updateEncodingRate(Optional ByVal rate As Integer = 64000)
        ' The reply carries the bitrate read back from the encoder rather than the requested
        ' value.
        Me._encoder.Bitrate = rate
        Me.Context.WebSocket.Send("Encoder_Updated")
        Me.Context.WebSocket.Send("Encoder_Rate=" & Me._encoder.Bitrate.ToString())
    End Sub

    ''' <summary>
    ''' Changes the source between RTP streams
    ''' </summary>
    ''' <param name="Source">The IP of the mulitcast address</param>
    ''' <remarks>The source can contain multiple addresses separated by commas</remarks>
    Public Sub UpdateSourceMcast(ByVal Source As String)
        ' The old receivers are torn down before the new list is recorded and built.
        RemoveMcastReciever()

        currentsource = Source
        mixer.RemoveAllMixerInputs()
        AddMcastReciever(Source)
    End Sub

    ''' <summary>
    ''' If Source is multiple addresses then return a list of ips, else return a list of one address.
    ''' </summary>
    ''' <param name="source">A string of one or more multicast ips</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAddress(ByVal source As String) As List(Of String)
        Dim addresses As New List(Of String)
        Dim sources As String() = If(source, "").Split(",")
        For i As Integer = 0 To sources.Count - 1
            If IsValidIPAddress(sources(i)) Then
                addresses.Add(sources(i))
            End If
        Next
        Return addresses

    End Function

    ''' <summary>
    ''' Updates the input source soundcard
    ''' </summary>
    ''' <param name="Source">The sound card device ID</param>
    ''' <remarks>The device ID should be less than the count of available devices and be available (good luck)</remarks>
    Public Sub UpdateSourceSoundCard(ByVal Source As Integer)

        ' AddSoundCardReciever returns early while a capture device exists, so the current one
        ' must be disposed and set to Nothing before a new index can take effect.
        If _wavein Is Nothing = False Then
            _wavein.StopRecording()
            currentsource = GetSoundCardName(Source)
            _wavein.Dispose()
            _wavein = Nothing
            AddSoundCardReciever(Source)
        Else
            AddSoundCardReciever(Source)

        End If

    End Sub

    ''' <summary>
    ''' Add a RTP reciever to a websocket
    ''' </summary>
    ''' <param name="source">The multicast address</param>
    ''' <remarks></remarks>
    Public Sub AddMcastReciever(ByVal source As Object)

        eraseBuffers()
        RemoveSoundCardReciever()
        Dim ips As List(Of String) = GetAddress(source)
        ' This also removes the constructor's buffer input, leaving only the RTP streams in the
        ' mix.
        mixer.RemoveAllMixerInputs()
        For i As Integer = 0 To ips.Count - 1
            If IsValidIPAddress(ips(i)) = True Then
                Dim rtpstream As New RemotePlayServer.RTPStream(ips(i), settings.axiabind)
                mixer.AddMixerInput(rtpstream)
                ' Only the first stream triggers Encode, so that group paces output: each of its
                ' packets sends as many mixed bytes as it carried, and other groups add whatever
                ' they have buffered.
                If i = 0 Then AddHandler rtpstream.DataReceived, AddressOf Me.Encode

            End If

        Next
        If mixer.MixerInputs.Count > 0 Then Me.Context.WebSocket.Send("Source_Updated")

    End Sub

    ''' <summary>
    ''' Same unpacking as RTPStream's handler, but into this instance's buffer, followed by an
    ''' Encode of the same byte count.
    ''' </summary>
    Public Sub RecieveRTPBytes(rx As MulticastReceiver, bytes() As Byte)
        Dim packet As RTPPacket = New RTPPacket(bytes)
        Dim pcm As Byte() = MulticastReceiver.RepackStream(packet.Data, 16, 2)
        Dim length As Integer = pcm.Length

        buffer.AddSamples(pcm, 0, length)
        Encode(length)
    End Sub

    ''' <summary>
    ''' Add a soundcard reciever to a websocket
    ''' </summary>
    ''' <param name="ind">The device index of the soundcard</param>
    ''' <remarks></remarks>
    Public Sub AddSoundCardReciever(Optional ByVal ind As Object = 0)
        eraseBuffers()
        Try
            ' A missing or non-numeric index falls back to device 0.
            ind = Short.Parse(ind)
        Catch ex As Exception
            ind = 0

        End Try
        ' While a capture is running, the call changes nothing and sends no Source_Updated.
        If _wavein Is Nothing = False Then Exit Sub

        _wavein = New WaveInEvent()
        _wavein.DeviceNumber = ind
        currentsource = GetSoundCardName(ind)
        ' The capture format matches the buffer's format, so captured bytes go in without
        ' conversion.
        _wavein.WaveFormat = New WaveFormat(48000, 16, 2)
        RemoveMcastReciever()
        mixer.AddMixerInput(New Wave16ToFloatProvider(buffer))
        AddHandler _wavein.DataAvailable, AddressOf Me.RecieveSoundCardBytes
        _wavein.StartRecording()

        Me.Context.WebSocket.Send("Source_Updated")

    End Sub

    Public Sub RemoveSoundCardReciever()
        If _wavein Is Nothing = False Then
            mixer.RemoveAllMixerInputs()
            ' Detaching before stopping keeps data delivered during shutdown from being buffered
            ' or sent.
            RemoveHandler _wavein.DataAvailable, AddressOf Me.RecieveSoundCardBytes
            _wavein.StopRecording()
            _wavein.Dispose()
            _wavein = Nothing
        End If

    End Sub

    Public Sub RemoveMcastReciever()
        If mixer Is Nothing = False Then
            For i = 0 To mixer.MixerInputs.Count - 1
                If mixer.MixerInputs(i).GetType.Name = "RTPStream" Then
                    TryCast(mixer.MixerInputs(i), RTPStream).DropMcast()
                    TryCast(mixer.MixerInputs(i), RTPStream).Disconnect()
                End If
            Next
            mixer.RemoveAllMixerInputs()
        End If

    End Sub

    Public Sub RecieveSoundCardBytes(ByVal sender As Object, ByVal args As WaveInEventArgs)
        ' Each capture block is buffered, then the same number of mixed bytes is sent, so output
        ' follows the capture rate.
        buffer.AddSamples(args.Buffer, 0, args.BytesRecorded)
        Encode(args.BytesRecorded)
    End Sub

    ''' <summary>
    ''' Return a sound device names from a device index
    ''' </summary>
    ''' <param name="indx">The device index</param>
    ''' <returns>Returns the device name</returns>
    ''' <remarks></remarks>
    Public Function GetSoundCardName(ByVal indx As Integer) As String
        ' The scan starts at -1, the WaveIn default mapper, so that index also yields a name. Any
        ' index past the last device falls through to an empty result: with two devices, -1, 0 and
        ' 1 give names and 5 gives none.
        For i As Integer = -1 To WaveIn.DeviceCount - 1
            If i = indx Then
                Return WaveIn.GetCapabilities(i).ProductName
            End If
        Next
        Return ""

    End Function

    ' Method called every time a WebSocket has been opened by a client 
    ' associated with a specific path of the WebSocketServer.
    Protected Overrides Sub OnOpen()
        If Me.Context.CookieCollection("JSESSIONID") Is Nothing = False Then
            Dim ctoken As RPCookie = getTokenBySessionID(settings.db, Me.Context.CookieCollection("JSESSIONID").Value)
            If ctoken Is Nothing = False Then
                Me.sessionid = ctoken.SessionID
                Dim u As rpuser = getUserFromSessionID(settings.db, Me.sessionid)
                Dim cu As New DordaTro.RemotePlay.CookieUser()
                cu.cookie = ctoken

                Dim dt As DateTime

                ' If the expiry does not match the UTC pattern, dt keeps its minimum default and
                ' the token counts as expired.
                DateTime.TryParseExact(ctoken.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, dt)
                If DateTime.Compare(dt, DateTime.UtcNow) > 0 Then cu.isExpiryDateVerified = True


                If cu.isExpiryDateVerified = True Then
                    cu.isLoggedIn = True
                    Me.cuser = cu
                    Me.user = u
                    Me.isLoggedIn = True
                    Me.Context.WebSocket.Send("Encoder_Rate=" & Me._encoder.Bitrate.ToString())
                    ' A rejected client still receives Encoder_Rate before Licence=Not Valid.
                    If EPLicence.isValid = False Then
                        Me.Context.WebSocket.Send("Licence=Not Valid")
                        Me.Dispose()
                        Exit Sub
                    End If
                    ' Option Compare Text makes these checks case-insensitive. For capture, source
                    ' is a device index; otherwise it is a comma-separated multicast list.
                    If Me.Context.QueryString("audiotype") = "4" Or Me.Context.QueryString("audiotype") = "soundcard" Then
                        AddSoundCardReciever(Me.Context.QueryString("source"))
                    Else
                        AddMcastReciever(Me.Context.QueryString("source"))
                    End If

                    Dim rate As Integer
                    ' A missing, non-numeric or non-positive encoderrate resets the bitrate to
                    ' 64000.
                    If Integer.TryParse(Me.Context.QueryString("encoderrate"), rate) AndAlso rate > 0 Then updateEncodingRate(rate) Else updateEncodingRate()

                Else
                    ' The expiry is written back to the cookies collection before the connection
                    ' closes.
                    ctoken.IsExpired = True
                    settings.db.GetCollection(Of RPCookie)("cookies").Update(ctoken)
                    Me.Dispose()

                End If

            Else
                Me.Dispose()
            End If
        Else
            Me.Dispose()
        End If

    End Sub

    ' Method called every time a WebSocket binary occured
    Protected Overrides Sub OnMessage(e As MessageEventArgs)

        If Me.isLoggedIn = False Then Exit Sub

        Dim jsonObj As JObject = JsonConvert.DeserializeObject(e.Data)

        For Each prop As JProperty In jsonObj.Properties()
            Dim propertyname As String = prop.Name
            Select Case propertyname.ToLower()
                Case "encodingrate"
                    updateEncodingRate(prop.Value)
                Case "rtpsource"
                    ' Each branch first removes the other kind of source, so after a switch only
                    ' the new kind feeds the mixer.
                    RemoveSoundCardReciever()

                    UpdateSourceMcast(prop.Value)
                Case "soundcardsource"
                    RemoveMcastReciever()
                    UpdateSourceSoundCard(prop.Value)

            End Select
        Next

    End Sub

    ' Method called every time a WebSocket has been closed.
    Protected Overrides Sub OnClose(e As CloseEventArgs)
        Me.Dispose()
    End Sub

    ' Method called every time a WebSocket Error has occured.
    Protected Overrides Sub OnError(e As ErrorEventArgs)
        Me.Dispose()
    End Sub
End Class
