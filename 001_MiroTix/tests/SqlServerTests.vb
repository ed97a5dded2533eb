Imports Xunit

Public Class SqlServerTests
    ' What UpdateDatabase reads and writes, at version 1.
    Const Schema = "CREATE TABLE SYS_SYSTEM (SID int PRIMARY KEY, MAXID int); INSERT INTO SYS_SYSTEM (SID, MAXID) VALUES (3, 1);" &
        "CREATE TABLE SYS_BASIS (ID int PRIMARY KEY, TITLE nvarchar(200)); INSERT INTO SYS_BASIS (ID, TITLE) VALUES (4, ''); INSERT INTO SYS_BASIS (ID, TITLE) VALUES (5, '');"

    Shared Function Tables(db As Data.Common.DbConnection, ParamArray names() As String) As Long
        Return Setup.Scalar(db, "SELECT count(*) FROM sqlite_master WHERE name IN ('" & String.Join("','", names) & "')")
    End Function

    <Fact>
    Public Sub CreateRunsEveryScriptThenTheVersionsAboveMaxId()
        Using setup As New Setup("Shop")
            setup.Write("Sql/0.sql", "2")
            setup.Write("Sql/1.sql", Schema)
            setup.Write("Sql/2.sql", "CREATE TABLE T2 (ID int);")
            setup.Write("Sql/U.sql", "{""1"": [""v1""], ""3"": [""v3a"", ""v3b""]}")
            setup.Write("Sql/v1.sql", "CREATE TABLE V1 (ID int);")
            setup.Write("Sql/v3a.sql", "CREATE TABLE V3A (ID int);")
            setup.Write("Sql/v3b.sql", "CREATE TABLE V3B (ID int);")
            setup.StartSqlServer()
            setup.CreateOrUpgrade()
            Assert.Equal(0, setup.ExitCode())
            Using db = setup.Database("Shop")
                Assert.Equal(3L, Tables(db, "T2", "V3A", "V3B"))
                Assert.Equal(0L, Tables(db, "V1"))
                Assert.Equal(3L, Setup.Scalar(db, "SELECT MAXID FROM SYS_SYSTEM WHERE SID=3"))
            End Using
            ' Without a bin folder beside the program, Web.config is left as it is.
            Assert.Contains("#1001", setup.Read("Web.config"))
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeRunsOnlyNewerVersionsAndHandsTheArgumentsOn()
        Using setup As New Setup("Shop")
            setup.Write("Sql/0.sql", "1")
            setup.Write("Sql/1.sql", Schema)
            setup.Write("Sql/U.sql", "{""2"": [""v2""]}")
            setup.Write("Sql/v2.sql", "CREATE TABLE V2 (ID int);")
            setup.StartSqlServer()
            setup.CreateOrUpgrade()
            Assert.Equal(0, setup.ExitCode())
            ' Run again, v2.sql would fail and its error box would keep the program open.
            setup.Write("Sql/U.sql", "{""2"": [""v2""], ""3"": [""v3""]}")
            setup.Write("Sql/v3.sql", "CREATE TABLE V3 (ID int);")
            setup.CreateOrUpgrade("first", "second")
            Assert.Equal(0, setup.ExitCode())
            Using db = setup.Database("Shop")
                Assert.Equal(1L, Tables(db, "V3"))
                Assert.Equal(3L, Setup.Scalar(db, "SELECT MAXID FROM SYS_SYSTEM WHERE SID=3"))
                Assert.Equal("PATH", CStr(Setup.Scalar(db, "SELECT TITLE FROM SYS_BASIS WHERE ID=4")))
                Assert.Equal("first\Tools", CStr(Setup.Scalar(db, "SELECT TITLE FROM SYS_BASIS WHERE ID=5")))
            End Using
            Assert.Equal("first|second|(Local)|1433|Shop|sa|sa", setup.PathArgument())
        End Using
    End Sub

    <Fact>
    Public Sub AFailingScriptShowsItsErrorAndTheNextStillRuns()
        Using setup As New Setup("Shop")
            setup.Write("Sql/0.sql", "3")
            setup.Write("Sql/1.sql", Schema)
            setup.Write("Sql/2.sql", "INSERT INTO Missing (ID) VALUES (1);")
            setup.Write("Sql/3.sql", "CREATE TABLE T3 (ID int);")
            setup.Write("Sql/U.sql", "{}")
            setup.StartSqlServer()
            setup.CreateOrUpgrade()
            setup.WaitFor("提示！")
            Assert.False(setup.HasExited())
            setup.Click("OK")
            Assert.Equal(0, setup.ExitCode())
            Using db = setup.Database("Shop")
                Assert.Equal(1L, Tables(db, "T3"))
            End Using
        End Using
    End Sub
End Class
