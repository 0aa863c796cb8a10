Imports java.util.zip
Imports System.IO
Imports java.io

Public Class JSharpStrategy
    Implements IZipUtils

#Region "Utilities"

    ''' <summary>
    ''' Walks the java.util.zip enumeration into a .NET list so callers can use For Each; entries
    ''' keep the archive's own order.
    ''' </summary>
    Private Function GetAllZipEntries(ByVal zipf As java.util.zip.ZipFile) As List(Of java.util.zip.ZipEntry)
        GetAllZipEntries = New List(Of java.util.zip.ZipEntry)
        Dim zipEnum As java.util.Enumeration = zipf.entries()
        Dim zes As java.util.zip.ZipEntry
        While zipEnum.hasMoreElements
            zes = CType(zipEnum.nextElement(), java.util.zip.ZipEntry)
            GetAllZipEntries.Add(zes)
        End While
    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and checks, case-insensitively, that the candidate
    ''' starts with the base folder plus one trailing separator. An empty base means the current
    ''' directory. For example, base "C:\out" with candidate "C:\out\..\x.txt" resolves to
    ''' "C:\x.txt" and fails the "C:\out\" prefix test.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim root As String
        If String.IsNullOrEmpty(baseFolder) Then
            root = IO.Path.GetFullPath(".")
        Else
            root = IO.Path.GetFullPath(baseFolder)
        End If
        root = root.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim full As String = IO.Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes a zip with a single entry. The entry name is SourceFilePath exactly as passed, so a
    ''' full path given here is stored as the entry name.
    ''' </summary>
    Private Sub subCompressFile(ByVal SourceFilePath As String, ByVal TargetFilePath As String)
        Try
            Dim outFile As New FileOutputStream(TargetFilePath)
            Dim out As New ZipOutputStream(outFile)
            Dim inp As FileInputStream = Nothing
            inp = New FileInputStream(SourceFilePath)

            Dim ze As New java.util.zip.ZipEntry(SourceFilePath)
            out.putNextEntry(ze)

            ' VB bounds are inclusive, so this is 1025 sbytes. The Java read returns -1 at end of
            ' stream, which ends the loop.
            Dim RdBuf(1024) As SByte
            Dim RdLen As Integer = 0

            RdLen = inp.read(RdBuf)
            While (RdLen >= 0)
                out.write(RdBuf, 0, RdLen)
                RdLen = inp.read(RdBuf)
            End While

            ze = Nothing
            inp.close()
            inp.Finalize()

            out.flush()
            out.closeEntry()
            out.close()

            outFile.flush()
            outFile.close()
            outFile.Finalize()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' GC.Collect runs in Finally whether or not compression succeeded. Any failure is
            ' rethrown as a new exception carrying the original message.
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Writes every file in SourceFiles into one zip. Each entry name is the file path with
    ''' SourceRootPath removed and its first remaining character dropped. For example, root "C:\src"
    ''' with file "C:\src\a\b.txt" gives the entry "a\b.txt". Every path must lie under the root for
    ''' the names to come out relative.
    ''' </summary>
    Private Sub subCompressFiles(ByVal ZipFileName As String, ByVal SourceRootPath As String, ByVal SourceFiles As ArrayList)
        Try
            Dim outFile As New FileOutputStream(ZipFileName)
            Dim out As New ZipOutputStream(outFile)
            Dim inp As FileInputStream = Nothing

            Dim FilePath As String
            Dim i As Integer
            For i = 0 To SourceFiles.Count - 1
                FilePath = CType(SourceFiles(i), String)
                inp = New FileInputStream(FilePath)

                Dim ze As New java.util.zip.ZipEntry(FilePath.Replace(SourceRootPath, String.Empty).Substring(1))
                out.putNextEntry(ze)

                Dim RdBuf(1024) As SByte
                Dim RdLen As Integer = 0

                RdLen = inp.read(RdBuf)
                While (RdLen >= 0)
                    out.write(RdBuf, 0, RdLen)
                    RdLen = inp.read(RdBuf)
                End While

                ze = Nothing
                inp.close()
                inp.Finalize()
            Next

            out.flush()
            out.closeEntry()
            out.close()

            outFile.flush()
            outFile.close()
            outFile.Finalize()

            GC.Collect()
        Catch ex As Exception
            Throw New Exception("Error on CompresFiles >> " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the files under SourceFolder with ClsGlobals.subCollectFiles_Rec and zips them
    ''' relative to that folder, so the folder's own name is not stored.
    ''' </summary>
    Private Sub subCompressFolder(ByVal SourceFolder As String, ByVal ZipFileName As String)
        Try
            Dim SourceFiles As New ArrayList
            ClsGlobals.subCollectFiles_Rec(SourceFiles, SourceFolder)
            subCompressFiles(ZipFileName, SourceFolder, SourceFiles)
        Catch ex As Exception
            Throw New Exception("Error on CompresFolder >> " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each non-directory entry, joins the entry's folder part and file name under
    ''' targetFolder. If the result lies outside targetFolder, the whole extraction throws.
    ''' Otherwise the folder is created and the bytes are copied. Entries written before a failure
    ''' stay on disk.
    ''' </summary>
    Private Sub DecompressToFolder(ByVal sourceZipFile As String, ByVal targetFolder As String)
        Try
            Dim zf As New java.util.zip.ZipFile(sourceZipFile)
            Dim entries As List(Of java.util.zip.ZipEntry) = GetAllZipEntries(zf)

            For Each ze As java.util.zip.ZipEntry In entries
                If ze.isDirectory Then
                    Continue For
                End If

                Dim RdIn As InputStream = zf.getInputStream(ze)
                Try

                    ' For example, targetFolder "C:\out" with entry "a/b.txt" gives Path
                    ' "C:\out\a" and OutPath "C:\out\a\b.txt".
                    Dim Path As String = IO.Path.Combine(targetFolder, IO.Path.GetDirectoryName(ze.getName))
                    Dim OutPath As String = IO.Path.Combine(Path, IO.Path.GetFileName(ze.getName))
                    If Not IsInsideFolder(targetFolder, OutPath) Then
                        Throw New Exception("Entry is outside the target folder: " & ze.getName)
                    End If
                    If Not Directory.Exists(Path) Then
                        Directory.CreateDirectory(Path)
                    End If

                    Dim out As New FileOutputStream(OutPath)
                    Try
                        Dim RdLen As Integer = 0
                        Dim RdBuf(1024 * 7) As SByte

                        RdLen = RdIn.read(RdBuf)
                        While (RdLen >= 0)
                            out.write(RdBuf, 0, RdLen)
                            RdLen = RdIn.read(RdBuf)
                        End While
                    Catch ex As Exception
                        Throw ex
                    Finally
                        out.flush()
                        out.close()
                        out.Finalize()
                    End Try
                Catch ex As Exception
                    Throw ex
                Finally
                    RdIn.close()
                End Try
            Next
            zf.close()

        Catch ex As Exception
            Throw New Exception("Error on Decompress >> " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every non-directory entry is written in turn to the same targetFile, and each one recreates
    ''' it, so only the last file entry remains. An archive with no file entries leaves targetFile
    ''' unchanged.
    ''' </summary>
    Private Sub DecompressToFile(ByVal sourceZipFile As String, ByVal targetFile As String)
        Try
            Dim zf As New java.util.zip.ZipFile(sourceZipFile)
            Dim entries As List(Of java.util.zip.ZipEntry) = GetAllZipEntries(zf)

            For Each ze As java.util.zip.ZipEntry In entries
                If ze.isDirectory Then
                    Continue For
                End If

                Dim RdIn As InputStream = zf.getInputStream(ze)
                Try

                    If IO.Path.GetDirectoryName(targetFile) <> "" AndAlso Not Directory.Exists(IO.Path.GetDirectoryName(targetFile)) Then
                        Directory.CreateDirectory(IO.Path.GetDirectoryName(targetFile))
                    End If

                    Dim out As New FileOutputStream(targetFile)
                    Try
                        Dim RdLen As Integer = 0
                        Dim RdBuf(1024 * 7) As SByte

                        RdLen = RdIn.read(RdBuf)
                        While (RdLen >= 0)
                            out.write(RdBuf, 0, RdLen)
                            RdLen = RdIn.read(RdBuf)
                        End While
                    Catch ex As Exception
                        Throw ex
                    Finally
                        out.flush()
                        out.close()
                        out.Finalize()
                    End Try
                Catch ex As Exception
                    Throw ex
                Finally
                    RdIn.close()
                End Try
            Next
            zf.close()

        Catch ex As Exception
            Throw New Exception("Error on Decompress >> " & ex.Message)
        End Try
    End Sub

#End Region

#Region "CompressMethods"
    Public Sub subZipFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subZipFile
        subCompressFile(sourceFile, targetFile)
    End Sub

    Public Sub subZipFolder(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolder
        subCompressFolder(sourceFolder, targetFile)
    End Sub

    ''' <summary>
    ''' Behaves the same as subZipFolder here, since both store entries relative to the folder.
    ''' </summary>
    Public Sub subZipFolderContent(ByVal sourceFolder As String, ByVal targetFile As String) Implements IZipUtils.subZipFolderContent
        subCompressFolder(sourceFolder, targetFile)
    End Sub
#End Region

#Region "Expand methods"
    Public Sub subUnzipToFile(ByVal sourceFile As String, ByVal targetFile As String) Implements IZipUtils.subUnzipToFile
        DecompressToFile(sourceFile, targetFile)
    End Sub

    Public Sub subUnzipToFolder(ByVal sourceFile As String, ByVal targetFolder As String) Implements IZipUtils.subUnzipToFolder
        DecompressToFolder(sourceFile, targetFolder)
    End Sub
#End Region

End Class
