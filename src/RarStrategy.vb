Imports System.IO
Imports Microsoft.Win32

Public Class RarStrategy
    Implements IZipUtils

#Region "Utilities"
    ''' <summary>
    ''' Defaults to wrar.exe beside the application. It then searches the App Paths registry key for
    ''' the first subkey whose name starts with "winrar" (case-insensitive). If that subkey has a
    ''' Path value, WinRar.exe in that folder is used instead.
    ''' </summary>
    Private Shared Function funGetRarPath() As String
        Dim strPath As String = My.Application.Info.DirectoryPath & "\wrar.exe"
        Dim Reg As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths")
        For Each Str As String In Reg.GetSubKeyNames()
            If Str.ToLower.StartsWith("WinRar".ToLower) Then
                Dim RegRar As RegistryKey = Reg.OpenSubKey(Str)
                If RegRar.GetValue("Path") IsNot Nothing Then strPath = RegRar.GetValue("Path") & "\WinRar.exe"
                RegRar.Close()
                Exit For
            End If
        Next
        Reg.Close()
        Return strPath
    End Function
#End Region

#Region "CompressMethods"
    ''' <summary>
    ''' compressing a file with RAR
    ''' </summary>
    ''' <param name="sourceFile">the file to compress (full path)</param>
    ''' <param name="targetFile">the compressed file (full path)</param>
    Public Sub subZipFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subZipFile
        ' Runs hidden and waits for the process to exit. -ep stores the file without its folder
        ' path and -o+ overwrites. If the tool added ".rar" to the target name, the archive is
        ' renamed back to the exact requested name.
        Shell(funGetRarPath() + " -inul -ibak -o+ -ep -m1 a """ + targetFile + """ """ + sourceFile + """ ", AppWinStyle.Hide, True)
        If File.Exists(targetFile) = False And File.Exists(targetFile + ".rar") = True Then
            Rename(targetFile + ".rar", targetFile)
        End If
    End Sub

    ''' <summary>
    ''' compressing a folder with rar
    ''' </summary>
    ''' <param name="sourceFolder">the folder to compress (full path)</param>
    ''' <param name="targetFile">the output file (full path)</param>
    Public Sub subZipFolder(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolder
        ' -r recurses and -ep1 drops the base path, so stored entries start at the source folder
        ' rather than its full path. The call waits for the process to finish.
        Shell(funGetRarPath() + " -inul -ibak -o+ -ep1 -r -m1 a """ + targetFile + """ """ + sourceFolder + """ ", AppWinStyle.Hide, True)
    End Sub

    ''' <summary>
    ''' compressing a folderr's content with RAR
    ''' </summary>
    ''' <param name="sourceFolder">the folder to compress (full path)</param>
    ''' <param name="targetFile">the output file (full path)</param>
    Public Sub subZipFolderContent(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolderContent
        ' Archives the folder's contents (\*.*) recursively, and waits for the process, so the
        ' archive is complete when the method returns.
        Shell(funGetRarPath() + " -inul -ibak -o+ -ep -ep1 -ap -r -m1 a """ + targetFile + """ """ + sourceFolder + "\*.*""", AppWinStyle.MinimizedFocus, True)
    End Sub
#End Region

#Region "Expand methods"
    ''' <summary>
    ''' extract the content of a RAR archive to a certain path
    ''' </summary>
    ''' <param name="sourceFile">the compressed file (full path)</param>
    ''' <param name="targetFile">the output file (full path)</param>
    Public Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subUnzipToFile
        ' Extracts with "e", which ignores stored paths, into a freshly recreated scratch folder
        ' under the application directory. It then copies only the first file found to targetFile,
        ' replacing any existing file. If nothing is extracted, targetFile is left unchanged and
        ' the scratch folder remains.
        Dim tmpDirPath As String
        tmpDirPath = My.Application.Info.DirectoryPath & "\temp_file_extract_dir"
        If Directory.Exists(tmpDirPath) Then
            Directory.Delete(tmpDirPath, True)
        End If
        Directory.CreateDirectory(tmpDirPath)
        '==============  Build Rar Instruction ==============
        'e  -- instruction that execute extract file
        '-inul -ibak Do not show any Output
        Shell(funGetRarPath() + " -inul -ibak e """ + sourceFile + """ """ + tmpDirPath + """", AppWinStyle.Hide, True)
        Dim tmpLst As String() = Directory.GetFiles(tmpDirPath)
        If tmpLst.Length > 0 Then
            If File.Exists(targetFile) Then
                File.Delete(targetFile)
            End If
            File.Copy(tmpLst(0), targetFile)
            ' The scratch folder is deleted after a garbage collection. A deletion failure is
            ' shown to the user in a message box rather than thrown.
            GC.Collect()
            Try
                Directory.Delete(tmpDirPath, True)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If

        '==================================================================================================

    End Sub

    ''' <summary>
    ''' extract the content of a RAR file to a certain folder
    ''' </summary>
    ''' <param name="sourceFile">the compressed file (full path)</param>
    ''' <param name="targetFolder">the output folder (full path)</param>
    Public Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String) Implements IZipUtils.subUnzipToFolder
        ' The target folder is created first. x keeps the paths stored in the archive, so
        ' subfolders are recreated under targetFolder.
        If Not Directory.Exists(targetFolder) Then
            Directory.CreateDirectory(targetFolder)
        End If
        '==============  Build Rar Instruction ==============
        'x  -- instruction that execute extract file
        '-inul -ibak Do not show any Output
        '-o+ Overwrite existing files.
        Shell(funGetRarPath() + " -inul -ibak -o+ -r x """ + sourceFile + """ """ + targetFolder + """ ", AppWinStyle.Hide, True)

        '=================================================================================================
    End Sub
#End Region
End Class
