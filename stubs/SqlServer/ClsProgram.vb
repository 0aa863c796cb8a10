' Stand-in for SQL Server: listens on 127.0.0.1 and speaks as much TDS 7.4 as System.Data.SqlClient needs.
' Each database is its own SQLite file <dataFolder>\<DatabaseName>.db, made when first used.
' Start: SqlServer.exe [dataFolder] [port]; dataFolder defaults to "data" beside the exe, port to 1433.
Public Class ClsProgram
    Public Shared strDataFolder As String

    Public Shared Sub Main(ByVal args As String())
        strDataFolder = Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")))
        Dim intPort = If(args.Length > 1, CInt(args(1)), 1433)
        Directory.CreateDirectory(strDataFolder)
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("SqlServer stand-in on 127.0.0.1:" & intPort & ", data in " & strDataFolder)
        subAccept(objListener)
    End Sub

    Private Shared Sub subAccept(ByVal objListener As TcpListener)
        Do
            Dim objClient = objListener.AcceptTcpClient()
            Dim thr As New Thread(Sub() ClsSession.subServe(objClient)) With {.IsBackground = True}
            thr.Start()
        Loop
    End Sub

    ''' Turns T-SQL into SQLite: drops the pub./dbo. schema, (MAX) sizes, SET statements, GO lines and N'' prefixes,
    ''' ends statements that start on a new line, and moves SELECT TOP n to LIMIT n.
    Public Shared Function funRewrite(ByVal strSql As String) As String
        Dim lstLit As New List(Of String)
        Dim str = Regex.Replace(strSql, "--[^\n]*|(?<!\w)N?'(?:[^']|'')*'", Function(x)
                                                                       lstLit.Add(x.Value.TrimStart("N"c, "n"c))
                                                                       Return ChrW(1) & (lstLit.Count - 1) & ChrW(1)
                                                                   End Function)
        str = Regex.Replace(str, "(?i)(\[pub\]|\bpub|\[dbo\]|\bdbo)\s*\.\s*", "")
        str = Regex.Replace(str, "(?i)\(\s*max\s*\)", "")
        str = Regex.Replace(str, "(?i)(^|;)\s*SET\s[^;\n]*", "$1")
        str = Regex.Replace(str, "(?im)^\s*GO\s*$", ";")
        str = Regex.Replace(str, "(?im)(?<!;\s*)\n(?=\s*(CREATE|DROP|ALTER|INSERT|UPDATE|DELETE)\b)", ";" & vbLf)
        Dim strPattern = "(?i)\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?"
        Dim m = Regex.Match(str, strPattern)
        While m.Success
            Dim intDepth = 0, intPos = m.Index + m.Length
            While intPos < str.Length
                If str(intPos) = "("c Then intDepth += 1
                If str(intPos) = ")"c Then intDepth -= 1
                If intDepth < 0 OrElse (intDepth = 0 AndAlso str(intPos) = ";"c) Then Exit While
                intPos += 1
            End While
            str = str.Insert(intPos, " LIMIT " & m.Groups(2).Value & " ").Remove(m.Index, m.Length).Insert(m.Index, "SELECT" & m.Groups(1).Value & " ")
            m = Regex.Match(str, strPattern)
        End While
        Return Regex.Replace(str, ChrW(1) & "(\d+)" & ChrW(1), Function(x) lstLit(CInt(x.Groups(1).Value)))
    End Function
End Class
