Imports Xunit

Public Class InputCheckTests
    <Fact>
    Public Sub CardIdOverTenCharactersIsRefused()
        Dim t As New oTerminal("127.0.0.1", 1, 1)
        Assert.False(t.RegUserData_Lang("12345678901"))
        Assert.Equal(-9, t.Result)
    End Sub
End Class
