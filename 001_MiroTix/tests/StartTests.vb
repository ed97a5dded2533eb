Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub TheWindowOpens()
        Using setup As New Setup("MiroTix")
            setup.Start()
            setup.DismissServerPrompt()
            setup.WaitFor("创建数据库")
        End Using
    End Sub
End Class
