Imports Xunit

Public Class LogTests
    Inherits Standin

    Private Shared ReadOnly Lines As String() = {"0102030405060708090A0B0C0D0E0F10", "11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F 20",
                                                 "2122232425262728292A2B2C2D2E2F30"}

    Private Shared Function Records(ParamArray which As Integer()) As Byte()
        Return which.SelectMany(Function(i) Stubs.Terminal.HexBytes(Lines(i))).ToArray()
    End Function

    ' The RetAll calls hand back the reply frame as received: records from byte 8.
    Private Shared Function RecordsIn(frame As Array) As Byte()
        Return CType(frame, Byte()).Skip(8).Take(frame.Length - 11).ToArray()
    End Function

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub ReadsAcknowledgesCountsAndDeletesRecords(key As String)
        Dim t = Start(key, logLines:=Lines)
        Assert.Equal(3L, t.QueryNumberOfLog())
        Assert.Equal(50000L, t.QueryMaxLogCapacity())
        Assert.Equal(Records(0, 1, 2), RecordsIn(t.RetAllLog_B()))
        Assert.Equal(Records(0), t.RetOneLog(False))
        Assert.Equal(Records(0), t.RetOldestLog())
        Assert.Equal(Records(0), t.RetOldestNoACKLogB())
        Assert.Equal(Records(1, 2), RecordsIn(t.RetAllNoACKLogB()))
        Assert.Equal(Records(1), t.RetOldestLog())
        Assert.Equal(Records(0), t.RetOneLog(True))
        Assert.Equal(2L, t.QueryNumberOfLog())
        Assert.True(t.DeleteOneLog(1))
        Assert.Equal(Records(1), RecordsIn(CType(t.RetAllLog()(0), Byte())))
        Assert.True(t.DeleteAllLog())
        Assert.Equal(0L, t.QueryNumberOfLog())
    End Sub

    <Fact>
    Public Sub ReadsAllRecordsWhenTheReplyPauses()
        Dim t = Start(logLines:=Lines)
        t.Port = Relay(12, 500)
        Assert.Equal(Records(0, 1, 2), RecordsIn(t.RetAllLog_B()))
    End Sub

    <Fact>
    Public Sub EmptyLogAndBadKeyGiveNoRecord()
        Dim t = Start(TestKey)
        Assert.Equal(New Byte() {255, 0, 0, 0, 0, 0, 0, 0, 0}, t.RetOneLog(False))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.Equal(New Byte() {255}, t.RetOldestLog())
        Assert.Equal(New Byte() {255}, t.RetOldestNoACKLogB())
        Assert.False(t.DeleteOneLog(0))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        t.AccessKey = "01-23-45"
        Assert.Equal(New Byte() {255, 0, 0, 0, 0, 0, 0, 0, 0}, t.RetOneLog(True))
        Assert.Equal(-9, t.Result)
        Assert.Equal(-1L, t.QueryNumberOfLog())
        Assert.Equal(New Byte() {0}, t.RetAllLog_B())
    End Sub
End Class
