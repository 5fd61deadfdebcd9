' Starts the terminal stand-in from the command line, as in
'   mono Terminal.exe --port 5001 --id 1 --key 01-23-45-67-89-AB --log records.txt
' and keeps it running until the process is stopped.
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim terminal As New Terminal
        For i = 0 To args.Length - 2 Step 2
            Dim value = args(i + 1)
            Select Case args(i)
                Case "--address" : terminal.Address = value
                Case "--port" : terminal.Port = CInt(value)
                Case "--udp" : terminal.Udp = value <> "off"
                Case "--id" : terminal.TerminalID = CInt(value)
                Case "--key" : terminal.AccessKey = value
                Case "--serial" : terminal.SerialNumber = value
                Case "--mac" : terminal.Mac = value
                Case "--name" : terminal.Name = value
                Case "--model" : terminal.Model = value
                Case "--description" : terminal.Description = value
                Case "--version" : terminal.Version = value
                Case "--modified" : terminal.ModifiedDate = value
                Case "--registered" : terminal.RegisterDate = value
                Case "--firmware" : terminal.FirmwareVersion = value
                Case "--max-users" : terminal.MaxUsers = CInt(value)
                Case "--max-logs" : terminal.MaxLogs = CInt(value)
                Case "--log" : terminal.LogFile = value
                Case Else
                    Console.Error.WriteLine("unknown setting " & args(i))
                    Return 2
            End Select
        Next
        terminal.Start()
        Console.WriteLine("terminal {0} on {1}, TCP port {2}{3}, key ""{4}""", terminal.TerminalID, terminal.Address,
                          terminal.Port, If(terminal.Udp, ", UDP port 5050", ""), terminal.AccessKey)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
