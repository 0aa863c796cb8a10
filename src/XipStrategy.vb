' Writes and reads archives in the ZipFile format, with the compression method (Deflate or GZip)
' fixed when the instance is constructed. Zipping gathers the source paths, creates or truncates
' the target through subCreateZipFile, adds each path and then closes the archive. Unzipping opens
' the archive for reading and extracts every entry. The archive field holds the one open ZipFile
' between those steps.
Imports System.IO
Imports System.Collections.Generic
Public Class XipStrategy
    Implements IZipUtils
    Private archive As ZipFile = Nothing
    ''' <summary>
    ''' Passed to ZipFile as the method byte written into its header; the public constructor always
    ''' replaces this default.
    ''' </summary>
    Private _method As Byte = EnmZipMethod.GZip


    Private Sub New()

    End Sub

    Public Sub New(ByVal method As EnmZipMethod)

        _method = CByte(method)

    End Sub


#Region "private methods"
    ''' <summary>
    ''' Depth-first: a folder's own files are listed before those of its subfolders, and an empty
    ''' tree leaves the list empty, so the archive gets no entries.
    ''' </summary>
    Private Shared Sub subCollectFiles_Rec(ByRef fileList As List(Of String), ByVal ParentDir As String)
        For Each _File As String In Directory.GetFiles(ParentDir)
            fileList.Add(_File)
        Next
        For Each _Dir As String In Directory.GetDirectories(ParentDir)
            subCollectFiles_Rec(fileList, _Dir)
        Next
    End Sub

    Private Sub subCreateZipFile(ByVal Filename As String)
        ' CreateNew fails on an existing file, so an existing target is truncated instead; any
        ' archive still open from an earlier call is closed before the new one is opened.
        Dim fileMode As FileMode = FileMode.CreateNew
        If File.Exists(Filename) Then
            fileMode = FileMode.Truncate
        End If
        If (archive IsNot Nothing) Then
            archive.Close()
        End If
        archive = New ZipFile(Filename, _method, fileMode)
    End Sub
#End Region

    Public Sub subZipFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subZipFile
        subCreateZipFile(targetFile)
        '－－－
        Dim NdxFile As Integer = archive.CheckFileExists(sourceFile)
        If (NdxFile = -1) Then
            archive.Add(sourceFile, "")
        End If
        '－－－
        archive.Close()

    End Sub

    Public Sub subZipFolder(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolder
        Dim fileList As New List(Of String)
        subCollectFiles_Rec(fileList, sourceFolder)
        subCreateZipFile(targetFile)
        '－－－
        For Each filePath As String In fileList
            archive.Add(filePath, "")
        Next
        '－－－
        archive.Close()

    End Sub

    Public Sub subZipFolderContent(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolderContent
        Dim fileList As New List(Of String)
        subCollectFiles_Rec(fileList, sourceFolder)
        subCreateZipFile(targetFile)
        '－－－
        For Each filePath As String In fileList
            ' The only difference from subZipFolder is the prefix passed to Add: sourceFolder
            ' here, an empty string there.
            archive.Add(filePath, sourceFolder)
        Next
        '－－－
        archive.Close()

    End Sub

    Public Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subUnzipToFile
        Dim strDir As String = My.Application.Info.DirectoryPath + "\temp_file_extract_dir"
        Try
            If (System.IO.Directory.Exists(strDir)) Then
                System.IO.Directory.Delete(strDir, True)
            End If
            System.IO.Directory.CreateDirectory(strDir)
            '－－－
            subUnzipToFolder(sourceFile, strDir)
            '－－－
            Dim strParent As String = strDir
            Dim bolFound As Boolean = False
            ' Walks down the first subfolder at each level until a level holds a file. For
            ' example, if only temp\a\b\x.txt was extracted, temp and temp\a are empty, so x.txt
            ' is copied. Once a file is copied, the loop ends after that level even if subfolders
            ' remain.
            While (bolFound = False)
                Dim strFiles As String() = System.IO.Directory.GetFiles(strParent)
                If (strFiles.Length > 0) Then
                    bolFound = True
                    If (System.IO.File.Exists(targetFile)) Then
                        System.IO.File.Delete(targetFile)
                    End If
                    System.IO.File.Copy(strFiles(0), targetFile)
                    '－－－
                    System.GC.Collect()
                End If
                '－－－
                Dim dirs As String() = System.IO.Directory.GetDirectories(strParent)
                ' A chain with no file at any level ends here and leaves targetFile untouched.
                If (dirs.Length = 0) Then
                    Exit While
                End If
                strParent = dirs(0)
            End While
            '－－－
            Try
                System.IO.Directory.Delete(strDir, True)
            Catch ex As Exception
                ' A failed cleanup is shown to the user but does not fail the extraction.
                MessageBox.Show(ex.Message)
            End Try

        Catch ex As Exception
            ' Any other error, including one from the extraction, is rethrown as a new exception
            ' carrying only the original message.
            Throw New Exception("decompress error " + ex.Message)
        End Try
    End Sub

    Public Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String) Implements IZipUtils.subUnzipToFolder
        ' Uses the reading constructor, so the compression method comes from the archive itself
        ' rather than from _method.
        archive = New ZipFile(sourceFile)
        '－－－
        archive.ExtractAll(targetFolder)
        '－－－
        archive.Close()

    End Sub

End Class
