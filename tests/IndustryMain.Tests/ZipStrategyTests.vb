' ZipStrategy (the Windows Shell's zip folders, here through the Shell32 stand-in): zips a file, a
' folder and a folder's content into ordinary zips, and unzips a package to a folder and to a file.
' Paths are joined with "\" as the program does (MONO_IOMAP=all): ZipStrategy builds its working
' "<folder>\<name>.zip" that way and must find it equal to a ".zip" target.
Public Class ZipStrategyTests
    Implements IDisposable

    ''' <summary>
    ''' This is the per-test folder: the constructor builds pkg with a.txt and sub/b.txt under it,
    ''' and Dispose deletes the whole folder.
    ''' </summary>
    Private ReadOnly strTemp As String = Path.Combine(Path.GetTempPath(), "ZipStrategyTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly strSource As String = Path.Combine(strTemp, "pkg")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(strSource, "sub"))
        File.WriteAllText(Path.Combine(strSource, "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(strSource, "sub", "b.txt"), "beta")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strTemp, True)
    End Sub

    Private Shared Function funEntryNames(ByVal strZip As String) As List(Of String)
        Using zip = System.IO.Compression.ZipFile.OpenRead(strZip)
            ' Folder entries end in "/" and are left out, and names are sorted so the comparisons
            ' do not depend on entry order.
            Return zip.Entries.Select(Function(e) e.FullName).Where(Function(n) Not n.EndsWith("/")).OrderBy(Function(n) n).ToList()
        End Using
    End Function

    Private Function funMakePackage(ByVal strName As String, ParamArray strEntries As String()) As String
        Dim strZip As String = Path.Combine(strTemp, strName)
        Using zip = System.IO.Compression.ZipFile.Open(strZip, System.IO.Compression.ZipArchiveMode.Create)
            For Each strEntry As String In strEntries
                Using w As New StreamWriter(zip.CreateEntry(strEntry).Open())
                    ' Each entry's content is "text of " followed by its name, so the unzip tests
                    ' can tell which entry landed where.
                    w.Write("text of " & strEntry)
                End Using
            Next
        End Using
        Return strZip
    End Function

    <Fact>
    Public Sub subZipFile_WritesZipWithTheFileOnly()
        ' The target ends in .upd, not .zip, and the zip must still hold the file alone.
        Dim strZip As String = strTemp & "\file.upd"
        Call New ZipStrategy().subZipFile(Path.Combine(strSource, "a.txt"), strZip)
        Assert.Equal({"a.txt"}, funEntryNames(strZip))
    End Sub

    <Fact>
    Public Sub subZipFolder_KeepsTheFolderName()
        Dim strZip As String = strTemp & "\folder.zip"
        Call New ZipStrategy().subZipFolder(strSource, strZip)
        ' The source folder name pkg becomes the top of every entry path, unlike with
        ' subZipFolderContent below.
        Assert.Equal({"pkg/a.txt", "pkg/sub/b.txt"}, funEntryNames(strZip))
    End Sub

    <Fact>
    Public Sub subZipFolderContent_StoresTheContentAtTheTop()
        Dim strZip As String = strTemp & "\content.zip"
        Call New ZipStrategy().subZipFolderContent(strSource, strZip)
        Assert.Equal({"a.txt", "sub/b.txt"}, funEntryNames(strZip))
    End Sub

    <Fact>
    Public Sub subUnzipToFolder_ExtractsTheWholeTree()
        Dim strTarget As String = Directory.CreateDirectory(Path.Combine(strTemp, "out")).FullName
        ' The package is named like an update file, and its MainFiles subfolder must come out as a
        ' real folder under the target.
        Call New ZipStrategy().subUnzipToFolder(funMakePackage("TS_UPDATE.upd", "x.txt", "MainFiles/y.txt"), strTarget)
        Assert.Equal("text of x.txt", File.ReadAllText(Path.Combine(strTarget, "x.txt")))
        Assert.Equal("text of MainFiles/y.txt", File.ReadAllText(Path.Combine(strTarget, "MainFiles", "y.txt")))
    End Sub

    <Fact>
    Public Sub subUnzipToFile_WritesTheTargetFile()
        Dim strTarget As String = Path.Combine(strTemp, "one.xml")
        ' The written file takes the name given, one.xml, while its content comes from the zip's
        ' only entry, inner.xml.
        Call New ZipStrategy().subUnzipToFile(funMakePackage("one.zip", "inner.xml"), strTarget)
        Assert.Equal("text of inner.xml", File.ReadAllText(strTarget))
    End Sub
End Class
