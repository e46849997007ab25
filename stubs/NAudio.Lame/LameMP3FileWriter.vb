' Stand-in for NAudio.Lame (a Windows-only wrapper of libmp3lame, not served here). It hands the encoding
' on to Debian's libmp3lame0 (libmp3lame.so.0) through P/Invoke. Only what RemotePlayServer uses:
' the LAMEPreset values and an MP3 writer Stream fed with 16-bit PCM.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace NAudio.Lame
    ''' <summary>lame.h's preset_mode values of the V presets.</summary>
    Public Enum LAMEPreset As Integer
        V9 = 410
        V0 = 500
    End Enum

    ''' <summary>Encodes the 16-bit PCM written to it as MP3 into the output stream.</summary>
    Public Class LameMP3FileWriter
        Inherits Stream
        Private Const LameLib As String = "libmp3lame.so.0"
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_init() As IntPtr
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_set_in_samplerate(gfp As IntPtr, rate As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_set_num_channels(gfp As IntPtr, channels As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_set_brate(gfp As IntPtr, kbps As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_set_VBR(gfp As IntPtr, mode As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_set_preset(gfp As IntPtr, preset As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_init_params(gfp As IntPtr) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_encode_buffer_interleaved(gfp As IntPtr, pcm As Short(), samplesPerChannel As Integer, mp3buf As Byte(), size As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_encode_flush(gfp As IntPtr, mp3buf As Byte(), size As Integer) As Integer
        End Function
        <DllImport(LameLib, CallingConvention:=CallingConvention.Cdecl)> Private Shared Function lame_close(gfp As IntPtr) As Integer
        End Function

        Private ReadOnly _out As Stream
        Private ReadOnly _channels As Integer
        Private _gfp As IntPtr

        ''' <summary>A V preset turns VBR on first (lame.h: the V presets only take effect with VBR).</summary>
        Public Sub New(outStream As Stream, format As WaveFormat, preset As LAMEPreset)
            Me.New(outStream, format, Sub(g)
                                          If preset >= LAMEPreset.V9 AndAlso preset <= LAMEPreset.V0 Then lame_set_VBR(g, 4)
                                          lame_set_preset(g, preset)
                                      End Sub)
        End Sub

        ''' <summary>Constant bit rate in kbit/s.</summary>
        Public Sub New(outStream As Stream, format As WaveFormat, bitRate As Integer)
            Me.New(outStream, format, Sub(g) lame_set_brate(g, bitRate))
        End Sub

        Private Sub New(outStream As Stream, format As WaveFormat, configure As Action(Of IntPtr))
            _out = outStream
            _channels = format.Channels
            _gfp = lame_init()
            lame_set_in_samplerate(_gfp, format.SampleRate)
            lame_set_num_channels(_gfp, format.Channels)
            configure(_gfp)
            If lame_init_params(_gfp) < 0 Then Throw New InvalidOperationException("LAME refused the encoder settings")
        End Sub

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            ' Every buffer is read as interleaved 16-bit PCM whatever the WaveFormat's encoding or
            ' bit depth, while NAudio.Lame checks the format and also takes 32-bit IEEE float
            ' input.
            Dim pcm(count \ 2 - 1) As Short
            System.Buffer.BlockCopy(buffer, offset, pcm, 0, pcm.Length * 2)
            ' Bytes past the last whole frame are dropped rather than kept for the next Write as
            ' NAudio.Lame's input buffering would. For example, count 10 in stereo gives 5 shorts
            ' and 2 frames, so one sample is lost.
            Dim samples = pcm.Length \ _channels
            Dim mp3(CInt(1.25 * samples) + 7200 - 1) As Byte
            Dim n = lame_encode_buffer_interleaved(_gfp, pcm, samples, mp3, mp3.Length)
            If n > 0 Then _out.Write(mp3, 0, n)
        End Sub

        Public Overrides Sub Flush()
            _out.Flush()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _gfp <> IntPtr.Zero Then
                Dim mp3(7199) As Byte
                Dim n = lame_encode_flush(_gfp, mp3, mp3.Length)
                Try
                    If n > 0 Then _out.Write(mp3, 0, n)
                Catch ex As IOException
                End Try
                lame_close(_gfp)
                _gfp = IntPtr.Zero
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = False
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
