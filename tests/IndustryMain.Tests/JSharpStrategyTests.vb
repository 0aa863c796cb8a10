' JSharpStrategy (J#'s java.util.zip, here through the vjslib stand-in): a folder with a subfolder
' zips and unzips back to the same bytes, and an entry that leads outside the target is refused.
Public Class JSharpStrategyTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, and Dispose removes it with everything in
    ''' it after the test.
    ''' </summary>
    Private ReadOnly strTemp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "JSharpStrategyTests_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strTemp, True)
    End Sub

    <Fact>
    Public Sub subZipFolder_ThenUnzip_GivesTheSameBytes()
        ' CreateDirectory makes src and src/sub in one call and returns sub, so Parent gives the
        ' src folder.
        Dim strSource As String = Directory.CreateDirectory(Path.Combine(strTemp, "src", "sub")).Parent.FullName
        Dim bytBig(5000) As Byte
        ' A fixed seed gives the same 5001 bytes on every run.
        Call New Random(7).NextBytes(bytBig)
        File.WriteAllBytes(Path.Combine(strSource, "sub", "big.bin"), bytBig)
        File.WriteAllText(Path.Combine(strSource, "a.txt"), "alpha")
        Dim strZip As String = Path.Combine(strTemp, "pkg.zip")
        Dim strTarget As String = Path.Combine(strTemp, "out")

        Call New JSharpStrategy().subZipFolder(strSource, strZip)
        Call New JSharpStrategy().subUnzipToFolder(strZip, strTarget)

        ' The files are expected directly under the target with sub kept, not under a src folder.
        Assert.Equal(bytBig, File.ReadAllBytes(Path.Combine(strTarget, "sub", "big.bin")))
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(strTarget, "a.txt")))
    End Sub

    <Fact>
    Public Sub subUnzipToFolder_RefusesAnEntryOutsideTheTarget()
        Dim strZip As String = Path.Combine(strTemp, "evil.zip")
        Using zip = System.IO.Compression.ZipFile.Open(strZip, System.IO.Compression.ZipArchiveMode.Create)
            ' The entry name climbs one level, so unpacking it naively would put it in strTemp
            ' beside out.
            Using w As New StreamWriter(zip.CreateEntry("../evil.txt").Open())
                w.Write("evil")
            End Using
        End Using
        Dim strTarget As String = Directory.CreateDirectory(Path.Combine(strTemp, "out")).FullName

        Assert.ThrowsAny(Of Exception)(Sub() Call New JSharpStrategy().subUnzipToFolder(strZip, strTarget))
        ' Besides the throw, nothing may have been written to the target's parent folder.
        Assert.False(File.Exists(Path.Combine(strTemp, "evil.txt")))
    End Sub
End Class
