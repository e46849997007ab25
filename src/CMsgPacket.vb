Option Compare Text
Imports System.IO
Imports System.Text
''' <summary>
''' Messages are a four-character id plus a list of tagged, typed values. The parsing constructor
''' and ToBytes share one layout, so a parsed message can be written back.
''' </summary>
Public Class CMsgPacket

#Region " Class-level declarations "

        ' Latin-1 maps each byte to one character, so tags like FF FF FF FE are written back as the
        ' same bytes (Encoding.Default is UTF-8 under Mono).
        Friend Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        ''' <summary>
        ''' Four-character strings whose Latin-1 bytes are exactly the listed bytes, so they can be
        ''' compared with tags returned by ReadHeader or written back by ToBytes unchanged.
        ''' </summary>
        Private Shared ReadOnly SPECIALTAG1 As String = Latin1.GetString(New Byte() {255, 255, 255, 255})
        Friend Shared ReadOnly SPECIALTAG2 As String = Latin1.GetString(New Byte() {255, 255, 255, 254})

        ''' <summary>
        ''' Parsed messages key each value by type prefix plus four-character tag, for example
        ''' "sNAME" for a String tagged NAME, while AddTag stores only the four-character tag;
        ''' ToBytes writes the last four characters of either form.
        ''' </summary>
        Public ReadOnly Values As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Indexed by the wire type byte: type 2 gives "s" and type 6 gives "m", so the parser turns
    ''' tag NAME of type 2 into key "sNAME".
    ''' </summary>
    Public TypePrefix() As String = {"n", "d", "s", "bv", "wv", "dv", "m", "b", "w", "q"}
        ''' <summary>
        ''' Each member's value is the type byte written before a value on the wire, and also its
        ''' index into TypePrefix.
        ''' </summary>
        Public Enum DataTypes As Byte
            None = 0
            DWordInt32 = 1
            [String] = 2
            ByteArray = 3   ' always length prefixed with a WORD (UInt16) that stores the length.
            WordArray = 4
            DWordArray = 5
            NestMessage = 6 ' always length prefixed with a WORD (UInt16) that stores the length.
            [Byte] = 7
            WordInt16 = 8
            QWordInt64 = 9
        End Enum
        ''' <summary>
        ''' Four-character message header, read by ReadHeader and written first by ToBytes.
        ''' </summary>
        Public ReadOnly Id As String

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Reads the header, a big-endian WORD count, then that many entries of tag, type byte and
        ''' value; the count is read once as the loop bound, so zero yields an empty message. After
        ''' the type is peeked to build the key, the stream moves back one byte so ReadValue reads
        ''' the type itself. A nested message is read by taking the WORD length from ReadValue and
        ''' parsing exactly that many bytes through GetCMsg. A repeated key makes Values.Add throw.
        ''' </summary>
        Protected Sub New(ByVal bin As BinaryReader)
            Id = ReadHeader(bin)
            For i As Integer = 0 To ReadInt16(bin) - 1
            Dim key As String = ReadHeader(bin)
            Dim type As DataTypes = bin.ReadByte()
            ' Types past the end of TypePrefix get a "?" prefix; ReadValue then still decides
            ' whether the value can be read or throws.
            If type < TypePrefix.Length Then
                key = String.Format("{0}{1}", TypePrefix(type), key)
            Else
                key = String.Format("{0}{1}", "?", key)
            End If
            bin.BaseStream.Position -= 1
            If type = DataTypes.NestMessage Then
                Dim l As UInt16 = Convert.ToUInt16(ReadValue(bin))
                Dim msg As CMsgPacket = CMsgPacket.GetCMsg(bin.ReadBytes(l))
                Values.Add(key, msg)
            Else
                Values.Add(key, ReadValue(bin))
        End If
            Next
        End Sub

    Public Sub New(ByVal id As String)
        Me.Id = id
    End Sub

        Public Sub New(ByVal id As String, ByVal values As Object(,))
            Me.Id = id
            Me.AddTags(values)
        End Sub


    ''' <summary>
    ''' Entry point for parsing a whole buffer. The reader and stream are disposed after parsing;
    ''' the parsed strings, numbers and arrays are new objects, not views on the buffer.
    ''' </summary>
    Public Shared Function GetCMsg(ByVal bytes As Byte()) As CMsgPacket
        Using stream As New MemoryStream(bytes)
            Using bin As New BinaryReader(stream)
                Return New CMsgPacket(bin)
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Always consumes four bytes, and Latin-1 gives one character per byte, so the result has as
    ''' many characters as bytes were read.
    ''' </summary>
    Protected Shared Function ReadHeader(ByVal bin As BinaryReader) As String
            Return Latin1.GetString(bin.ReadBytes(4))
        End Function

        ''' <summary>
        ''' Consumes the type byte and then the value it selects. Strings and byte arrays carry a
        ''' big-endian WORD byte count first. For NestMessage only that WORD is read and returned,
        ''' leaving the caller to read the nested bytes. Any type code without a case throws
        ''' NotSupportedException, which stops parsing of the whole message.
        ''' </summary>
        Friend Shared Function ReadValue(ByVal bin As BinaryReader) As Object
            Dim t As DataTypes = bin.ReadByte
            Select Case t
                Case DataTypes.None
                    Return Nothing
                Case DataTypes.Byte
                    Return bin.ReadByte
                Case DataTypes.DWordInt32
                    Return ReadInt32(bin)
                Case DataTypes.String
                    Dim l As UInt16 = ReadInt16(bin)
                    Return Latin1.GetString(bin.ReadBytes(l))

                Case DataTypes.ByteArray
                    Dim l As UInt16 = ReadInt16(bin)
                    Return bin.ReadBytes(l)
                ' These two raw codes are read like ByteArray: a WORD length, then that many
                ' bytes.
                Case &H31, &H4E
                    Dim l As UInt16 = ReadInt16(bin)
                    Return bin.ReadBytes(l)
                Case DataTypes.WordInt16   ' 'w' - 16-bit unsigned integer
                    Return ReadInt16(bin)
                Case DataTypes.WordArray
                    Return ReadInt16Array(bin)
                Case DataTypes.NestMessage
                    Return ReadInt16(bin)
                Case DataTypes.QWordInt64
                    Return ReadInt64(bin)
                Case Else
                    Throw New NotSupportedException(String.Format("Data type '{0}' not known", t))
            End Select
        End Function

        ''' <summary>
        ''' Reverses the two bytes before BitConverter, so on a little-endian host the WORD is
        ''' big-endian: bytes 01 02 give 258.
        ''' </summary>
        Protected Shared Function ReadInt16(ByVal bin As BinaryReader) As UInt16
            Dim bytes() As Byte = bin.ReadBytes(2) : Array.Reverse(bytes)
            Return BitConverter.ToUInt16(bytes, 0)
        End Function

        ''' <summary>
        ''' A byte length of 6 gives three values. An odd length such as 5 gives two values and
        ''' leaves one byte unread. Zero gives an empty array because the upper bound becomes -1.
        ''' </summary>
        Protected Shared Function ReadInt16Array(ByVal bin As BinaryReader) As Int16()
            ' Length prefixed with a WORD that stores the length in bytes, as for ByteArray.
            Dim values(ReadInt16(bin) \ 2 - 1) As Int16
            For i As Integer = 0 To values.Length - 1
                Dim bytes() As Byte = bin.ReadBytes(2) : Array.Reverse(bytes)
                values(i) = BitConverter.ToInt16(bytes, 0)
            Next
            Return values
        End Function

        ''' <summary>
        ''' Same big-endian rule as ReadInt16, over four bytes here and eight in ReadInt64: bytes 00
        ''' 00 01 00 read as 256.
        ''' </summary>
        Protected Shared Function ReadInt32(ByVal bin As BinaryReader) As Int32
            Dim bytes() As Byte = bin.ReadBytes(4) : Array.Reverse(bytes)
            Return BitConverter.ToInt32(bytes, 0)
        End Function

        Protected Shared Function ReadInt64(ByVal bin As BinaryReader) As Int64
            Dim bytes() As Byte = bin.ReadBytes(8) : Array.Reverse(bytes)
            Return BitConverter.ToInt64(bytes, 0)
        End Function

        ''' <summary>
        ''' The writers mirror the readers: GetBytes then Reverse puts the most significant byte
        ''' first on a little-endian host, so 258 is written as 01 02.
        ''' </summary>
        Protected Shared Sub WriteInt16(ByVal bin As BinaryWriter, ByVal value As Int16)
            Dim bytes() As Byte = BitConverter.GetBytes(value) : Array.Reverse(bytes)
            bin.Write(bytes)
        End Sub
        Protected Shared Sub WriteInt32(ByVal bin As BinaryWriter, ByVal value As Int32)
            Dim bytes() As Byte = BitConverter.GetBytes(value) : Array.Reverse(bytes)
            bin.Write(bytes)
        End Sub
        Protected Shared Sub WriteInt64(ByVal bin As BinaryWriter, ByVal value As Int64)
            Dim bytes() As Byte = BitConverter.GetBytes(value) : Array.Reverse(bytes)
            bin.Write(bytes)
        End Sub

#End Region

#Region " Public methods "
        ''' <summary>
        ''' Nulls print as NULL, and nested messages recurse through their own ToString inside angle
        ''' brackets. Byte arrays print as hex with their type and length. Trailing commas and
        ''' spaces are trimmed from the joined list.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim msg As New StringBuilder
            For Each KVP As KeyValuePair(Of String, Object) In Me.Values
            If KVP.Value Is Nothing Then
                msg.AppendFormat("    {0}=NULL, ", KVP.Key)
            ElseIf TypeOf (KVP.Value) Is CMsgPacket Then
                msg.AppendFormat("<{0}={1}>, ", KVP.Key, KVP.Value)
            ElseIf TypeOf (KVP.Value) Is Byte() Then
                Dim b As Byte() = CType(KVP.Value, Byte())
                msg.AppendFormat("{0}={1}({2}({3})), ", KVP.Key, BitConverter.ToString(b), b.GetType.ToString, b.Length)
            Else
                msg.AppendFormat("{0}={1}({2}), ", KVP.Key, KVP.Value, KVP.Value.GetType.ToString)
            End If
            Next KVP
            Return String.Format("CMsg ID={0}, {1}", Me.Id, msg.ToString.TrimEnd(",", " "))
        End Function

        ''' <summary>
        ''' Writes the header, the WORD count, then each entry as a four-character tag followed by
        ''' WriteValue's type byte and value, which is the layout the parsing constructor reads.
        ''' Every key must be at least four characters long, or Substring throws.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Using stream As New MemoryStream
                Using bin As New BinaryWriter(stream)
                    bin.Write(Latin1.GetBytes(Me.Id))
                    ' Number of values contained in this message.
                    Dim c As Int16 = Me.Values.Count
                    WriteInt16(bin, c)
                    For Each KVP As KeyValuePair(Of String, Object) In Me.Values
                        ' Parsed keys carry their type prefix; only the 4-character tag is written.
                        bin.Write(Latin1.GetBytes(KVP.Key.Substring(KVP.Key.Length - 4)))
                        WriteValue(bin, KVP.Value)
                    Next KVP
                    Return stream.ToArray
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The tag is split into a prefix and its last four characters: "dRATE" gives prefix "d"
        ''' and key "RATE". The prefix picks the conversion applied before storing the value under
        ''' the four-character key, and under Option Compare Text the prefix match ignores case. A
        ''' four-character tag has an empty prefix and throws NotSupportedException; a shorter one
        ''' makes Substring throw.
        ''' </summary>
        Public Sub AddTag(ByVal tag As String, ByVal value As Object)
            Dim prefix As String = tag.Substring(0, tag.Length - 4)
            Dim key As String = tag.Substring(prefix.Length, tag.Length - prefix.Length)
            Select Case prefix
                Case "b" ' Byte
                    value = Convert.ToByte(value)
                Case "w" ' Int16
                    value = CType(value, Short)
                Case "wv"
                    value = CType(value, Int16())
                Case "s" ' String
                    value = Convert.ToString(value)
                Case "bv" ' Byte()
                    value = CType(value, Byte())
                Case "d" ' Int32
                    value = CType(value, Integer)
                Case "dv"
                    value = CType(value, Int32())
                Case "m"  ' message - NestMessage
                    value = CType(value, CMsgPacket)
                Case Else
                    Throw New NotSupportedException(String.Format("No data type prefix on tag '{0}'", tag))
            End Select
            Me.Values.Add(key, value)
        End Sub

        ''' <summary>
        ''' Expects a two-column array of tag and value rows. Rows are added in order, so a failing
        ''' row leaves the earlier rows already in Values.
        ''' </summary>
        Public Sub AddTags(ByVal values As Object(,))
            For i As Integer = 0 To values.GetLength(0) - 1
                Me.AddTag(Convert.ToString(values(i, 0)), values(i, 1))
            Next
        End Sub

        ''' <summary>
        ''' Values is looked up by the exact key, so for parsed messages callers pass the prefixed
        ''' form such as "sNAME"; a missing key throws KeyNotFoundException.
        ''' </summary>
        Public Function getTagValueString(ByVal tag As String) As String
            Return Convert.ToString(Me.Values(tag))
        End Function

        Public Function getTagValueByteArray(ByVal tag As String) As Byte()
            Return CType(Me.Values(tag), Byte())
        End Function

#End Region

#Region " Shared methods "

        ''' <summary>
        ''' Chooses the wire type from the value's runtime type, writes that type byte, then writes
        ''' the value big-endian. UInt16 is reinterpreted bit for bit, so 65535 is written as FF FF.
        ''' Strings, byte arrays, WORD arrays and nested messages get a WORD byte count first, so a
        ''' WORD array of three values gets length 6. A nested message is serialized with its own
        ''' ToBytes first so its length is known.
        ''' </summary>
        Friend Shared Sub WriteValue(ByVal bin As BinaryWriter, ByVal value As Object)
            If value Is Nothing Then
                bin.Write(DataTypes.None)
            ElseIf TypeOf (value) Is Byte Then            ' 'n'
                bin.Write(DataTypes.Byte)
                bin.Write(Convert.ToByte(value))
            ElseIf TypeOf (value) Is UInt16 Then ' 'w'
                bin.Write(DataTypes.WordInt16)
                WriteInt16(bin, BitConverter.ToInt16(BitConverter.GetBytes(CType(value, UInt16)), 0))
            ElseIf TypeOf (value) Is Int16 Then  ' 'w'
                bin.Write(DataTypes.WordInt16)
                WriteInt16(bin, Convert.ToInt16(value))
            ElseIf TypeOf (value) Is UInt32 Then ' 'd'
                bin.Write(DataTypes.DWordInt32)
                WriteInt32(bin, Convert.ToInt32(value))
            ElseIf TypeOf (value) Is Int32 Then
                bin.Write(DataTypes.DWordInt32)
                WriteInt32(bin, Convert.ToInt32(value))
            ElseIf TypeOf (value) Is UInt64 Then
                bin.Write(DataTypes.QWordInt64)
                WriteInt64(bin, Convert.ToInt64(value))
            ElseIf TypeOf (value) Is Int64 Then
                bin.Write(DataTypes.QWordInt64)
                WriteInt64(bin, Convert.ToInt64(value))
            ElseIf TypeOf (value) Is String Then ' 's'
                bin.Write(DataTypes.String)
                Dim s As String = Convert.ToString(value)
                ' Latin-1 yields one byte per character, so the character count equals the number
                ' of bytes written next.
                Dim l As Int16 = s.Length
                WriteInt16(bin, l)
                bin.Write(Latin1.GetBytes(s))
            ElseIf TypeOf (value) Is Byte() Then ' 'bv'
                bin.Write(DataTypes.ByteArray)
                Dim b As Byte() = CType(value, Byte())
                Dim l As Int16 = b.Length
                WriteInt16(bin, l)
                bin.Write(b)
            ElseIf TypeOf (value) Is Int16() Then ' 'wv'
                bin.Write(DataTypes.WordArray)
                Dim w As Int16() = CType(value, Int16())
                Dim l As Int16 = w.Length * 2
                WriteInt16(bin, l)
                For Each v As Int16 In w
                    WriteInt16(bin, v)
                Next
            ElseIf TypeOf (value) Is CMsgPacket Then ' 'm'
                bin.Write(DataTypes.NestMessage)
                Dim b() As Byte = DirectCast(value, CMsgPacket).ToBytes
                Dim l As Int16 = b.Length
                WriteInt16(bin, l)
                bin.Write(b)
            Else
                Throw New NotSupportedException(String.Format("Data type '{0}' not known", value.GetType))
            End If
        End Sub

#End Region

    End Class
