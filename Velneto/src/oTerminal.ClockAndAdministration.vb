' Sends administrative commands to a networked terminal over TCP: set date, query time, set time,
' change terminal ID and reboot. Each of the five public functions opens its own socket to
' IPAddress and Port, builds one byte frame, sends it, reads the reply into a local buffer through
' ReceiveReply and closes the socket, so calls share no connection and may run in any order.
' Frames take one of two layouts depending on whether __AccessKey is empty; the keyed layout
' inserts six key bytes right after the command byte. The status byte at reply index 7 goes into
' __Result, zero meaning success, and socket failures set __Result to -5.
Imports System.Net
Imports System.Net.Sockets

Partial Public Class oTerminal

#Region " Function "


    ''' <summary>
    ''' 設定打卡機日期.
    ''' </summary>
    Public Function SetDateToTerminal(ByVal dDay As Date) As Boolean

        ' Reply buffer; only index 7, the status byte, is read from it in this method.
        Dim readBuffer(512) As Byte '讀取資料緩衝區.
        ' A new IPv4 TCP socket is made on every call; the Finally block closes it on every exit
        ' path, including the early return for a bad key length.
        Dim socketClient As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' Socket.ReceiveTimeout is in milliseconds, so this bounds how long a read may wait on
            ' a terminal that does not answer.
            socketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            socketClient.ReceiveBufferSize = 512

            '綁定遠端機器.
            socketClient.Connect(IPAddress, Port)

            '設定不含密碼指令Buffer.
            If __AccessKey = "" Then

                ' Unkeyed date frame of 14 bytes: 0 and 1 start bytes, 2 to 5 length, 6 terminal,
                ' 7 command 17, 8 to 11 year, month, day and weekday, 12 checksum, 13 end byte.
                ' The 14 passed to CalcIntToNByte equals this total size, and the year byte is the
                ' last two digits of the year, so the century is not sent; DayOfWeek runs from 0
                ' for Sunday to 6 for Saturday.
                Dim SetDateCommands(13) As Byte '連線指令-不含密碼.
                'O6=Start Byte(06)
                SetDateCommands(0) = CByte("06")

                'O2=Start Byte(02)
                SetDateCommands(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(14, SetDateCommands, 2, 5)

                'O5=Terminal 機號
                SetDateCommands(6) = TerminalID

                'O6=命令列(O8)
                SetDateCommands(7) = CByte(17)

                'O7=設定年份.
                SetDateCommands(8) = Microsoft.VisualBasic.Right(dDay.Year.ToString, 2)

                'O8=設定月份.
                SetDateCommands(9) = dDay.Month

                'O9=設定日期.
                SetDateCommands(10) = dDay.Day

                'O10=設定星期.
                SetDateCommands(11) = dDay.DayOfWeek

                'O11=CheckSum Byte
                SetDateCommands(12) = CheckSum(SetDateCommands, UBound(SetDateCommands))

                'O12=結尾Byte(03)
                SetDateCommands(13) = CByte("03")

                '傳送資料.
                socketClient.Send(SetDateCommands)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            Else

                '含密碼指令Buffer.
                Dim SetDateCommandsPW(19) As Byte '連線指令-含密碼.

                '判斷密碼Key是否正確.
                If __AccessKey.Trim.Length <> 17 Then
                    '錯誤通知Key長度不夠.
                    SetDateToTerminal = False
                    ' The key must be 17 characters after trimming, which fits six two-digit hex
                    ' pairs with one skipped character between pairs: (2 + 1) × 5 + 2 = 17. Any
                    ' other length is rejected here, after the socket has already connected, and
                    ' the Finally block still closes it.
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                'O6=Start Byte(06)
                SetDateCommandsPW(0) = CByte("06")

                'O2=Start Byte(02)
                SetDateCommandsPW(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(20, SetDateCommandsPW, 2, 5)

                'O5=Terminal 機號
                SetDateCommandsPW(6) = TerminalID

                'O6=命令列(O8)
                SetDateCommandsPW(7) = CByte(17)

                'O7 + O8 + O9 + O10 + O11 + O12=存取密碼(Byte)
                SetDateCommandsPW(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                ' Key bytes come from characters 1-2, 4-5, 7-8, 10-11, 13-14 and 16-17 read as
                ' hex, so a pair such as "A5" becomes 165; two hex digits never exceed 255, so
                ' each fits its Byte slot, while a non-hex pair makes Convert.ToInt32 throw a
                ' FormatException that the Catch below does not handle.
                SetDateCommandsPW(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                SetDateCommandsPW(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                SetDateCommandsPW(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                SetDateCommandsPW(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                SetDateCommandsPW(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)

                'O13=設定年份.
                SetDateCommandsPW(14) = Microsoft.VisualBasic.Right(dDay.Year.ToString, 2)

                'O14=設定月份.
                SetDateCommandsPW(15) = dDay.Month

                'O15=設定日期.
                SetDateCommandsPW(16) = dDay.Day

                'O16=設定星期.
                SetDateCommandsPW(17) = dDay.DayOfWeek

                'O11=CheckSum Byte
                SetDateCommandsPW(18) = CheckSum(SetDateCommandsPW, UBound(SetDateCommandsPW))

                'O22=結尾Byte(03)
                SetDateCommandsPW(19) = CByte("03")

                '傳送資料.
                socketClient.Send(SetDateCommandsPW)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            End If

            ' Index 7 is read whichever frame was sent, and the raw status is kept in __Result so
            ' callers can see the terminal's exact code; only zero counts as success.
            __Result = readBuffer(7)

            If readBuffer(7) = 0 Then
                SetDateToTerminal = True
            Else
                SetDateToTerminal = False
            End If

            ' Exit Function returns the value already assigned to the function name, and the
            ' Finally block still runs before control leaves.
            Exit Function

        Catch ex As SocketException

            ' -5 marks a socket-level failure such as a refused connection or a receive error;
            ' other exception types, like a failed key conversion, are not caught and reach the
            ' caller after Finally closes the socket.
            __Result = -5
            SetDateToTerminal = False
            Exit Function

        Finally
            ' Close also runs inside each branch after the reply; calling it again here covers the
            ' paths that return early or throw.
            socketClient.Close()

        End Try

    End Function

    ''' <summary>
    ''' 查詢打卡機目前時間
    ''' </summary>
    Public Function QueryTimeOfTheTerminal() As String

        ' Reply buffer; when the status at index 7 is zero, bytes 8, 9 and 10 are read as hour,
        ' minute and second.
        Dim readBuffer(512) As Byte '讀取資料緩衝區.
        Dim socketClient As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            socketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            socketClient.ReceiveBufferSize = 512

            '綁定遠端機器.
            socketClient.Connect(IPAddress, Port)

            '設定不含密碼指令Buffer.
            If __AccessKey = "" Then

                ' Unkeyed query frame of 10 bytes with command 18 and no payload, so the checksum
                ' sits at 8 and the end byte at 9; the keyed form puts the six key bytes at 8 to
                ' 13 and grows to 16 bytes.
                Dim QueryTimeCommands(9) As Byte '連線指令-不含密碼.
                'O6=Start Byte(06)
                QueryTimeCommands(0) = CByte("06")

                'O2=Start Byte(02)
                QueryTimeCommands(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(10, QueryTimeCommands, 2, 5)

                'O5=Terminal 機號
                QueryTimeCommands(6) = TerminalID

                'O6=命令列(O8)
                QueryTimeCommands(7) = CByte("18")

                'O7=CheckSum Byte
                QueryTimeCommands(8) = CheckSum(QueryTimeCommands, UBound(QueryTimeCommands))

                'O8=結尾Byte(03)
                QueryTimeCommands(9) = CByte("03")

                '傳送資料.
                socketClient.Send(QueryTimeCommands)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            Else

                Dim QueryTimeCommandsPW(15) As Byte '連線指令-含密碼.

                '判斷密碼Key是否正確.
                If __AccessKey.Trim.Length <> 17 Then
                    '錯誤通知Key長度不夠.
                    QueryTimeOfTheTerminal = "-9"
                    ' A bad key length returns "-9" rather than "-1", so callers can tell an input
                    ' error from a device or network failure by the returned string alone.
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return "-9"
                End If

                'O6=Start Byte(06)
                QueryTimeCommandsPW(0) = CByte("06")

                'O2=Start Byte(02)
                QueryTimeCommandsPW(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(16, QueryTimeCommandsPW, 2, 5)

                'O5=Terminal 機號
                QueryTimeCommandsPW(6) = TerminalID

                'O6=命令列(O8)
                QueryTimeCommandsPW(7) = CByte("18")

                'O7 + O8 + O9 + O10 + O11 + O12=存取密碼(Byte)
                QueryTimeCommandsPW(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                ' Same key layout as in the date command, filling indices 8 to 13 ahead of the
                ' checksum.
                QueryTimeCommandsPW(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                QueryTimeCommandsPW(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                QueryTimeCommandsPW(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                QueryTimeCommandsPW(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                QueryTimeCommandsPW(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)

                'O13=CheckSum Byte
                QueryTimeCommandsPW(14) = CheckSum(QueryTimeCommandsPW, UBound(QueryTimeCommandsPW))

                'O14=結尾Byte(03)
                QueryTimeCommandsPW(15) = CByte("03")

                '傳送資料.
                socketClient.Send(QueryTimeCommandsPW)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            End If

            __Result = readBuffer(7)

            ' Each field is padded to two digits, so reply bytes 9, 5 and 7 give "09:05:07".
            If readBuffer(7) = 0 Then
                '傳回值:時:分:秒.
                QueryTimeOfTheTerminal = readBuffer(8).ToString.PadLeft(2, "0") & ":" & _
                                         readBuffer(9).ToString.PadLeft(2, "0") & ":" & _
                                         readBuffer(10).ToString.PadLeft(2, "0")
            Else
                ' A nonzero status returns "-1", and the terminal's own code stays available in
                ' __Result.
                QueryTimeOfTheTerminal = "-1"
            End If

            Exit Function

        Catch ex As SocketException

            ' A socket failure also returns "-1", so only __Result, -5 here, separates it from an
            ' error reported by the terminal.
            __Result = -5
            '傳回-1表示執行失敗.
            QueryTimeOfTheTerminal = "-1"
            Exit Function

        Finally
            socketClient.Close()

        End Try

    End Function

    ''' <summary>
    ''' 設定打卡機時間.
    ''' </summary>
    Public Function SetTimeToTerminal(ByVal setTime As String) As Boolean

        Dim readBuffer(512) As Byte '讀取資料緩衝區.
        Dim socketClient As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try

            '驗證傳入時間格式..
            If setTime.Trim.Length <> 8 Then
                '傳回-10表示格式不正確.
                SetTimeToTerminal = False
                ' The only format check is a trimmed length of 8, done before connecting, so a
                ' rejected time never opens a connection and sets __Result to -10; a null setTime
                ' throws from Trim instead, and that exception is not caught.
                __Result = -10
                Exit Function
            End If

            socketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            socketClient.ReceiveBufferSize = 512

            '綁定遠端機器.
            socketClient.Connect(IPAddress, Port)

            '設定不含密碼指令Buffer.
            If __AccessKey = "" Then

                ' Unkeyed time frame of 13 bytes: command 19 at index 7, hour, minute and second
                ' at 8 to 10, checksum at 11, end byte at 12.
                Dim SetTimeCommands(12) As Byte '連線指令-不含密碼.
                'O6=Start Byte(06)
                SetTimeCommands(0) = CByte("06")

                'O2=Start Byte(02)
                SetTimeCommands(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(13, SetTimeCommands, 2, 5)

                'O5=Terminal 機號
                SetTimeCommands(6) = TerminalID

                'O6=命令列(O8)
                SetTimeCommands(7) = CByte("19")

                '設定時分秒.
                SetTimeCommands(8) = CByte(Microsoft.VisualBasic.Left(setTime, 2))     '時
                ' Characters 1-2, 4-5 and 7-8 are parsed, so "08:30:15" sends 8, 30 and 15, and
                ' characters 3 and 6 may be any separator; a non-numeric pair makes CByte throw,
                ' and any parsed value from 0 to 255 is sent as it is.
                SetTimeCommands(9) = CByte(Microsoft.VisualBasic.Mid(setTime, 4, 2))   '分
                SetTimeCommands(10) = CByte(Microsoft.VisualBasic.Right(setTime, 2))   '秒

                'O11=CheckSum Byte
                SetTimeCommands(11) = CheckSum(SetTimeCommands, UBound(SetTimeCommands))

                'O12=結尾Byte(03)
                SetTimeCommands(12) = CByte("03")

                '傳送資料.
                socketClient.Send(SetTimeCommands)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            Else

                ' Keyed time frame of 19 bytes: the key at 8 to 13 shifts the time to 14 to 16,
                ' the checksum to 17 and the end byte to 18, and the length passed below grows by
                ' six, from 13 to 19.
                Dim SetTimeCommandsPW(18) As Byte '連包含密碼.

                '判斷密碼Key是否正確.
                If __AccessKey.Trim.Length <> 17 Then
                    '錯誤通知Key長度不夠.
                    SetTimeToTerminal = False
                    ' Same 17-character key rule as the other commands, and __Result is set before
                    ' Finally closes the connected socket.
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                'O6=Start Byte(06)
                SetTimeCommandsPW(0) = CByte("06")

                'O2=Start Byte(02)
                SetTimeCommandsPW(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(19, SetTimeCommandsPW, 2, 5)

                'O5=Terminal 機號
                SetTimeCommandsPW(6) = TerminalID

                'O6=命令列(O8)
                SetTimeCommandsPW(7) = CByte("19")

                'O7 + O8 + O9 + O10 + O11 + O12=存取密碼(Byte)
                SetTimeCommandsPW(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                SetTimeCommandsPW(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                SetTimeCommandsPW(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                SetTimeCommandsPW(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                SetTimeCommandsPW(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                SetTimeCommandsPW(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)

                '設定時分秒.
                SetTimeCommandsPW(14) = CByte(Microsoft.VisualBasic.Left(setTime, 2))     '時
                ' Same character positions as in the unkeyed branch, written six slots later.
                SetTimeCommandsPW(15) = CByte(Microsoft.VisualBasic.Mid(setTime, 4, 2))   '分
                SetTimeCommandsPW(16) = CByte(Microsoft.VisualBasic.Right(setTime, 2))   '秒

                'O11=CheckSum Byte
                SetTimeCommandsPW(17) = CheckSum(SetTimeCommandsPW, UBound(SetTimeCommandsPW))

                'O12=結尾Byte(03)
                SetTimeCommandsPW(18) = CByte("03")

                '傳送資料.
                socketClient.Send(SetTimeCommandsPW)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            End If

            ' Both branches share this status handling, since the reply is read at index 7
            ' whichever frame was sent.
            __Result = readBuffer(7)

            If readBuffer(7) = 0 Then
                SetTimeToTerminal = True
            Else
                SetTimeToTerminal = False
            End If

            Exit Function

        Catch ex As SocketException

            ' -5 separates a socket failure from the -10 format error and the input-error code set
            ' earlier.
            __Result = -5
            SetTimeToTerminal = False
            Exit Function

        Finally
            socketClient.Close()

        End Try

    End Function

    ''' <summary>
    ''' 變更Terminal ID
    ''' </summary>
    Public Function ChangeTerminalID(ByVal NewTerminalID As Integer) As Boolean

        Dim readBuffer(512) As Byte '讀取資料緩衝區.
        Dim socketClient As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            socketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            socketClient.ReceiveBufferSize = 512

            '綁定遠端機器.
            socketClient.Connect(IPAddress, Port)


            '設定不含密碼指令Buffer.
            If __AccessKey = "" Then

                ' Unkeyed frame of 11 bytes, addressed to the current TerminalID at index 6, with
                ' command 39 and the new ID at index 8. CByte throws an OverflowException for an
                ' ID outside 0 to 255, and because that is not a SocketException it reaches the
                ' caller.
                Dim SetTerminalID(10) As Byte '連線指令-不含密碼.

                'O6=Start Byte(06)
                SetTerminalID(0) = CByte("06")

                'O2=Start Byte(02)
                SetTerminalID(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(11, SetTerminalID, 2, 5)

                'O5=Terminal 機號
                SetTerminalID(6) = TerminalID

                'O6=命令列(O8)
                SetTerminalID(7) = CByte("39")

                'O7=設定的Terminal ID
                SetTerminalID(8) = CByte(NewTerminalID)

                'O11=CheckSum Byte
                SetTerminalID(9) = CheckSum(SetTerminalID, UBound(SetTerminalID))

                'O12=結尾Byte(03)
                SetTerminalID(10) = CByte("03")

                '傳送資料.
                socketClient.Send(SetTerminalID)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            Else

                ' Keyed frame of 17 bytes; the key takes indices 8 to 13, so the new ID moves to
                ' index 14 and the checksum and end byte follow at 15 and 16.
                Dim SetTerminalIDPW(16) As Byte '連含密碼.

                '判斷密碼Key是否正確.
                If __AccessKey.Trim.Length <> 17 Then
                    '錯誤通知Key長度不夠.
                    ChangeTerminalID = False
                    ' A bad key length fails before any bytes are sent, so the terminal keeps its
                    ' current ID.
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                'O6=Start Byte(06)
                SetTerminalIDPW(0) = CByte("06")

                'O2=Start Byte(02)
                SetTerminalIDPW(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(17, SetTerminalIDPW, 2, 5)

                'O5=Terminal 機號
                SetTerminalIDPW(6) = TerminalID

                'O6=命令列(O8)
                SetTerminalIDPW(7) = CByte("39")

                'O7 + O8 + O9 + O10 + O11 + O12=存取密碼(Byte)
                SetTerminalIDPW(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                SetTerminalIDPW(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                SetTerminalIDPW(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                SetTerminalIDPW(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                SetTerminalIDPW(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                SetTerminalIDPW(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)

                'O7=設定的Terminal ID
                SetTerminalIDPW(14) = CByte(NewTerminalID)

                'O11=CheckSum Byte
                SetTerminalIDPW(15) = CheckSum(SetTerminalIDPW, UBound(SetTerminalIDPW))

                'O12=結尾Byte(03)
                SetTerminalIDPW(16) = CByte("03")

                '傳送資料.
                socketClient.Send(SetTerminalIDPW)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            End If

            ' Success here does not update TerminalID on this object, so later commands keep
            ' addressing the old ID unless the caller changes that value.
            __Result = readBuffer(7)

            If readBuffer(7) = 0 Then
                ChangeTerminalID = True
            Else
                ChangeTerminalID = False
            End If

            Exit Function

        Catch ex As SocketException

            ' -5 here means the ID change was not confirmed; whether the terminal applied it
            ' cannot be told from this return value.
            __Result = -5
            ChangeTerminalID = False
            Exit Function

        Finally
            socketClient.Close()

        End Try

    End Function

    ''' <summary>
    ''' 打卡機重開機.
    ''' </summary>
    Public Function TerminalReboot() As Boolean

        Dim readBuffer(512) As Byte '讀取資料緩衝區.
        Dim socketClient As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            socketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            socketClient.ReceiveBufferSize = 512

            '綁定遠端機器.
            socketClient.Connect(IPAddress, Port)

            '設定不含密碼指令Buffer.
            If __AccessKey = "" Then

                ' Reboot carries no payload: 10 bytes unkeyed with command 40, checksum at 8 and
                ' end byte at 9, or 16 bytes when the six key bytes are inserted.
                Dim SetReboot(9) As Byte '連線指令-不含密碼.

                'O6=Start Byte(06)
                SetReboot(0) = CByte("06")

                'O2=Start Byte(02)
                SetReboot(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(10, SetReboot, 2, 5)

                'O5=Terminal 機號
                SetReboot(6) = TerminalID

                'O6=命令列(O8)
                SetReboot(7) = CByte("40")

                'O11=CheckSum Byte
                SetReboot(8) = CheckSum(SetReboot, UBound(SetReboot))

                'O12=結尾Byte(03)
                SetReboot(9) = CByte("03")

                '傳送資料.
                socketClient.Send(SetReboot)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            Else

                Dim SetRebootPW(15) As Byte '連含密碼.

                '判斷密碼Key是否正確.
                If __AccessKey.Trim.Length <> 17 Then
                    '錯誤通知Key長度不夠.
                    TerminalReboot = False
                    ' Same key-length rule as the other commands; nothing is sent, so no reboot is
                    ' requested.
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                'O6=Start Byte(06)
                SetRebootPW(0) = CByte("06")

                'O2=Start Byte(02)
                SetRebootPW(1) = CByte("02")

                'O3 + O4=Data Length(Integer型態)
                CalcIntToNByte(16, SetRebootPW, 2, 5)

                'O5=Terminal 機號
                SetRebootPW(6) = TerminalID

                'O6=命令列(O8)
                SetRebootPW(7) = CByte("40")

                'O7 + O8 + O9 + O10 + O11 + O12=存取密碼(Byte)
                SetRebootPW(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                SetRebootPW(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                SetRebootPW(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                SetRebootPW(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                SetRebootPW(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                SetRebootPW(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)

                'O11=CheckSum Byte
                SetRebootPW(14) = CheckSum(SetRebootPW, UBound(SetRebootPW))

                'O12=結尾Byte(03)
                SetRebootPW(15) = CByte("03")

                '傳送資料.
                socketClient.Send(SetRebootPW)

                '取得回傳資料.
                ReceiveReply(socketClient, readBuffer)

                '關閉網路聯機.
                socketClient.Close()

            End If

            ' True reflects only the status byte of the reply to the reboot command; nothing here
            ' checks that the terminal comes back afterward.
            __Result = readBuffer(7)

            If readBuffer(7) = 0 Then
                TerminalReboot = True
            Else
                TerminalReboot = False
            End If

            Exit Function

        Catch ex As SocketException

            ' Same -5 socket-failure code as the other commands, with False returned to the
            ' caller.
            __Result = -5
            TerminalReboot = False
            Exit Function

        Finally
            ' The terminal is expected to restart, so this object keeps no connection open; the
            ' next command opens a new socket.
            socketClient.Close()

        End Try

    End Function

#End Region

End Class
