' Stand-in for WinRAR (wrar.exe beside the updater). It takes the command lines that RarStrategy writes:
'   [switches] a <archive> <file|folder|folder\*.*>   [switches] e|x <archive> [<destination folder>]
' and runs Debian's 7za (p7zip-full) with backslashes turned into "/". Archives are zip files (-tzip),
' whatever their name. 7za's own path rules give what -ep (file: bare name), -ep1 -r (folder: entries start
' at the folder's name) and -ep -ep1 -ap -r (folder\*.*: the content relative to the folder) ask for.
' e extracts flat, x keeps paths; both overwrite. 7za prints only errors (-inul); -ibak -o+ -m1 -r need nothing.
Module Program
    Function Main(args As String()) As Integer
        Dim lstPos As List(Of String) = args.Where(Function(a) Not a.StartsWith("-")).Select(Function(a) a.Replace("\", "/")).ToList()
        If lstPos.Count < 2 Then Console.Error.WriteLine("usage: wrar [switches] a|e|x <archive> [files|folder]") : Return 7
        Dim strCmd As String = lstPos(0).ToLower(), strArc As String = lstPos(1)
        Dim lstRest As List(Of String) = lstPos.Skip(2).ToList()
        Dim strArgs As String
        If strCmd = "a" Then
            ' WinRAR's *.* is every file; 7-Zip's would be only names with a dot.
            strArgs = "a -tzip -y -bso0 -bsp0 " & funQuote(strArc) & " " & String.Join(" ", lstRest.Select(Function(s) funQuote(If(s.EndsWith("/*.*"), s.Substring(0, s.Length - 2), s))))
        ElseIf strCmd = "e" OrElse strCmd = "x" Then
            Dim strDest As String = If(lstRest.Count > 0, lstRest.Last(), ".")
            strArgs = strCmd & " -y -aoa -bso0 -bsp0 " & funQuote("-o" & strDest) & " " & funQuote(strArc)
        Else
            Console.Error.WriteLine("wrar: unsupported command " & strCmd) : Return 7
        End If
        Dim prc As Process = Process.Start(New ProcessStartInfo("7za", strArgs) With {.UseShellExecute = False})
        prc.WaitForExit()
        ' 7za names an archive without an extension "<name>.zip"; WinRAR keeps the name asked for.
        If strCmd = "a" AndAlso Not File.Exists(strArc) AndAlso File.Exists(strArc & ".zip") Then File.Move(strArc & ".zip", strArc)
        Return prc.ExitCode
    End Function

    ' Mono splits ProcessStartInfo.Arguments like a POSIX shell: double quotes, with \ " $ ` escaped.
    Function funQuote(str As String) As String
        For Each c As String In {"\", """", "$", "`"}
            str = str.Replace(c, "\" & c)
        Next
        Return """" & str & """"
    End Function
End Module
