Imports Stubs

''' <summary>
''' Each test starts its own terminal stand-in on a free TCP port and drives it through oTerminal,
''' as a caller would; Dispose stops it.
''' </summary>
Public MustInherit Class Standin
    Implements IDisposable
    Public Const TestKey As String = "01-23-45-67-89-AB"
    Protected Stand As Terminal

    Protected Function Start(Optional key As String = "", Optional udp As Boolean = False, Optional logLines As String() = Nothing) As oTerminal
        Stand = New Terminal With {.Port = 0, .AccessKey = key, .Udp = udp}
        If logLines IsNot Nothing Then
            Stand.LogFile = IO.Path.GetTempFileName()
            IO.File.WriteAllLines(Stand.LogFile, logLines)
        End If
        Stand.Start()
        Return New oTerminal("127.0.0.1", Stand.TerminalID, Stand.Port, key)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Stand Is Nothing Then Return
        Stand.Stop()
        If Stand.LogFile <> "" Then IO.File.Delete(Stand.LogFile)
    End Sub
End Class
