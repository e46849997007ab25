Namespace DordaTro.RemotePlay
    Public Class LameMP3FileWriter1
        Public currentsource As String
        Public guid As String
        Public sessionid As String
        Public rpuser As rpuser

        Public Sub New(response As DordaTroHttpListnerResponse, format As NAudio.Wave.WaveFormat, preset As LAMEPreset, source As String, cookie As ExtendedCookie, settings As RemoteServerSettings, list As List(Of LameMP3FileWriter1), bitrate As String, soundcard As Boolean)
        End Sub
        Public Sub UpdateEncoderQuality(quality As Integer)
        End Sub
        Public Sub UpdateEncoderBitrate(bitrate As Integer)
        End Sub
        Public Sub DropSource()
        End Sub
        Public Sub Dispose()
        End Sub
    End Class

    Public Class WaveFileWriter1
        Public Sub New(response As DordaTroHttpListnerResponse, format As NAudio.Wave.WaveFormat, source As String, cookie As ExtendedCookie, settings As RemoteServerSettings, soundcard As Boolean)
        End Sub
    End Class
End Namespace
