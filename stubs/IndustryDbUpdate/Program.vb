' Stand-in for the ERP's database updater IndustryDbUpdate.exe. It writes the argument string it was
' started with (its arguments joined by " ") into IndustryDbUpdate.args.txt beside itself, in UTF-8.
' Mono, started by a path with backslashes (as Shell does under MONO_IOMAP), takes the folder above as its
' base directory, so the folder comes from the assembly's location with "\" read as "/".
Module Program
    Sub Main()
        Dim strArgs As String = String.Join(" ", Environment.GetCommandLineArgs().Skip(1))
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location.Replace("\", "/")), "IndustryDbUpdate.args.txt"), strArgs, New Text.UTF8Encoding(False))
    End Sub
End Module
