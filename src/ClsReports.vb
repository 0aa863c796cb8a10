' Clears the per-language report folders under the application's Reports folder while keeping any
' MyBanner.bmp. subDeleteLocalMainRpts picks out the language folders and passes each one's Main
' subfolder to the recursive worker, which deletes files first and folders after.
Imports System.IO

Public Class ClsReports

    Public Shared Sub subDeleteLocalMainRpts()

        ' The Reports paths below are relative, so the working directory is set to the
        ' executable's folder first.
        IO.Directory.SetCurrentDirectory(My.Application.Info.DirectoryPath)

        If Directory.Exists(".\Reports\") = False Then Exit Sub
        Dim StrDir As String
        Dim intI As Integer
        Dim strLanguage As String
        For Each StrDir In System.IO.Directory.GetDirectories(".\Reports\")
            For intI = 0 To System.Enum.GetNames(GetType(EnmLanguage)).Length - 1
                strLanguage = System.Enum.GetNames(GetType(EnmLanguage))(intI)
                ' A folder matches when its name ends with an EnmLanguage member name, compared
                ' case-insensitively.
                If Right(StrDir, strLanguage.Length).ToUpper = strLanguage.ToUpper Then
                    If IO.Directory.Exists(StrDir & "\Main") Then
                        subDeleteDirectory_Rec(StrDir & "\Main")
                    End If
                End If
            Next

        Next
    End Sub

    Private Shared Sub subDeleteDirectory_Rec(ByVal RootDir As String)

        Dim strFileName As String
        For Each strFileName In System.IO.Directory.GetFiles(RootDir)
            If System.IO.Path.GetFileName(strFileName) <> "MyBanner.bmp" Then System.IO.File.Delete(strFileName)
        Next

        Dim strDirName As String
        For Each strDirName In System.IO.Directory.GetDirectories(RootDir)
            subDeleteDirectory_Rec(strDirName)
        Next

        ' Only files directly in RootDir are counted. A folder still holding MyBanner.bmp is kept;
        ' otherwise it is removed along with any subfolders the recursion left in place.
        If System.IO.Directory.GetFiles(RootDir).Length = 0 Then My.Computer.FileSystem.DeleteDirectory(RootDir, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

    End Sub


End Class
