''' <summary>
''' Writes a xip archive (see ZipFile and ZipEntry): a 3-byte super header, the entry count
''' (Int16, little-endian) and the method (4 Deflate, 6 GZip), then the entries back to back.
''' </summary>
Public Class ZipWriter
    Private baseStream As IO.Stream
    Private _method As Byte

    Public Sub New(ByVal stream As IO.Stream)
        baseStream = stream
    End Sub

    Public Property Method() As Byte
        Get
            Return _method
        End Get
        Set(ByVal value As Byte)
            _method = value
        End Set
    End Property

    Public Sub WriteSuperHeader(ByVal count As Short, ByVal method As Byte)
        subWriteCount(count)
        baseStream.WriteByte(method)
        baseStream.Flush()
    End Sub

    ''' <summary>Rewrites the entry count in the super header.</summary>
    Public Sub CloseHeaders(ByVal count As Short)
        subWriteCount(count)
        baseStream.Flush()
    End Sub

    Private Sub subWriteCount(ByVal count As Short)
        baseStream.Seek(0, IO.SeekOrigin.Begin)
        baseStream.WriteByte(CByte(count And &HFF))
        baseStream.WriteByte(CByte((count >> 8) And &HFF))
    End Sub

    ''' <summary>
    ''' Appends entry's file, compressed with Method. The stored name is the file's path after
    ''' prefix (a folder), or without its drive or root when prefix is empty or doesn't match.
    ''' </summary>
    Public Sub Add(ByVal entry As ZipEntry, ByVal prefix As String)
        Dim strPath As String = entry.FileName.Replace("/"c, "\"c)
        Dim strPrefix As String = If(prefix, "").Replace("/"c, "\"c).TrimEnd("\"c)
        If strPrefix.Length > 0 AndAlso strPath.StartsWith(strPrefix & "\", StringComparison.OrdinalIgnoreCase) Then
            strPath = strPath.Substring(strPrefix.Length)
        ElseIf strPath.Length > 1 AndAlso strPath(1) = ":"c Then
            strPath = strPath.Substring(2)
        End If
        entry.Name = strPath.TrimStart("\"c)
        entry.Method = _method
        '－－－
        Dim lngStart As Long = baseStream.Seek(0, IO.SeekOrigin.End)
        Dim bytHeader As Byte() = entry.funGetHeader()
        baseStream.Write(bytHeader, 0, bytHeader.Length)
        Dim lngDataStart As Long = baseStream.Position
        Dim buf(81919) As Byte
        Dim lngSize As Long = 0
        Using fsSource As New IO.FileStream(entry.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Using zs As IO.Stream = ZipEntry.funCodec(baseStream, _method, IO.Compression.CompressionMode.Compress)
                Dim n As Integer = fsSource.Read(buf, 0, buf.Length)
                While n > 0
                    lngSize += n
                    zs.Write(buf, 0, n)
                    n = fsSource.Read(buf, 0, buf.Length)
                End While
            End Using
        End Using
        '－－－
        Dim lngEnd As Long = baseStream.Position
        entry.CompressedSize = lngEnd - lngDataStart
        entry.OriginalSize = lngSize
        bytHeader = entry.funGetHeader()
        baseStream.Seek(lngStart, IO.SeekOrigin.Begin)
        baseStream.Write(bytHeader, 0, bytHeader.Length)
        baseStream.Seek(lngEnd, IO.SeekOrigin.Begin)
        baseStream.Flush()
    End Sub

    ''' <summary>Cuts entry (its header starts at offset) out of the stream.</summary>
    Public Sub Remove(ByVal offset As Long, ByVal entry As ZipEntry)
        Dim lngLength As Long = ZipEntry.HeaderLength + entry.NameLength + entry.CompressedSize
        Dim lngRead As Long = offset + lngLength
        Dim lngWrite As Long = offset
        Dim buf(81919) As Byte
        Do
            baseStream.Seek(lngRead, IO.SeekOrigin.Begin)
            Dim n As Integer = baseStream.Read(buf, 0, buf.Length)
            If n <= 0 Then Exit Do
            baseStream.Seek(lngWrite, IO.SeekOrigin.Begin)
            baseStream.Write(buf, 0, n)
            lngRead += n
            lngWrite += n
        Loop
        baseStream.SetLength(lngWrite)
        baseStream.Flush()
    End Sub
End Class
