' Stand-in for SQL Server's sqlcmd tool, for tries against the SQL Server stand-in on this machine:
'   SqlCmd.exe <database> "<sql>" [name=value ...]
' runs the SQL through SqlClient as sa/pw on localhost, each name=value as the parameter @name;
' a value "@<path>" is that file's bytes. Example: storing an update file in pub.tblFiles:
'   SqlCmd.exe TS_ACME_1_0000 "INSERT INTO pub.tblFiles (FileName, FileVersion, FileContent) VALUES (@Name, @Version, @Content)" Name=ts_update_client.upd Version=1 Content=@client.upd
Module Program
    Sub Main(ByVal args As String())
        Using cnn As New SqlConnection("Data Source=localhost;Initial Catalog=" & args(0) & ";User ID=sa;Password=pw")
            cnn.Open()
            Dim cmd As New SqlCommand(args(1), cnn)
            For Each strArg As String In args.Skip(2)
                Dim strValue As String = strArg.Substring(strArg.IndexOf("="c) + 1)
                cmd.Parameters.AddWithValue("@" & strArg.Split("="c)(0), If(strValue.StartsWith("@"), CObj(File.ReadAllBytes(strValue.Substring(1))), strValue))
            Next
            Console.WriteLine(cmd.ExecuteNonQuery() & " row(s)")
        End Using
    End Sub
End Module
