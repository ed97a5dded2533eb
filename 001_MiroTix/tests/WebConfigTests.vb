Imports System.IO
Imports Xunit

Public Class WebConfigTests
    <Fact>
    Public Sub CreateFillsWebConfigWhenABinFolderIsBeside()
        Using setup As New Setup("Shop")
            Directory.CreateDirectory(Path.Combine(setup.App, "bin"))
            setup.StartSqlServer()
            setup.CreateOrUpgrade()
            Assert.Equal(0, setup.ExitCode())
            Dim config = setup.Read("Web.config")
            Assert.Contains("Server=(Local);Database=Shop;uid=sa;pwd=sa", config)
            Assert.Contains("value=""C:\MiroTix\""", config)
        End Using
    End Sub

    <Fact>
    Public Sub SkipFillsWebConfigOnlyWhenStartedWithoutArguments()
        Using setup As New Setup("Shop")
            setup.Start("first", "second")
            setup.DismissServerPrompt()
            setup.Click("跳过")
            Assert.Equal(0, setup.ExitCode())
            Assert.Contains("#1001", setup.Read("Web.config"))
            setup.Start()
            setup.DismissServerPrompt()
            setup.Click("跳过")
            Assert.Equal(0, setup.ExitCode())
            Dim config = setup.Read("Web.config")
            Assert.Contains("Server=(local)\KBDB;Database=Shop;uid=sa;pwd=<DB_PASSWORD>", config)
            Assert.Contains("value=""C:\MiroTix""", config)
        End Using
    End Sub

    <Fact>
    Public Sub CancelEndsWithCodeOneOnlyWhenConfirmed()
        Using setup As New Setup("Shop")
            setup.Start()
            setup.DismissServerPrompt()
            setup.Click("取消")
            setup.Click("No")
            Assert.False(setup.HasExited())
            setup.WaitFor("创建数据库")
            setup.Click("取消")
            setup.Click("Yes")
            Assert.Equal(1, setup.ExitCode())
        End Using
    End Sub
End Class
