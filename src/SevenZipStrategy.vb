' Builds and unpacks archives by running ts_7za.exe from the application folder through Shell.
' Each Shell call waits for the process to exit, but its exit status is not read, so results show
' only as files on disk. The three zip methods build a .zip beside the target and rename it to the
' target at the end. The unzip methods use the e command (flat) and the x command (with paths).
Imports System.IO
Public Class SevenZipStrategy
    Implements IZipUtils

    Public Sub subZipFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subZipFile
        ' The archive is written under a .zip name and renamed at the end, e.g. C:\out\data.bin
        ' gives C:\out\data.zip, which then becomes data.bin. Both names are cleared first so an
        ' old file is never added to.
        Dim strZipFile As String = System.IO.Path.GetDirectoryName(targetFile) + "\" + System.IO.Path.GetFileNameWithoutExtension(targetFile) + ".zip"
        If File.Exists(targetFile) Then
            File.Delete(targetFile)
        End If
        If File.Exists(strZipFile) Then
            File.Delete(strZipFile)
        End If

        Shell(funGetZipperFullPath() & " a """ & strZipFile & """ """ & sourceFile & """ ", AppWinStyle.Hide, True)
        If targetFile <> strZipFile Then
            Rename(strZipFile, targetFile)
        End If
    End Sub

    Public Sub subZipFolder(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolder
        Dim strZipFile As String = System.IO.Path.GetDirectoryName(targetFile) + "\" + System.IO.Path.GetFileNameWithoutExtension(targetFile) + ".zip"
        If File.Exists(targetFile) Then
            File.Delete(targetFile)
        End If
        If File.Exists(strZipFile) Then
            File.Delete(strZipFile)
        End If

        Shell(funGetZipperFullPath() & " a """ & strZipFile & """ """ & sourceFolder & """ ", AppWinStyle.Hide, True)
        If targetFile <> strZipFile Then
            Rename(strZipFile, targetFile)
        End If
    End Sub

    Public Sub subZipFolderContent(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolderContent
        Dim strZipFile As String = System.IO.Path.GetDirectoryName(targetFile) + "\" + System.IO.Path.GetFileNameWithoutExtension(targetFile) + ".zip"
        If File.Exists(targetFile) Then
            File.Delete(targetFile)
        End If
        If File.Exists(strZipFile) Then
            File.Delete(strZipFile)
        End If

        ' Appending \* makes the program add what is inside the folder rather than the folder
        ' itself: C:\src and C:\src\ both become C:\src\*.
        If (Not sourceFolder.EndsWith("\")) Then
            sourceFolder = sourceFolder + "\"
        End If
        sourceFolder = sourceFolder + "*"
        Shell(funGetZipperFullPath() & " a """ & strZipFile & """ """ & sourceFolder & """ ", AppWinStyle.Hide, True)
        If targetFile <> strZipFile Then
            Rename(strZipFile, targetFile)
        End If
    End Sub

    Public Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subUnzipToFile
        ' The same temporary folder path is used by the other strategies, and it is wiped at the
        ' start of each call, so leftovers from an earlier extraction are never picked up.
        Dim strDir As String = My.Application.Info.DirectoryPath + "\temp_file_extract_dir"
        If System.IO.Directory.Exists(strDir) Then System.IO.Directory.Delete(strDir, True)
        If (Not System.IO.Directory.Exists(strDir)) Then
            System.IO.Directory.CreateDirectory(strDir)
        End If
        ' The e command extracts every entry into one flat folder without the archive's folder
        ' paths, so the file picked below may have come from a subfolder inside the archive.
        Shell(funGetZipperFullPath() & " e -o""" & strDir & """ """ & sourceFile & """", AppWinStyle.Hide, True)

        Dim strs As String() = Directory.GetFiles(strDir)
        ' Only the first file listed is copied; when nothing was extracted, targetFile is left
        ' untouched and the temporary folder remains.
        If (strs.Length > 0) Then
            If File.Exists(targetFile) Then
                File.Delete(targetFile)
            End If
            File.Copy(strs(0), targetFile)
            System.GC.Collect()
            ' A cleanup failure is swallowed because the copy to targetFile has already been made.
            Try
                System.IO.Directory.Delete(strDir, True)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String) Implements IZipUtils.subUnzipToFolder
        If (Not System.IO.Directory.Exists(targetFolder)) Then
            System.IO.Directory.CreateDirectory(targetFolder)
        End If
        ' Unlike e, the x command keeps the archive's folder structure under targetFolder.
        Shell(funGetZipperFullPath() & " x -o""" & targetFolder & """ """ & sourceFile & """", AppWinStyle.Hide, True)
    End Sub

    Private Function funGetZipperFullPath() As String
        Return My.Application.Info.DirectoryPath + "\ts_7za.exe"
    End Function
End Class
