''' <summary>
''' Reads a xip archive (see ZipFile, ZipWriter and ZipEntry) and extracts its entries below a
''' folder, creating the entries' folders.
''' </summary>
Public Class ZipReader
    Private baseStream As IO.Stream
    Private strArchiveName As String
    Private _method As Byte
    Private intCount As Integer

    ''' <summary>
    ''' The stream must be seekable. The 3-byte super header holds the entry count and the method,
    ''' and a method other than 4 or 6 rejects the archive at once.
    ''' </summary>
    Public Sub New(ByVal stream As IO.Stream, ByVal name As String)
        baseStream = stream
        strArchiveName = name
        baseStream.Seek(0, IO.SeekOrigin.Begin)
        Dim bytSuper As Byte() = ZipEntry.funReadExact(baseStream, 3)
        ' The count is read unsigned while ZipWriter writes a Short. Both use the same two
        ' little-endian bytes, so counts up to 32767 read back unchanged.
        intCount = BitConverter.ToUInt16(bytSuper, 0)
        _method = bytSuper(2)
        If _method <> 4 AndAlso _method <> 6 Then
            Throw New IO.InvalidDataException("Not a xip archive: " & strArchiveName)
        End If
    End Sub

    Public ReadOnly Property Method() As Byte
        Get
            Return _method
        End Get
    End Property

    Public Function GetAllEntries() As List(Of ZipEntry)
        Dim lstEntries As New List(Of ZipEntry)
        Dim lngOffset As Long = 3
        ' Walks the headers from offset 3. Each next offset is the position after the name plus
        ' CompressedSize. For example, an entry at 3 with a 5-byte name and 100 compressed bytes
        ' puts the next header at 3 + 30 + 5 + 100 = 138.
        While lngOffset < baseStream.Length
            baseStream.Seek(lngOffset, IO.SeekOrigin.Begin)
            Dim entry As ZipEntry = ZipEntry.funReadHeader(baseStream)
            lstEntries.Add(entry)
            lngOffset = baseStream.Position + entry.CompressedSize
        End While
        ' The walk must end exactly at the stream's end, and the count must match the super
        ' header. An archive whose count was never rewritten by CloseHeaders fails here.
        If lngOffset <> baseStream.Length OrElse lstEntries.Count <> intCount Then
            Throw New IO.InvalidDataException("Damaged xip archive: " & strArchiveName)
        End If
        Return lstEntries
    End Function

    ''' <summary>Writes entry, whose header starts at offset, below path.</summary>
    Public Sub Extract(ByVal entry As ZipEntry, ByVal offset As Long, ByVal path As String)
        baseStream.Seek(offset, IO.SeekOrigin.Begin)
        Dim stored As ZipEntry = ZipEntry.funReadHeader(baseStream)
        Dim strParts As String() = stored.Name.Split("\"c)
        ' The stored name's "\" segments are rejoined with the platform separator below path. For
        ' example, path "C:\out\" and name "bin\a.dll" give "C:\out\bin\a.dll" on Windows.
        Dim strTarget As String = path.TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar & String.Join(CStr(IO.Path.DirectorySeparatorChar), strParts)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strTarget))
        '－－－
        Dim buf(81919) As Byte
        ' Copies at most OriginalSize bytes and stops early if the decompressor runs dry.
        Dim lngLeft As Long = stored.OriginalSize
        Using fsTarget As New IO.FileStream(strTarget, IO.FileMode.Create, IO.FileAccess.Write)
            ' funCodec opens the codec with leaveOpen True, so disposing it here leaves the
            ' archive stream open for the next entry.
            Using zs As IO.Stream = ZipEntry.funCodec(baseStream, stored.Method, IO.Compression.CompressionMode.Decompress)
                While lngLeft > 0
                    Dim n As Integer = zs.Read(buf, 0, CInt(Math.Min(buf.Length, lngLeft)))
                    If n <= 0 Then Exit While
                    fsTarget.Write(buf, 0, n)
                    lngLeft -= n
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Offsets are computed here, not read from the stream, so entries must be in archive order as
    ''' GetAllEntries returns them.
    ''' </summary>
    Public Sub ExtractAll(ByVal entries As List(Of ZipEntry), ByVal path As String)
        Dim lngOffset As Long = 3
        For Each entry As ZipEntry In entries
            Extract(entry, lngOffset, path)
            lngOffset += ZipEntry.HeaderLength + entry.NameLength + entry.CompressedSize
        Next
    End Sub
End Class
