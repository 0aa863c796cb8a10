''' <summary>
''' Extracts an archive by trying one backend after another until output appears on disk. The
''' constructor maps an EnmZipMethod to an IZipUtils strategy held in _strategy, and the private
''' instance methods only forward to it. The shared subTryUnzip methods build a fresh instance for
''' each method in a fixed order. They treat any exception as a signal to try the next method, and
''' they judge success only by inspecting the target afterwards.
''' </summary>
Public Class ClsZipUtils
    Private _strategy As IZipUtils
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Deflate and GZip share XipStrategy, which keeps the method to choose its compression. A
    ''' value with no Case leaves _strategy as Nothing, so a later forward raises
    ''' NullReferenceException; the shared try loops catch that and move on.
    ''' </summary>
    Public Sub New(ByVal method As EnmZipMethod)
        Select Case method
            Case EnmZipMethod.Jsharp
                _strategy = New JSharpStrategy()
            Case EnmZipMethod.WinRar
                _strategy = New RarStrategy()
            Case EnmZipMethod.Zip
                _strategy = New ZipStrategy()
            Case EnmZipMethod.SevenZip
                _strategy = New SevenZipStrategy()
            Case EnmZipMethod.Deflate, EnmZipMethod.GZip
                _strategy = New XipStrategy(method)
        End Select
    End Sub

    Private Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String)
        _strategy.subUnzipToFile(sourceFile, targetFile)
    End Sub

    Private Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String)
        _strategy.subUnzipToFolder(sourceFile, targetFolder)
    End Sub

    Public Shared Sub subTryUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String, Optional ByVal defaultMethod As EnmZipMethod = EnmZipMethod.Zip)
        Dim bolSuccess As Boolean = False
        Dim methodList As New List(Of EnmZipMethod)
        ' The default goes first and Zip second, so with the default of Zip that backend runs
        ' twice; Deflate and GZip are reached only when passed as the default.
        methodList.Add(defaultMethod)
        methodList.Add(EnmZipMethod.Zip)
        methodList.Add(EnmZipMethod.WinRar)
        methodList.Add(EnmZipMethod.Jsharp)
        methodList.Add(EnmZipMethod.SevenZip)
        For Each method As EnmZipMethod In methodList
            Dim zipUtil As ClsZipUtils = Nothing
            Try
                zipUtil = New ClsZipUtils(method)
                zipUtil.subUnzipToFile(sourceFile, targetFile)
            Catch ex As Exception
                Continue For
            End Try
            ' Returning without error is not enough: an attempt counts only if targetFile exists
            ' afterwards, and if no method gets there the sub returns without raising.
            If (System.IO.File.Exists(targetFile)) Then
                bolSuccess = True
                Return
            End If
        Next

    End Sub

    Public Shared Sub subTryUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String, Optional ByVal defaultMethod As EnmZipMethod = EnmZipMethod.Zip)
        Dim bolSuccess As Boolean = False

        '－－－
        '展開順序（Rar,Zip,Sevenzipは個々の実行ファイル必要）
        '－－－
        Dim methodList As New List(Of EnmZipMethod)
        methodList.Add(defaultMethod)
        methodList.Add(EnmZipMethod.Zip)
        methodList.Add(EnmZipMethod.WinRar)
        methodList.Add(EnmZipMethod.Jsharp)
        methodList.Add(EnmZipMethod.SevenZip)
        '－－－
        If (Not System.IO.Directory.Exists(targetFolder)) Then
            System.IO.Directory.CreateDirectory(targetFolder)
        End If
        '－－－
        For Each method As EnmZipMethod In methodList
            Dim zipUtil As ClsZipUtils = Nothing
            Try
                zipUtil = New ClsZipUtils(method)
                zipUtil.subUnzipToFolder(sourceFile, targetFolder)
            Catch ex As Exception
                'エラーの場合次の展開方法に
                Continue For
            End Try
            '成功［と思われる］
            If (System.IO.Directory.Exists(targetFolder)) Then
                ' The folder was created above, so Directory.Exists always holds here; success
                ' therefore means at least one file or subfolder in targetFolder, including
                ' anything that was already there before the call.
                If (System.IO.Directory.GetFiles(targetFolder).Length > 0 OrElse System.IO.Directory.GetDirectories(targetFolder).Length > 0) Then
                    bolSuccess = True
                    Return
                End If
            End If
        Next
        ' Reached only after every listed method either threw or left the folder empty; the
        ' message carries sourceFile.
        Throw New Exception("خطا در باز کردن فایل فشرده : " & sourceFile)

    End Sub

End Class
