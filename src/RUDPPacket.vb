''' <summary>
''' Reads and writes a packet made of a fixed 16-byte header followed by a data block of any length.
''' The header is four single bytes, a 32-bit message id, two 16-bit fields and a final 32-bit
''' field. Each multi-byte field is stored most significant byte first on a little-endian host. The
''' byte-array constructor and ToBytes use the same field order, so parsing a buffer and calling
''' ToBytes gives the same bytes back.
''' </summary>
Friend Class RUDPPacket

#Region " Class-level declarations "

    Private _Layer As Byte
    Private _MessageType As Byte
    Private _Payload As Byte
    Private _Version As Byte
    Private _MessageTid As UInt32
    Private _ResultPort As UInt16
    Private _LockId As UInt16
    Private _LockTid As UInt32
    Private _Data As Byte()

#End Region

    Public Sub New(ByVal bytes As Byte())
        Using ms As New System.IO.MemoryStream(bytes)
            Using bin As New System.IO.BinaryReader(ms)
                _Layer = bin.ReadByte
                _MessageType = bin.ReadByte
                _Payload = bin.ReadByte
                _Version = bin.ReadByte
                _MessageTid = ReadUInt32(bin)
                _ResultPort = ReadUInt16(bin)
                _LockId = ReadUInt16(bin)
                _LockTid = ReadUInt32(bin)
                ' Everything after the 16 header bytes becomes Data. A buffer of exactly 16 bytes
                ' gives an empty array, and a shorter one throws from the header reads.
                _Data = bin.ReadBytes(CType(ms.Length - ms.Position, Integer))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fields are stored as given. Data must not be Nothing for ToBytes, since BinaryWriter.Write
    ''' rejects a null array.
    ''' </summary>
    Public Sub New(ByVal layer As Byte, ByVal messageType As Byte, ByVal payload As Byte, ByVal version As Byte, ByVal messageTid As UInt32, ByVal resultPort As UInt16, ByVal lockId As UInt16, ByVal lockTid As UInt32, ByVal data As Byte())
        _Layer = layer
        _MessageType = messageType
        _Payload = payload
        _Version = version
        _MessageTid = messageTid
        _ResultPort = resultPort
        _LockId = lockId
        _LockTid = lockTid
        _Data = data
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("RUDP MsgId:{0}", _MessageTid)
    End Function

    Public Function ToBytes() As Byte()
        Using ms As New IO.MemoryStream
            Using bin As New IO.BinaryWriter(ms)
                bin.Write(_Layer)
                bin.Write(_MessageType)
                bin.Write(_Payload)
                bin.Write(_Version)
                bin.Write(WriteUInt32(_MessageTid))
                bin.Write(WriteUInt16(_ResultPort))
                bin.Write(WriteUInt16(_LockId))
                bin.Write(WriteUInt32(_LockTid))
                bin.Write(Me.Data)
                Return ms.ToArray
            End Using
        End Using
    End Function

    Public ReadOnly Property Data As Byte()
        Get
            Return _Data
        End Get
    End Property

    Public ReadOnly Property MessageID As UInt32
        Get
            Return _MessageTid
        End Get
    End Property

    ''' <summary>
    ''' Reverses before BitConverter, so bytes 00 50 read as 80; ReadUInt32 and ReadUInt64 follow
    ''' the same rule over four and eight bytes.
    ''' </summary>
    Protected Shared Function ReadUInt16(ByVal bin As System.IO.BinaryReader) As UInt16
        Dim bytes() As Byte = bin.ReadBytes(2) : Array.Reverse(bytes)
        Return BitConverter.ToUInt16(bytes, 0)
    End Function

    Protected Shared Function ReadUInt32(ByVal bin As System.IO.BinaryReader) As UInt32
        Dim bytes() As Byte = bin.ReadBytes(4) : Array.Reverse(bytes)
        Return BitConverter.ToUInt32(bytes, 0)
    End Function

    Protected Shared Function ReadUInt64(ByVal bin As System.IO.BinaryReader) As UInt64
        Dim bytes() As Byte = bin.ReadBytes(8) : Array.Reverse(bytes)
        Return BitConverter.ToUInt64(bytes, 0)
    End Function

    ''' <summary>
    ''' Inverse of ReadUInt32: 0x01020304 comes out as 01 02 03 04, matching the order the
    ''' constructor reads.
    ''' </summary>
    Protected Shared Function WriteUInt32(ByVal value As UInt32) As Byte()
        Dim bytes() As Byte = BitConverter.GetBytes(value) : Array.Reverse(bytes)
        Return bytes
    End Function

    Protected Shared Function WriteUInt16(ByVal value As UInt16) As Byte()
        Dim bytes() As Byte = BitConverter.GetBytes(value) : Array.Reverse(bytes)
        Return bytes
    End Function

End Class
