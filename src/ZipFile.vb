' Reads and writes a custom archive format through one shared FileStream, with a ZipWriter and a
' ZipReader both working on that stream. The offset math implies a 3-byte header followed by
' entries laid end to end. Each entry takes ZipEntry.HeaderLength plus its name length plus its
' compressed size. zipEntries mirrors the entries in file order and is updated on every Add and
' Remove, and Close releases the file.
Imports System.Threading
Imports System.IO
Imports System.Collections.Generic
Imports System.Globalization
Public Class ZipFile
    Private zipEntries As List(Of ZipEntry)
    Private thisReader As ZipReader
    Private thisWriter As ZipWriter
    Private baseStream As Stream
    Private zipName As String

    ''' <summary>
    ''' Writing constructor: a fresh header with zero entries and the given method is written before
    ''' the reader scans the stream. The reader's name argument is the file name up to its first
    ''' dot: for C:\dir\a.b.xip, nchar is 7, ndx is 8 and the text is a. A name with no dot after
    ''' the last backslash makes ndx -1, and Substring then throws.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal method As Byte, ByVal mode As FileMode)

        zipName = name
        baseStream = New FileStream(zipName, mode)
        thisWriter = New ZipWriter(baseStream)
        '－－－
        thisWriter.Method = method
        thisWriter.WriteSuperHeader(0, method)
        '－－－
        Dim ndx As Integer = zipName.IndexOf(".", zipName.LastIndexOf("\") + 1)
        Dim nchar As Integer = zipName.LastIndexOf("\") + 1
        thisReader = New ZipReader(baseStream, zipName.Substring(nchar, ndx - nchar))
        '－－－
        zipEntries = thisReader.GetAllEntries()
        '－－－
    End Sub

    Public Sub New(ByVal name As String)

        zipName = name
        baseStream = New FileStream(zipName, FileMode.Open)
        thisWriter = New ZipWriter(baseStream)
        '－－－
        Dim ndx As Integer = zipName.IndexOf(".", zipName.LastIndexOf("\") + 1)
        Dim nchar As Integer = zipName.LastIndexOf("\") + 1
        thisReader = New ZipReader(baseStream, zipName.Substring(nchar, ndx - nchar))
        '－－－
        zipEntries = thisReader.GetAllEntries()
        ' When opening an existing archive, the writer takes its method from what the reader
        ' found, so later Adds use the archive's own method.
        thisWriter.Method = thisReader.Method
        '－－－
    End Sub

    ''' <summary>
    ''' Returns the start offset of entry index - 1: the loop adds the first index - 1 entries onto
    ''' the 3-byte header. Extract passes index + 1, so for entry 2 it adds the sizes of entries 0
    ''' and 1.
    ''' </summary>
    Private Function GetOffset(ByVal index As Integer) As Long

        If index > zipEntries.Count Then
            Return -1
        End If
        Dim _Offset As Integer = 3
        For i As Integer = 0 To index - 1 - 1
            Dim thisEntry As ZipEntry = zipEntries(i)
            '－－－
            _Offset = _Offset + (ZipEntry.HeaderLength + thisEntry.NameLength + thisEntry.CompressedSize)
            '－－－
        Next
        Return _Offset

    End Function

    Public Sub Add(ByVal fileName As String, ByVal prefix As String)

        ' Doubled backslashes are collapsed so the self-check below compares a normalised path.
        fileName = fileName.Replace("\\", "\")
        Dim ci As CultureInfo = Thread.CurrentThread.CurrentUICulture
        If fileName.ToLower(ci).Equals(zipName.ToLower(ci)) Then
            Throw New Exception("Cannot add the current xip file")
        End If
        Dim entry As ZipEntry = New ZipEntry(fileName)
        thisWriter.Add(entry, prefix)
        zipEntries.Add(entry)
        ' The header count is rewritten after every Add; CType to Short throws OverflowException
        ' once there are more than 32767 entries.
        thisWriter.CloseHeaders(CType(zipEntries.Count, Short))

    End Sub

    Public Sub Extract(ByVal index As Integer, ByVal path As String)

        If index < 0 OrElse index >= zipEntries.Count Then
            Throw New Exception("Argument out of rangeexception")
        End If
        thisReader.Extract(zipEntries(index), GetOffset(index + 1), path)

    End Sub

    Public Sub ExtractAll(ByVal path As String)

        thisReader.ExtractAll(zipEntries, path)

    End Sub

    Public Sub Close()

        If Not (baseStream Is Nothing) Then
            baseStream.Close()
        End If

    End Sub

    Public ReadOnly Property Entries() As List(Of ZipEntry)
        Get
            ' The live list is returned, so a caller's changes alter what Extract and Remove index
            ' into.
            Return zipEntries
        End Get
    End Property

    Public Function CompressionMethod() As Byte

        Return thisWriter.Method

    End Function

    Public Function CheckFileExists(ByVal fileName As String) As Integer

        ' Starts at -1 so the first entry gets index 0; returns the index of the first
        ' case-insensitive match, or -1 when there is none.
        Dim ndx As Integer = -1
        Dim ci As CultureInfo = Thread.CurrentThread.CurrentUICulture
        For Each thisEntry As ZipEntry In zipEntries
            ndx = ndx + 1
            If thisEntry.Name.ToLower(ci).Equals(fileName.ToLower(ci)) Then
                Return ndx
            End If
        Next
        Return -1

    End Function

    Private Sub DeleteEntryFromFile(ByVal index As Integer)
        Dim _Offset As Long = 3
        Dim i As Integer = 0

        '－－－
        'find start offset from index
        '－－－
        While i < index
            _Offset = _Offset + (ZipEntry.HeaderLength + zipEntries(i).NameLength + zipEntries(i).CompressedSize)
            i = i + 1
        End While
        Dim thisEntry As ZipEntry = zipEntries(index)
        Dim compressedLength As Long = ZipEntry.HeaderLength + thisEntry.NameLength + thisEntry.CompressedSize
        baseStream.Seek(_Offset + compressedLength, SeekOrigin.Begin)
        '－－－
        Dim remainLength As Long = baseStream.Length - compressedLength - _Offset
        '－－－
        '残りのデーターをすべて読み込む
        '－－－
        Dim buf As Byte() = New Byte(CInt(remainLength)) {}
        baseStream.Read(buf, 0, CInt(remainLength))
        baseStream.Seek(_Offset, SeekOrigin.Begin)
        baseStream.Write(buf, 0, CInt(remainLength))
        '－－－
        baseStream.SetLength(baseStream.Length - compressedLength)

    End Sub

    Public Sub Remove(ByVal index As Integer)
        Dim i As Integer = 0

        '－－－
        'remove file from archive
        '－－－
        Dim _Offset As Long = 3
        '－－－
        While i < index
            ' Same sum as GetOffset(index + 1): the byte position where entry index begins, which
            ' is handed to the writer so it can cut that entry out.
            _Offset = _Offset + (ZipEntry.HeaderLength + zipEntries(i).NameLength + zipEntries(i).CompressedSize)
            i = i + 1
        End While
        thisWriter.Remove(_Offset, zipEntries(index))
        '－－－
        zipEntries.RemoveAt(index)
        thisWriter.CloseHeaders(CType(zipEntries.Count, Short))

    End Sub

End Class
