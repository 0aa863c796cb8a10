''' <summary>
''' The update jobs, each run by starting IndustryMain.exe the way Industry.exe does (or with no
''' argument, the way a person does), against the SQL Server and TS service stand-ins.
''' </summary>
<Collection("Servers")>
Public Class JobTests
    ''' <summary>
    ''' This is the expected output of a run that finished its update, and tests compare the whole
    ''' output to it.
    ''' </summary>
    Private Const SUCCESS As String = "بروزرسانی با موفقيت به پايان رسيد"
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own program folder and work
    ''' folder.
    ''' </summary>
    Private ReadOnly strApp As String = ClsTestHost.funNewAppDir()
    Private ReadOnly strWork As String = ClsTestHost.funNewDir()
    ''' <summary>
    ''' Maps a relative path to content for the files packed into the test packages; the tests look
    ''' for these paths in strApp after an update.
    ''' </summary>
    Private ReadOnly files As New Dictionary(Of String, String) From {{"Industry.txt", "new main"}, {"Reports/Fa/New.rpt", "new report"}}

    Public Sub New()
        ' Clears the stored database file before each test. Tests that need one set it afterwards,
        ' and ClientUpdateFromTheServerSaysWhenTheDatabaseHasNoFile relies on none being left over
        ' from another test.
        ClsTestHost.subSetDbFile("", Nothing)
    End Sub

    Private Function funRead(ByVal strRelative As String) As String
        Dim strPath As String = Path.Combine(strApp, strRelative)
        ' Nothing marks a file that was never written, which the refusal tests check with
        ' Assert.Null.
        Return If(File.Exists(strPath), File.ReadAllText(strPath), Nothing)
    End Function

    Private Function funDbUpdateArgs() As String()
        Dim strPath As String = Path.Combine(strApp, "IndustryDbUpdate.args.txt")
        ' The file is absent when IndustryDbUpdate was never started, so callers get Nothing
        ' instead of an array.
        Return If(File.Exists(strPath), File.ReadAllText(strPath).Split(ClsTestHost.strSep), Nothing)
    End Function

    <Fact>
    Public Sub LocalClientUpdateCopiesTheFilesOverTheProgramFolder()
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, "Standard", files)
        Assert.Equal(SUCCESS, ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientLocal, strPackage)))
        Assert.Equal("new main", funRead("Industry.txt"))
        Assert.Equal("new report", funRead("Reports/Fa/New.rpt"))
        Assert.False(Directory.Exists(Path.Combine(strApp, "ts_updates")))
        Assert.False(Directory.Exists(Path.Combine(strApp, "ts_update_extracted")))
    End Sub

    <Theory>
    <InlineData("size", "اندازه فایل درست نیست")>
    <InlineData("name", "فرمت نام فایل درست نمی باشد")>
    <InlineData("edition", "فایل بروز رسانی مخصوص این نرم افزار نمی باشد")>
    <InlineData("licence", "خطا در بروزرسانی")>
    <InlineData("no main files", "فایل بروز رسانی موجود نیست.")>
    <InlineData("unwritable target", "خطا در كپي فايل")>
    Public Sub LocalUpdateIsRefusedAndLeavesTheFolderUnchanged(ByVal strCase As String, ByVal strMessage As String)
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, If(strCase = "edition", "Gold", "Standard"), files)
        Dim strBad As String = strPackage
        ' The name ends in the package length, so inserting a 1 changes it. For example,
        ' ..._20261201_812.upd becomes ..._20261201_1812.upd and no longer matches its 812 bytes.
        If strCase = "size" Then strBad = strPackage.Replace("_20261201_", "_20261201_1")
        ' Only the prefix changes, so the size part still matches and the name format alone is
        ' wrong.
        If strCase = "name" Then strBad = Path.Combine(strWork, Path.GetFileName(strPackage).Replace("TS_UPDATE", "TS_PATCH"))
        ' A 300-byte ts_license.pkg in the program folder makes the run fail with only the general
        ' error text, the text every refusal starts with.
        If strCase = "licence" Then File.WriteAllBytes(Path.Combine(strApp, "ts_license.pkg"), New Byte(299) {})
        ' A folder named Industry.txt stands where the update must write that file, so the copy
        ' fails.
        If strCase = "unwritable target" Then Directory.CreateDirectory(Path.Combine(strApp, "Industry.txt"))
        If strCase = "no main files" Then
            ' The package content becomes a plain zip of the files, and the name gets that zip's
            ' real length. The size and name checks then pass, leaving only the missing main files
            ' wrong.
            Dim bytZip As Byte() = ClsTestHost.funZip(files)
            File.WriteAllBytes(strPackage, bytZip)
            strBad = Path.Combine(strWork, "TS_UPDATE_Standard_20261201_" & bytZip.Length & ".upd")
        End If
        ' The package is renamed only in cases that changed its name; the licence, edition and
        ' unwritable-target cases run it as built.
        If strBad <> strPackage Then File.Move(strPackage, strBad)
        Dim strMessages As String = ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientLocal, strBad))
        Assert.StartsWith("خطا در بروزرسانی", strMessages)
        Assert.Contains(strMessage, strMessages)
        ' After any refusal, Industry.txt must not be a file. In the unwritable-target case it is
        ' a folder, so funRead also returns Nothing there.
        Assert.Null(funRead("Industry.txt"))
    End Sub

    <Fact>
    Public Sub SecondInstanceIsRefused()
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, "Standard", files)
        Dim taskFirst = Task.Run(Function() ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientLocal, strPackage)))
        ' The pause lets the first run get going before the second one is launched.
        Threading.Thread.Sleep(1000)
        ' The second run uses a different program folder and is still refused, so the one-instance
        ' check does not depend on the folder.
        Assert.Equal("برنامه در حال اجراست", ClsTestHost.funRun(ClsTestHost.funNewAppDir(), ClsTestHost.funArgs(EnmUpdateAction.UpdateClientLocal, strPackage)))
        Assert.Equal(SUCCESS, taskFirst.Result)
    End Sub

    <Fact>
    Public Sub FiscalYearNameWithoutFourPartsIsRefused()
        ' TS_ACME_1399 has three underscore-separated parts, whereas a valid name such as
        ' TS_ACME_1_1399 used below has four.
        Assert.Contains("پارامترهاي نرم افزار صحيح نمي باشند", ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientLocal, "", "Standard", "TS_ACME_1399")))
    End Sub

    <Fact>
    Public Sub ClientUpdateFromTheServerCopiesTheFilesAndEmptiesTheMainReports()
        ' Main holds an old report and a bitmap; after the update the report must be gone while
        ' MyBanner.bmp stays.
        Directory.CreateDirectory(Path.Combine(strApp, "Reports/Fa/Main"))
        File.WriteAllText(Path.Combine(strApp, "Reports/Fa/Main/Old.rpt"), "old")
        File.WriteAllText(Path.Combine(strApp, "Reports/Fa/Main/MyBanner.bmp"), "banner")
        ' Stores a plain zip of the files in the database under the client package name.
        ClsTestHost.subSetDbFile("ts_update_client.upd", ClsTestHost.funZip(files))
        Assert.Equal(SUCCESS, ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientRemote)))
        Assert.Equal("new main", funRead("Industry.txt"))
        Assert.Null(funRead("Reports/Fa/Main/Old.rpt"))
        Assert.Equal("banner", funRead("Reports/Fa/Main/MyBanner.bmp"))
    End Sub

    <Fact>
    Public Sub ClientUpdateFromTheServerSaysWhenTheDatabaseHasNoFile()
        Assert.Equal("فایل بروز رسانی مخصوص کلاینت موجود نیست", ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientRemote)))
    End Sub

    <Theory>
    <InlineData("Return", SUCCESS, "new main")>
    <InlineData("Escape", "", Nothing)>
    Public Sub StartWithNoArgumentRunsTheChosenClientUpdateOrStopsOnCancel(ByVal strKeys As String, ByVal strMessage As String, ByVal strMain As String)
        ClsTestHost.subSetDbFile("ts_update_client.upd", ClsTestHost.funZip(files))
        ' With no arguments, the run asks for the action. Return accepts the dialog's choice and
        ' runs the client update, while Escape ends the run with no output and no copied files.
        Assert.Equal(strMessage, ClsTestHost.funRun(strApp, Nothing, strKeys))
        Assert.Equal(strMain, funRead("Industry.txt"))
    End Sub

    <Fact>
    Public Sub ServerUpdateFromAFileStartsIndustryDbUpdate()
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, "Standard", files, True)
        ' The run itself prints nothing. IndustryDbUpdate is started separately and records its
        ' arguments, hence the pause before reading them.
        Assert.Equal("", ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateServerAllFiscalYearDBs, strPackage)))
        Threading.Thread.Sleep(3000)
        Dim strArgs As String() = funDbUpdateArgs()
        Assert.Equal({"localhost", "TS_ACME_1_1399", "sa", "pw", "123", "2", "4"}, strArgs.Take(7))
        ' Index 8 must be the extracted package folder; index 7 is not checked.
        Assert.EndsWith("ts_update_extracted", strArgs(8))
    End Sub

    <Fact>
    Public Sub ServerUpdateFromTheDatabaseStartsIndustryDbUpdate()
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, "Standard", files, True)
        ClsTestHost.subSetDbFile("ts_update_server.upd", File.ReadAllBytes(strPackage))
        Assert.Equal("", ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateServerJustFiscalYearDB)))
        Threading.Thread.Sleep(3000)
        ' Only index 6 is checked: 3 here, against 4 for UpdateServerAllFiscalYearDBs above.
        Assert.Equal("3", funDbUpdateArgs()(6))
    End Sub

    <Fact>
    Public Sub ServerUpdateSaysWhenThePackageHasNoIndustryDbUpdate()
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, "Standard", files)
        Assert.Equal("فایل بروز رسانی موجود نیست.", ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateServerAllFiscalYearDBs, strPackage)))
    End Sub

    <Theory>
    <InlineData("Down Down Down space Return", "6")>
    <InlineData("Escape", Nothing)>
    Public Sub FullServerUpdateHandsOnTheChosenScopeOrStopsOnCancel(ByVal strKeys As String, ByVal strAction As String)
        Dim strPackage As String = ClsTestHost.funMakePackage(strWork, "Standard", files, True)
        ' The keys drive the scope dialog. The first set moves, picks and confirms, which hands on
        ' 6 at index 6, while Escape hands on nothing.
        Assert.Equal("", ClsTestHost.funRun(strApp, ClsTestHost.funArgs(EnmUpdateAction.UpdateServerCurrentFiscalYear, strPackage), strKeys))
        Threading.Thread.Sleep(3000)
        Dim strArgs As String() = funDbUpdateArgs()
        Assert.Equal(strAction, If(strArgs Is Nothing, Nothing, strArgs(6)))
        ' On cancel, the extracted folder must also be gone rather than left behind.
        If strAction Is Nothing Then Assert.False(Directory.Exists(Path.Combine(strApp, "ts_update_extracted")))
    End Sub

    <Theory>
    <InlineData(EnmZipMethod.Deflate)>
    <InlineData(EnmZipMethod.GZip)>
    Public Sub LocalUpdateUnpacksAXipPackageWithItsMethod(ByVal Method As EnmZipMethod)
        ' The method's number is passed to funNewAppDir, so the program folder is prepared for
        ' that method.
        Dim strApp2 As String = ClsTestHost.funNewAppDir(CInt(Method))
        Dim strMain As String = Path.Combine(strWork, "src\MainFiles.zip")
        Directory.CreateDirectory(Path.Combine(strWork, "src"))
        ' MainFiles.zip, a plain zip of the files, is the only thing in src, so the Xip package
        ' holds it at its top level.
        File.WriteAllBytes(strMain, ClsTestHost.funZip(files))
        Dim strTemp As String = strWork & "\package.upd"
        Dim Xip As New XipStrategy(Method)
        Xip.subZipFolderContent(strWork & "\src", strTemp)
        ' The package name ends in the real length of the Xip file, so the size check passes.
        Dim strPackage As String = Path.Combine(strWork, "TS_UPDATE_Standard_20261201_" & New FileInfo(strTemp).Length & ".upd")
        File.Move(strTemp, strPackage)
        Assert.Equal(SUCCESS, ClsTestHost.funRun(strApp2, ClsTestHost.funArgs(EnmUpdateAction.UpdateClientLocal, strPackage)))
        Assert.Equal("new main", File.ReadAllText(Path.Combine(strApp2, "Industry.txt")))
    End Sub
End Class
