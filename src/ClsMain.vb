' Runs a single-instance updater that applies a packaged update either to the files beside the
' executable or, through a separate database-update executable, to the server databases. Main sets
' APP_FULL_DIR and TS_UPDATES_FULL_PATH and lets subInitArgs fill ClsArgs and ClsConnection from
' one command-line argument or from dialogs. It then branches on ClsArgs.Action. A package comes
' either from a chosen .upd/.zip file, which must pass name, size and license-expiry checks before
' it is copied into ts_updates, or from a row of pub.tblFiles. Packages are unzipped into scratch
' folders, and subMoveFolder_Recursive copies their files over the application directory.
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO


Public Class ClsMain

    ''' <summary>
    ''' Application directory, set by Main before any other member runs; the scratch folders and the
    ''' license search are relative to it.
    ''' </summary>
    Shared APP_FULL_DIR As String = ""
    ''' <summary>
    ''' APP_FULL_DIR\ts_updates, where a selected or downloaded package is stored before it is
    ''' unzipped.
    ''' </summary>
    Shared TS_UPDATES_FULL_PATH As String = ""
    Private Shared ReadOnly UPDATED_EXTENSION As String = ".updated"
    Private Shared ReadOnly ClientUpdateFileName As String = "ts_update_client.upd"
    Private Shared ReadOnly ServerUpdateFileName As String = "ts_update_server.upd"
    Private Shared ReadOnly DbUpdateExeFileName As String = "IndustryDbUpdate.exe"
    ''' <summary>
    ''' Only its name without extension is used, as a substring to find a license file in the
    ''' application directory.
    ''' </summary>
    Private Shared ReadOnly _LICENSE_FILE_NAME As String = "ts_license.pkg"

    ''' <summary>
    ''' Keeps subShowSplash from calling Show more than once.
    ''' </summary>
    Private Shared bolFrmSplashShown As Boolean = False

    <STAThread()> _
    Shared Sub Main()

        ' The count includes this process, so a second running copy shows a message and exits.
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
            MsgBox("برنامه در حال اجراست")
            End
        End If

        ' When started with an argument, the splash appears and the process waits two seconds
        ' before the update message replaces it.
        If My.Application.CommandLineArgs.Count > 0 Then
            subShowSplash("لطفا منتظر بمانيد")
            System.Threading.Thread.Sleep(2000)
        End If

        subShowSplash("شروع عملیات بروزرسانی")
        APP_FULL_DIR = My.Application.Info.DirectoryPath
        TS_UPDATES_FULL_PATH = APP_FULL_DIR & "\" & "ts_updates"

        ' Any exception from argument parsing or the chosen update path ends here as one message
        ' box, with the inner exception's text when there is one, such as the database error
        ' wrapped by funGetFileContentFromDB.
        Try
            subInitArgs()
            ' Action 5 updates from a local package file, action 1 from the client package in the
            ' database, and every other value goes to the server path.
            If ClsArgs.Action = EnmUpdateAction.UpdateClientLocal Then
                subUpdateLocal()
            Else
                If ClsArgs.Action = EnmUpdateAction.UpdateClientRemote Then
                    subUpdateClient()
                Else
                    subUpdateServer()
                End If
            End If
            ' Reached only when no exception occurs; the update paths also return normally when
            ' the user cancels or a package is missing.
            frmSplash.Dispose()
        Catch ex As Exception
            Dim strTemp As String = ""
            If ex.InnerException IsNot Nothing Then _
                strTemp = ex.InnerException.Message
            MsgBox(" خطا در بروزرسانی " & vbCrLf & ex.Message & vbCrLf & strTemp)
        End Try

    End Sub

    ''' <summary>
    ''' Fills ClsArgs and the ClsConnection credentials, then initializes ClsConnection with a
    ''' fiscal-year database name of the form TS_company_branch_year.
    ''' </summary>
    Private Shared Sub subInitArgs()
        Dim strFiscalYear As String = ""

        ' Relative paths, such as the version file name handed to the child process, then resolve
        ' against the application folder.
        System.IO.Directory.SetCurrentDirectory(My.Application.Info.DirectoryPath)
        ' Interactive mode: connection data comes from saved settings and the action comes from a
        ' dialog.
        If My.Application.CommandLineArgs.Count = 0 Then
            Dim frm As FrmGetActionClient
            Dim ConInfo As StcConnectionInfo = ClsConnection.funLoadConnectionInfo()
            ' The fiscal year is read from the company's TS_company_branch_0000 database and
            ' appended to the same prefix, giving a four-part name.
            Dim strFiscalYear_TS_0_0 As String = ClsDB.funGetFiscalYear(ClsConnection.ServerName, "TS_" & ConInfo.CompanyName _
                                                                                       & "_" & ConInfo.BranchID & _
                                                                                       "_0000", ClsConnection.UserName, ClsConnection.Password)
            strFiscalYear = "TS_" & ConInfo.CompanyName _
                                    & "_" & ConInfo.BranchID & "_" & strFiscalYear_TS_0_0


            Dim strVersionFileName As String = "MyVersionInfo.txt"
            Dim strVersionFileFullName As String = My.Application.Info.DirectoryPath & "\" & strVersionFileName
            ' Removing the old output first means a failed child run makes the read below fail
            ' instead of returning an earlier version.
            ClsIO.subDeleteFile(strVersionFileFullName)
            ' With Wait set to True, Shell blocks until the hidden child, given "ver" and the file
            ' name, has finished; the file's first tab-separated field is the version and the
            ' second, if present, the edition.
            Shell(My.Application.Info.DirectoryPath & "\" & "Industry.exe" & " " & "ver" & " " & strVersionFileName, AppWinStyle.Hide, True)

            ClsArgs.AppVersion = ClsIO.funReadFileAllText(strVersionFileFullName).Split(vbTab)(0)
            ' A file without a tab makes index 1 throw, and the edition then falls back to
            ' DontCare, which turns off the edition check on the package name.
            Try
                ClsArgs.AppEdition = ClsIO.funReadFileAllText(strVersionFileFullName).Split(vbTab)(1)
            Catch ex As Exception
                ClsArgs.AppEdition = "DontCare"
            End Try
            ClsIO.subDeleteFile(strVersionFileFullName)

            ClsArgs.CompanyID = 2
            frm = New FrmGetActionClient
            ' Cancelling the action dialog ends the process without updating.
            If frm.ShowDialog() <> DialogResult.OK Then
                End
            End If
            ClsArgs.Action = frm.getAction
            frm.Close()

            ' An empty UpdateFilePath makes funGetUpdateFile ask for the package with a file
            ' dialog.
            ClsArgs.FullUpdate = True
            ClsArgs.UpdateFilePath = ""
        Else
            ' Argument mode: the first argument holds Chr(255)-separated fields: server,
            ' fiscal-year database name, user, password, version with dots removed, company ID and
            ' action number.
            Dim strInput As String = My.Application.CommandLineArgs(0)
            ClsConnection.ServerName = strInput.Split(Chr(255))(0)
            strFiscalYear = strInput.Split(Chr(255))(1)
            ClsConnection.UserName = strInput.Split(Chr(255))(2)
            ClsConnection.Password = strInput.Split(Chr(255))(3)
            ClsArgs.AppVersion = strInput.Split(Chr(255))(4).Replace(".", "")
            ClsArgs.CompanyID = strInput.Split(Chr(255))(5)
            ClsArgs.Action = CInt(strInput.Split(Chr(255))(6))
            ' Fields 7 to 9 hold the optional edition, FullUpdate flag and package path. If any of
            ' them is missing, all three fall back, so with only eight fields the edition read
            ' from field 7 is still replaced by DontCare.
            Try
                ClsArgs.AppEdition = strInput.Split(Chr(255))(7)
                ClsArgs.FullUpdate = CBool(strInput.Split(Chr(255))(8))
                ClsArgs.UpdateFilePath = strInput.Split(Chr(255))(9)
            Catch ex As Exception
                ClsArgs.AppEdition = "DontCare"
                ClsArgs.FullUpdate = True
                ClsArgs.UpdateFilePath = ""
            End Try

            If ClsArgs.Action = EnmUpdateAction.UpdateServerJustFiscalYearDB Then
                ClsArgs.AppEdition = "DontCare"
            End If

            ' A name like TS_C_B_Y splits into four parts; any other count is rejected unless the
            ' action is 6.
            If strFiscalYear.Split("_").Count <> 4 And ClsArgs.Action <> EnmUpdateAction.UpdateServerAllDBs Then _
            Throw New Exception(" پارامترهاي نرم افزار صحيح نمي باشند ")
        End If

        ClsConnection.Init(ClsConnection.ServerName, ClsConnection.UserName, ClsConnection.Password, strFiscalYear)

    End Sub

    ''' <summary>
    ''' Updates the client from a local package: the outer archive must contain MainFiles.zip, and
    ''' that archive's contents are copied over the application directory.
    ''' </summary>
    Private Shared Sub subUpdateLocal()

        Dim ZipMethod As EnmZipMethod
        ClsIO.subCreateDirectory(TS_UPDATES_FULL_PATH)
        Dim strUpdateFileName As String = funGetUpdateFile()

        ' An empty name means the file dialog was cancelled, and nothing has been unpacked yet.
        If strUpdateFileName = "" Then Exit Sub

        ' Unless the edition is DontCare, the package name must contain it, ignoring case: edition
        ' X accepts TS_UPDATE_x_... and rejects TS_UPDATE_y_....
        If ClsArgs.AppEdition.ToLower <> "DontCare".ToLower AndAlso _
            Not strUpdateFileName.ToLower.Contains(ClsArgs.AppEdition.ToLower) Then _
            Throw New Exception("فایل بروز رسانی مخصوص این نرم افزار نمی باشد")

        frmSplash.Refresh()
        Dim UnZipDir As String = APP_FULL_DIR & "\" & "ts_update_extracted"

        ' Recreating the folder empties it, so files left by an earlier run are not copied into
        ' the application.
        ClsIO.subDeleteDirectory(UnZipDir)
        ClsIO.subCreateDirectory(UnZipDir)

        ZipMethod = CType(New ClsSetting().getIntegerValue(EnmSettings.ZipMethod, EnmZipMethod.Zip), EnmZipMethod)
        ClsZipUtils.subTryUnzipToFolder(TS_UPDATES_FULL_PATH & "\" & strUpdateFileName, UnZipDir, ZipMethod)

        frmSplash.Refresh()
        Dim strTempFolderPath As String = UnZipDir & "\" & "TempMainFiles"
        Dim strMainFolderPath As String = APP_FULL_DIR
        Dim strZipFilePath As String = UnZipDir & "\" & "MainFiles.zip"
        If IO.File.Exists(strZipFilePath) Then
            ClsZipUtils.subTryUnzipToFolder(strZipFilePath, strTempFolderPath, ZipMethod)
        Else
            Throw New Exception("فایل بروز رسانی موجود نیست.")
        End If

        ' Each path keeps its part below TempMainFiles, so TempMainFiles\sub\a.dll lands at
        ' APP_FULL_DIR\sub\a.dll.
        subMoveFolder_Recursive(strTempFolderPath, strTempFolderPath, strMainFolderPath)
        ' Cleanup failures are ignored, because the new files are already in place.
        Try
            ClsIO.subDeleteDirectory(TS_UPDATES_FULL_PATH)
        Catch ex As Exception
        End Try

        Try
            ClsIO.subDeleteDirectory(UnZipDir)
        Catch ex As Exception
        End Try

        MsgBox(" بروزرسانی با موفقيت به پايان رسيد ")
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Updates the client from the ts_update_client.upd row of pub.tblFiles: writes the row to a
    ''' scratch folder, unzips it and copies the contents over the application directory.
    ''' </summary>
    Private Shared Sub subUpdateClient()

        GC.Collect()
        Dim TempClientExtractedDir As String = APP_FULL_DIR & "\" & "temp_client_extracted"
        Dim TempClientZippedDir As String = APP_FULL_DIR & "\" & "temp_client_zipped"
        ClsIO.subDeleteDirectory(TempClientZippedDir)
        ClsIO.subCreateDirectory(TempClientZippedDir)
        ClsIO.subDeleteDirectory(TempClientExtractedDir)
        ClsIO.subCreateDirectory(TempClientExtractedDir)
        Dim btClientUpdate() As Byte = funGetFileContentFromDB(ClientUpdateFileName)
        ' A missing row or empty content only shows a message and returns, so Main still treats
        ' the run as finished.
        If btClientUpdate Is Nothing OrElse btClientUpdate.Length = 0 Then
            MsgBox("فایل بروز رسانی مخصوص کلاینت موجود نیست")
            Exit Sub
        End If

        ClsIO.subWriteFileAllBytes(TempClientZippedDir & "\" & ClientUpdateFileName, btClientUpdate)

        Dim Settings As New ClsSetting
        Dim ZipMethod As EnmZipMethod = CType(Settings.getIntegerValue(EnmSettings.ZipMethod, EnmZipMethod.Zip), EnmZipMethod)

        ClsZipUtils.subTryUnzipToFolder(TempClientZippedDir & "\" & ClientUpdateFileName, TempClientExtractedDir, ZipMethod)
        subMoveFolder_Recursive(TempClientExtractedDir, TempClientExtractedDir, My.Application.Info.DirectoryPath)

        ClsReports.subDeleteLocalMainRpts()

        ' Collects garbage and waits three seconds before deleting the scratch folders; a failed
        ' delete is ignored.
        GC.Collect()
        System.Threading.Thread.Sleep(3000)
        GC.Collect()
        Try
            ClsIO.subDeleteDirectory(TempClientExtractedDir)
            ClsIO.subDeleteDirectory(TempClientZippedDir)
        Catch ex As Exception
        End Try

        MsgBox(" بروزرسانی با موفقيت به پايان رسيد ")
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Checks a package name of the form TS_UPDATE_a_b_size, where hyphens count as underscores and
    ''' the fifth part must equal the file length in bytes; any mismatch throws with the name.
    ''' Example: TS-UPDATE-a-b-5120.zip passes only if the file is exactly 5120 bytes.
    ''' </summary>
    Private Shared Sub subValidateUpdateFile(ByVal FileFullName As String)

        Dim IsWrongFile As Boolean = False
        Dim TempFInfo As System.IO.FileInfo

        Dim strFileName As String
        strFileName = System.IO.Path.GetFileNameWithoutExtension(FileFullName.Replace("-", "_"))

        If Not strFileName.Contains("_") Then
            IsWrongFile = True
        End If

        Dim strSplit() As String = strFileName.Split("_")
        Dim FileLength As Long = 0
        ' With fewer than five parts, the indexed checks below would fail, so this throws at once.
        If strSplit.Count < 5 Then
            IsWrongFile = True
            Throw New Exception("فرمت نام فایل درست نمی باشد : " & strFileName)
        End If

        If strSplit(0).ToUpper <> "TS" Then
            IsWrongFile = True
        End If

        If strSplit(1).ToUpper <> "UPDATE" Then
            IsWrongFile = True
        End If

        If IsWrongFile Then Throw New Exception("فرمت نام فایل درست نمی باشد : " & strFileName)

        ' A size part that is not numeric, is negative or exceeds UInt32 fails conversion and is
        ' reported as a wrong size.
        Try
            FileLength = Convert.ToUInt32(strSplit(4))
        Catch ex As Exception
            IsWrongFile = True
        End Try

        TempFInfo = New System.IO.FileInfo(FileFullName)
        If TempFInfo.Length <> FileLength Then IsWrongFile = True

        If IsWrongFile Then Throw New Exception("اندازه فایل درست نیست : " & strFileName)

    End Sub

    ''' <summary>
    ''' Returns the name under which the package was stored in ts_updates, or an empty string when
    ''' no file was chosen. The file comes from ClsArgs.UpdateFilePath or, when that is empty, from
    ''' a file dialog.
    ''' </summary>
    Private Shared Function funGetUpdateFile() As String

        Dim strResult As String = ""
        Dim strLocalUpdateFilePath As String = ""

        If ClsArgs.UpdateFilePath = "" Then
            Dim ele As System.Windows.Forms.OpenFileDialog

            ele = New OpenFileDialog
            ele.Filter = "BrilanexSystem Update File | *.upd;*.zip"
            ele.FilterIndex = 0
            If ele.ShowDialog = DialogResult.OK Then
                strLocalUpdateFilePath = ele.FileName
            End If
        Else
            strLocalUpdateFilePath = ClsArgs.UpdateFilePath
        End If

        ' Restores the working directory, which the file dialog can change.
        ClsIO.subSetCurrentDirectory(APP_FULL_DIR)

        If strLocalUpdateFilePath <> "" Then
            strResult = IO.Path.GetFileName(strLocalUpdateFilePath)
            ' Each ".zip" in the name becomes ".upd", so TS_UPDATE_a_b_5120.zip is stored as
            ' TS_UPDATE_a_b_5120.upd.
            If strResult.Contains(".zip") Then strResult = strResult.Replace(".zip", ".upd")
            ' Size is checked on the original path, and the expiry check reads the date part from
            ' the stored name; both must pass before anything is copied.
            subValidateUpdateFile(strLocalUpdateFilePath)
            Dim strExpireMessage As String = funValidateExpireUpdate(APP_FULL_DIR, strResult)
            If strExpireMessage <> "" Then Throw New Exception(strExpireMessage)
            ClsIO.subDeleteFile(TS_UPDATES_FULL_PATH & "\" & strResult)
            ClsIO.subCopyFile(strLocalUpdateFilePath, TS_UPDATES_FULL_PATH & "\" & strResult, True)
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Stores the server package from the database in ts_updates and returns its fixed name. Null
    ''' content throws, while an empty array is written as an empty file.
    ''' </summary>
    Private Shared Function funDownloadUpdateFile() As String

        Dim btFileContent() As Byte = funGetFileContentFromDB(ServerUpdateFileName)
        If btFileContent Is Nothing Then Throw New Exception("فایل بروز رسانی موجود نیست.")
        ClsIO.subWriteFileAllBytes(TS_UPDATES_FULL_PATH & "\" & ServerUpdateFileName, btFileContent)
        Return ServerUpdateFileName

    End Function

    ''' <summary>
    ''' Returns the FileContent of the first pub.tblFiles row whose name matches, or Nothing when no
    ''' row matches.
    ''' </summary>
    Private Shared Function funGetFileContentFromDB(ByVal strFileName As String) As Byte()
        Dim Cnn As New SqlConnection(ClsDB.funGetConnectionString(ClsConnection.TS_0_0))
        Dim Cmd As SqlCommand

        ClsConnection.subOpenCnn(Cnn)
        Dim btResult() As Byte = Nothing
        Try
            Cmd = New SqlCommand("", Cnn)
            ' The timeout is in seconds, which leaves room for large file contents.
            Cmd.CommandTimeout = 6000
            Cmd.CommandText = "SELECT * FROM pub.tblFiles WHERE Upper(FileName) = @FileName"
            ' Both sides are upper-cased, so ts_update_client.upd matches TS_Update_Client.UPD.
            Cmd.Parameters.AddWithValue("@FileName", strFileName.ToUpper)
            Dim Dr As SqlDataReader = Cmd.ExecuteReader
            If Dr.Read Then
                btResult = CType(Dr("FileContent"), Byte())
            End If
            Dr.Close()
        Catch ex As Exception
            Throw New Exception(" خطا در خواندن فايل از پايگاه داده : " & vbCrLf & strFileName, ex)
        Finally
            Cnn.Close()
        End Try
        Return btResult
    End Function

    ''' <summary>
    ''' Prepares a server update and hands it to the database-update executable shipped in the
    ''' package, which keeps running after this process ends.
    ''' </summary>
    Private Shared Sub subUpdateServer()

        ClsIO.subCreateDirectory(TS_UPDATES_FULL_PATH)

        Dim strUpdateFileName As String = ""
        ' Actions 2, 4 and 6 take a package file from the argument or a dialog; any other action
        ' downloads ts_update_server.upd from the database.
        If ClsArgs.Action = EnmUpdateAction.UpdateServerCurrentFiscalYear Or _
           ClsArgs.Action = EnmUpdateAction.UpdateServerAllFiscalYearDBs Or _
           ClsArgs.Action = EnmUpdateAction.UpdateServerAllDBs Then
            strUpdateFileName = funGetUpdateFile()
        Else
            strUpdateFileName = funDownloadUpdateFile()
        End If

        If strUpdateFileName = "" Then Exit Sub

        If ClsArgs.AppEdition.ToLower <> "DontCare".ToLower AndAlso _
            Not strUpdateFileName.ToLower.Contains(ClsArgs.AppEdition.ToLower) Then _
            Throw New Exception("فایل بروز رسانی مخصوص این نرم افزار نمی باشد")

        frmSplash.Refresh()

        ' A full update with action 2 lets the user pick the actual action; cancelling stops
        ' before anything is unzipped.
        If (ClsArgs.Action = EnmUpdateAction.UpdateServerCurrentFiscalYear And ClsArgs.FullUpdate = True) Then
            Dim frm As FrmGetActionServer
            frm = New FrmGetActionServer
            If frm.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            ClsArgs.Action = frm.getAction
            frm.Close()
        End If

        Dim UnZipDir As String = APP_FULL_DIR & "\" & "ts_update_extracted"

        ClsIO.subDeleteDirectory(UnZipDir)
        ClsIO.subCreateDirectory(UnZipDir)

        Dim ZipMethod As EnmZipMethod = CType(New ClsSetting().getIntegerValue(EnmSettings.ZipMethod, EnmZipMethod.Zip), EnmZipMethod)

        ClsZipUtils.subTryUnzipToFolder(TS_UPDATES_FULL_PATH & "\" & strUpdateFileName, UnZipDir, ZipMethod)
        frmSplash.Refresh()

        ' The package must hold this executable under MainFiles. It replaces the copy in the
        ' application directory, and without it the run stops with a message.
        Dim DbUpdateFileNameInExtractedDir As String = UnZipDir & "\" & "MainFiles" & "\" & DbUpdateExeFileName
        Dim DbUpdateFileNameInMainDir As String = APP_FULL_DIR & "\" & DbUpdateExeFileName
        If IO.File.Exists(DbUpdateFileNameInExtractedDir) Then
            ClsIO.subDeleteFile(DbUpdateFileNameInMainDir)
            ClsIO.subCopyFile(DbUpdateFileNameInExtractedDir, DbUpdateFileNameInMainDir, True)
        Else
            MsgBox("فایل بروز رسانی موجود نیست.")
            Exit Sub
        End If

        ' Builds one argument of Chr(255)-separated fields: server, the TS_0_0_1300 database name,
        ' user, password, version, company ID, action number, package path, extraction folder and
        ' FullUpdate. Spaces in the two paths become Chr(250) so that the command line stays a
        ' single argument.
        Dim Schr255 As Char = Chr(255)
        Dim Args As String = ClsConnection.ServerName & Schr255 & ClsConnection.TS_0_0_1300 _
            & Schr255 & ClsConnection.UserName & Schr255 & ClsConnection.Password _
            & Schr255 & ClsArgs.AppVersion & Schr255 & ClsArgs.CompanyID & Schr255 & ClsArgs.Action _
            & Schr255 & (TS_UPDATES_FULL_PATH & "\" & strUpdateFileName).Replace(" ", Chr(250)) _
            & Schr255 & (UnZipDir).Replace(" ", Chr(250)) _
            & Schr255 & ClsArgs.FullUpdate

        ' Shell does not wait here, so the extraction folder is left for the child and Main
        ' finishes as soon as the child starts.
        Shell(DbUpdateFileNameInMainDir & " " & Args, AppWinStyle.MinimizedFocus, False)

    End Sub

    ''' <summary>
    ''' Sets the splash label and shows the form once; Refresh repaints it at once, because the
    ''' update work keeps the same thread busy.
    ''' </summary>
    Private Shared Sub subShowSplash(ByVal strMsg As String)

        frmSplash.lbl.Text = strMsg
        If bolFrmSplashShown = False Then
            frmSplash.Show()
            bolFrmSplashShown = True
        End If
        frmSplash.Refresh()

    End Sub

    ''' <summary>
    ''' Copies, not moves, every file under strSubDir to the same relative path under strMainDirTrg,
    ''' overwriting and creating folders as needed. strMainDirSrc stays the root across recursion,
    ''' so every relative path is taken from it.
    ''' </summary>
    Private Shared Sub subMoveFolder_Recursive(ByVal strSubDir As String, ByVal strMainDirSrc As String, ByVal strMainDirTrg As String)

        Dim strFileFullName As String
        Dim strTrgFileFullName As String
        Dim strTrgFileFullNameOld As String
        Dim strSubDirectory As String
        Dim strTrgDirectory As String

        For Each strFileFullName In System.IO.Directory.GetFiles(strSubDir)
            ' Example: root U\x, file U\x\sub\a.dll and target T give T\sub\a.dll.
            strTrgFileFullName = strMainDirTrg & strFileFullName.Substring(strMainDirSrc.Length)
            strTrgDirectory = IO.Path.GetDirectoryName(strTrgFileFullName)
            If Not System.IO.Directory.Exists(strTrgDirectory) Then ClsIO.subCreateDirectory(strTrgDirectory)
            ' A file named like the client package is never copied, though its target folder is
            ' still created.
            If System.IO.Path.GetFileName(strFileFullName) = ClientUpdateFileName Then
                Continue For
            End If
            Try
                ClsIO.subCopyFile(strFileFullName, strMainDirTrg & strFileFullName.Substring(strMainDirSrc.Length), True)
            Catch ex As Exception
                Throw
            End Try
        Next

        For Each strSubDirectory In System.IO.Directory.GetDirectories(strSubDir)
            subMoveFolder_Recursive(strSubDirectory, strMainDirSrc, strMainDirTrg)
        Next

    End Sub

    ''' <summary>
    ''' Returns an empty string when the package is allowed, or a non-empty message, which
    ''' funGetUpdateFile throws. A package is allowed when no license data is found, or when its
    ''' date is not after the company's ExpireUpdate value.
    ''' </summary>
    Private Shared Function funValidateExpireUpdate(ByVal strDirectory As String, ByVal strUpdFileName As String) As String

        Dim strLicenseFileName As String
        Dim LicenseFileContent() As Byte = Nothing
        Dim SignaturePart() As Byte
        Dim ContentPart() As Byte
        Dim DecryptedContentPart() As Byte
        Dim strLicenseFileFullName As String = String.Empty
        Dim dtbFeatures As DataTable
        Dim drs() As DataRow
        Dim LICENSE_FEATURE_EXPIRE_UPDATE As String
        Dim CompanyName As String
        Dim DirFiles() As String
        Dim strLicenseFileNameWithoutExt As String
        Dim TempZipFullFileName As String = My.Application.Info.DirectoryPath & "\" & "tempXML001.xml.zip"
        Dim TempXMLFullFileName As String = My.Application.Info.DirectoryPath & "\" & "tempXML001.xml"
        Dim strExpireDate As String
        Dim strUpdDate As String

        DirFiles = System.IO.Directory.GetFiles(strDirectory)
        strLicenseFileNameWithoutExt = System.IO.Path.GetFileNameWithoutExtension(_LICENSE_FILE_NAME)
        ' The first file whose full path contains the license name stem is used; failing that,
        ' ClsSecurity supplies the license bytes.
        For Each strLicenseFileName In DirFiles
            If strLicenseFileName.Contains(strLicenseFileNameWithoutExt) Then
                strLicenseFileFullName = strLicenseFileName
                Exit For
            End If
        Next
        If strLicenseFileFullName <> String.Empty Then
            LicenseFileContent = System.IO.File.ReadAllBytes(strLicenseFileFullName)
        Else
            LicenseFileContent = ClsSecurity.funGetLicenseFile()
        End If
        If LicenseFileContent Is Nothing Then Return ""


        ' The license holds a signature part and an encrypted part; the decrypted bytes are
        ' verified against the signature before use.
        SignaturePart = ClsSecurity.funGetSignaturePart(LicenseFileContent)
        ContentPart = ClsSecurity.funGetEncryptedPart(LicenseFileContent)
        DecryptedContentPart = ClsSecurity.funDecryptBytes(ContentPart)

        If Not ClsSecurity.funVerifySignature(DecryptedContentPart, SignaturePart) Then Return "File not found zip2.dll"
        ' The decrypted bytes form a zip holding the feature table as XML; it is unpacked through
        ' temporary files, which are then deleted, and delete failures are ignored.
        System.IO.File.WriteAllBytes(TempZipFullFileName, DecryptedContentPart)
        ClsZipUtils.subTryUnzipToFile(TempZipFullFileName, TempXMLFullFileName, EnmZipMethod.Zip)
        dtbFeatures = New DataTable("tblCompanyFeatures")

        dtbFeatures.ReadXml(TempXMLFullFileName)

        Try
            System.IO.File.Delete(TempZipFullFileName)
            System.IO.File.Delete(TempXMLFullFileName)
        Catch ex As Exception
        End Try

        ' Company ID "0" is resolved by matching the second underscore part of
        ' ClsConnection.TS_0_0 against CompanyName feature values; if none matches, the update is
        ' rejected.
        If ClsArgs.CompanyID = "0" Then

            Dim FeatureName = "CompanyName"
            CompanyName = ClsConnection.TS_0_0.Split(Convert.ToChar("_"))(1)

            drs = dtbFeatures.Select("FeatureValue='" & CompanyName & "' and FeatureName='" & FeatureName & "'")
            If drs.Length > 0 Then
                ClsArgs.CompanyID = Convert.ToString(drs(0)("CompanyID"))
            Else
                Return "File not found zip3.dll"
            End If

        End If

        LICENSE_FEATURE_EXPIRE_UPDATE = "ExpireUpdate"

        ' If no ExpireUpdate row exists for the company, the update is rejected; an empty value is
        ' replaced by a fixed default.
        drs = dtbFeatures.Select("CompanyID=" & ClsArgs.CompanyID & " and FeatureName='" & LICENSE_FEATURE_EXPIRE_UPDATE & "'")
        If drs.Length = 0 Then
            Return "File not found zip4.dll"
        Else
            strExpireDate = Convert.ToString(drs(0)("FeatureValue"))
            If strExpireDate = "" Then
                strExpireDate = "1394/12/10"
            End If
        End If

        ' The fourth underscore part of the package name must start with eight digits; 12345678
        ' becomes 1234/56/78, the layout of the default expiry value.
        strUpdDate = strUpdFileName.Split(Convert.ToChar("_"))(3)
        strUpdDate = strUpdDate.Substring(0, 4) & "/" & strUpdDate.Substring(4, 2) & "/" & strUpdDate.Substring(6, 2)


        ' Plain string comparison orders these correctly only because both values are zero-padded
        ' in the same layout: 1234/05/10 is later than 1234/04/30 because 5 beats 4 at the first
        ' difference.
        If strUpdDate > strExpireDate Then _
        Return "File Not Found zip6.dll"

        Return ""

    End Function

End Class
