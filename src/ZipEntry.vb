''' <summary>
''' One file of a xip archive (see ZipFile). On disk each entry is a 30-byte header, then the name
''' (UTF-8, NameLength bytes, folders joined by "\"), then CompressedSize bytes of data. Header,
''' little-endian: "XE" (2), method (1), reserved 0 (1), name length UInt16 (2), compressed size
''' Int64 (8), original size Int64 (8), reserved 0 (8).
''' </summary>
Public Class ZipEntry
    Friend Const HeaderLength As Integer = 30
    Friend Shared ReadOnly Signature As Byte() = {&H58, &H45}   '"XE"

    Friend FileName As String            'the source file, for an entry to add
    Friend Method As Byte
    Friend OriginalSize As Long
    Private strName As String
    Private _compressedSize As Long

    Public Sub New(ByVal fileName As String)
        Me.FileName = fileName
        strName = fileName
    End Sub

    Friend Sub New()
    End Sub

    ''' <summary>The stored name: a relative path, folders joined by "\".</summary>
    Public Property Name() As String
        Get
            Return strName
        End Get
        Friend Set(ByVal value As String)
            strName = value
        End Set
    End Property

    ''' <summary>Bytes of the name as stored (UTF-8).</summary>
    Public ReadOnly Property NameLength() As Integer
        Get
            Return Text.Encoding.UTF8.GetByteCount(strName)
        End Get
    End Property

    Public Property CompressedSize() As Long
        Get
            Return _compressedSize
        End Get
        Friend Set(ByVal value As Long)
            _compressedSize = value
        End Set
    End Property

    ''' <summary>The 30-byte header followed by the name.</summary>
    Friend Function funGetHeader() As Byte()
        Dim msHeader As New IO.MemoryStream(HeaderLength)
        Dim bw As New IO.BinaryWriter(msHeader)
        bw.Write(Signature)
        bw.Write(Method)
        bw.Write(CByte(0))
        bw.Write(CUShort(NameLength))
        bw.Write(_compressedSize)
        bw.Write(OriginalSize)
        bw.Write(0L)
        bw.Write(Text.Encoding.UTF8.GetBytes(strName))
        Return msHeader.ToArray()
    End Function

    ''' <summary>Reads an entry's header and name at the stream's position, leaving it at the data.</summary>
    Friend Shared Function funReadHeader(ByVal stream As IO.Stream) As ZipEntry
        Dim br As New IO.BinaryReader(New IO.MemoryStream(funReadExact(stream, HeaderLength)))
        If br.ReadByte() <> Signature(0) OrElse br.ReadByte() <> Signature(1) Then
            Throw New IO.InvalidDataException("Not a xip archive entry")
        End If
        Dim entry As New ZipEntry()
        entry.Method = br.ReadByte()
        br.ReadByte()
        Dim intNameLength As Integer = br.ReadUInt16()
        entry._compressedSize = br.ReadInt64()
        entry.OriginalSize = br.ReadInt64()
        entry.strName = Text.Encoding.UTF8.GetString(funReadExact(stream, intNameLength))
        Return entry
    End Function

    Friend Shared Function funReadExact(ByVal stream As IO.Stream, ByVal count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim intRead As Integer = 0
        While intRead < count
            Dim n As Integer = stream.Read(buf, intRead, count - intRead)
            If n <= 0 Then Throw New IO.EndOfStreamException("Xip archive is truncated")
            intRead += n
        End While
        Return buf
    End Function

    ''' <summary>Makes the decompressing or compressing stream for a xip method: 6 GZip, 4 Deflate.</summary>
    Friend Shared Function funCodec(ByVal stream As IO.Stream, ByVal method As Byte, ByVal mode As IO.Compression.CompressionMode) As IO.Stream
        Select Case method
            Case 4 : Return New IO.Compression.DeflateStream(stream, mode, True)
            Case 6 : Return New IO.Compression.GZipStream(stream, mode, True)
        End Select
        Throw New IO.InvalidDataException("Unknown xip compression method " & method)
    End Function
End Class
