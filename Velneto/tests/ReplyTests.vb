Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Replies that arrive in parts or not at all, and connections refused before sending; the same
''' calls in both libraries.
''' </summary>
Public Class ReplyTests
    Inherits Standin

    Private Shared ReadOnly Holidays As Byte() = Enumerable.Range(5, 23).Concat(Enumerable.Range(9, 23)).Select(Function(i) CByte(i)).ToArray()

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub ReadsAReplyThatArrivesInTwoParts(key As String)
        Dim t = Start(key)
        ' Cut 12 splits the 58-byte list reply into 12 bytes and then 46 bytes, 100 ms apart. The
        ' 58 bytes are 10 frame bytes, a 2-byte count header and 46 bytes of records.
        t.Port = Relay(12)
        Assert.True(t.AddHoliday(2, Holidays))
        Assert.Equal(Holidays, t.GetAllHoliday())
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub AConnectionClosedWithoutAReplyFails(key As String)
        Dim t = Start(key)
        Assert.True(t.AddHoliday(2, Holidays))
        t.Port = Relay(0)
        Assert.False(t.DeleteUser("5"))
        Assert.Equal(-5, t.Result)
        t.Port = Stand.Port
        Assert.Equal(Holidays, t.GetAllHoliday())
        t.Port = Relay(0)
        Assert.Null(t.GetAllHoliday())
        Assert.Equal(-5, t.Result)
        Assert.Equal("-1", t.QueryTimeOfTheTerminal())
#If TORTEFEN Then
        Assert.Equal(New Long() {0}, t.GetUserIDList())
#Else
        Assert.Null(t.GetUserIDList())
#End If
        Assert.Equal(-5, t.Result)
    End Sub

    <Fact>
    Public Sub ClosesTheConnectionWhenTheKeyIsRefused()
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim t As New oTerminal("127.0.0.1", 1, CType(listener.LocalEndpoint, Net.IPEndPoint).Port, "01-23")
            Assert.False(t.DeleteUser("5"))
            Assert.Equal(-9, t.Result)
            Using s = listener.AcceptSocket()
                s.ReceiveTimeout = 2000
                ' Receive returns 0 only once the caller has closed. A caller that stayed open and
                ' silent would make it throw after the 2000 ms timeout.
                Assert.Equal(0, s.Receive(New Byte(0) {}))
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub
End Class
