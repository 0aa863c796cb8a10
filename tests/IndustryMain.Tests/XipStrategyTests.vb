''' <summary>
''' Xip Deflate (4) and Xip GZip (6): XipStrategy over ZipFile, ZipReader and ZipWriter.
''' Paths use "\" as the program does (run with MONO_IOMAP=all).
''' </summary>
Public Class XipStrategyTests

    Private Shared Function funMakeRoot(Optional ByVal strFolder As String = "xiptest") As String
        ' Trailing separators are trimmed so the "\" joined next does not double up; a temp path
        ' ending in "/" still gives one separator before the folder name.
        Dim strRoot As String = IO.Path.GetTempPath().TrimEnd("/"c, "\"c) & "\" & strFolder & "_" & Guid.NewGuid().ToString("N")
        IO.Directory.CreateDirectory(strRoot)
        Return strRoot
    End Function

    ''' <summary>Writes a folder with subfolders below strFolder; returns name ("\" joined) to bytes.</summary>
    Private Shared Function funMakeFiles(ByVal strFolder As String) As Dictionary(Of String, Byte())
        ' The 200001 random bytes barely compress, while a.txt repeats a 16-character phrase 5000
        ' times (80000 bytes) and compresses well. empty.dat covers a zero-length entry.
        Dim bytRandom(200000) As Byte
        Call New Random(1).NextBytes(bytRandom)
        Dim dicFiles As New Dictionary(Of String, Byte()) From {
            {"a.txt", Text.Encoding.UTF8.GetBytes(String.Concat(Enumerable.Repeat("Industry update ", 5000)))},
            {"sub\b.bin", bytRandom},
            {"sub\empty.dat", New Byte() {}},
            {"sub\deeper\c.txt", Text.Encoding.UTF8.GetBytes("c")}}
        For Each kv In dicFiles
            ' On Unix-like systems GetDirectoryName sees only "/" as a separator, so the path is
            ' converted before taking its folder. The file itself is still written with the "\"
            ' path.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName((strFolder & "\" & kv.Key).Replace("\"c, "/"c)))
            IO.File.WriteAllBytes(strFolder & "\" & kv.Key, kv.Value)
        Next
        Return dicFiles
    End Function

    Private Shared Sub subAssertFiles(ByVal dicExpected As Dictionary(Of String, Byte()), ByVal strFolder As String)
        ' Comparing the file count as well catches extra files that the per-file byte checks would
        ' miss.
        Assert.Equal(dicExpected.Count, IO.Directory.GetFiles(strFolder, "*", IO.SearchOption.AllDirectories).Length)
        For Each kv In dicExpected
            Assert.Equal(kv.Value, IO.File.ReadAllBytes(strFolder & "\" & kv.Key))
        Next
    End Sub

    <Theory>
    <InlineData(EnmZipMethod.Deflate, "xiptest")>
    <InlineData(EnmZipMethod.GZip, "xiptest")>
    <InlineData(EnmZipMethod.Deflate, "dot.w4")>
    Public Sub ZipFolderContent_ThenUnzipToFolder_GivesTheSameFiles(ByVal method As EnmZipMethod, ByVal strFolder As String)
        ' The "dot.w4" case puts a dot in the root folder's name, so every path carries a dot
        ' before its last separator.
        Dim strRoot As String = funMakeRoot(strFolder)
        Try
            Dim dicFiles = funMakeFiles(strRoot & "\src")
            Dim xip As New XipStrategy(method)
            xip.subZipFolderContent(strRoot & "\src", strRoot & "\pkg.xip")
            xip.subZipFolderContent(strRoot & "\src", strRoot & "\pkg.xip")     'over an existing archive
            Dim bytArchive As Byte() = IO.File.ReadAllBytes(strRoot & "\pkg.xip")
            ' Byte 2 of the archive holds the method number.
            Assert.Equal(CByte(method), bytArchive(2))
            ' The first entry's data follows a 3-byte archive header, a 30-byte entry header and a
            ' variable part whose length is the UInt16 at offset 7. A stored value of 5, for
            ' example, puts the data at byte 38.
            Dim intData As Integer = 3 + 30 + BitConverter.ToUInt16(bytArchive, 3 + 4)   'first entry's data
            ' GZip data starts with the gzip magic bytes 1F 8B, and the assertion also requires
            ' Deflate data not to start with them.
            Assert.Equal(method = EnmZipMethod.GZip, bytArchive(intData) = &H1F AndAlso bytArchive(intData + 1) = &H8B)
            xip.subUnzipToFolder(strRoot & "\pkg.xip", strRoot & "\out")
            subAssertFiles(dicFiles, strRoot & "\out")
        Finally
            IO.Directory.Delete(strRoot, True)
        End Try
    End Sub

    <Theory>
    <InlineData(EnmZipMethod.Deflate, "\")>
    <InlineData(EnmZipMethod.GZip, "\")>
    <InlineData(EnmZipMethod.Deflate, "/")>
    Public Sub ZipFile_ThenUnzipToFile_GivesTheSameBytes(ByVal method As EnmZipMethod, ByVal strSeparator As String)
        Dim strRoot As String = funMakeRoot()
        Try
            ' Only sub\b.bin, the 200001 random bytes, is zipped; the other files are just made
            ' alongside it.
            Dim bytData As Byte() = funMakeFiles(strRoot & "\src")("sub\b.bin")
            Dim xip As New XipStrategy(method)
            Dim strArchive As String = (strRoot & "\one.xip").Replace("\", strSeparator)    '"/": a path with no backslash
            xip.subZipFile(strRoot & "\src\sub\b.bin", strArchive)
            ' Unzipping to a file writes the single entry's bytes under the name given, back.bin.
            xip.subUnzipToFile(strArchive, strRoot & "\back.bin")
            Assert.Equal(bytData, IO.File.ReadAllBytes(strRoot & "\back.bin"))
        Finally
            IO.Directory.Delete(strRoot, True)
        End Try
    End Sub

    <Theory>
    <InlineData(EnmZipMethod.Deflate)>
    <InlineData(EnmZipMethod.GZip)>
    Public Sub ZipFileRemove_LeavesTheOtherEntriesExtractable(ByVal method As EnmZipMethod)
        Dim strRoot As String = funMakeRoot()
        Try
            Dim dicFiles = funMakeFiles(strRoot & "\src")
            Call New XipStrategy(method).subZipFolderContent(strRoot & "\src", strRoot & "\pkg.xip")
            Dim archive As New ZipFile(strRoot & "\pkg.xip")
            Assert.Equal(dicFiles.Count, archive.Entries.Count)
            ' Entries are 0-based, so index 1 is the second of four. Remove returns True only when
            ' the entry's Name equals a dictionary key exactly, so names must be the "\"-joined
            ' relative paths.
            Assert.True(dicFiles.Remove(archive.Entries(1).Name))        'a middle entry: the rest moves up
            archive.Remove(1)
            ' The archive is closed and reopened from disk so the checks below see what was saved,
            ' not the list held in memory.
            archive.Close()
            '－－－
            archive = New ZipFile(strRoot & "\pkg.xip")
            Try
                ' The method byte must survive the removal.
                Assert.Equal(CByte(method), archive.CompressionMethod())
                Assert.Equal(dicFiles.Count, archive.Entries.Count)
                For i As Integer = 0 To archive.Entries.Count - 1
                    ' Each remaining entry is extracted by index into the same out folder, which
                    ' subAssertFiles then compares with the three files left.
                    archive.Extract(i, strRoot & "\out")
                Next
            Finally
                archive.Close()
            End Try
            subAssertFiles(dicFiles, strRoot & "\out")
        Finally
            IO.Directory.Delete(strRoot, True)
        End Try
    End Sub

End Class
