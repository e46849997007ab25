' Stand-in for the FragLabs.Aural Opus encoder wrapper (a native libopus binding that can't be had here).
' It hands the real encoding on to the managed Opus codec Concentus. Only the members RemotePlayServer calls.
Namespace FragLabs.Aural.Encoding.Opus
    Public Enum Application
        Audio = 2049
    End Enum
End Namespace

Namespace FragLabs.Aural.Encoding
    Public Class OpusEncoder
        Private ReadOnly _enc As Concentus.IOpusEncoder
        Private ReadOnly _channels As Integer

        Private Sub New(inputSamplingRate As Integer, inputChannels As Integer, application As Opus.Application)
            _channels = inputChannels
            _enc = Concentus.OpusCodecFactory.CreateEncoder(inputSamplingRate, inputChannels, CType(CInt(application), Concentus.Enums.OpusApplication), Nothing)
        End Sub

        Public Shared Function Create(inputSamplingRate As Integer, inputChannels As Integer, application As Opus.Application) As OpusEncoder
            Return New OpusEncoder(inputSamplingRate, inputChannels, application)
        End Function

        Public Property Bitrate As Integer
            Get
                Return _enc.Bitrate
            End Get
            Set(value As Integer)
                _enc.Bitrate = value
            End Set
        End Property

        ''' <summary>Bytes of 16-bit PCM in a frame of frameCount samples per channel.</summary>
        Public Function FrameByteCount(frameCount As Integer) As Integer
            Return frameCount * 2 * _channels
        End Function

        ''' <summary>Encodes one frame of 16-bit little-endian PCM; the packet is the first encodedLength bytes of the result.</summary>
        Public Function Encode(inputPcmSamples As Byte(), sampleLength As Integer, ByRef encodedLength As Integer) As Byte()
            Dim pcm(sampleLength \ 2 - 1) As Short
            Buffer.BlockCopy(inputPcmSamples, 0, pcm, 0, sampleLength)
            Dim outBuf(3999) As Byte
            encodedLength = _enc.Encode(pcm, sampleLength \ (2 * _channels), outBuf, outBuf.Length)
            Return outBuf
        End Function
    End Class
End Namespace
