Imports Xunit

Public Class LogTests
    Inherits Standin

    ''' <summary>
    ''' Each line holds 32 hex digits, or 16 bytes; the middle line has spaces but decodes to the
    ''' same layout.
    ''' </summary>
    Private Shared ReadOnly Lines As String() = {"0102030405060708090A0B0C0D0E0F10", "11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F 20",
                                                 "2122232425262728292A2B2C2D2E2F30"}

    Private Shared Function Record(i As Integer) As Byte()
        Return Stubs.Terminal.HexBytes(Lines(i))
    End Function

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub ReadsAcknowledgesCountsAndDeletesRecords(key As String)
        ' The stub's log starts out holding these three records in order.
        Dim t = Start(key, logLines:=Lines)
        Assert.Equal(3, t.QueryNumberOfLog())
        Assert.Equal(50000, t.QueryMaxLogCapacity())
        Assert.Equal(Record(0), t.RetOneLog(False))
        ' No record has been acknowledged yet, so both acknowledging reads return the oldest
        ' record.
        Assert.Equal(Record(0), t.RetOldestNoACKLog())
        Assert.Equal(Record(0), t.RetOldestNoACKLogB())
        ' The acknowledgement goes on the connection that the call closes at once.
        Threading.Thread.Sleep(100)
        ' After the pause, record 0 counts as acknowledged, so the oldest unacknowledged record is
        ' record 1.
        Assert.Equal(Record(1), t.RetOldestNoACKLog())
        ' Reading with True returns record 0 and removes it, so the count drops from 3 to 2.
        Assert.Equal(Record(0), t.RetOneLog(True))
        Assert.Equal(2, t.QueryNumberOfLog())
        ' Position 0 now holds record 1, so deleting it leaves record 2 at the front.
        Assert.True(t.DeleteOneLog(0))
        Assert.Equal(Record(2), t.RetOneLog(False))
        Assert.True(t.DeleteAllLog())
        Assert.Equal(0, t.QueryNumberOfLog())
    End Sub

    <Fact>
    Public Sub EmptyLogAndBadKeyGiveNoRecord()
        Dim t = Start()
        ' An empty log gives a 9-byte reply led by 255, while the acknowledging reads give the
        ' single byte 255.
        Assert.Equal(New Byte() {255, 0, 0, 0, 0, 0, 0, 0, 0}, t.RetOneLog(False))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.Equal(New Byte() {255}, t.RetOldestNoACKLog())
        Assert.Equal(New Byte() {255}, t.RetOldestNoACKLogB())
        Assert.False(t.DeleteOneLog(0))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        ' With the wrong key, reads fail with Result -9 and the count query returns -1.
        t.AccessKey = "01-23-45"
        Assert.Equal(New Byte() {255, 0, 0, 0, 0, 0, 0, 0, 0}, t.RetOneLog(True))
        Assert.Equal(-9, t.Result)
        Assert.Equal(-1, t.QueryNumberOfLog())
    End Sub
End Class
