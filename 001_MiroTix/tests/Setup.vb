Imports System.IO
Imports System.Net.Sockets
Imports Microsoft.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built MiroTix laid out in a fresh folder (app\ beside path.exe and the SQL Server stand-in's
''' data\), started the way the README starts it and driven through its windows on the display.
''' </summary>
Public NotInheritable Class Setup
    Implements IDisposable

    Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("mirotix").FullName
    Public ReadOnly App As String = Path.Combine(Folder, "app")
    Private Program As Process
    Private Server As Process

    ''' <param name="database">The database name that CreateCF.txt gives.</param>
    Public Sub New(database As String)
        Dim built = Path.Combine(Root, "001_MiroTix", "src", "bin", Configuration, "net48")
        For Each file In Directory.GetFiles(built, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(App, Path.GetRelativePath(built, file))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Write("CreateCF.txt", database)
        ' DataPath C:\MiroTix\ is, for Mono, a folder of that very name in the working folder.
        Directory.CreateDirectory(Path.Combine(App, "C:\MiroTix\"))
        IO.File.Copy(Path.Combine(Root, "stubs", "path", "bin", Configuration, "net48", "path.exe"), Path.Combine(Folder, "path.exe"))
    End Sub

    ''' <summary>Writes a file of the program's folder, such as Sql/1.sql.</summary>
    Public Sub Write(name As String, text As String)
        Dim file = Path.Combine(App, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    Public Function Read(name As String) As String
        Return IO.File.ReadAllText(Path.Combine(App, name))
    End Function

    ''' <summary>Starts the SQL Server stand-in on 127.0.0.1:1433 with its files in data\.</summary>
    Public Sub StartSqlServer()
        Dim info As New ProcessStartInfo("dotnet", Path.Combine(Root, "stubs", "SqlServer", "bin", Configuration, "net10.0", "SqlServer.dll"))
        info.Environment("SQLSERVER_DATA") = Directory.CreateDirectory(Path.Combine(Folder, "data")).FullName
        Server = Process.Start(info)
        For i = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", 1433)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Assert.Fail("the SQL Server stand-in did not start")
    End Sub

    Public Sub Start(ParamArray args() As String)
        Dim info As New ProcessStartInfo("mono") With {.WorkingDirectory = App}
        info.ArgumentList.Add("MiroTix.exe")
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        info.Environment("MONO_IOMAP") = "all"
        Program = Process.Start(info)
    End Sub

    ''' <summary>The id of the shown window that bears this text, once there is one.</summary>
    Public Function WaitFor(text As String) As String
        For i = 1 To 150
            Dim found = Windows().FirstOrDefault(Function(w) w.Value = text)
            If found.Key IsNot Nothing Then Return found.Key
            Assert.False(Program.HasExited, "MiroTix ended before showing " & text)
            Threading.Thread.Sleep(200)
        Next
        Assert.Fail("no window " & text & " among " & String.Join(", ", Windows().Values))
        Return Nothing
    End Function

    Public Sub Click(text As String)
        Run("xdotool mousemove --window " & WaitFor(text) & " 5 5 click 1")
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>Dismisses the box of the load-time attempt, which finds no server under Mono.</summary>
    Public Sub DismissServerPrompt()
        WaitFor("提示！")
        Click("OK")
    End Sub

    ''' <summary>Starts the program, then picks 默认实例, (Local) with sa, and presses 创建或升级.</summary>
    Public Sub CreateOrUpgrade(ParamArray args() As String)
        Start(args)
        DismissServerPrompt()
        Click("默认实例")
        Click("创建或升级")
    End Sub

    Public Function ExitCode() As Integer
        Assert.True(Program.WaitForExit(30000), "MiroTix is still running; it shows " & String.Join(", ", Windows().Values))
        Return Program.ExitCode
    End Function

    Public Function HasExited() As Boolean
        Return Program.HasExited
    End Function

    ''' <summary>A connection to a database of the SQL Server stand-in, which keeps it as data\name.db.</summary>
    Public Function Database(name As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & Path.Combine(Folder, "data", name & ".db") & ";Mode=ReadWrite")
        cn.Open()
        Return cn
    End Function

    Public Shared Function Scalar(cn As Data.Common.DbConnection, sql As String) As Object
        Using command = cn.CreateCommand()
            command.CommandText = sql
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function PathArgument() As String
        Dim file = Path.Combine(Folder, "path.txt")
        For i = 1 To 50
            If IO.File.Exists(file) Then Return IO.File.ReadAllText(file)
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    Shared Function Windows() As Dictionary(Of String, String)
        Dim names As New Dictionary(Of String, String)
        For Each line In Run("for w in $(xdotool search --onlyvisible --name .); do echo ""$w $(xdotool getwindowname $w)""; done").Split(vbLf)
            If line.Contains(" ") Then names(line.Substring(0, line.IndexOf(" "))) = line.Substring(line.IndexOf(" ") + 1)
        Next
        Return names
    End Function

    Shared Function Run(command As String) As String
        Dim info As New ProcessStartInfo("sh") With {.RedirectStandardOutput = True}
        info.ArgumentList.Add("-c")
        info.ArgumentList.Add(command)
        Using shell = Process.Start(info)
            Dim output = shell.StandardOutput.ReadToEnd()
            shell.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running In {Program, Server}
            If running IsNot Nothing AndAlso Not running.HasExited Then
                running.Kill(True)
                running.WaitForExit()
            End If
        Next
        SqliteConnection.ClearAllPools()
        Directory.Delete(Folder, True)
    End Sub
End Class
