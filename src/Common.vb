Imports System.Net

''' <summary>
''' Livewire value conversions for the advertisement messages (CMsgPacket values are big-endian).
''' </summary>
Public Class Common

    ''' <summary>An address carried as a 32-bit value, most significant byte first.</summary>
    Public Shared Function GetIp(value As Integer) As IPAddress
        Return New IPAddress(New Byte() {CByte((value >> 24) And &HFF), CByte((value >> 16) And &HFF), CByte((value >> 8) And &HFF), CByte(value And &HFF)})
    End Function

    ''' <summary>A Livewire text value; any trailing NUL padding is dropped.</summary>
    Public Shared Function GetString(value As Byte()) As String
        If value Is Nothing Then Return ""
        Return Text.Encoding.UTF8.GetString(value).TrimEnd(Chr(0))
    End Function

    ''' <summary>The multicast address of a Livewire channel number: 239.192.(channel \ 256).(channel Mod 256).</summary>
    Public Shared Function ToLivewireAddress(channel As Integer) As IPAddress
        Return New IPAddress(New Byte() {239, 192, CByte((channel >> 8) And &HFF), CByte(channel And &HFF)})
    End Function
End Class
