' Stand-in for the Windows Shell's zip folders (the COM interop Shell32: Shell, Folder, FolderItems),
' which can't be had off Windows. Only the members ZipStrategy calls, working on real zip files
' through System.IO.Compression. A Folder is a folder on disk or a zip file; paths may use "\".

Public Class Shell
    ''' <summary>A Folder for an existing folder or file, else Nothing (as the Shell does).</summary>
    Public Function [NameSpace](ByVal vDir As Object) As Folder
        Dim strPath As String = Folder.funLocal(CStr(vDir))
        If Directory.Exists(strPath) OrElse File.Exists(strPath) Then Return New Folder(strPath)
        Return Nothing
    End Function
End Class

Public Class Folder
    Friend ReadOnly strPath As String

    Friend Sub New(ByVal path As String)
        strPath = path
    End Sub

    Friend Shared Function funLocal(ByVal path As String) As String
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Public ReadOnly Property Items As FolderItems
        Get
            Return New FolderItems(Me)
        End Get
    End Property

    ''' <summary>
    ''' A file or folder path copied into a zip becomes one top-level item (a folder with its whole
    ''' tree under its own name); a zip's Items copied into a folder on disk are extracted over it.
    ''' </summary>
    Public Sub CopyHere(ByVal vItem As Object, ByVal vOptions As Object)
        If TypeOf vItem Is FolderItems Then
            Dim strRoot As String = Path.GetFullPath(strPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Using zip As ZipArchive = ZipFile.OpenRead(DirectCast(vItem, FolderItems).objFolder.strPath)
                For Each ent As ZipArchiveEntry In zip.Entries
                    Dim strOut As String = Path.GetFullPath(Path.Combine(strRoot, funLocal(ent.FullName).Replace("/"c, Path.DirectorySeparatorChar)))
                    If Not strOut.StartsWith(strRoot) Then Throw New IOException("Entry outside the folder: " & ent.FullName)
                    Directory.CreateDirectory(If(ent.Name = "", strOut, Path.GetDirectoryName(strOut)))
                    If ent.Name <> "" Then ent.ExtractToFile(strOut, True)
                Next
            End Using
        Else
            Dim strSource As String = Path.GetFullPath(funLocal(CStr(vItem))).TrimEnd(Path.DirectorySeparatorChar)
            Dim strBase As String = Path.GetDirectoryName(strSource)
            Using zip As ZipArchive = ZipFile.Open(strPath, ZipArchiveMode.Update)
                If File.Exists(strSource) Then
                    zip.CreateEntryFromFile(strSource, Path.GetFileName(strSource))
                Else
                    For Each strDir As String In {strSource}.Concat(Directory.GetDirectories(strSource, "*", SearchOption.AllDirectories))
                        zip.CreateEntry(funEntryName(strBase, strDir) & "/")
                    Next
                    For Each strFile As String In Directory.GetFiles(strSource, "*", SearchOption.AllDirectories)
                        zip.CreateEntryFromFile(strFile, funEntryName(strBase, strFile))
                    Next
                End If
            End Using
        End If
    End Sub

    Private Shared Function funEntryName(ByVal strBase As String, ByVal strFull As String) As String
        Return strFull.Substring(strBase.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c)
    End Function
End Class

Public Class FolderItems
    Friend ReadOnly objFolder As Folder

    Friend Sub New(ByVal folder As Folder)
        objFolder = folder
    End Sub

    ''' <summary>A zip's top-level items (distinct first path segments); a disk folder's entries.</summary>
    Public Function Count() As Integer
        If Directory.Exists(objFolder.strPath) Then Return Directory.GetFileSystemEntries(objFolder.strPath).Length
        Using zip As ZipArchive = ZipFile.OpenRead(objFolder.strPath)
            Return zip.Entries.Select(Function(e) e.FullName.Split("/"c)(0)).Distinct().Count()
        End Using
    End Function
End Class
