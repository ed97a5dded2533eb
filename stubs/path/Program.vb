' Stand-in for path.exe, another program of the deployment that MiroTix starts with the
' connection settings. It only records the one argument it is given in path.txt beside it.
Module Program
    Sub Main(args As String())
        ' MiroTix names it with a backslash, which Mono on Linux keeps in the file name.
        Dim folder = IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\", "/"))
        IO.File.WriteAllText(IO.Path.Combine(folder, "path.txt"), String.Join(" ", args))
    End Sub
End Module
