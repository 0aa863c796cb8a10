
' The process tests run one at a time: the program refuses a second running instance.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a copy of the built program in a fresh folder, update packages, the database, and
''' runs of IndustryMain.exe started the way Industry.exe starts it. The messages that the program
''' shows are read from Mono's trace of MsgBox, and each one is answered with Return through xdotool.
''' </summary>
Public Class ClsTestHost
    Public Shared ReadOnly strSep As String = Chr(255)
    Private Shared ReadOnly strRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    Private Shared ReadOnly strConfig As String = Path.GetFileName(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)))

    Public Shared Function funBin(ByVal strProject As String, ByVal strExe As String) As String
        Return Path.Combine(strRoot, strProject, "bin", strConfig, "net48", strExe)
    End Function

    Public Shared Function funNewDir() As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "im" & Guid.NewGuid.ToString("N").Substring(0, 10))
        Directory.CreateDirectory(strDir)
        Return strDir
    End Function

    ''' <summary>A copy of the built program, with its stand-ins, in a new folder.</summary>
    Public Shared Function funNewAppDir(Optional ByVal intZipMethod As Integer = 3) As String
        Dim strDir As String = funNewDir()
        For Each strFile As String In Directory.GetFiles(Path.GetDirectoryName(funBin("src", "IndustryMain.exe")))
            File.Copy(strFile, Path.Combine(strDir, Path.GetFileName(strFile)))
        Next
        ' Mono names another process after its binary: a copy of Mono's own named IndustryMain lets the
        ' program's check for a second running instance see it, as it does on Windows.
        File.Copy("/usr/bin/mono-sgen", Path.Combine(strDir, "IndustryMain"), True)
        Dim strCfg As String = Path.Combine(strDir, "IndustryMain.exe.config")
        File.WriteAllText(strCfg, File.ReadAllText(strCfg).Replace("key=""ZipMethod"" value=""3""", "key=""ZipMethod"" value=""" & intZipMethod & """"))
        Return strDir
    End Function

    ''' <summary>Industry.exe's argument string for the company ACME, branch 1, year 1399.</summary>
    Public Shared Function funArgs(ByVal Action As EnmUpdateAction, Optional ByVal strFile As String = "", Optional ByVal strEdition As String = "Standard", Optional ByVal strFiscalYear As String = "TS_ACME_1_1399", Optional ByVal bolFull As Boolean = True) As String
        Return String.Join(strSep, {"localhost", strFiscalYear, "sa", "pw", "1.2.3", "2", CInt(Action).ToString, strEdition, bolFull.ToString, strFile})
    End Function

    ''' <summary>A zip of the given files (relative name, text).</summary>
    Public Shared Function funZip(ByVal files As Dictionary(Of String, String)) As Byte()
        Dim ms As New MemoryStream
        Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
            For Each kv In files
                Using wrt As New StreamWriter(zip.CreateEntry(kv.Key).Open())
                    wrt.Write(kv.Value)
                End Using
            Next
        End Using
        Return ms.ToArray
    End Function

    ''' <summary>
    ''' A local update package TS_UPDATE_edition_20261201_size.upd in strDir: MainFiles.zip with the
    ''' given files, and MainFiles\IndustryDbUpdate.exe when asked for.
    ''' </summary>
    Public Shared Function funMakePackage(ByVal strDir As String, ByVal strEdition As String, ByVal files As Dictionary(Of String, String), Optional ByVal bolDbUpdate As Boolean = False) As String
        Dim strTemp As String = Path.Combine(strDir, "package")
        Using zip As ZipArchive = System.IO.Compression.ZipFile.Open(strTemp, ZipArchiveMode.Create)
            Using stm As Stream = zip.CreateEntry("MainFiles.zip").Open()
                Dim bytMain As Byte() = funZip(files)
                stm.Write(bytMain, 0, bytMain.Length)
            End Using
            If bolDbUpdate Then zip.CreateEntryFromFile(funBin("stubs/IndustryDbUpdate", "IndustryDbUpdate.exe"), "MainFiles/IndustryDbUpdate.exe")
        End Using
        Dim strPath As String = Path.Combine(strDir, "TS_UPDATE_" & strEdition & "_20261201_" & New FileInfo(strTemp).Length & ".upd")
        File.Move(strTemp, strPath)
        Return strPath
    End Function

    Public Shared Sub subExecute(ByVal strSql As String, ParamArray values() As Object)
        Using cnn As New SqlConnection("Data Source=localhost;Initial Catalog=TS_ACME_1_0000;User ID=sa;Password=pw")
            cnn.Open()
            Dim cmd As New SqlCommand(strSql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Empties pub.tblFiles, then stores the given file there.</summary>
    Public Shared Sub subSetDbFile(ByVal strName As String, ByVal bytContent As Byte())
        subExecute("DELETE FROM pub.tblFiles")
        If bytContent IsNot Nothing Then subExecute("INSERT INTO pub.tblFiles (FileName, FileVersion, FileContent) VALUES (@p0, @p1, @p2)", strName, 1, bytContent)
    End Sub

    Private Shared Function funXdo(ByVal strArgs As String) As String
        Dim psi As New ProcessStartInfo("xdotool", strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using prc As Process = Process.Start(psi)
            Dim strOut As String = prc.StandardOutput.ReadToEnd()
            prc.WaitForExit()
            Return strOut
        End Using
    End Function

    ''' <summary>Sends the keys to each window whose name starts with strName; says whether there was one.</summary>
    Private Shared Function funSendKeys(ByVal strName As String, ByVal strKeys As String) As Boolean
        Dim bolFound As Boolean = False
        For Each strWindow As String In funXdo("search --onlyvisible --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If funXdo("getwindowname " & strWindow).StartsWith(strName) Then
                If strKeys <> "" Then funXdo("key --window " & strWindow & " " & strKeys)
                bolFound = True
            End If
        Next
        Return bolFound
    End Function

    ''' <summary>
    ''' Starts IndustryMain.exe in strAppDir with the argument (none when Nothing). An action dialog
    ''' is answered with strDialogKeys (xdotool key names), and every message with Return. Returns the
    ''' messages, one per line.
    ''' </summary>
    Public Shared Function funRun(ByVal strAppDir As String, ByVal strArg As String, Optional ByVal strDialogKeys As String = "Return") As String
        Dim psi As New ProcessStartInfo(Path.Combine(strAppDir, "IndustryMain"), "--trace=M:Microsoft.VisualBasic.Interaction:MsgBox """ & Path.Combine(strAppDir, "IndustryMain.exe") & """" & If(strArg Is Nothing, "", " """ & strArg & """"))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim prc As Process = Process.Start(psi)
        Dim taskOut = prc.StandardOutput.ReadToEndAsync()
        Dim dtmEnd As DateTime = Now.AddSeconds(90)
        Dim bolDialog As Boolean = False
        While Not prc.WaitForExit(700)
            If Now > dtmEnd Then prc.Kill() : Throw New TimeoutException(strArg)
            ' A dialog gets its keys once it has been shown for a while, and again while it stays.
            bolDialog = funSendKeys("انتخاب", If(bolDialog, strDialogKeys, ""))
            funSendKeys("IndustryMain" & vbLf, "Return")
        End While
        Dim strMessages As New List(Of String)
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(taskOut.Result, "MsgBox \([^)]*\)\(\[STRING:0x[0-9a-f]+:(.*?)\], ", Text.RegularExpressions.RegexOptions.Singleline)
            strMessages.Add(m.Groups(1).Value.Replace(vbCr, "").Replace(vbLf, " ").Trim)
        Next
        Return String.Join(vbLf, strMessages)
    End Function
End Class

''' <summary>Starts the SQL Server stand-in (port 1433) and the TS service stand-in (port 7700).</summary>
Public Class ClsServers
    Implements IDisposable
    Private prcServers As New List(Of Process)

    Public Sub New()
        Dim strData As String = ClsTestHost.funNewDir()
        prcServers.Add(Process.Start(New ProcessStartInfo("mono", """" & ClsTestHost.funBin("stubs/SqlServer", "SqlServer.exe") & """ " & strData) With {.UseShellExecute = False}))
        prcServers.Add(Process.Start(New ProcessStartInfo("mono", """" & ClsTestHost.funBin("stubs/TsService", "TsService.exe") & """ 7700") With {.UseShellExecute = False, .RedirectStandardOutput = True}))
        For Each intPort As Integer In {1433, 7700}
            For i As Integer = 1 To 50
                Try
                    Using New Net.Sockets.TcpClient("127.0.0.1", intPort)
                    End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Next
        Next
        ClsTestHost.subExecute(File.ReadAllText(ClsTestHost.funBin("src", "Schema.sql")))
        ClsTestHost.subExecute("INSERT INTO pub.tblFiscalYears (FiscalYear, IsCurrent) VALUES (@p0, @p1)", "1399", 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each prc As Process In prcServers
            prc.Kill()
        Next
    End Sub
End Class

<CollectionDefinition("Servers")>
Public Class ClsServersCollection
    Implements ICollectionFixture(Of ClsServers)
End Class
