Imports Xunit

Public Class InputCheckTests
    <Fact>
    Public Sub FunctionKeyNameOutsideF1ToF4IsRefused()
        Dim t As New oTerminal("127.0.0.1", 1, 1)
        Assert.False(t.DeleteFunctionKey("F5", "1"))
        Assert.Equal(-9, t.Result)
    End Sub
End Class
