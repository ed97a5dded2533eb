Imports System.IO
Imports Npgsql
Imports Xunit

''' <summary>Against the PostgreSQL server on 127.0.0.1:5432 that the README's test command starts.</summary>
Public Class PostgreSqlTests
    Shared Function Connect(database As String) As NpgsqlConnection
        Dim cn As New NpgsqlConnection("Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres;Database=" & database)
        cn.Open()
        Return cn
    End Function

    Shared Function Exists(database As String) As Boolean
        Using cn = Connect("postgres"), command = cn.CreateCommand()
            command.CommandText = "SELECT count(*) FROM pg_database WHERE datname = @name"
            command.Parameters.AddWithValue("name", database)
            Return CLng(command.ExecuteScalar()) = 1
        End Using
    End Function

    Shared Sub Recreate(database As String, create As Boolean)
        Using cn = Connect("postgres")
            Setup.Scalar(cn, "DROP DATABASE IF EXISTS " & database & " WITH (FORCE)")
            If create Then Setup.Scalar(cn, "CREATE DATABASE " & database)
        End Using
    End Sub

    ''' <summary>The program with the shipped PGSql scripts beside it and a config.php in ..\ThinkPHP.</summary>
    Shared Function LayOut(database As String, config As String) As Setup
        Dim setup As New Setup(database)
        For Each file In Directory.GetFiles(Path.Combine(Setup.Root, "001_MiroTix", "src", "PGSql"))
            setup.Write(Path.Combine("PGSql", Path.GetFileName(file)), IO.File.ReadAllText(file))
        Next
        setup.Write("../ThinkPHP/kbwebapp/index/config.php", config)
        Return setup
    End Function

    Shared ReadOnly StandIn As String = IO.File.ReadAllText(Path.Combine(Setup.Root, "stubs", "ThinkPHP", "kbwebapp", "index", "config.php"))

    <Fact>
    Public Sub ThirdArgumentTwoCreatesTheDatabaseAndRunsTheScripts()
        Recreate("pgshop", False)
        Using setup = LayOut("PgShop", StandIn)
            setup.Start("first", "second", "2")
            Assert.Equal(0, setup.ExitCode())
            Using db = Connect("pgshop")
                Assert.Equal(0, Setup.Scalar(db, "SELECT MAXID FROM SYS_SYSTEM WHERE SID=3"))
                Assert.Equal(2L, Setup.Scalar(db, "SELECT count(*) FROM SYS_BASIS"))
            End Using
            Assert.Equal("first|second|127.0.0.1|5432|PgShop|postgres|<DB_PASSWORD>", setup.PathArgument())
        End Using
    End Sub

    <Fact>
    Public Sub AnExistingDatabaseIsNotCreatedAgain()
        Recreate("pgold", True)
        Using setup = LayOut("PgOld", StandIn)
            setup.Start()
            Assert.Equal(0, setup.ExitCode())
            Using db = Connect("pgold")
                Assert.Equal(0, Setup.Scalar(db, "SELECT MAXID FROM SYS_SYSTEM WHERE SID=3"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SqlsrvInConfigLeadsToSqlServerMode()
        Recreate("pgother", False)
        Using setup = LayOut("PgOther", "<?php return ['type' => 'sqlsrv'];")
            setup.Start("first", "second", "2")
            ' SQL Server mode finds no server under Mono and asks for one.
            setup.DismissServerPrompt()
            setup.WaitFor("创建数据库")
            Assert.False(Exists("pgother"))
        End Using
    End Sub
End Class
