' Builds and unpacks standard .zip files through the Windows Shell COM object from Shell32, which
' treats an archive as a folder. Compression starts from an empty archive written by
' subCreateZipFile and copies items in with CopyHere. After each copy it calls subWait, which
' polls until the archive lists the expected number of items. Extraction copies all items of the
' archive folder into the target folder, staging a .zip-named copy when the source has another
' extension. It then releases the COM objects before removing that copy.
Imports Shell32

Public Class ZipStrategy
    Implements IZipUtils


    ''' <summary>
    ''' Polls the archive's item count every 100 ms until it equals count, because CopyHere can
    ''' return before the item is in the archive. Exceptions raised while the archive is busy are
    ''' treated as not ready yet. Once 600 seconds have passed since entry, either path sets
    ''' bolIsTimeOut and the sub throws.
    ''' </summary>
    Private Sub subWait(ByVal ZipFileFullName As String, ByVal count As Integer)
        '必ず最後にこれを呼ぶ
        'NameSpace関数が返せる状態になるまで待つ
        Dim objShell As New Shell()
        Dim bolComplete As Boolean = False
        Dim intTimeOutSecond As Integer = 10 * 60
        Dim dtmStart As DateTime = Now
        Dim bolIsTimeOut As Boolean = False
        While Not bolComplete
            Try
                ' Only top-level items are counted, which is why callers pass the running total of
                ' items copied so far.
                While objShell.NameSpace(ZipFileFullName).Items.Count() <> count
                    Dim span As System.TimeSpan = Now.Subtract(dtmStart)
                    If span.TotalSeconds > intTimeOutSecond Then
                        bolIsTimeOut = True
                        Exit While
                    End If
                    '－－－
                    System.Threading.Thread.Sleep(100)
                    '－－－
                End While
                '－－－
                bolComplete = True
                '－－－
            Catch ex As Exception
                bolIsTimeOut = Now.Subtract(dtmStart).TotalSeconds > intTimeOutSecond
                System.Threading.Thread.Sleep(100)
            End Try
            '－－－
            If bolIsTimeOut Then
                '－－－
                Throw New Exception("TimeOut Occured")
                '－－－
            End If
        End While
    End Sub

    Private Sub subCreateZipFile(Filename As String)
        Dim objASCII As New System.Text.ASCIIEncoding()
        ' The content is the 22-byte end-of-central-directory record of an empty ZIP, so NameSpace
        ' can open the new file as an empty archive folder.
        Dim strEOFData As String = "PK" & ChrW(5) & ChrW(6)
        'ゼロバイトで22バイトの文字をセット
        strEOFData = strEOFData.PadRight(22, ChrW(0))
        'ファイル情報追加
        My.Computer.FileSystem.WriteAllBytes(Filename, objASCII.GetBytes(strEOFData), False)
    End Sub

    ''' <summary>
    ''' With CopyContents True, each subfolder and file of SourceObject goes to the archive's top
    ''' level; with False, SourceObject itself is copied as one item. The archive is built under a
    ''' .zip name beside the target and renamed at the end.
    ''' </summary>
    Private Sub subCompressObject(ByVal SourceObject As String, ByVal TargetFileFullName As String, ByVal CopyContents As Boolean)
        Try
            Dim objShell As New Shell()
            Dim bytOption As Byte = &H14
            Dim strZipFile As String = System.IO.Path.GetDirectoryName(TargetFileFullName) + "\" + System.IO.Path.GetFileNameWithoutExtension(TargetFileFullName) + ".zip"
            strZipFile = strZipFile.Replace("\\", "\")
            SourceObject = SourceObject.Replace("\\", "\")
            If System.IO.File.Exists(strZipFile) Then
                System.IO.File.Delete(strZipFile)
            End If
            subCreateZipFile(strZipFile)
            ' Items go in one at a time with a wait after each: with two subfolders and three
            ' files, the waits expect counts 1, 2, 3, 4 and 5. An empty folder leaves just the
            ' empty archive.
            If CopyContents Then
                Dim sbtCount As Integer = 0
                For Each strSubFolder As String In System.IO.Directory.GetDirectories(SourceObject)
                    '－－－
                    '呼び出し
                    objShell.NameSpace(strZipFile).CopyHere(strSubFolder, bytOption)
                    sbtCount = sbtCount + 1
                    'ZIPファイル圧縮の為に処理待ち
                    subWait(strZipFile, sbtCount)
                    '－－－
                Next
                For Each strFile As String In System.IO.Directory.GetFiles(SourceObject)
                    '－－－
                    'Zip処理
                    objShell.NameSpace(strZipFile).CopyHere(strFile, bytOption)
                    sbtCount = sbtCount + 1
                    'ZIPファイル圧縮の為に処理待ち
                    subWait(strZipFile, sbtCount)
                    '－－－
                Next
            Else
                'Zip処理
                objShell.NameSpace(strZipFile).CopyHere(SourceObject, bytOption)
                subWait(strZipFile, 1)
                '－－－
            End If
            ' The comparison ignores case, so a target of data.ZIP for data.zip needs no rename;
            ' otherwise an existing target is deleted first because Rename does not overwrite.
            If strZipFile.ToLower <> TargetFileFullName.ToLower Then
                If System.IO.File.Exists(TargetFileFullName) Then
                    System.IO.File.Delete(TargetFileFullName)
                    System.GC.Collect()
                End If
                FileSystem.Rename(strZipFile, TargetFileFullName)
            End If
        Catch ex As Exception
            ' Every failure, including a timeout from subWait, comes out with the ZIP Error prefix
            ' and only the original message.
            Throw New Exception("ZIP Error > " & ex.Message)
        Finally
            System.GC.Collect()
        End Try
    End Sub


    Public Sub subZipFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subZipFile
        subCompressObject(sourceFile, targetFile, False)
    End Sub

    Public Sub subZipFolder(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolder
        ' Passes False like subZipFile, so the folder itself becomes the archive's single
        ' top-level item.
        subCompressObject(sourceFolder, targetFile, False)
    End Sub

    Public Sub subZipFolderContent(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolderContent
        subCompressObject(sourceFolder, targetFile, True)
    End Sub

    Public Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subUnzipToFile

        ' Same temporary folder path as the other strategies; it is cleared and recreated on every
        ' call.
        Dim strDir As String = My.Application.Info.DirectoryPath + "\temp_file_extract_dir"

        Try
            If System.IO.Directory.Exists(strDir) Then
                System.IO.Directory.Delete(strDir, True)
            End If
            System.IO.Directory.CreateDirectory(strDir)

            subUnzipToFolder(sourceFile, strDir)

            ' Only top-level files are considered, so an archive whose files all sit inside
            ' subfolders leaves targetFile untouched; otherwise the first file listed is copied.
            Dim strs As String() = System.IO.Directory.GetFiles(strDir)

            If (strs.Length > 0) Then
                If (System.IO.File.Exists(targetFile)) Then
                    System.IO.File.Delete(targetFile)
                End If
                System.IO.File.Copy(strs(0), targetFile)
            End If
            Try
                System.IO.Directory.Delete(strDir, True)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

        Catch ex As Exception
            Throw New Exception("decompress error " + ex.Message)
        End Try

    End Sub

    Public Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String) Implements IZipUtils.subUnzipToFolder
        Dim bolCopy As Boolean = False
        Dim strZipFile As String = sourceFile
        ' A non-.zip source is staged here under its base name with a .zip extension, e.g.
        ' data.dat becomes temp\data.zip, replacing any copy already there, so the Shell handles
        ' it as a zip folder.
        Dim strTempFolder As String = My.Application.Info.DirectoryPath & "\temp"
        Dim bytOption As Long = 20
        Try
            '－－－
            'Zipファイルを""一時フォルダー""にコピー
            'copy実行（必要時）
            '－－－
            If System.IO.Path.GetExtension(sourceFile).ToLower <> ".zip" Then
                '－－－
                '一時フォルダーに圧縮元のコピー
                strZipFile = strTempFolder + "\" + System.IO.Path.GetFileNameWithoutExtension(sourceFile) + ".zip"
                If Not System.IO.Directory.Exists(strTempFolder) Then
                    System.IO.Directory.CreateDirectory(strTempFolder)
                End If
                '上書き注意
                If System.IO.File.Exists(strZipFile) Then
                    System.IO.File.Delete(strZipFile)
                End If
                '－－－
                System.IO.File.Copy(sourceFile, strZipFile)
                '－－－
            End If
            '－－－
            'フォルダーを展開
            '－－－
            Dim objShell As New Shell()
            Dim objFrom As Folder = objShell.NameSpace(strZipFile)
            ' NameSpace gives Nothing for a folder that does not exist, so targetFolder must
            ' already exist; otherwise the resulting NullReferenceException surfaces as a
            ' decompress error.
            Dim objTo As Folder = objShell.NameSpace(targetFolder)
            Dim objItems As FolderItems = objFrom.Items
            objTo.CopyHere(objItems, bytOption)
            ' The COM wrappers are released and finalizers are run so that the Shell lets go of
            ' the archive before the staged copy is deleted below.
            If System.Runtime.InteropServices.Marshal.IsComObject(objFrom) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFrom)
            If System.Runtime.InteropServices.Marshal.IsComObject(objTo) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objTo)
            If System.Runtime.InteropServices.Marshal.IsComObject(objItems) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objItems)
            If System.Runtime.InteropServices.Marshal.IsComObject(objShell) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objShell)
            objFrom = Nothing
            objTo = Nothing
            objItems = Nothing
            objShell = Nothing
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            '－－－
            If strZipFile.ToLower <> sourceFile.ToLower Then
                System.IO.File.Delete(strZipFile)
            End If
        Catch ex As Exception
            Throw New Exception("decompress error " + ex.Message)
        End Try

    End Sub

End Class
