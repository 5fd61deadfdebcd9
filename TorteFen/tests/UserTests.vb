Imports System.Text
Imports Xunit

Public Class UserTests
    Inherits Standin

    ' Text of a read-back record: the bytes from start up to the first zero.
    Private Shared Function Field(record As Object, start As Integer, width As Integer) As String
        ' Take bounds the read to the field width and TakeWhile stops at the first zero, so the
        ' bytes 'A', 'n', 'n', 0 give "Ann".
        Return Encoding.ASCII.GetString(CType(record, Byte()).Skip(start).Take(width).TakeWhile(Function(b) b <> 0).ToArray())
    End Function

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub RegistersAndReadsBackUsers(key As String)
        Dim t = Start(key)
        ' As the reads below show, the arguments land at fixed offsets: the pair after True at
        ' bytes 4-5, times as hour and minute bytes, each True as 1, and each year as its last two
        ' digits.
        Assert.True(t.RegUserData("4000000000", New Integer() {1, 2, 3, 4}, True, 2, 3, "Ann", "Lee", 4, True, 5, "08:30", "17:45",
                                  "E-17", 2, True, #5/6/2030#, #7/8/2031#, "pw1", 1, 4))
        ' Only the named fields are set, and with no finger data the record read back is 86 bytes.
        Assert.True(t.RegUserData("12", Nothing, FirstName:="Bo", LastName:="Ek", Status:=False, WorkTimeStart:="09:00"))
        Dim ann = t.GetUserData("4000000000")
        Assert.Equal("Ann", Field(ann, 14, 15))
        Assert.Equal("Lee", Field(ann, 29, 15))
        Assert.Equal(New Byte() {2, 3}, CType(ann, Byte()).Skip(4).Take(2).ToArray())
        Assert.Equal(New Byte() {4, 1, 5, 8, 30, 17, 45}, CType(ann, Byte()).Skip(44).Take(7).ToArray())
        Assert.Equal("E-17", Field(ann, 51, 15))
        Assert.Equal(New Byte() {2, 1, 30, 5, 6, 31, 7, 8}, CType(ann, Byte()).Skip(68).Take(8).ToArray())
        Assert.Equal("pw1", Field(ann, 76, 10))
        ' The trailing section holds 1, then 4 as the two bytes 0 and 4, then the four template
        ' values; Bo's record, without finger data, stops before it at 86 bytes.
        Assert.Equal(New Byte() {1, 0, 4, 1, 2, 3, 4}, CType(ann, Byte()).Skip(86).ToArray())
        Dim bo = CType(t.GetUserData("12"), Byte())
        Assert.Equal(86, bo.Length)
        Assert.Equal("Ek", Field(bo, 29, 15))
        ' Status:=False shows as 0 at byte 45, where Ann's True gave 1, and 09:00 fills bytes
        ' 47-48.
        Assert.Equal(New Byte() {1, 0, 3, 9, 0}, bo.Skip(44).Take(5).ToArray())
    End Sub

    <Fact>
    Public Sub RegisterAndReadRefuseBadInput()
        Dim t = Start(TestKey)
        ' Card numbers must be at most ten digits and fit in 32 bits: 4294967296 is one past the
        ' largest, while 4000000000 is accepted above.
        Assert.False(t.RegUserData("12345678901", Nothing))
        Assert.Equal(-9, t.Result)
        Assert.False(t.RegUserData("4294967296", Nothing))
        Assert.Equal(-9, t.Result)
        Assert.False(t.RegUserData("x1", Nothing))
        Assert.Equal(-9, t.Result)
        Assert.False(t.RegUserData("1", Nothing, WorkTimeEnd:="1800"))
        Assert.Equal(-9, t.Result)
        ' Sixteen characters overflow the 15-byte name field.
        Assert.False(t.RegUserData("1", Nothing, LastName:="Sixteen-Letters!"))
        Assert.Equal(-9, t.Result)
        ' A refused read returns the single byte 255, not Nothing.
        Assert.Equal(New Byte() {255}, t.GetUserData("12345678901"))
        Assert.Equal(-9, t.Result)
        Assert.Equal(New Byte() {255}, t.GetUserData("4294967296"))
        Assert.Equal(-9, t.Result)

        Assert.Equal(New Byte() {255}, t.GetUserData("99"))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.True(t.RegUserData("99", Nothing, FirstName:="Ida"))
        ' With False in the third place, registering an existing card is refused and the first
        ' record stays, as the read below shows.
        Assert.False(t.RegUserData("99", Nothing, False, FirstName:="Jo"))
        Assert.Equal(CInt(Stubs.Terminal.StatusRefused), t.Result)
        Assert.Equal("Ida", Field(t.GetUserData("99"), 14, 15))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub ManagesEnrolledUsers(key As String)
        Dim t = Start(key)
        For Each card In {"7", "4000000000", "1"}
            Assert.True(t.RegUserData(card, Nothing))
        Next
        Assert.Equal(3, t.QueryCurrentRegUsers())
        Assert.Equal(3000, t.QueryMaxAllowRegUsers())
        ' The list comes back in ascending order, not in the order of registration.
        Assert.Equal(New Long() {1, 7, 4000000000L}, t.GetUserIDList())
        Assert.True(t.DeleteUser("4000000000"))
        Assert.False(t.DeleteUser("4000000000"))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.Equal(New Long() {1, 7}, t.GetUserIDList())
        Assert.True(t.DeleteAllUsers())
        Assert.Equal(0, t.QueryCurrentRegUsers())
        ' An empty list reads back as a single 0, not as an empty array.
        Assert.Equal(New Long() {0}, t.GetUserIDList())
    End Sub
End Class
