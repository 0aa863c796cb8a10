''' <summary>The security helpers (ClsSecurity) and the shared helpers (ClsGlobals).</summary>
Public Class HelperTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this initializer runs once per test and each
    ''' test works in the folder it gets here.
    ''' </summary>
    Private ReadOnly strDir As String = ClsTestHost.funNewDir()

    <Fact>
    Public Sub RijndaelTextFileReadsBackAsTextAndIntoAFolder()
        ' The plain text puts tabs between three values, and both decrypt paths must return it
        ' with the tabs intact.
        Dim strPlain As String = Path.Combine(strDir, "plain.txt"), strEncrypted As String = Path.Combine(strDir, "info.txt")
        File.WriteAllText(strPlain, "SRV" & vbTab & "sa" & vbTab & "pw")
        Assert.True(ClsSecurity.funEncryptTextFile(strPlain, strEncrypted))
        Assert.DoesNotContain("SRV", File.ReadAllText(strEncrypted))
        Assert.Equal("SRV" & vbTab & "sa" & vbTab & "pw", ClsSecurity.funDecryptTextFile(strEncrypted))
        Dim strTarget As String = Directory.CreateDirectory(Path.Combine(strDir, "out")).FullName
        ' With a target folder, the decrypted text goes to a file inside that folder named after
        ' the encrypted file, info.txt.
        ClsSecurity.funDecryptTextFile(strEncrypted, strTarget)
        Assert.Equal("SRV" & vbTab & "sa" & vbTab & "pw", File.ReadAllText(Path.Combine(strTarget, "info.txt")))
    End Sub

    <Fact>
    Public Sub ScrambledFileAndTextComeBack()
        ' The data includes bytes above 127, and these must also come back unchanged after the
        ' round trip.
        Dim bytData As Byte() = {1, 2, 3, 200, 100}
        File.WriteAllBytes(Path.Combine(strDir, "a.bin"), bytData)
        Assert.True(ClsSecurity.funEncryptBinFile(Path.Combine(strDir, "a.bin"), Path.Combine(strDir, "b.bin")))
        Assert.NotEqual(bytData, File.ReadAllBytes(Path.Combine(strDir, "b.bin")))
        Assert.True(ClsSecurity.funDecryptBinFile(Path.Combine(strDir, "b.bin"), Path.Combine(strDir, "c.bin")))
        Assert.Equal(bytData, File.ReadAllBytes(Path.Combine(strDir, "c.bin")))
        Assert.NotEqual("Password1", ClsSecurity.funEncryptText("Password1"))
        Assert.Equal("Password1", ClsSecurity.funDecryptText(ClsSecurity.funEncryptText("Password1")))
    End Sub

    <Fact>
    Public Sub RecursiveFileListsLeaveOutHiddenFilesWhereAsked()
        Directory.CreateDirectory(Path.Combine(strDir, "sub"))
        File.WriteAllText(Path.Combine(strDir, "a.txt"), "a")
        File.WriteAllText(Path.Combine(strDir, "sub/b.txt"), "b")
        File.WriteAllText(Path.Combine(strDir, "sub/.hidden"), "h")
        ' The name starts with a dot and the Hidden attribute is set, so the file counts as hidden
        ' on Windows and on Unix-like systems alike.
        File.SetAttributes(Path.Combine(strDir, "sub/.hidden"), FileAttributes.Hidden)
        Dim lstVisible As New ArrayList
        ClsGlobals.subCollectFiles_Rec(lstVisible, strDir)
        ' subCollectFiles_Rec fills the list with paths, so only file names are compared. They are
        ' sorted first because the listing order is not fixed.
        Assert.Equal({"a.txt", "b.txt"}, lstVisible.Cast(Of String).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' GetFilesRecursive is expected to include the hidden file, giving 3 against the 2
        ' collected above.
        Assert.Equal(3, New ClsGlobals().GetFilesRecursive(strDir, "*").Length)
    End Sub

    <Fact>
    Public Sub FormTextBoxesAreSavedAndRestored()
        Using frm As New Windows.Forms.Form
            ' Two boxes with different values show that each box gets back its own value, not one
            ' shared value.
            Dim txtServer As New Windows.Forms.TextBox With {.Text = "SRV"}, txtUser As New Windows.Forms.TextBox With {.Text = "sa"}
            frm.Controls.Add(txtServer)
            frm.Controls.Add(txtUser)
            ClsGlobals.subSaveInterface(frm)
            txtServer.Text = ""
            txtUser.Text = ""
            ClsGlobals.subLoadInterface(frm)
            Assert.Equal("SRV", txtServer.Text)
            Assert.Equal("sa", txtUser.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyDirectoryIsCreatedOverAFolderWithFiles()
        File.WriteAllText(Path.Combine(strDir, "a.txt"), "a")
        ClsGlobals.subCreateEmptyDirectory(strDir)
        ' GetFileSystemEntries throws if the folder is gone, so this also proves the folder itself
        ' still exists, now empty.
        Assert.Empty(Directory.GetFileSystemEntries(strDir))
    End Sub

    <Fact>
    Public Sub CopyFileWithoutOverwriteKeepsAnExistingTarget()
        File.WriteAllText(Path.Combine(strDir, "new.txt"), "new")
        File.WriteAllText(Path.Combine(strDir, "old.txt"), "old")
        ' With overwrite False, the copy onto an existing file must fail, and the next line checks
        ' that the target kept its old content.
        Assert.ThrowsAny(Of Exception)(Sub() ClsIO.subCopyFile(Path.Combine(strDir, "new.txt"), Path.Combine(strDir, "old.txt"), False))
        Assert.Equal("old", File.ReadAllText(Path.Combine(strDir, "old.txt")))
    End Sub
End Class
