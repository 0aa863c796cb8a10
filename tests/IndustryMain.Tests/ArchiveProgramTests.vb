''' <summary>The methods that run an archiver beside the program (wrar.exe, ts_7za.exe), and the fall-back.</summary>
Public Class ArchiveProgramTests
    Private ReadOnly strDir As String = ClsTestHost.funNewDir()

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
        Dim Zipper As IZipUtils = If(Method = EnmZipMethod.WinRar, CType(New RarStrategy, IZipUtils), New SevenZipStrategy)
        Zipper.subZipFolder(funMakeSource(), strDir & "\pack.zip")
        Zipper.subUnzipToFolder(strDir & "\pack.zip", strDir & "\out")
        Assert.Equal("b", File.ReadAllText(Path.Combine(strDir, "out/src/sub/b.txt")))
        Assert.Equal("a", File.ReadAllText(Path.Combine(strDir, "out/src/a.txt")))
    End Sub

    <Fact>
    Public Sub TryUnzipFallsBackToAWorkingMethod()
        System.IO.Compression.ZipFile.CreateFromDirectory(funMakeSource(), Path.Combine(strDir, "pack.zip"))
        ClsZipUtils.subTryUnzipToFolder(strDir & "\pack.zip", strDir & "\out", EnmZipMethod.Deflate)
        Assert.Equal("b", File.ReadAllText(Path.Combine(strDir, "out/sub/b.txt")))
    End Sub
End Class
