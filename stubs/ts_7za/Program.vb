' Stand-in for 7-Zip (ts_7za.exe, which SevenZipStrategy runs beside the updater): turns the backslashes
' in its arguments into "/" and runs Debian's 7za (p7zip-full) with them, returning its exit code.
' After the command it adds -y (a hidden run must never wait on an overwrite question) and -bso0 -bsp0
' (no progress text: the window would be hidden; errors still go to stderr).
Module Program
    Function Main(args As String()) As Integer
        Dim strArgs As String = String.Join(" ", args.Select(Function(a, i) funQuote(a.Replace("\", "/")) & If(i = 0, " -y -bso0 -bsp0", "")))
        Dim prc As Process = Process.Start(New ProcessStartInfo("7za", strArgs) With {.UseShellExecute = False})
        prc.WaitForExit()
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
