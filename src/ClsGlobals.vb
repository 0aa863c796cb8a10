' Shared helpers for a Windows Forms client: they switch the input language by culture, gather
' file paths from a folder tree, and save and restore the text of a container's text boxes between
' sessions. The two collectors walk folders depth first and list a folder's own files before going
' into its subfolders. subSaveInterface and subLoadInterface share MRU_File and match values to
' controls by child order, so the container's layout must be the same at load time as it was when
' saving.
Imports System.collections
Imports System.IO

Public Class ClsGlobals
    ''' <summary>
    ''' Stored beside the executable, so subSaveInterface needs write access to the application
    ''' folder.
    ''' </summary>
    Private Shared MRU_File As String = My.Application.Info.DirectoryPath & "\mru_upd.ts"

    Public Shared Sub SubSetKeyboardLayout(ByVal strLanguage As String)
        If strLanguage Is Nothing OrElse strLanguage.Length < 2 Then Exit Sub
        ' Only the first two characters count, so "fa" or "FA-xx" becomes "fa-IR". Any other value
        ' is kept as given and must equal an installed culture name exactly. With no match, the
        ' input language stays unchanged.
        If strLanguage.Trim.Substring(0, 2).ToUpper = "EN" Then
            strLanguage = "en-US"
        ElseIf strLanguage.Trim.Substring(0, 2).ToUpper = "FA" Then
            strLanguage = "fa-IR"
        End If

        For i As Integer = 0 To System.Windows.Forms.InputLanguage.InstalledInputLanguages.Count - 1
            If System.Windows.Forms.InputLanguage.InstalledInputLanguages.Item(i).Culture.Name = strLanguage Then
                System.Windows.Forms.Application.CurrentInputLanguage = System.Windows.Forms.InputLanguage.InstalledInputLanguages.Item(i)
                Exit For
            End If
        Next

    End Sub

    '***************************************************************************************
    ' collect all file names recursively fromn path
    Public Function GetFilesRecursive(ByVal path As String, Optional ByVal pathern As String = "*.*") As String()
        ' The pattern is applied in every folder visited. The untyped list is turned into a typed
        ' String array on return.
        Dim listing As New collections.ArrayList
        CollectFiles_rec(path, pathern, listing)
        Return CType(listing.ToArray(GetType(String)), String())
    End Function

    ' worker: called recursively
    Public Shared Sub CollectFiles_rec(ByVal strSubDir As String, ByVal pathern As String, ByRef list As ArrayList)
        Dim strFile As String
        Dim strDir As String
        For Each strFile In System.IO.Directory.GetFiles(strSubDir, pathern)
            list.Add(strFile)
        Next strFile

        ' Subfolders are visited after the folder's own files, so a parent's matches come before
        ' its children's.
        For Each strDir In System.IO.Directory.GetDirectories(strSubDir)
            CollectFiles_rec(strDir, pathern, list)
        Next
    End Sub


    ''' <summary>
    ''' Unlike CollectFiles_rec, this takes the list first, has no pattern and skips files marked
    ''' Hidden. Hidden folders are still descended into.
    ''' </summary>
    Public Shared Sub subCollectFiles_Rec(ByRef fileList As ArrayList, ByVal FolderPath As String)
        Dim strFileName As String
        For Each strFileName In System.IO.Directory.GetFiles(FolderPath)
            If (System.IO.File.GetAttributes(strFileName) And IO.FileAttributes.Hidden) <> IO.FileAttributes.Hidden Then
                fileList.Add(strFileName)
            End If
        Next strFileName

        Dim strDirName As String
        For Each strDirName In System.IO.Directory.GetDirectories(FolderPath)
            subCollectFiles_Rec(fileList, strDirName)
        Next
    End Sub

    Public Shared Sub subSaveInterface(ByVal ctl As Control)
        Dim strTemp As String = ""
        Dim i As Integer
        ' Only direct children are read, in Controls order, and each text is followed by "@". Two
        ' boxes holding "a" and "b" give "a@b@". A text that itself contains "@" shifts every
        ' later value on load.
        For i = 0 To ctl.Controls.Count - 1 Step 1
            If TypeOf (ctl.Controls(i)) Is TextBox Then
                strTemp &= ctl.Controls(i).Text & "@"
            End If
        Next
        System.IO.File.WriteAllText(MRU_File, strTemp)

    End Sub
    Public Shared Sub subLoadInterface(ByVal ctl As Control)
        Dim strTemp As String = ""
        If IO.File.Exists(MRU_File) Then
            strTemp = System.IO.File.ReadAllText(MRU_File)

            ' Splitting "a@b@" yields "a", "b" and an empty trailing item. Values are assigned by
            ' position, using the same child order as when saving.
            Dim ss() As String = strTemp.Split("@"c)
            Dim i As Integer = 0

            Try
                Dim a As Integer
                For a = 0 To ctl.Controls.Count - 1 Step 1
                    If TypeOf (ctl.Controls(a)) Is TextBox Then
                        ctl.Controls(a).Text = ss(i)
                        i += 1
                    End If
                Next
            Catch ex As Exception
                ' If the file holds fewer values than there are text boxes, indexing fails. Boxes
                ' filled before the failure keep their new text, and the file is removed so the
                ' next load finds no file.
                If IO.File.Exists(MRU_File) Then
                    IO.File.Delete(MRU_File)
                End If
            End Try

        End If

    End Sub


    ''' <summary>
    ''' An existing folder is removed with all its contents and then recreated empty.
    ''' </summary>
    Public Shared Sub subCreateEmptyDirectory(ByVal path As String)
        If IO.Directory.Exists(path) Then
            IO.Directory.Delete(path, True)
        End If
        IO.Directory.CreateDirectory(path)
    End Sub

    Public Shared Sub subAddLine(ByVal strLine As String)
    End Sub
End Class
