Imports FragLabs.Aural.Encoding
Imports NAudio.Wave

''' <summary>
''' Receives RTP audio from one multicast group and exposes it to a mixer as a 48 kHz stereo float
''' sample source. The constructor joins the group on port 5004 through the given local bind address
''' and routes each arriving packet to RecieveRTPBytesMixer. That handler unpacks the payload into
''' 16-bit stereo PCM, queues it in a buffered provider and raises DataReceived with the byte count.
''' Read pulls from that same buffer as floats, so packet arrival and mixing meet only in the
''' buffer.
''' </summary>
Public Class RTPStream
    Implements ISampleProvider
    Public upconvert As Wave16ToFloatProvider
    Public buff As BufferedWaveProvider
    Public rtp As NF.MulticastReceiver
    Dim _waveformat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
    Public Event DataReceived(ByVal length As Integer)

    Public Sub New(ByVal source As String, ByVal axiabind As String)
        rtp = New NF.MulticastReceiver(4096)
        rtp.Connect(source, 5004, True, Net.IPAddress.Parse(axiabind))
        buff = New BufferedWaveProvider(New WaveFormat(48000, 16, 2))
        ' Overflowing data is dropped instead of raising an error, so a reader that falls behind
        ' loses audio rather than stalling packet handling.
        buff.DiscardOnBufferOverflow = True
        upconvert = New Wave16ToFloatProvider(buff)
        AddHandler Me.rtp.DataReceived2, AddressOf RecieveRTPBytesMixer
    End Sub

    Private ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveformat
        End Get
    End Property

    Public Sub RecieveRTPBytesMixer(rx As NF.MulticastReceiver, bytes() As Byte)
        Dim packet As NF.RTPPacket = New NF.RTPPacket(bytes)
        Dim pcm As Byte() = NF.MulticastReceiver.RepackStream(packet.Data, 16, 2)
        Dim length As Integer = pcm.Length

        buff.AddSamples(pcm, 0, length)
        RaiseEvent DataReceived(length)
    End Sub

    Public Sub UpdateMcast(ByVal source As String)
        rtp.UpdateMcast(source)
    End Sub

    Public Sub DropMcast()
        rtp.DropMcast()
    End Sub

    Public Sub Disconnect()
        rtp.Disconnect()
    End Sub

    Public Sub dispose()
        rtp.Disconnect()
        buff.ClearBuffer()
        buff = Nothing
    End Sub

    Public Function Read(ByVal buffer As Single(), ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
        Return buff.ToSampleProvider.Read(buffer, offset, count)

    End Function
End Class
