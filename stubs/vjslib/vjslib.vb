' Stand-in for J#'s class library (vjslib: java.util.zip, java.io, java.util.Enumeration), which
' can't be had off Windows. Only the members JSharpStrategy calls, in J# shapes (SByte() buffers,
' read returning -1 at the end, a public Finalize), working on real zip files through
' System.IO.Compression.

Namespace Global.java.util
    Public Interface Enumeration
        Function hasMoreElements() As Boolean
        Function nextElement() As Object
    End Interface
End Namespace

Namespace Global.java.io
    Public Class InputStream
        Friend stm As System.IO.Stream

        Friend Sub New(ByVal stream As System.IO.Stream)
            stm = stream
        End Sub

        ''' <summary>Fills b as far as it can; -1 at the end of the stream.</summary>
        Public Function read(ByVal b As SByte()) As Integer
            Dim bytBuf(b.Length - 1) As Byte
            Dim intLen As Integer = stm.Read(bytBuf, 0, b.Length)
            Buffer.BlockCopy(bytBuf, 0, b, 0, intLen)
            Return If(intLen = 0 AndAlso b.Length > 0, -1, intLen)
        End Function

        Public Sub close()
            stm.Dispose()
        End Sub

        Public Shadows Sub Finalize()
            close()
        End Sub
    End Class

    Public Class FileInputStream
        Inherits InputStream

        Public Sub New(ByVal name As String)
            MyBase.New(System.IO.File.OpenRead(name))
        End Sub
    End Class

    Public Class OutputStream
        Friend stm As System.IO.Stream

        Public Sub write(ByVal b As SByte(), ByVal off As Integer, ByVal len As Integer)
            Dim bytBuf(len - 1) As Byte
            Buffer.BlockCopy(b, off, bytBuf, 0, len)
            stm.Write(bytBuf, 0, len)
        End Sub

        Public Sub flush()
            If stm IsNot Nothing AndAlso stm.CanWrite Then stm.Flush()
        End Sub

        Public Overridable Sub close()
            If stm IsNot Nothing Then stm.Dispose()
        End Sub

        Public Shadows Sub Finalize()
            close()
        End Sub
    End Class

    Public Class FileOutputStream
        Inherits OutputStream

        Public Sub New(ByVal name As String)
            stm = System.IO.File.Create(name)
        End Sub
    End Class
End Namespace

Namespace Global.java.util.zip
    Public Class ZipEntry
        Private ReadOnly strName As String
        Friend objEntry As ZipArchiveEntry

        Public Sub New(ByVal name As String)
            strName = name
        End Sub

        Public Function getName() As String
            Return strName
        End Function

        Public Function isDirectory() As Boolean
            Return strName.EndsWith("/")
        End Function
    End Class

    Public Class ZipFile
        Private ReadOnly objZip As ZipArchive

        Public Sub New(ByVal name As String)
            objZip = New ZipArchive(System.IO.File.OpenRead(name), ZipArchiveMode.Read)
        End Sub

        Public Function entries() As Enumeration
            Dim lst As New List(Of Object)
            For Each ent As ZipArchiveEntry In objZip.Entries
                lst.Add(New ZipEntry(ent.FullName) With {.objEntry = ent})
            Next
            Return New ListEnumeration(lst.GetEnumerator())
        End Function

        Public Function getInputStream(ByVal ze As ZipEntry) As java.io.InputStream
            Return New java.io.InputStream(ze.objEntry.Open())
        End Function

        Public Sub close()
            objZip.Dispose()
        End Sub

        Private Class ListEnumeration
            Implements Enumeration
            Private objEnum As IEnumerator(Of Object)
            Private bolHasNext As Boolean

            Public Sub New(ByVal items As IEnumerator(Of Object))
                objEnum = items
                bolHasNext = objEnum.MoveNext()
            End Sub

            Public Function hasMoreElements() As Boolean Implements Enumeration.hasMoreElements
                Return bolHasNext
            End Function

            Public Function nextElement() As Object Implements Enumeration.nextElement
                ' Past the last entry this returns Nothing, while the java.util.Enumeration
                ' contract throws NoSuchElementException there.
                nextElement = objEnum.Current
                bolHasNext = objEnum.MoveNext()
            End Function
        End Class
    End Class

    ''' <summary>Writes each entry, named with "/" separators, into the zip that close finishes.</summary>
    Public Class ZipOutputStream
        Inherits java.io.OutputStream
        Private ReadOnly objZip As ZipArchive

        Public Sub New(ByVal out As java.io.OutputStream)
            objZip = New ZipArchive(out.stm, ZipArchiveMode.Create)
        End Sub

        Public Sub putNextEntry(ByVal ze As ZipEntry)
            closeEntry()
            ' The stub turns backslashes in the entry name into "/", unlike
            ' java.util.zip.ZipOutputStream, which stores the name as given.
            stm = objZip.CreateEntry(ze.getName().Replace("\"c, "/"c)).Open()
        End Sub

        Public Sub closeEntry()
            MyBase.close()
            stm = Nothing
        End Sub

        Public Overrides Sub close()
            closeEntry()
            objZip.Dispose()
        End Sub
    End Class
End Namespace
