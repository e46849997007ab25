Imports NAudio.Wave

Namespace DordaTro.RemotePlay
    ''' <summary>
    ''' Streams a source as MP3 on a listener's connection, whose headers WriteIcy has written: the source's RTP
    ''' multicast (one address or a comma-separated list, mixed as rpsocket does) or, with soundcard, the sound
    ''' card of that number. It writes until the listener goes, then lets go of the source, leaves list and
    ''' closes the connection; Done is set then.
    ''' </summary>
    Public Class Mp3Listener
        Public currentsource As String
        Public guid As String
        Public sessionid As String
        Public rpuser As rpuser
        Public ReadOnly Done As New Threading.ManualResetEvent(False)

        Private ReadOnly response As DordaTroHttpListnerResponse
        Private ReadOnly output As IO.Stream
        Private ReadOnly format As WaveFormat
        Private ReadOnly list As List(Of Mp3Listener)
        Private ReadOnly source As SourceReader
        Private preset As LAMEPreset
        Private bitrate As Integer
        Private encoder As LameMP3FileWriter

        Public Sub New(response As DordaTroHttpListnerResponse, format As NAudio.Wave.WaveFormat, preset As LAMEPreset, source As String, cookie As ExtendedCookie, settings As RemoteServerSettings, list As List(Of Mp3Listener), bitrate As String, soundcard As Boolean)
            currentsource = source
            guid = cookie.guid
            sessionid = cookie.sessionid
            rpuser = cookie.user
            Me.response = response
            Me.format = format
            Me.list = list
            Me.preset = preset
            Integer.TryParse(bitrate, Me.bitrate)
            output = Utils.GetBaseStream(response.listenerResponse)
            Me.source = New SourceReader(source, settings, soundcard, AddressOf Write)
            encoder = NewEncoder()
        End Sub

        ''' <summary>Constant bit rate when one is set (kbit/s), else the preset.</summary>
        Private Function NewEncoder() As LameMP3FileWriter
            Return If(bitrate > 0, New LameMP3FileWriter(output, format, bitrate), New LameMP3FileWriter(output, format, preset))
        End Function

        Private Sub Write(pcm As Byte(), count As Integer)
            SyncLock Me
                If encoder Is Nothing Then Return
                Try
                    encoder.Write(pcm, 0, count)
                Catch ex As Exception
                    Dispose()
                End Try
            End SyncLock
        End Sub

        ''' <summary>Quality 0 (best) to 9 is LAME's VBR quality, V0 to V9.</summary>
        Public Sub UpdateEncoderQuality(quality As Integer)
            preset = CType(LAMEPreset.V0 - quality * 10, LAMEPreset)
            bitrate = 0
            Restart()
        End Sub

        Public Sub UpdateEncoderBitrate(bitrate As Integer)
            Me.bitrate = bitrate
            Restart()
        End Sub

        Private Sub Restart()
            SyncLock Me
                If encoder Is Nothing Then Return
                encoder.Dispose()
                encoder = NewEncoder()
            End SyncLock
        End Sub

        Public Sub DropSource()
            Dispose()
        End Sub

        Public Sub Dispose()
            source.Drop()
            SyncLock Me
                If encoder Is Nothing Then Return
                encoder.Dispose()
                encoder = Nothing
            End SyncLock
            SyncLock list
                list.Remove(Me)
            End SyncLock
            response.listenerResponse.Abort()
            Done.Set()
        End Sub
    End Class

    ''' <summary>
    ''' Streams a source as 16-bit PCM in a WAV stream on a listener's connection, whose headers WriteWave has
    ''' written, until the listener goes; Done is set then.
    ''' </summary>
    Public Class WaveListener
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Private ReadOnly response As DordaTroHttpListnerResponse
        Private ReadOnly output As IO.Stream
        Private ReadOnly source As SourceReader

        Public Sub New(response As DordaTroHttpListnerResponse, format As NAudio.Wave.WaveFormat, source As String, cookie As ExtendedCookie, settings As RemoteServerSettings, soundcard As Boolean)
            Me.response = response
            output = Utils.GetBaseStream(response.listenerResponse)
            ' The RIFF and data sizes are left at their largest: the stream has no end.
            Dim header As New IO.BinaryWriter(New IO.MemoryStream)
            header.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            header.Write(-1)
            header.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            format.Serialize(header)
            header.Write(Text.Encoding.ASCII.GetBytes("data"))
            header.Write(-1)
            Dim bytes = DirectCast(header.BaseStream, IO.MemoryStream).ToArray
            output.Write(bytes, 0, bytes.Length)
            Me.source = New SourceReader(source, settings, soundcard, AddressOf Write)
        End Sub

        Private Sub Write(pcm As Byte(), count As Integer)
            Try
                output.Write(pcm, 0, count)
            Catch ex As Exception
                Dispose()
            End Try
        End Sub

        Public Sub Dispose()
            source.Drop()
            response.listenerResponse.Abort()
            Done.Set()
        End Sub
    End Class

    ''' <summary>
    ''' 48 kHz 16-bit stereo PCM of a source, handed to a callback as it comes: the RTP multicast of one address
    ''' or a comma-separated list (mixed, paced by the first as in rpsocket) or a sound card through NAudio.
    ''' </summary>
    Friend Class SourceReader
        Private ReadOnly mixer As New SampleProviders.MixingSampleProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))
        Private ReadOnly receive As Action(Of Byte(), Integer)
        Private wavein As WaveInEvent

        Sub New(source As String, settings As RemoteServerSettings, soundcard As Boolean, receive As Action(Of Byte(), Integer))
            Me.receive = receive
            If soundcard Then
                Dim device As Short
                Short.TryParse(source, device)
                wavein = New WaveInEvent With {.DeviceNumber = device, .WaveFormat = New WaveFormat(48000, 16, 2)}
                AddHandler wavein.DataAvailable, Sub(s, e) receive(e.Buffer, e.BytesRecorded)
                wavein.StartRecording()
                Return
            End If
            For Each address In source.Split(","c)
                If Not Utils.IsValidIPAddress(address) Then Continue For
                Dim stream As New RTPStream(address, settings.axiabind)
                If mixer.MixerInputs.Count = 0 Then AddHandler stream.DataReceived, AddressOf Mix
                mixer.AddMixerInput(stream)
            Next
        End Sub

        Private Sub Mix(length As Integer)
            Dim pcm(length - 1) As Byte
            mixer.ToWaveProvider16.Read(pcm, 0, length)
            receive(pcm, length)
        End Sub

        Public Sub Drop()
            For Each stream In mixer.MixerInputs.OfType(Of RTPStream).ToList
                stream.DropMcast()
                stream.Disconnect()
            Next
            mixer.RemoveAllMixerInputs()
            wavein?.Dispose()
        End Sub
    End Class
End Namespace
