' Stand-in for the ERP's main program Industry.exe. "Industry.exe ver <file>" writes "version<TAB>edition"
' (from its own App.config appSettings Version and Edition) into <file>, relative to the current directory.
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 OrElse args(0).ToLower() <> "ver" Then Console.Error.WriteLine("usage: Industry ver <file>") : Return 1
        File.WriteAllText(args(1), ConfigurationManager.AppSettings("Version") & vbTab & ConfigurationManager.AppSettings("Edition"))
        Return 0
    End Function
End Module
