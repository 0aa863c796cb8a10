''' <summary>
''' Wraps common file and folder operations so each can survive one transient failure. On an
''' exception the call waits five seconds, jumps back to its label and tries once more. A second
''' failure is rethrown as a new Exception that carries the path and the original error as
''' InnerException. Several methods also check the result afterwards and throw if the folder or file
''' is not in the expected state. subDeleteFile calls subSetFileAttribute, so their retries nest.
''' </summary>
Public Class ClsIO
    Public Shared Sub subCreateDirectory(ByVal strFolderName As String)

        ' Returning early skips both the retry and the final existence check.
        If My.Computer.FileSystem.DirectoryExists(strFolderName) Then Exit Sub

        ' bolFirstTime allows exactly one retry. It is cleared before the jump, so a second
        ' failure takes the Else branch.
        Dim bolFirstTime As Boolean = True

CreateDirectory:
        Try
            IO.Directory.CreateDirectory(strFolderName)
        Catch ex As Exception
            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo CreateDirectory
            Else
                Throw New Exception(" خطا در ايجاد فولدر : " & ControlChars.NewLine & strFolderName, ex)
            End If
        End Try

        ' Catches the case where CreateDirectory returns without error but the folder still does
        ' not exist.
        If Not IO.Directory.Exists(strFolderName) Then Throw New Exception(" فولدر قابل ايجاد نيست : " & ControlChars.NewLine & strFolderName)

    End Sub

    Public Shared Sub subSetCurrentDirectory(ByVal strFolderName As String)

        ' There is no post-check here: success only means SetCurrentDirectory did not throw. The
        ' working directory is process-wide, so relative paths used anywhere in the process depend
        ' on it.
        Dim bolFirstTime As Boolean = True

SetCurrentDirectory:
        Try
            IO.Directory.SetCurrentDirectory(strFolderName)
        Catch ex As Exception
            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo SetCurrentDirectory
            Else
                Throw New Exception(" : خطا در تغيير مسير فولدر به " & strFolderName, ex)
            End If
        End Try

    End Sub

    Public Shared Sub subDeleteDirectory(ByVal strFolderName As String)

        Dim bolFirstTime As Boolean = True

DeleteDirectory:
        Try
            ' A missing folder is not an error: nothing is done and the final check passes.
            If IO.Directory.Exists(strFolderName) Then My.Computer.FileSystem.DeleteDirectory(strFolderName, FileIO.DeleteDirectoryOption.DeleteAllContents)

        Catch ex As Exception

            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo DeleteDirectory
            Else
                Throw New Exception(" خطا در حذف فولدر : " & ControlChars.NewLine & strFolderName, ex)
            End If
        End Try

        If IO.Directory.Exists(strFolderName) Then Throw New Exception(" فولدر قابل حذف نيست : " & ControlChars.NewLine & strFolderName)

    End Sub

    Public Shared Sub subCopyFile(ByVal strSourecFileName As String, ByVal strDescFileName As String, ByVal bolOverWrite As Boolean)

        Dim bolFirstTime As Boolean = True

        ' The source is checked once, before the label, so a retry does not check it again. A
        ' missing source throws at once, without waiting.
        If Not IO.File.Exists(strSourecFileName) Then Throw New Exception(" فايل پيدا نشد : " & ControlChars.NewLine & strSourecFileName)

CopyFile:

        Try
            ' When bolOverWrite is False, an existing destination makes the copy fail. That
            ' failure still costs the five-second wait before the error reaches the caller.
            My.Computer.FileSystem.CopyFile(strSourecFileName, strDescFileName, bolOverWrite)

        Catch ex As Exception

            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo CopyFile
            Else
                Throw New Exception(" : خطا در كپي فايل " & ControlChars.NewLine & strSourecFileName & ControlChars.NewLine & strDescFileName, ex)
            End If

        End Try

    End Sub

    Public Shared Sub subDeleteFile(ByVal strFileName As String)

        Dim bolFirstTime As Boolean = True

DeleteFile:

        Try
            If IO.File.Exists(strFileName) Then
                ' Resetting attributes to Normal lets read-only files be deleted.
                ' subSetFileAttribute retries on its own, so in the worst case this method waits
                ' three times five seconds, 15 s, before throwing: once inside the first attempt,
                ' once here, and once inside the second attempt.
                subSetFileAttribute(strFileName, IO.FileAttributes.Normal)
                IO.File.Delete(strFileName)
            End If
        Catch ex As Exception

            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo DeleteFile
            Else
                Throw New Exception(" خطا در حذف فايل : " & ControlChars.NewLine & strFileName, ex)
            End If

        End Try
        ' Confirms the file is really gone after Delete returns.
        If IO.File.Exists(strFileName) Then Throw New Exception(" فايل قابل حذف نيست : " & ControlChars.NewLine & strFileName)

    End Sub

    Public Shared Sub subSetFileAttribute(ByVal strFileName As String, ByVal att As System.IO.FileAttributes)

        Dim bolFirstTime As Boolean = True

SetFileAttribute:
        Try
            ' Replaces the whole attribute set with att rather than adding att to the existing
            ' attributes.
            System.IO.File.SetAttributes(strFileName, att)
        Catch ex As Exception
            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo SetFileAttribute
            Else
                Throw New Exception(" : خطا در تغيير مشخصات فايل " & ControlChars.NewLine & strFileName, ex)
            End If
        End Try

    End Sub

    Public Shared Function funReadFileAllText(ByVal strFileName As String) As String
        Dim bolFirstTime As Boolean = True
        Dim strResult As String

        If Not IO.File.Exists(strFileName) Then Throw New Exception(" فايل پيدا نشد : " & ControlChars.NewLine & strFileName)

ReadFile:
        Try
            ' strResult is assigned only here, so whenever control reaches the Return it holds the
            ' file text; every other path throws.
            strResult = System.IO.File.ReadAllText(strFileName)
        Catch ex As Exception
            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo ReadFile
            Else
                Throw New Exception(" خطا در خواندن فايل : " & ControlChars.NewLine & strFileName, ex)
            End If
        End Try

        Return strResult

    End Function

    Public Shared Sub subWriteFileAllBytes(ByVal strFileName As String, ByRef bytData As Byte())

        Dim bolFirstTime As Boolean = True

WriteFile:
        Try
            ' Append is False, so an existing file is overwritten. bytData is passed ByRef but is
            ' only read.
            My.Computer.FileSystem.WriteAllBytes(strFileName, bytData, False)

        Catch ex As Exception

            If bolFirstTime Then
                bolFirstTime = False
                System.Threading.Thread.Sleep(5000)
                GoTo WriteFile
            Else
                Throw New Exception(" خطا در نوشتن فايل روي ديسك : " & ControlChars.NewLine & strFileName, ex)
            End If

        End Try

        ' Checks only that the file exists, not that its content matches bytData.
        If Not IO.File.Exists(strFileName) Then Throw New Exception("فایل روي ديسك قابل نوشتن نيست" & ControlChars.NewLine & strFileName)

    End Sub


End Class
