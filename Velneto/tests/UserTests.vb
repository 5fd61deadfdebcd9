Imports System.Net.Sockets
Imports System.Text
Imports Xunit

Public Class UserTests
    Inherits Standin

    ' Text of a read-back record: the bytes from start up to the first zero.
    Private Shared Function Field(record As Array, start As Integer, width As Integer, Optional encoding As Encoding = Nothing) As String
        ' Only the bytes within width count, so a full field with no zero still ends at its width.
        ' record must be a Byte array, and ASCII is used when no encoding is given.
        Dim bytes = CType(record, Byte()).Skip(start).Take(width).TakeWhile(Function(b) b <> 0).ToArray()
        Return If(encoding, Encoding.ASCII).GetString(bytes)
    End Function

    Private Function Connected() As Socket
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        s.Connect("127.0.0.1", Stand.Port)
        Return s
    End Function

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub RegistersUsersInEveryForm(key As String)
        Dim t = Start(key)
        Assert.True(t.RegUserData("4000000000", True, 2, 3, "Ann", "Lee", 4, True, 5, "08:30", "17:45", "E-17", 2, True,
                                  #5/6/2030#, #7/8/2031#, "pw1", 1, 4, New Integer() {1, 2, 3, 4}))
        Assert.True(t.RegUserData(Connected(), "12", True, 0, 0, "Bo", "Ek", WorkTimeStart:="09:00", WorkTimeEnd:="18:15"))
        Assert.True(t.xRegUserData("13", FirstName:="Cy", EmployeeID:="E-13", CheckExpire:=True, ExpireDateStart:="2030/01/02", ExpireDateEnd:="2030/12/31"))
        Assert.True(t.RegUserData_RU("14", FirstName:="Alexandra-Marguerite-Longname", LastName:="Of-Thirty-Characters-At-Most"))
        Assert.True(t.RegUserData_RU(Connected(), "15", FirstName:="Dee", Password:="secret"))
        Assert.True(t.RegUserData_Lang("16", FirstName:="Eva", Lang:=0))
        Assert.True(t.RegUserData_Lang("17", FirstName:="陳大文", EmployeeID:="台北", Lang:=1))
        Assert.True(t.RegUserData_Lang("18", FirstName:="张伟", Lang:=2))
        Assert.Equal(8L, t.QueryCurrentRegUsers())

        Dim ann = t.GetUserData("4000000000")
        Assert.Equal("Ann", Field(ann, 14, 15))
        Assert.Equal("Lee", Field(ann, 29, 15))
        Assert.Equal(New Byte() {2, 3}, CType(ann, Byte()).Skip(4).Take(2).ToArray())
        ' Bytes 44 to 50 follow the arguments in order: 4, True as 1, 5, then 08:30 and 17:45 as
        ' hour and minute bytes.
        Assert.Equal(New Byte() {4, 1, 5, 8, 30, 17, 45}, CType(ann, Byte()).Skip(44).Take(7).ToArray())
        Assert.Equal("E-17", Field(ann, 51, 15))
        ' Bytes 68 to 75 are 2, True as 1, then each date as year minus 2000, month and day.
        Assert.Equal(New Byte() {2, 1, 30, 5, 6, 31, 7, 8}, CType(ann, Byte()).Skip(68).Take(8).ToArray())
        Assert.Equal("pw1", Field(ann, 76, 10))
        Assert.Equal(New Byte() {1, 0, 4, 1, 2, 3, 4}, CType(ann, Byte()).Skip(86).ToArray())
        Assert.Equal(New Byte() {9, 0, 18, 15}, CType(t.GetUserData("12"), Byte()).Skip(47).Take(4).ToArray())
        Dim cy = t.GetUserData("13")
        Assert.Equal("E-13", Field(cy, 51, 15))
        ' From byte 69: CheckExpire as 1, then the slash-written dates as year minus 2000, month
        ' and day, the same layout the Date overload gives.
        Assert.Equal(New Byte() {1, 30, 1, 2, 30, 12, 31}, CType(cy, Byte()).Skip(69).Take(7).ToArray())
        ' _RU records hold 30-byte names at 14 and 44. The 29- and 28-character names here come
        ' back whole, which the 15-byte fields of the other forms could not hold.
        Assert.Equal("Alexandra-Marguerite-Longname", Field(t.GetUserData_RU("14"), 14, 30))
        Assert.Equal("Of-Thirty-Characters-At-Most", Field(t.GetUserData_RU("14"), 44, 30))
        Assert.Equal("secret", Field(t.GetUserData_RU("15"), 106, 10))
        Assert.Equal("Eva", Field(t.GetUserData("16"), 14, 15))
        Dim big5 = Encoding.GetEncoding("big5")
        Assert.Equal("陳大文", Field(t.GetUserData("17"), 14, 15, big5))
        Assert.Equal("台北", Field(t.GetUserData("17"), 51, 15, big5))
        Assert.Equal("张伟", Field(t.GetUserData("18"), 14, 15, Encoding.GetEncoding("gb2312")))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub ReadsUsersBackOnItsOwnConnectionAndTheCallers(key As String)
        Dim t = Start(key)
        Assert.True(t.RegUserData("21", FirstName:="Fay", NF:=2, TemplateSize:=3, FingerData:=New Integer() {7, 8, 9, 10, 11, 12}))
        Assert.True(t.RegUserData_RU("22", FirstName:="Gus", LastName:="Hall", NF:=1, TemplateSize:=2, FingerData:=New Integer() {5, 6}))
        Dim s = Connected()
        ' A read on the call's own connection and one on socket s must give identical bytes.
        For Each fay In {t.GetUserData("21"), t.GetUserData("21", s)}
            Assert.Equal("Fay", Field(fay, 14, 15))
            Assert.Equal(New Byte() {2, 0, 3, 7, 8, 9, 10, 11, 12}, CType(fay, Byte()).Skip(86).ToArray())
        Next
        For Each gus In {t.GetUserData_RU("22"), t.GetUserData_RU("22", s)}
            Assert.Equal("Gus", Field(gus, 14, 30))
            Assert.Equal("Hall", Field(gus, 44, 30))
            ' _RU templates start at 116, 30 bytes later than the 86 of the short form, matching
            ' the wider name fields.
            Assert.Equal(New Byte() {1, 0, 2, 5, 6}, CType(gus, Byte()).Skip(116).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub RegisterAndReadRefuseBadInput()
        Dim t = Start()
        Assert.False(t.RegUserData("12345678901"))
        Assert.Equal(-9, t.Result)
        Assert.False(t.RegUserData_RU("12a"))
        Assert.Equal(-9, t.Result)
        Assert.False(t.RegUserData_Lang("4294967296"))
        ' 4294967296 is 2^32, one past the largest four-byte card. It gets -8, while eleven digits
        ' or a letter get -9.
        Assert.Equal(-8, t.Result)
        Assert.False(t.RegUserData("4294967296"))
        Assert.Equal(-8, t.Result)
        Assert.False(t.xRegUserData("1", WorkTimeStart:="0830"))
        Assert.Equal(-9, t.Result)
        ' Sixteen characters, one more than the 15-byte name field holds.
        Assert.False(t.RegUserData_Lang("1", FirstName:="Sixteen-Letters!"))
        Assert.Equal(-9, t.Result)
        Assert.Null(t.GetUserData("12345678901"))
        Assert.Equal(-9, t.Result)

        Assert.Null(t.GetUserData("99"))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.True(t.RegUserData("99", FirstName:="Ida"))
        Assert.False(t.RegUserData("99", False, FirstName:="Jo"))
        Assert.Equal(CInt(Stubs.Terminal.StatusRefused), t.Result)
        Assert.True(t.RegUserData("99", True, FirstName:="Jo"))
        Assert.Equal("Jo", Field(t.GetUserData("99"), 14, 15))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub ManagesEnrolledUsers(key As String)
        Dim t = Start(key)
        For Each card In {"7", "4000000000", "1"}
            Assert.True(t.RegUserData(card))
        Next
        Assert.Equal(3L, t.QueryCurrentRegUsers())
        Assert.Equal(3000L, t.QueryMaxAllowRegUsers())
        Assert.Equal(New Long() {1, 7, 4000000000L}, t.GetUserIDList())
        Assert.True(t.QueryUserRegStatus("4000000000"))
        Assert.True(t.DeleteUser("4000000000"))
        Assert.False(t.QueryUserRegStatus("4000000000"))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.False(t.DeleteUser("4000000000"))
        Assert.Equal(2L, t.QueryCurrentRegUsers())
        Assert.True(t.DeleteAllUsers())
        Assert.Equal(0L, t.QueryCurrentRegUsers())
        Assert.Null(t.GetUserIDList())
        Assert.Equal(0, t.Result)
    End Sub
End Class
