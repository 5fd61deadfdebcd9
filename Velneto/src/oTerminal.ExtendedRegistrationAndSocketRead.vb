' Registers a user record on a terminal over TCP and reads one back, each by building a framed
' byte packet by hand: the bytes 6 and 2, a four-byte total length, the terminal ID, a command
' byte, an optional six-byte access key, the payload, a checksum and a closing 3. xRegUserData
' opens and closes its own socket, while GetUserData uses a socket the caller has already
' connected and leaves it open. Both store the reply's status byte in __Result, or -5 on a
' SocketException. Both reject a malformed card ID before any network traffic.
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

#Region "Functions and Sub : User Data Enroll"

    ''' <summary>
    ''' Returns True only when the terminal's reply status is 0. FingerData holds NF templates of
    ''' TemplateSize elements each, placed one after another. Each element is written into one
    ''' packet byte.
    ''' </summary>
    Public Function xRegUserData( _
        ByVal CardID As String, Optional ByVal OverWrite As Boolean = True, Optional ByVal idxDesignation As Integer = 0, Optional ByVal idxDepartment As Integer = 0, _
        Optional ByVal FirstName As String = "", Optional ByVal LastName As String = "", Optional ByVal idxGroup As Integer = 1, Optional ByVal Status As Boolean = True, _
        Optional ByVal WorkMode As Integer = 3, Optional ByVal WorkTimeStart As String = "00:00", Optional ByVal WorkTimeEnd As String = "00:00", Optional ByVal EmployeeID As String = "", _
        Optional ByVal RegisterMode As Integer = 1, Optional ByVal CheckExpire As Boolean = False, Optional ByVal ExpireDateStart As String = "2001/01/01", Optional ByVal ExpireDateEnd As String = "2001/01/01", _
        Optional ByVal Password As String = "", Optional ByVal NF As Integer = 0, Optional ByVal TemplateSize As Integer = 352, Optional ByVal FingerData() As Integer = Nothing) As Boolean

        'Check CardID Number and return Result code when it's input parameter incorrect
        If CardID.Trim.Length > 10 Or FirstName.Trim.Length > 15 Or LastName.Trim.Length > 15 Or EmployeeID.Trim.Length > 15 Or idxGroup > 255 Or WorkMode > 6 Or RegisterMode > 4 Then
            ' Lengths are checked on trimmed text. The upper bounds keep each value inside its
            ' fixed packet slot, for example idxGroup within one byte.
            __Result = _ReturnCode._ERR_INPUT_ERROR : Return False
        ElseIf InStr(WorkTimeStart, ":") = 0 Or InStr(WorkTimeEnd, ":") = 0 Then
            ' Both work times must contain a colon, because the hour and minute are split on it
            ' when the packet is built.
            __Result = _ReturnCode._ERR_INPUT_ERROR : Return False
        Else
            Try
                ' The card ID must parse as a Long and fit in four unsigned bytes. Non-numeric
                ' text makes CLng throw, and that also counts as an input error.
                If CLng(CardID) > 4294967295L Then __Result = _ReturnCode._ERR_INPUT_ERROR : Return False
            Catch ex As Exception
                __Result = _ReturnCode._ERR_INPUT_ERROR : Return False
            End Try
        End If

        ' reData holds 513 bytes; only the status at index 7 is read afterwards.
        Dim reData(512) As Byte, sendData() As Byte
        Dim mySocket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim arPassword(9) As Byte : Dim Counter As Integer
        Dim arFirstName(14) As Byte, arLastName(14) As Byte, arEmployeeID(14) As Byte
        Dim encDefault As Encoding = Encoding.Default
        Dim ExDateStart As Date, ExDateEnd As Date

        ' Names are encoded with the system default code page. They are cut to 15 characters
        ' first, but multi-byte characters can give more than 15 bytes, and only the first 15
        ' bytes are copied into the packet.
        arFirstName = encDefault.GetEncoding(encDefault.HeaderName).GetBytes(Left(FirstName, 15).ToCharArray)
        arLastName = encDefault.GetEncoding(encDefault.HeaderName).GetBytes(Left(LastName, 15).ToCharArray)
        ' The employee ID and password are encoded as ASCII.
        arEmployeeID = encDefault.ASCII.GetBytes(Left(EmployeeID, 15).ToCharArray)
        arPassword = encDefault.ASCII.GetBytes(Left(Password, 10).ToCharArray)

        ' The Finally block closes the socket on every path, including the early Return False for
        ' a bad access key.
        Try
            'Connect By Socket
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            mySocket.ReceiveBufferSize = 512
            mySocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The packet holds 100 fixed bytes plus NF*TemplateSize template bytes. For
                ' example, NF=1 and TemplateSize=352 give 452 bytes: the length field says 452,
                ' the checksum is at 450 and the terminator is at 451.
                ReDim sendData(99 + (NF * TemplateSize))
                sendData(0) = 6 : sendData(1) = 2
                CalcIntToNByte(100 + (NF * TemplateSize), sendData, 2, 5)
                sendData(6) = TerminalID
                ' Command byte 171 selects user registration.
                sendData(7) = 171
                CalcIntToNByte(CLng(CardID), sendData, 8, 11)

                'Registed User Data 
                If OverWrite Then
                    ' 1 lets the terminal overwrite an existing record; 0 only asks it to check.
                    sendData(12) = 1
                Else
                    sendData(12) = 0 'for Check Only
                End If
                sendData(13) = idxDesignation : sendData(14) = idxDepartment
                'Set Reserved
                For Counter = 15 To 22 : sendData(Counter) = 0 : Next

                ' ReDim Preserve pads short names with zero bytes to 15, so the copy loop never
                ' reads past the array.
                If arFirstName.Length < 15 Then ReDim Preserve arFirstName(14)
                For Counter = 23 To 23 + 14 : sendData(Counter) = arFirstName(Counter - 23) : Next
                If arLastName.Length < 15 Then ReDim Preserve arLastName(14)
                For Counter = 38 To 38 + 14 : sendData(Counter) = arLastName(Counter - 38) : Next
                sendData(53) = idxGroup : If Status = True Then sendData(54) = 1 Else sendData(54) = 0
                ' Example: "08:30" has its colon at position 3. Left(…,2) gives "08", stored as 8,
                ' and Right(…,5-3) gives "30", stored as 30.
                sendData(55) = WorkMode : sendData(56) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1)) : sendData(57) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
                sendData(58) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1)) : sendData(59) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))
                If arEmployeeID.Length < 15 Then ReDim Preserve arEmployeeID(14)
                For Counter = 60 To 60 + 14 : sendData(Counter) = arEmployeeID(Counter - 60) : Next
                sendData(75) = 0 : sendData(76) = 0
                sendData(77) = RegisterMode
                ' Without an expiry check, both dates are set to today, with the year as an offset
                ' from 2000 (2024 is stored as 24).
                If CheckExpire = False Then
                    sendData(78) = 0
                    sendData(79) = Now.Year - 2000 : sendData(80) = Now.Month : sendData(81) = Now.Day
                    sendData(82) = Now.Year - 2000 : sendData(83) = Now.Month : sendData(84) = Now.Day
                Else
                    sendData(78) = 1
                    ' Expiry dates are parsed with CDate, so the text must be a date the current
                    ' culture accepts. Years from 2000 on are stored as an offset from 2000.
                    ExDateStart = CDate(ExpireDateStart) : If ExDateStart.Year >= 2000 Then sendData(79) = ExDateStart.Year - 2000 Else sendData(79) = ExDateStart.Year
                    sendData(80) = ExDateStart.Month : sendData(81) = ExDateStart.Day

                    ExDateEnd = CDate(ExpireDateEnd) : If ExDateEnd.Year >= 2000 Then sendData(82) = ExDateEnd.Year - 2000 Else sendData(82) = ExDateEnd.Year
                    sendData(83) = ExDateEnd.Month : sendData(84) = ExDateEnd.Day
                End If
                If arPassword.Length < 10 Then ReDim Preserve arPassword(9)
                For Counter = 85 To 85 + 9 : sendData(Counter) = arPassword(Counter - 85) : Next

                'Finger count, Template size
                sendData(95) = NF : CalcIntToNByte(TemplateSize, sendData, 96, 97)

                ' The checksum byte follows the last template byte and is followed by 3. CheckSum
                ' runs only after every other field is filled, while its own slot is still zero.
                Select Case NF
                    Case 0  'No template data
                        sendData(98) = CheckSum(sendData, UBound(sendData)) : sendData(99) = 3
                    Case 1  '1 finger template data
                        ' A short FingerData is padded with zeros to one full template, so the
                        ' copy always fills TemplateSize bytes.
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For Counter = 98 To 98 + TemplateSize - 1 : sendData(Counter) = FingerData(Counter - 98) : Next
                        sendData(98 + TemplateSize) = CheckSum(sendData, UBound(sendData)) : sendData(99 + TemplateSize) = 3
                    Case 2  '2 finger template data
                        ' Two templates are sent back to back and padded to 2*TemplateSize.
                        If FingerData.Length < (TemplateSize * 2) Then ReDim Preserve FingerData((TemplateSize * 2) - 1)
                        For Counter = 98 To 98 + (TemplateSize * 2) - 1 : sendData(Counter) = FingerData(Counter - 98) : Next
                        sendData(98 + (TemplateSize * 2)) = CheckSum(sendData, UBound(sendData)) : sendData(99 + (TemplateSize * 2)) = 3
                End Select

                ' ReceiveReply fills reData from the same connection. Closing here and again in
                ' Finally is harmless.
                mySocket.Send(sendData) : ReceiveReply(mySocket, reData) : mySocket.Close()
            Else
                ' The key must be 17 characters after trimming. This check comes after the
                ' connection is open; Finally still closes it.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR : Return False
                End If

                ' The six key bytes make the packet six bytes longer and move every later field
                ' six places right compared with the keyless layout. For example, the card ID
                ' moves from 8–11 to 14–17.
                ReDim sendData(99 + (NF * TemplateSize) + 6)
                sendData(0) = 6 : sendData(1) = 2
                CalcIntToNByte(100 + (NF * TemplateSize) + 6, sendData, 2, 5)
                sendData(6) = TerminalID
                sendData(7) = 171
                ' The key bytes come from two-hex-digit groups at character positions 1, 4, 7, 10,
                ' 13 and 16, and the characters between groups are skipped. For example, a group
                ' "0A" becomes 10.
                sendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                sendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                sendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                sendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                sendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                sendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                CalcIntToNByte(CLng(CardID), sendData, 14, 17)

                'Registed User Data 
                If OverWrite Then
                    sendData(18) = 1
                Else
                    sendData(18) = 0 'for Check Only
                End If
                sendData(19) = idxDesignation : sendData(20) = idxDepartment
                'Set Reserved
                For Counter = 21 To 28 : sendData(Counter) = 0 : Next

                If arFirstName.Length < 15 Then ReDim Preserve arFirstName(14)
                For Counter = 29 To 29 + 14 : sendData(Counter) = arFirstName(Counter - 29) : Next
                If arLastName.Length < 15 Then ReDim Preserve arLastName(14)
                For Counter = 44 To 44 + 14 : sendData(Counter) = arLastName(Counter - 44) : Next
                sendData(59) = idxGroup : If Status = True Then sendData(60) = 1 Else sendData(60) = 0
                sendData(61) = WorkMode : sendData(62) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1)) : sendData(63) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
                sendData(64) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1)) : sendData(65) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))
                If arEmployeeID.Length < 15 Then ReDim Preserve arEmployeeID(14)
                For Counter = 66 To 66 + 14 : sendData(Counter) = arEmployeeID(Counter - 66) : Next
                sendData(81) = 0 : sendData(82) = 0

                sendData(83) = RegisterMode
                If CheckExpire = False Then
                    sendData(84) = 0
                    sendData(85) = Now.Year - 2000 : sendData(86) = Now.Month : sendData(87) = Now.Day
                    sendData(88) = Now.Year - 2000 : sendData(89) = Now.Month : sendData(90) = Now.Day
                Else
                    sendData(84) = 1
                    ExDateStart = CDate(ExpireDateStart) : If ExDateStart.Year >= 2000 Then sendData(85) = ExDateStart.Year - 2000 Else sendData(85) = ExDateStart.Year
                    sendData(86) = ExDateStart.Month : sendData(87) = ExDateStart.Day

                    ExDateEnd = CDate(ExpireDateEnd) : If ExDateEnd.Year >= 2000 Then sendData(88) = ExDateEnd.Year - 2000 Else sendData(88) = ExDateEnd.Year
                    sendData(89) = ExDateEnd.Month : sendData(90) = ExDateEnd.Day

                End If
                If arPassword.Length < 10 Then ReDim Preserve arPassword(9)
                For Counter = 91 To 91 + 9 : sendData(Counter) = arPassword(Counter - 91) : Next

                'Finger count, Template size
                sendData(101) = NF : CalcIntToNByte(TemplateSize, sendData, 102, 103)

                Select Case NF
                    Case 0  'No template data
                        sendData(104) = CheckSum(sendData, UBound(sendData)) : sendData(105) = 3
                    Case 1  '1 finger template data
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For Counter = 104 To 104 + TemplateSize - 1 : sendData(Counter) = FingerData(Counter - 104) : Next
                        sendData(104 + TemplateSize) = CheckSum(sendData, UBound(sendData)) : sendData(105 + TemplateSize) = 3
                    Case 2  '2 finger template data
                        If FingerData.Length < (TemplateSize * 2) Then ReDim Preserve FingerData((TemplateSize * 2) - 1)
                        For Counter = 104 To 104 + (TemplateSize * 2) - 1 : sendData(Counter) = FingerData(Counter - 104) : Next
                        sendData(104 + (TemplateSize * 2)) = CheckSum(sendData, UBound(sendData)) : sendData(105 + (TemplateSize * 2)) = 3

                End Select

                mySocket.Send(sendData) : ReceiveReply(mySocket, reData) : mySocket.Close()
            End If

            ' Any nonzero status byte from the terminal is kept in __Result as the failure code.
            __Result = reData(7)

            'Fail message
            If reData(7) = 0 Then Return True Else Return False
        Catch SocketEx As SocketException
            ' -5 marks a socket failure. Other exceptions, such as a CDate or hex conversion
            ' error, are not caught here and propagate after Finally closes the socket.
            __Result = -5
            'Error message
            Return False
        Finally
            mySocket.Close()
        End Try
    End Function


#End Region

#Region "Functions and Sub : Get User Data "

    ''' <summary>
    ''' Sends command 219 for one card ID and returns the user-record bytes from the reply, or
    ''' Nothing on failure with the reason in __Result.
    ''' </summary>
    Public Function GetUserData(ByVal CardID As String, ByVal mySocket As System.Net.Sockets.Socket) As Array
        Dim rcUserData As Byte(), sendData() As Byte
        Dim reData(1024) As Byte
        Dim Counter As Integer

        ' rcUserData is never assigned on these paths, so the caller receives Nothing.
        If CardID.Trim.Length > 10 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return rcUserData
        Else
            Try
                If CLng(CardID) > 4294967295L Then __Result = _ReturnCode._ERR_INPUT_ERROR : Return rcUserData
            Catch ex As Exception
                __Result = _ReturnCode._ERR_INPUT_ERROR : Return rcUserData
            End Try
        End If

        Try
            If __AccessKey = "" Then
                ' The keyless request is 14 bytes: header, length 14, terminal ID, command, four
                ' card-ID bytes, checksum and terminator.
                ReDim sendData(13)
                sendData(0) = 6 : sendData(1) = 2
                CalcIntToNByte(14, sendData, 2, 5)
                sendData(6) = TerminalID
                sendData(7) = 219
                CalcIntToNByte(CLng(CardID), sendData, 8, 11)
                sendData(12) = CheckSum(sendData, UBound(sendData))
                sendData(13) = 3

                ' The caller owns the socket, so it stays open after the reply is read.
                mySocket.Send(sendData) : ReceiveReply(mySocket, reData)
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR : Return rcUserData
                End If

                ' With a key the request grows to 20 bytes, and the card ID moves to bytes 14–17.
                ReDim sendData(19) 'byte
                sendData(0) = 6 : sendData(1) = 2
                CalcIntToNByte(20, sendData, 2, 5)
                sendData(6) = TerminalID
                sendData(7) = 219
                sendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                sendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                sendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                sendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                sendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                sendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                CalcIntToNByte(CLng(CardID), sendData, 14, 17)
                sendData(18) = CheckSum(sendData, UBound(sendData))
                sendData(19) = 3

                mySocket.Send(sendData) : ReceiveReply(mySocket, reData)
            End If

            ' Status 0 at reply index 7 means the record was returned.
            __Result = reData(7)

            'Success message : Data retrieval 
            'fail message
            If reData(7) = 0 Then
                Dim TmpTempSize As Integer

                ' The template size is the big-endian pair at reply bytes 96–97. Each byte becomes
                ' two hex digits and the pair is parsed together: 0x01,0x60 gives "0160", which is
                ' 352.
                TmpTempSize = HexToDec(Hex(reData(96)).Trim.PadLeft(2, "0") & Hex(reData(97)).Trim.PadLeft(2, "0"))

                ' If the finger count at byte 95 is nonzero, the declared templates must fit in
                ' the 1025-byte reply buffer. Otherwise the result is -9. CLng keeps the product
                ' from overflowing Integer. For example, 2 × 352 gives 88+704+9=801, which fits.
                If reData(95) <> 0 AndAlso (TmpTempSize < 0 OrElse 88 + (CLng(TmpTempSize) * reData(95)) + 9 > UBound(reData)) Then
                    __Result = -9 : Return rcUserData
                End If

                ' With no templates, 86 bytes are returned. With NF templates, 89+TemplateSize*NF
                ' bytes are returned (441 for one 352-byte template).
                If reData(95) = 0 Then
                    ReDim rcUserData(85)
                Else
                    ReDim rcUserData(88 + (TmpTempSize * reData(95)))
                End If
                ' The returned array starts at reply byte 9, so index 0 of rcUserData is reply
                ' byte 9.
                For Counter = 0 To rcUserData.Length - 1 : rcUserData(Counter) = reData(Counter + 9) : Next
                Return rcUserData
            Else
                Return rcUserData
            End If
        Catch SocketEx As SocketException
            ' Socket errors set -5 and also show a message box before Nothing is returned. Only
            ' SocketException is caught here.
            __Result = -5
            'Error message
            MsgBox("--" & SocketEx.Message)
            Return rcUserData
        End Try
    End Function

#End Region

End Class
