Imports System.Net.Sockets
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

    ' The port of a relay to the stand-in that hands each reply on in two parts, split at byte cut
    ' with a pause between; a cut of 0 closes the connection without replying.
    Protected Function Relay(cut As Integer, Optional pause As Integer = 100) As Integer
        Relayer = New TcpListener(Net.IPAddress.Loopback, 0)
        Relayer.Start()
        Dim th As New Threading.Thread(Sub() Forward(cut, pause)) With {.IsBackground = True}
        th.Start()
        Return CType(Relayer.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    Private Relayer As TcpListener

    Private Sub Forward(cut As Integer, pause As Integer)
        Try
            Do
                Using caller = Relayer.AcceptSocket(), device As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    device.Connect("127.0.0.1", Stand.Port)
                    Dim request = Frame(caller)
                    Do While request IsNot Nothing AndAlso cut > 0
                        device.Send(request)
                        Dim reply = Frame(device)
                        Dim part = Math.Min(cut, reply.Length)
                        caller.Send(reply, part, SocketFlags.None)
                        Threading.Thread.Sleep(pause)
                        caller.Send(reply, part, reply.Length - part, SocketFlags.None)
                        request = Frame(caller)
                    Loop
                End Using
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ' One frame: its bytes 2 to 5 give its length. Nothing when the other side closes first.
    Private Shared Function Frame(s As Socket) As Byte()
        Dim data(65535) As Byte
        Dim got = 0, length = 6
        Do While got < length
            Dim n = s.Receive(data, got, length - got, SocketFlags.None)
            If n = 0 Then Return Nothing
            got += n
            If got = 6 Then length = data(4) * 256 + data(5)
        Loop
        ReDim Preserve data(got - 1)
        Return data
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Relayer IsNot Nothing Then Relayer.Stop()
        If Stand Is Nothing Then Return
        Stand.Stop()
        If Stand.LogFile <> "" Then IO.File.Delete(Stand.LogFile)
    End Sub
End Class
