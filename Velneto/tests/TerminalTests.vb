Imports Xunit

Public Class TerminalTests
    Inherits Standin

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub FindsAndIdentifiesTheTerminal(key As String)
        Dim t = Start(key, udp:=True)
        Assert.True(t.isAlive())
        Assert.Equal(New String() {"Terminal", "Stand-in", "Access-control terminal stand-in", "1.0.0.0", "26.12.15.0",
                                   "26.12.15.0", "00 1A 2B 3C 4D 5F ", "127.0.0.1", "1", "3"}, t.TerminalInfo(1000))
        Assert.True(t.__isAlive())
        ' The sixth field differs between the two reads. The probe reply carries the modified and
        ' register dates, while the TCP reply carries the register date and firmware version. Only
        ' the TCP reply adds the user limit 3000 and the user count 0.
        Dim info = CType(t.TerminalInfo_TCP(), String())
        Assert.Equal(New String() {"Terminal", "Stand-in", "Access-control terminal stand-in", "1.0.0.0", "26.12.15.0",
                                   "1.0.0.0", "00 1A 2B 3C 4D 5F ", "127.0.0.1", "1", "3", "3000", "0"}, info)
    End Sub

    <Fact>
    Public Sub KeyAndTerminalIDMustMatch()
        Start(TestKey)
        Dim wrongKey As New oTerminal("127.0.0.1", 1, Stand.Port, "01-23-45-67-89-AC")
        Assert.False(wrongKey.__isAlive())
        Assert.Equal(CInt(Stubs.Terminal.StatusWrongKey), wrongKey.Result)
        Dim shortKey As New oTerminal("127.0.0.1", 1, Stand.Port, "01-23-45")
        Assert.False(shortKey.__isAlive())
        Assert.Equal(-9, shortKey.Result)
        Assert.Equal(-9, CType(shortKey.TerminalInfo_TCP(), Integer())(0))
        Dim otherTerminal As New oTerminal("127.0.0.1", 2, Stand.Port, TestKey)
        Assert.False(otherTerminal.__isAlive())
        Assert.Equal(CInt(Stubs.Terminal.StatusWrongTerminal), otherTerminal.Result)
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub SetsAndReadsTheClock(key As String)
        Dim t = Start(key)
        Assert.True(t.SetDateToTerminal(#7/4/2031#))
        Assert.Equal("2031-07-04", t.QueryDateOfTheTerminal())
        Assert.True(t.SetTimeToTerminal("08:30:15"))
        Assert.StartsWith("08:30:1", t.QueryTimeOfTheTerminal())
        Assert.Equal("2031-07-04", t.QueryDateOfTheTerminal())
    End Sub

    <Fact>
    Public Sub TimeMustBeEightCharactersAndAClockTime()
        Dim t = Start()
        Assert.False(t.SetTimeToTerminal("8:30:15"))
        Assert.Equal(-10, t.Result)
        Assert.False(t.SetTimeToTerminal("25:30:15"))
        Assert.Equal(CInt(Stubs.Terminal.StatusBadRequest), t.Result)
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub AdministersTheTerminal(key As String)
        Dim t = Start(key)
        Assert.Equal("00 1A 2B 3C 4D 5E", t.GetSerialNumber())
        Assert.True(t.ChangeTerminalID(7))
        Assert.False(t.SaveConfiguration())
        Assert.Equal(CInt(Stubs.Terminal.StatusWrongTerminal), t.Result)
        t.TerminalID = 7
        Assert.True(t.SaveConfiguration())
        Assert.True(t.TerminalReboot())
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub WritesTheCardSectorKey(key As String)
        Dim t = Start(key)
        Assert.True(t.SetMifareKey("ZenmeDex", 1, New Byte() {&HA0, &HA1, &HA2, &HA3, &HA4, &HA5}, 4))
        Assert.Equal(New Byte() {&HA0, &HA1, &HA2, &HA3, &HA4, &HA5, 1, 4}, Stand.MifareKey)
    End Sub
End Class
