Imports System.Text
Imports Xunit

Public Class AccessRuleTests
    Inherits Standin

    ' A record of the given size that starts with its index, as the terminal files it.
    Private Shared Function Record(index As Integer, size As Integer) As Byte()
        Return Enumerable.Range(index, size).Select(Function(i) CByte(i Mod 256)).ToArray()
    End Function

    ''' <summary>
    ''' Builds a 16-byte name entry: the index byte, then the name padded with NUL characters to 15
    ''' bytes, so Named(1, "Sales") is 1, the five letters and ten zeros; PadRight never shortens,
    ''' so a longer name gives a longer entry.
    ''' </summary>
    Private Shared Function Named(index As Integer, name As String) As Byte()
        Return New Byte() {CByte(index)}.Concat(Encoding.ASCII.GetBytes(name.PadRight(15, ChrW(0)))).ToArray()
    End Function

    ''' <summary>
    ''' Each theory runs twice, once with an empty access key and once with TestKey, so every
    ''' exchange is checked with and without a key.
    ''' </summary>
    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsAccessGroups(key As String)
        Dim t = Start(key)
        ' The count must match the payload, here two 25-byte records; a lookup finds a record by
        ' its leading index byte, not by its position.
        Assert.True(t.AddGroup(2, Record(1, 25).Concat(Record(2, 25)).ToArray()))
        Assert.Equal(Record(1, 25), t.GetOneGroup(1))
        Assert.Equal(Record(2, 25), t.GetOneGroup(2))
        Assert.True(t.DeleteOneGroup(1))
        ' The returned bytes are ignored; only the status left in Result is checked.
        t.GetOneGroup(1)
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.True(t.DeleteAllGroup())
        t.GetOneGroup(2)
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsTimeZones(key As String)
        Dim t = Start(key)
        Assert.True(t.AddTimeZone(2, Record(1, 40).Concat(Record(2, 40)).ToArray()))
        Assert.Equal(Record(2, 40), t.GetOneTimeZone(2))
        Assert.True(t.DeleteOneTimeZone(2))
        ' A missing time zone still yields a 9-byte reply led by 255, and the failure shows only
        ' in Result.
        Assert.Equal(New Byte() {255, 0, 0, 0, 0, 0, 0, 0, 0}, t.GetOneTimeZone(2))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.Equal(Record(1, 40), t.GetOneTimeZone(1))
        Assert.True(t.DeleteAllTimeZone())
        t.GetOneTimeZone(1)
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsTimeSets(key As String)
        Dim t = Start(key)
        ' Time sets are 5 bytes each, so a count of 3 needs 15 bytes.
        Assert.True(t.AddTimeSet(3, Record(1, 5).Concat(Record(2, 5)).Concat(Record(3, 5)).ToArray()))
        Assert.True(t.DeleteOneTimeSet(3))
        ' Deleting the same index twice fails the second time with StatusNoRecord.
        Assert.False(t.DeleteOneTimeSet(3))
        Assert.Equal(CInt(Stubs.Terminal.StatusNoRecord), t.Result)
        Assert.True(t.DeleteAllTimeSet())
        Assert.False(t.DeleteOneTimeSet(1))
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsHolidays(key As String)
        Dim t = Start(key)
        ' Holidays are 23 bytes each, and their indexes 5 and 9 come from the first byte of each
        ' record.
        Assert.True(t.AddHoliday(2, Record(5, 23).Concat(Record(9, 23)).ToArray()))
        Assert.Equal(Record(5, 23).Concat(Record(9, 23)).ToArray(), t.GetAllHoliday())
        ' A second client with terminal number 2 on the same port gets Nothing back and
        ' StatusWrongTerminal.
        Dim other As New oTerminal("127.0.0.1", 2, Stand.Port, key)
        Assert.Null(other.GetAllHoliday())
        Assert.Equal(CInt(Stubs.Terminal.StatusWrongTerminal), other.Result)
        Assert.True(t.DeleteOneHoliday(5))
        Assert.Equal(Record(9, 23), t.GetAllHoliday())
        Assert.True(t.DeleteAllHoliday())
        ' Once every holiday is gone, the reply is an empty array rather than Nothing.
        Assert.Empty(t.GetAllHoliday())
    End Sub

    <Theory, InlineData(""), InlineData(TestKey)>
    Public Sub KeepsDepartmentsAndDesignations(key As String)
        Dim t = Start(key)
        Assert.True(t.AddDepartment(1, "Sales"))
        Assert.True(t.AddDepartment(2, "Stores"))
        ' Entries come back in the order they were added, 16 bytes each.
        Assert.Equal(Named(1, "Sales").Concat(Named(2, "Stores")).ToArray(), t.GetAllDepartment())
        Assert.True(t.DeleteOneDepartment(1))
        Assert.Equal(Named(2, "Stores"), t.GetAllDepartment())
        Assert.True(t.DeleteAllDepartment())
        Assert.Empty(t.GetAllDepartment())

        Assert.True(t.AddDesignation(3, "Manager"))
        Assert.True(t.AddDesignation(4, "Guard"))
        Assert.Equal(Named(3, "Manager").Concat(Named(4, "Guard")).ToArray(), t.GetAllDesignation())
        Assert.True(t.DeleteOneDesignation(4))
        Assert.Equal(Named(3, "Manager"), t.GetAllDesignation())
        Assert.True(t.DeleteAllDesignation())
        Assert.Empty(t.GetAllDesignation())
    End Sub

    <Fact>
    Public Sub RecordsMustMatchTheirCount()
        Dim t = Start()
        Assert.False(t.AddGroup(2, Record(1, 25)))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AddGroup(0, New Byte() {}))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AddTimeZone(1, Record(1, 39)))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AddTimeSet(0, Record(1, 5)))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AddHoliday(1, Record(1, 46)))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AddDepartment(1, "Sixteen-Letters!"))
        Assert.Equal(-9, t.Result)
        Assert.False(t.AddDesignation(-1, "Guard"))
        Assert.Equal(-9, t.Result)
    End Sub
End Class
