Imports System.Text
Imports Xunit

Public Class SettingsTests
    Inherits Standin

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub DefinesAndDeletesFunctionKeys(key As String)
        Dim t = Start(key)
        Assert.True(t.SetFunctionKeyDEF("F2", "3", Encoding.ASCII.GetBytes("Lunch")))
        Assert.True(t.SetFunctionKeyDEF("F1", "None", Encoding.ASCII.GetBytes("In")))
        Assert.True(t.DeleteFunctionKey("F2", "3"))
        Assert.False(t.DeleteFunctionKey("F2", "3"))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.True(t.DeleteFunctionKey("F1", "None"))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsTheTerminalSecurity(key As String)
        Dim t = Start(key)
        For Each password In {"1234", "abcdef"}
            Assert.True(t.ChangeTerminalPassword(password))
            Assert.Equal(password, t.GetTerminalPassword())
        Next
        For Each level In {2, 5}
            Assert.True(t.AdjustSecurityLevel(level))
            Assert.Equal(level, t.CheckSecurityLevel())
        Next
        Dim finger = New Integer() {9, 8, 7}
        Assert.True(t.DuplicateFPEnrolled(False))
        Assert.True(t.RegUserData("1", NF:=1, TemplateSize:=3, FingerData:=finger))
        Assert.False(t.RegUserData("2", NF:=1, TemplateSize:=3, FingerData:=finger))
        Assert.Equal(CInt(Stubs.Terminal.StatusRefused), t.Result)
        Assert.True(t.DuplicateFPEnrolled(True))
        Assert.True(t.RegUserData("2", NF:=1, TemplateSize:=3, FingerData:=finger))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub SetsAndReadsSystemParameters(key As String)
        Dim t = Start(key)
        Dim name = Encoding.ASCII.GetBytes("Front door".PadRight(15, ChrW(0)))
        Assert.True(t.SetSystemParameter(0, name))
        Assert.Equal(name, t.GetSystemParameter(0))
        Assert.True(t.SetSystemParameter(14, New Byte() {0, 0, 1, 44}))
        Assert.Equal(New Byte() {0, 0, 1, 44}, t.GetSystemParameter(14))
        ' Parameter 5 is 64 bytes wide in Velneto and 4 in TorteFen.
#If TORTEFEN Then
        Dim block = New Byte() {1, 2, 3, 4}
#Else
        Dim block = Enumerable.Range(1, 64).Select(Function(i) CByte(i)).ToArray()
#End If
        Assert.True(t.SetSystemParameter(5, block))
        Assert.Equal(block, t.GetSystemParameter(5))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsWebLogOnAndAdministrators(key As String)
        Dim t = Start(key)
        Assert.True(t.SetWEBLogOnPassword(0, "admin", "secret"))
        Assert.True(t.SetWEBLogOnPassword(1, "guest", "pw"))
        Assert.Equal("admin,secret", t.GetWEBLogOnPassword(0))
        Assert.Equal("guest,pw", t.GetWEBLogOnPassword(1))
        ' Velneto gives the IDs as ten-digit strings, TorteFen as their four bytes each.
        Assert.True(t.SetAdministratorID(2, New Integer() {5, 70000}))
#If TORTEFEN Then
        Assert.Equal(New Byte() {0, 0, 0, 5, 0, 1, 17, 112}, t.GetAdministratorID())
#Else
        Assert.Equal(New String() {"0000000005", "0000070000"}, t.GetAdministratorID())
#End If
        Assert.True(t.SetAdministratorID(3, New Integer() {300, 1, 2147483647}))
#If TORTEFEN Then
        Assert.Equal(New Byte() {0, 0, 1, 44, 0, 0, 0, 1, 127, 255, 255, 255}, t.GetAdministratorID())
#Else
        Assert.Equal(New String() {"0000000300", "0000000001", "2147483647"}, t.GetAdministratorID())
#End If
    End Sub

    <Fact>
    Public Sub SettingsRefuseBadInput()
        Dim t = Start()
        Assert.False(t.SetFunctionKeyDEF("F5", "1", New Byte() {1}))
        Assert.Equal(-9, t.Result)
        Assert.False(t.DeleteFunctionKey("F1", "10"))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AdjustSecurityLevel(6))
        Assert.Equal(-9, t.Result)
        Assert.False(t.SetSystemParameter(26, New Byte() {1}))
        Assert.Equal(-9, t.Result)
        Assert.Equal(New Integer() {-1}, t.GetSystemParameter(-1))
        Assert.Equal(-9, t.Result)
        Assert.Equal(New Integer() {-1}, t.GetSystemParameter(3))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.False(t.SetWEBLogOnPassword(2, "admin", "secret"))
        Assert.Equal(-9, t.Result)
        Assert.False(t.SetWEBLogOnPassword(0, New String("a"c, 48), "secret"))
        Assert.Equal(-9, t.Result)
        Assert.Equal("-1", t.GetWEBLogOnPassword(2))
        Assert.False(t.SetAdministratorID(6, New Integer() {1, 2, 3, 4, 5, 6}))
        Assert.Equal(-9, t.Result)
        Assert.False(t.SetAdministratorID(2, New Integer() {1}))
        Assert.Equal(-9, t.Result)
    End Sub
End Class
