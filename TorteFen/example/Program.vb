' Drives a terminal through TorteFen.oTerminal: probe and identity, clock, two users read back,
' the user list and the event log. Arguments: address, TCP port, terminal ID[, access key].
Imports System.Text
Imports TorteFen

Module Program
    Function Main(args As String()) As Integer
        ' Fewer than three arguments prints the usage line and exits with code 2 before any
        ' connection is made.
        If args.Length < 3 Then
            Console.WriteLine("usage: TorteFen.Example.exe address port terminalID [accessKey]")
            Return 2
        End If
        ' args(2) is passed ahead of args(1), so the constructor receives the terminal ID before
        ' the port. A missing access key becomes "", which the methods treat as the short frame
        ' with no key bytes.
        Dim t As New oTerminal(args(0), CInt(args(2)), CInt(args(1)), If(args.Length > 3, args(3), ""))

        Console.WriteLine("isAlive: {0}", t.isAlive())
        Dim info = t.TerminalInfo(300)
        Console.WriteLine("TerminalInfo: {0}", If(info Is Nothing, "no reply", String.Join(" | ", CType(info, String()))))

        Dim now = Date.Now
        Console.WriteLine("SetDateToTerminal {0:yyyy-MM-dd}: {1}", now, t.SetDateToTerminal(now))
        ' The text must trim to 8 characters as "HH:mm:ss", or SetTimeToTerminal sets Result to
        ' -10 without connecting.
        Console.WriteLine("SetTimeToTerminal {0:HH:mm:ss}: {1}", now, t.SetTimeToTerminal(now.ToString("HH:mm:ss")))
        Console.WriteLine("terminal clock: {0} {1}", t.QueryDateOfTheTerminal(), t.QueryTimeOfTheTerminal())

        Console.WriteLine("RegUserData 1001 Ann Lee, E-1001, 08:30-17:45: {0}",
                          t.RegUserData("1001", Nothing, True, 0, 0, "Ann", "Lee", 1, True, 4, "08:30", "17:45", "E-1001"))
        Console.WriteLine("RegUserData 1002 Bo Ek, one 4-byte template: {0}",
                          t.RegUserData("1002", New Integer() {1, 2, 3, 4}, FirstName:="Bo", LastName:="Ek", NF:=1, TemplateSize:=4))
        For Each card In {"1001", "1002"}
            Dim user = CType(t.GetUserData(card), Byte())
            ' A one-byte reply is treated as failure, so only the Result code is printed.
            If user.Length = 1 Then
                Console.WriteLine("GetUserData {0}: Result {1}", card, t.Result)
            Else
                Console.WriteLine("GetUserData {0}: {1} {2}, employee {3}, work {4:00}:{5:00}-{6:00}:{7:00}", card, Text(user, 14, 15),
                                  Text(user, 29, 15), Text(user, 51, 15), user(47), user(48), user(49), user(50))
            End If
        Next
        Console.WriteLine("QueryCurrentRegUsers: {0}", t.QueryCurrentRegUsers())
        Dim cards = t.GetUserIDList()
        Console.WriteLine("GetUserIDList: {0}", If(cards Is Nothing, "none", String.Join(", ", CType(cards, Long()))))

        Console.WriteLine("QueryNumberOfLog: {0}", t.QueryNumberOfLog())
        ' False selects command &H31, which reads the oldest record without deleting it. Failure
        ' returns the 9-byte array starting with &HFF, so a length of 16 marks a real record.
        Dim record = CType(t.RetOneLog(False), Byte())
        Console.WriteLine("RetOneLog: {0}", If(record.Length = 16, BitConverter.ToString(record), "no record"))
        Return 0
    End Function

    ''' <summary>
    ''' Decodes a fixed-width ASCII field and drops its zero padding, so "Ann" followed by 12 zero
    ''' bytes prints as "Ann".
    ''' </summary>
    Private Function Text(bytes As Byte(), start As Integer, width As Integer) As String
        Return Encoding.ASCII.GetString(bytes, start, width).TrimEnd(ChrW(0))
    End Function
End Module
