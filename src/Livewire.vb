''' <summary>
''' Keeps what is known about one advertising terminal and its sources, alongside the source,
''' blacklist and event-argument types used with it. The contact time starts at construction,
''' UpdateLastContact refreshes it, and Lapsed reports whether more than 60 seconds have passed
''' since. HasChanged compares an incoming advertisement version with the stored one so a caller can
''' decide to call Update, which overwrites the advertised fields. CreateSource builds
''' LivewireSource objects stamped with the terminal's current version and stores them in Sources by
''' source address, each holding a reference back to its terminal.
''' </summary>
Public Class LivewireTerminal

    Implements IDisposable

    Private _HardwareId As Integer
    Private _LastContact As DateTime
    Private _AdvertismentVersion As Integer
    Private _Ip As Net.IPAddress
    Private _PortListen As Short
    Private _TerminalName As String
    Private _processCount As Integer = 0

    Sub New(ByVal hardwareId As Integer, _
            ByVal advertismentVersion As Integer, _
            ByVal ip As Net.IPAddress, _
            ByVal portListen As Short, _
            ByVal terminalName As String, _
            ByVal sourceCount As Short)

        _HardwareId = hardwareId
        _LastContact = Date.Now
        _AdvertismentVersion = advertismentVersion
        _Ip = ip
        _PortListen = portListen
        _TerminalName = terminalName

    End Sub

    ReadOnly Property IPAddressString
        Get
            Return _Ip.ToString
        End Get
    End Property
    ReadOnly Property IPString
        Get
            Return _Ip.ToString
        End Get
    End Property

    Public Sub UpdateLastContact()
        _LastContact = DateTime.Now
    End Sub
    ''' <summary>
    ''' The limit is strictly greater than 60 seconds: a contact at 10:00:00 is lapsed at 10:01:01
    ''' but not at exactly 10:01:00.
    ''' </summary>
    Public Function Lapsed() As Boolean
        If (DateTime.Now - _LastContact) > TimeSpan.FromSeconds(60) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when the advertised version differs from the stored one. The Integer and UInt32
    ''' operands are widened to a common type before comparing, so 7 against 7 gives False.
    ''' </summary>
    Public Function HasChanged(ByVal advertismentVersion As UInt32) As Boolean
        Return Not _AdvertismentVersion = advertismentVersion
    End Function

    ''' <summary>
    ''' Keyed by source IP address, so adding a second source with the same address throws from
    ''' Dictionary.Add.
    ''' </summary>
    ReadOnly Property Sources As Dictionary(Of Net.IPAddress, LivewireSource) = New Dictionary(Of Net.IPAddress, LivewireSource)

    Friend CachedSourceMessages As Dictionary(Of Net.IPAddress, CMsgPacket) = New Dictionary(Of Net.IPAddress, CMsgPacket)
    Friend CachedSourceMessagesChanged As DateTime

    ''' <summary>
    ''' Reads the auto-property's backing field, so it always matches Sources.Count.
    ''' </summary>
    ReadOnly Property SourceCount As Integer
        Get
            Return _Sources.Count
        End Get
    End Property


    ''' <summary>
    ''' Leaves _LastContact and the hardware id untouched; UpdateLastContact must be called
    ''' separately to keep Lapsed from reporting True.
    ''' </summary>
    Public Sub Update(ByVal advertismentVersion As Integer, _
        ByVal ip As Net.IPAddress, _
        ByVal portListen As Short, _
        ByVal terminalName As String, _
        ByVal sourceCount As Short)

        _AdvertismentVersion = advertismentVersion
        _Ip = ip
        _PortListen = portListen
        _TerminalName = terminalName

    End Sub

    ReadOnly Property AdvertismentVersion As Integer
        Get
            Return _AdvertismentVersion
        End Get
    End Property
    ReadOnly Property HardwareId As Integer
        Get
            Return _HardwareId
        End Get
    End Property
    Property ProcessCount As Integer
        Get
            Return _processCount
        End Get
        Set(value As Integer)
            _processCount = value
        End Set
    End Property
    ReadOnly Property TerminalName As String
        Get
            Return _TerminalName
        End Get
    End Property
    ReadOnly Property IpAddress As Net.IPAddress
        Get
            Return _Ip
        End Get
    End Property
    ReadOnly Property ListenPort As Short
        Get
            Return _PortListen
        End Get
    End Property

    Overrides Function ToString() As String
        Return String.Format("Terminal {0}-{1} ({2}  )", HardwareId, TerminalName, IpAddress)
    End Function

    ''' <summary>
    ''' The new source takes the terminal's current advertisement version and Sources.Count + 1 as
    ''' its count, so the first source gets 1. This overload fixes the format to PCMStereo and the
    ''' port group to 0.
    ''' </summary>
    Public Sub CreateSource(ByVal sourceName As String, _
                           ByVal fast As Byte, _
                           ByVal sourceAddress As Net.IPAddress, _
                           ByVal backfeedAddress As Net.IPAddress, _
                           ByRef locklist As Dictionary(Of System.Net.IPAddress, String))

        Dim src As New LivewireSource(Me, _AdvertismentVersion, sourceName, fast, sourceAddress, backfeedAddress, _
                                      Sources.Count + 1, LivewireSource.encodeFormat.PCMStereo, 0)

        Sources.Add(sourceAddress, src)

    End Sub


    ''' <summary>
    ''' Same as the shorter overload, but with a caller-chosen format and port group.
    ''' </summary>
    Public Sub CreateSource(ByVal sourceName As String, _
                           ByVal fast As Byte, _
                           ByVal sourceAddress As Net.IPAddress, ByVal backfeedAddress As Net.IPAddress,
                           ByVal format As LivewireSource.encodeFormat, _
                           ByRef locklist As Dictionary(Of System.Net.IPAddress, String),
                           ByVal portGroup As Integer)


        Dim src As New LivewireSource(Me, _AdvertismentVersion, sourceName, fast, sourceAddress, backfeedAddress,
                                      Sources.Count + 1, format, portGroup)

        Sources.Add(sourceAddress, src)

    End Sub

    ''' <summary>
    ''' Only first occurrences count: for body "a&lt;x&gt;hi&lt;/x&gt;" with tags "&lt;x&gt;" and
    ''' "&lt;/x&gt;", the content starts at index 4 and the end tag at 6, giving "hi". If the end
    ''' tag is missing, or neither tag occurs, the comparison fails and "unknown" is returned.
    ''' </summary>
    Private Function getChunk(ByVal body As String, ByVal startTag As String, ByVal endTag As String) As String
        If body.IndexOf(startTag) < body.IndexOf(endTag) Then
            Return body.Substring(body.IndexOf(startTag) + startTag.Length, _
                            body.IndexOf(endTag) - (body.IndexOf(startTag) + startTag.Length))
        Else
            Return "unknown"
        End If
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
    End Sub

End Class

''' <summary>
''' Holds one advertised source. Terminal points back to the owning LivewireTerminal, and HasChanged
''' compares version to decide when Update should run.
''' </summary>
Public Class LivewireSource

    Public version As Integer
    Public name As String
    Public fast As Byte
    Public sourceaddress As System.Net.IPAddress
    Public backfeed As System.Net.IPAddress

Public AllocationRcvd As Boolean

Public Busy As Int64
Public BusyFaderAddress As System.Net.IPEndPoint
Public AllocatedTerminal As String
Public SourceName As String
Public PrimarySourceId
Public Terminal As LivewireTerminal
Public AllocationText As String
Public Group As String
Public locked As Boolean

Enum encodeFormat
        PCMStereo = 1
    End Enum
''' <summary>
''' Fields not assigned here, such as Busy, AllocationRcvd and SourceName, keep their defaults until
''' set elsewhere.
''' </summary>
Public Sub New(ByVal term As LivewireTerminal, ByVal version As Integer, ByVal name As String, ByVal fast As Byte, _
    ByVal sourceaddress As System.Net.IPAddress,
    ByVal backfeedaddress As System.Net.IPAddress,
   ByVal count As Integer, ByVal encode As encodeFormat, ByVal portGroup As Integer, Optional ByVal group As String = "")
    Me.version = version
    Me.name = name
    Me.fast = fast
    Me.sourceaddress = sourceaddress
    backfeed = backfeedaddress
    Terminal = term
    Me.Group = group
End Sub
''' <summary>
''' Replaces only the advertised values; Terminal, Group and the allocation fields are kept.
''' </summary>
Public Sub Update(ByVal advertismentVer As Integer, ByVal sourceName As String, _
    ByVal fast As Byte, ByVal sourceAddress As System.Net.IPAddress, _
    ByVal backfeedAddress As System.Net.IPAddress)
    version = advertismentVer
    name = sourceName
    Me.fast = fast
    sourceaddress = sourceAddress
    backfeed = backfeedAddress
End Sub
Function HasChanged(ByVal version As Integer) As Boolean
    If Me.version = version Then
        Return False
    Else
        Return True
    End If
End Function
End Class
''' <summary>
''' Pairs a source address with an optional group name, which defaults to an empty string.
''' </summary>
Public Class LivewireSourceBlackList
    Public sourceaddress As System.Net.IPAddress
    Public Group As String
    Public Sub New(ByVal sourceaddress As System.Net.IPAddress, Optional ByVal group As String = "")
        Me.sourceaddress = sourceaddress
        Me.Group = group
    End Sub
End Class

Public Class LivewireSourceAllocationChangeEventArgs
    Inherits System.EventArgs
    Public Property Source As LivewireSource
    Public Overrides Function ToString() As System.String
        Return Source.ToString
    End Function
End Class

''' <summary>
''' ToString shows the terminal in LivewireTerminal's "Terminal id-name (address)" form.
''' </summary>
Public Class TerminalChangeEventArgs
    Inherits System.EventArgs
    Public Property Terminal As LivewireTerminal
    Public Property Removed As Boolean
    Public Overrides Function ToString() As System.String
        Return Terminal.ToString
    End Function
End Class
