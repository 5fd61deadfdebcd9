' Registers or overwrites one user record on a terminal over TCP. RegUserData checks its text and
' number arguments, encodes them into a byte frame at fixed offsets, adds zero, one or two
' fingerprint templates, then a checksum and an end byte, sends the frame and reads a reply. The
' result is left in __Result: the reply's status byte after a completed exchange, otherwise -8, -5
' or _ReturnCode._ERR_INPUT_ERROR. The Boolean return is True only when that status is zero. When
' __AccessKey is set, the frame carries six extra key bytes after the header, and every later
' field moves six places on.
Option Strict Off
Option Explicit On
Imports System.Net.Sockets
Imports System.Text
Partial Public Class oTerminal

    ''' <summary>
    ''' NF gives the number of templates carried and TemplateSize the bytes per template, so the
    ''' frame is 100 + NF * TemplateSize bytes, or 6 more with an access key; with NF = 2 and the
    ''' default 352 that is 804 bytes. FingerData is read for NF * TemplateSize values, each
    ''' converted to a byte. A shorter array is padded with zeros first.
    ''' </summary>
    Public Function RegUserData(ByVal CardID As String, _
                                Optional ByVal OverWrite As Boolean = True, _
                                Optional ByVal idxDesignation As Integer = 0, _
                                Optional ByVal idxDepartment As Integer = 0, _
                                Optional ByVal FirstName As String = "", _
                                Optional ByVal LastName As String = "", _
                                Optional ByVal idxGroup As Integer = 1, _
                                Optional ByVal Status As Boolean = True, _
                                Optional ByVal WorkMode As Integer = 4, _
                                Optional ByVal WorkTimeStart As String = "00:00", _
                                Optional ByVal WorkTimeEnd As String = "00:00", _
                                Optional ByVal EmployeeID As String = "", _
                                Optional ByVal RegisterMode As Integer = 4, _
                                Optional ByVal CheckExpire As Boolean = False, _
                                Optional ByVal ExpireDateStart As Date = Nothing, _
                                Optional ByVal ExpireDateEnd As Date = Nothing, _
                                Optional ByVal Password As String = "", _
                                Optional ByVal NF As Integer = 0, _
                                Optional ByVal TemplateSize As Integer = 352, _
                                Optional ByVal FingerData As Integer() = Nothing) As Boolean

        'NF : 0=Nofinger , 1=R1, 2=R1+R2

        If CardID.Trim.Length > 10 Or _
            FirstName.Trim.Length > 15 Or _
            LastName.Trim.Length > 15 Or _
            EmployeeID.Trim.Length > 15 Or idxGroup > 255 Or WorkMode > 7 Or RegisterMode > 4 Then
            ' Or evaluates every operand, so all these checks run even after one fails. Any single
            ' failure rejects the call before the socket is touched.
            RegUserData = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        If InStr(WorkTimeStart, ":") = 0 Or _
            InStr(WorkTimeEnd, ":") = 0 Then
            ' Each time must contain a colon because the encoder below splits on it into an hour
            ' byte and a minute byte.
            RegUserData = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        Try
            ' CLng throws for text that is not numeric, which lands in the Catch below. Values
            ' above 4294967295 cannot fit the four card bytes and return -8 instead.
            If CLng(CardID) > 4294967295 Then
                RegUserData = False
                __Result = -8
                Exit Function
            End If
        Catch ex As Exception
            RegUserData = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End Try

        ' r receives the terminal's reply; only r(7), the status byte, is read afterwards.
        Dim r(512) As Byte  'Byte Receive Data
        Dim Sk As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim passb(9) As Byte
        Dim bFirstName(14) As Byte, bLastName(14) As Byte, st As Encoding, bEmployeeID(14) As Byte
        Dim i As Integer
        st = Encoding.Default

        ' Names use the system default code page, so a character may take more than one byte. Only
        ' the first 15 bytes are ever copied into the frame, and shorter results are zero-padded
        ' before copying.
        bFirstName = Text.Encoding.GetEncoding(st.HeaderName).GetBytes(Left(FirstName, 15).ToCharArray)
        bLastName = Text.Encoding.GetEncoding(st.HeaderName).GetBytes(Left(LastName, 15).ToCharArray)
        ' Employee ID and password are ASCII, cut to 15 and 10 characters.
        bEmployeeID = System.Text.Encoding.ASCII.GetBytes(Left(EmployeeID, 15).ToCharArray)
        passb = System.Text.Encoding.ASCII.GetBytes(Left(Password, 10).ToCharArray)
        Try
            ' The timeout bounds the wait inside ReceiveReply. A failure to connect raises
            ' SocketException, which is handled at the end.
            Sk.ReceiveTimeout = __INT_ReceiveTimeOut
            Sk.ReceiveBufferSize = 512
            Sk.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' SendData(99 + NF * TemplateSize) gives 100 + NF * TemplateSize bytes, the same
                ' count written as the length field at bytes 2 to 5; NF = 0 gives exactly 100.
                Dim SendData(99 + (NF * TemplateSize)) As Byte
                SendData(0) = CByte(6)
                SendData(1) = CByte(2)
                CalcIntToNByte(CUInt(100 + (NF * TemplateSize)), SendData, 2, 5)
                SendData(6) = CByte(TerminalID)
                SendData(7) = CByte(171)
                ' The card number occupies bytes 8 to 11, which is why it was capped at 4294967295
                ' above.
                CalcIntToNByte(CLng(CardID), SendData, 8, 11)

                If OverWrite Then
                    SendData(12) = CByte(1)
                Else
                    SendData(12) = CByte(0)
                End If
                SendData(13) = CByte(idxDesignation)
                SendData(14) = CByte(idxDepartment)
                For i = 15 To 22 'Register Time
                    SendData(i) = 0
                Next
                ' ReDim Preserve pads a short byte array with zeros, so the 15-byte copy loop
                ' never reads past its end.
                If bFirstName.Length < 15 Then
                    ReDim Preserve bFirstName(14)
                End If
                For i = 23 To 37 'FirstName
                    SendData(i) = bFirstName(i - 23)
                Next
                If bLastName.Length < 15 Then
                    ReDim Preserve bLastName(14)
                End If
                For i = 38 To 52 'LastName
                    SendData(i) = bLastName(i - 38)
                Next
                SendData(53) = CByte(idxGroup) 'Group
                If Status Then
                    SendData(54) = CByte(1) 'Status
                Else
                    SendData(54) = 0
                End If

                SendData(55) = CByte(WorkMode) 'MODE
                ' For "08:30", InStr finds the colon at 3, Left takes "08" giving 8, and Right
                ' takes 5 - 3 = 2 characters, "30", giving 30. The Integer is narrowed to a byte
                ' implicitly under Option Strict Off.
                SendData(56) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1)) 'WorkTime Start
                SendData(57) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":"))) 'WorkTime Start
                SendData(58) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1)) 'WorkTime End
                SendData(59) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":"))) 'WorkTime End

                If bEmployeeID.Length < 15 Then
                    ReDim Preserve bEmployeeID(14)
                End If
                For i = 60 To 74 'EmployeeID
                    SendData(i) = bEmployeeID(i - 60)
                Next
                SendData(75) = 0 'Workday
                SendData(76) = 0 'WorkHour
                SendData(77) = CByte(RegisterMode) 'RgisterMode
                ' Without expiry checking, today's date is still written into both the start and
                ' end slots as year - 2000, month and day; only byte 78 = 0 marks this case.
                If Not CheckExpire Then
                    SendData(78) = 0 'Not check Expire
                    SendData(79) = CByte(Now.Year - 2000)
                    SendData(80) = CByte(Now.Month)
                    SendData(81) = CByte(Now.Day)
                    SendData(82) = CByte(Now.Year - 2000)
                    SendData(83) = CByte(Now.Month)
                    SendData(84) = CByte(Now.Day)
                Else
                    SendData(78) = 1 'Check Expire
                    ' Years from 2000 on are sent as an offset, e.g. 2025 becomes 25. An earlier
                    ' year is sent as is, so the default Nothing date (year 1, January 1) is sent
                    ' as 1, 1, 1.
                    If ExpireDateStart.Year >= 2000 Then
                        SendData(79) = CByte(ExpireDateStart.Year - 2000)
                    Else
                        SendData(79) = CByte(ExpireDateStart.Year)
                    End If
                    SendData(80) = CByte(ExpireDateStart.Month)
                    SendData(81) = CByte(ExpireDateStart.Day)

                    If ExpireDateEnd.Year >= 2000 Then 'Expire date End
                        SendData(82) = CByte(ExpireDateEnd.Year - 2000)
                    Else
                        SendData(82) = CByte(ExpireDateEnd.Year)
                    End If
                    SendData(83) = CByte(ExpireDateEnd.Month)
                    SendData(84) = CByte(ExpireDateEnd.Day)
                End If
                ' The password field is a fixed 10 bytes, zero-padded.
                If passb.Length < 10 Then
                    ReDim Preserve passb(9)
                End If
                For i = 85 To 94
                    SendData(i) = passb(i - 85)
                Next
                ' Byte 95 is the template count and bytes 96 to 97 the per-template size, written
                ' even when NF = 0.
                SendData(95) = NF
                CalcIntToNByte(CUInt(TemplateSize), SendData, 96, 97)
                ' The trailer position follows NF. With NF = 1 and TemplateSize = 352, templates
                ' fill 98 to 449, the checksum goes at 450 and the end byte 3 at 451, the last
                ' index of the 452-byte array.
                Select Case NF
                    Case 0
                        ' CheckSum is called only after every other field is written; the checksum
                        ' and end slots are still zero at that moment.
                        SendData(98) = CByte(CheckSum(SendData, UBound(SendData)))
                        SendData(99) = CByte(3)
                    Case 1
                        ' A short template array is zero-padded to TemplateSize so the copy loop
                        ' cannot run past its end.
                        If FingerData.Length < TemplateSize Then
                            ReDim Preserve FingerData(TemplateSize - 1)
                        End If
                        For i = 98 To TemplateSize + 97
                            SendData(i) = CByte(FingerData(i - 98))
                        Next
                        SendData(TemplateSize + 98) = CByte(CheckSum(SendData, UBound(SendData)))
                        SendData(TemplateSize + 99) = CByte(3)
                    Case 2
                        ' Two templates are copied back to back as one block of 2 * TemplateSize
                        ' values.
                        If FingerData.Length < (TemplateSize * 2) Then
                            ReDim Preserve FingerData((TemplateSize * 2) - 1)
                        End If
                        For i = 98 To (TemplateSize * 2) + 97
                            SendData(i) = CByte(FingerData(i - 98))
                        Next
                        SendData((TemplateSize * 2) + 98) = CByte(CheckSum(SendData, UBound(SendData)))
                        SendData((TemplateSize * 2) + 99) = CByte(3)
                End Select
                ' One Send carries the whole frame, and the reply is read into r on the same
                ' connection.
                Sk.Send(SendData)
                ReceiveReply(Sk, r)
                Sk.Close()
            Else
                ' This check runs after Connect; Exit Function inside Try still runs Finally, so
                ' the socket is closed. The key is expected as six two-digit hex groups with
                ' single separators, 17 characters in all.
                If __AccessKey.Trim.Length <> 17 Then
                    RegUserData = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The frame is six bytes longer than the plain one, with the key at 8 to 13. Every
                ' later field sits six places further on, e.g. the card number at 14 to 17 instead
                ' of 8 to 11.
                Dim SendData(99 + (NF * TemplateSize) + 6) As Byte
                SendData(0) = CByte(6)
                SendData(1) = CByte(2)
                'Add 6 Byte of __AccessKey , 00:00:00:00:00:00
                CalcIntToNByte(CUInt(100 + (NF * TemplateSize) + 6), SendData, 2, 5)
                SendData(6) = CByte(TerminalID)
                SendData(7) = CByte(171)
                ' Each pair is parsed as base 16 from positions 1, 4, 7, 10, 13 and 16 of
                ' AccessKey, skipping the separators.
                SendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                CalcIntToNByte(CLng(CardID), SendData, 14, 17)

                If OverWrite Then
                    SendData(18) = CByte(1)
                Else
                    SendData(18) = CByte(0)
                End If
                SendData(19) = CByte(idxDesignation)
                SendData(20) = CByte(idxDepartment)
                For i = 21 To 28 'Register Time
                    SendData(i) = 0
                Next
                If bFirstName.Length < 15 Then
                    ReDim Preserve bFirstName(14)
                End If
                For i = 29 To 43 'FirstName
                    SendData(i) = bFirstName(i - 29)
                Next
                If bLastName.Length < 15 Then
                    ReDim Preserve bLastName(14)
                End If
                For i = 44 To 58 'LastName
                    SendData(i) = bLastName(i - 44)
                Next
                SendData(59) = CByte(idxGroup) 'Group
                If Status Then
                    SendData(60) = CByte(1) 'Status
                Else
                    SendData(60) = 0
                End If

                SendData(61) = CByte(WorkMode) 'MODE
                SendData(62) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1)) 'WorkTime Start
                SendData(63) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":"))) 'WorkTime Start
                SendData(64) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1)) 'WorkTime End
                SendData(65) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":"))) 'WorkTime End

                If bEmployeeID.Length < 15 Then
                    ReDim Preserve bEmployeeID(14)
                End If
                For i = 66 To 80 'EmployeeID
                    SendData(i) = bEmployeeID(i - 66)
                Next
                SendData(81) = 0 'Workday
                SendData(82) = 0 'WorkHour
                SendData(83) = CByte(RegisterMode) 'RgisterMode
                If Not CheckExpire Then
                    SendData(84) = 0 'Not check Expire
                    SendData(85) = CByte(Now.Year - 2000)
                    SendData(86) = CByte(Now.Month)
                    SendData(87) = CByte(Now.Day)
                    SendData(88) = CByte(Now.Year - 2000)
                    SendData(89) = CByte(Now.Month)
                    SendData(90) = CByte(Now.Day)
                Else
                    SendData(84) = 1 'Check Expire
                    If ExpireDateStart.Year >= 2000 Then
                        SendData(85) = CByte(ExpireDateStart.Year - 2000)
                    Else
                        SendData(85) = CByte(ExpireDateStart.Year)
                    End If
                    SendData(86) = CByte(ExpireDateStart.Month)
                    SendData(87) = CByte(ExpireDateStart.Day)

                    If ExpireDateEnd.Year >= 2000 Then 'Expire date End
                        SendData(88) = CByte(ExpireDateEnd.Year - 2000)
                    Else
                        SendData(88) = CByte(ExpireDateEnd.Year)
                    End If
                    SendData(89) = CByte(ExpireDateEnd.Month)
                    SendData(90) = CByte(ExpireDateEnd.Day)
                End If
                If passb.Length < 10 Then
                    ReDim Preserve passb(9)
                End If
                For i = 91 To 100
                    SendData(i) = passb(i - 91)
                Next
                ' Template count at 101 and size at 102 to 103, each six past its place in the
                ' plain frame.
                SendData(101) = NF
                CalcIntToNByte(CUInt(TemplateSize), SendData, 102, 103)
                Select Case NF
                    Case 0
                        ' Same trailer rule as the plain frame, shifted by six: with NF = 0 the
                        ' 106-byte frame ends with the checksum at 104 and 3 at 105.
                        SendData(104) = CByte(CheckSum(SendData, UBound(SendData)))
                        SendData(105) = CByte(3)
                    Case 1
                        If FingerData.Length < TemplateSize Then
                            ReDim Preserve FingerData(TemplateSize - 1)
                        End If
                        For i = 104 To TemplateSize + 103
                            SendData(i) = CByte(FingerData(i - 104))
                        Next
                        SendData(TemplateSize + 104) = CByte(CheckSum(SendData, UBound(SendData)))
                        SendData(TemplateSize + 105) = CByte(3)
                    Case 2
                        If FingerData.Length < (TemplateSize * 2) Then
                            ReDim Preserve FingerData((TemplateSize * 2) - 1)
                        End If
                        For i = 104 To (TemplateSize * 2) + 103
                            SendData(i) = CByte(FingerData(i - 104))
                        Next
                        SendData((TemplateSize * 2) + 104) = CByte(CheckSum(SendData, UBound(SendData)))
                        SendData((TemplateSize * 2) + 105) = CByte(3)
                End Select
                Sk.Send(SendData)
                ReceiveReply(Sk, r)
                Sk.Close()
            End If
            ' Byte 7 of the reply is stored as the result code; zero is the only value that counts
            ' as success.
            __Result = r(7)
            If r(7) = 0 Then
                RegUserData = True
            Else
                RegUserData = False
            End If
        Catch ex As SocketException
            ' Only socket errors are caught here: the message is shown in a dialog and -5 is
            ' recorded. Other exceptions, such as a time part over 255 that does not fit a byte,
            ' leave the function after Finally runs.
            MsgBox(ex.Message)
            __Result = -5
            RegUserData = False
        Finally
            ' Finally closes the socket on every path, including the early exits and after the
            ' explicit Close in each branch.
            Sk.Close()
        End Try
    End Function
End Class
