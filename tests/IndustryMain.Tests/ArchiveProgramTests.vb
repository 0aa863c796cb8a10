''' <summary>The methods that run an archiver beside the program (wrar.exe, ts_7za.exe), and the fall-back.</summary>
Public Class ArchiveProgramTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test works in its own fresh
    ''' temporary folder.
    ''' </summary>
    Private ReadOnly strDir As String = ClsTestHost.funNewDir()

    ''' <summary>
    ''' The nested sub/b.txt shows that the archivers keep relative paths, not only top-level files.
    ''' </summary>
    Private Function funMakeSource() As String
        Dim strSource As String = Path.Combine(strDir, "src")
        Directory.CreateDirectory(Path.Combine(strSource, "sub"))
        File.WriteAllText(Path.Combine(strSource, "a.txt"), "a")
        File.WriteAllText(Path.Combine(strSource, "sub/b.txt"), "b")
        Return strSource
    End Function

    <Theory>
    <InlineData(EnmZipMethod.WinRar)>
    <InlineData(EnmZipMethod.SevenZip)>
    Public Sub FolderIsZippedAndUnzippedBack(ByVal Method As EnmZipMethod)
        ' The cast gives the If operator one common type for both strategies.
        Dim Zipper As IZipUtils = If(Method = EnmZipMethod.WinRar, CType(New RarStrategy, IZipUtils), New SevenZipStrategy)
        Dim strShortKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\x.exe"   'a name shorter than "WinRar"
        ' The key is deleted in the Finally block, so it does not stay behind even when zipping
        ' throws.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(strShortKey).Close()
        Try
            ' A zipped folder starts its entries at the folder's name, which is why the checks
            ' below look under out/src/.
            Zipper.subZipFolder(funMakeSource(), strDir & "\pack.zip")
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(strShortKey)
        End Try
        Zipper.subUnzipToFolder(strDir & "\pack.zip", strDir & "\out")
        Assert.Equal("b", File.ReadAllText(Path.Combine(strDir, "out/src/sub/b.txt")))
        Assert.Equal("a", File.ReadAllText(Path.Combine(strDir, "out/src/a.txt")))
        ' Zipping only the folder's content leaves out the "src" level, so b.txt comes back as
        ' out2/sub/b.txt.
        Zipper.subZipFolderContent(strDir & "\src", strDir & "\content.zip")
        Zipper.subUnzipToFolder(strDir & "\content.zip", strDir & "\out2")      'right after: the archive is complete
        Assert.Equal("b", File.ReadAllText(Path.Combine(strDir, "out2/sub/b.txt")))
    End Sub

    <Fact>
    Public Sub TryUnzipFallsBackToAWorkingMethod()
        System.IO.Compression.ZipFile.CreateFromDirectory(funMakeSource(), Path.Combine(strDir, "pack.zip"))
        ' The check only needs b.txt to arrive, so this passes whichever method finally extracts
        ' the archive.
        ClsZipUtils.subTryUnzipToFolder(strDir & "\pack.zip", strDir & "\out", EnmZipMethod.Deflate)
        Assert.Equal("b", File.ReadAllText(Path.Combine(strDir, "out/sub/b.txt")))
    End Sub

    <Fact>
    Public Sub SevenZipUnzipToFileLeavesTheTargetWhenTheArchiveGivesNoFile()
        Dim strTarget As String = Path.Combine(strDir, "target.txt")
        File.WriteAllText(strTarget, "old")
        File.WriteAllText(Path.Combine(strDir, "bad.zip"), "not an archive")
        Dim strScratch As String = Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp_file_extract_dir")).FullName
        ' Extraction goes through this scratch folder, and a leftover file in it makes the test
        ' fail if any file found there, rather than nothing, replaces the target.
        File.WriteAllText(Path.Combine(strScratch, "stale.txt"), "from an earlier run")
        Call New SevenZipStrategy().subUnzipToFile(strDir & "\bad.zip", strTarget)
        Assert.Equal("old", File.ReadAllText(strTarget))
    End Sub
End Class
