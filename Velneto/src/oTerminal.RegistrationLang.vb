' Registers a card user on a terminal over TCP: it checks the field limits, encodes the names and
' employee ID in the chosen code page, packs everything into one fixed-layout binary frame, sends
' it, and reads the status byte of the reply. The frame has two layouts. When __AccessKey is
' empty, fields start right after the 8-byte header. Otherwise six key bytes are inserted after
' the header, and every later field moves 6 bytes further on. Each outcome is left in __Result, so
' callers read it after a False return.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

#Region "服務模式"

    ''' <summary>
    ''' *76.舊款驗卡機專用(RFID,Mifare)(n)
    ''' 需使用序列為0號(0000)的卡片註冊
    ''' 註冊用戶資料(需搭配*75,用於晶片卡)
    ''' </summary>
    ''' <param name="CardID">卡號</param>
    ''' <param name="OverWrite">是否覆寫資料</param>
    ''' <returns>Boolean</returns>
    Public Function RegUserData_Lang(ByVal CardID As String, _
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
                                    Optional ByVal FingerData() As Int32 = Nothing, _
                                    Optional ByVal Lang As Integer = 0) As Boolean
        '###########################################################################
        '當卡號.Length>10 說明卡號太長，超出最大長度 返回-9
        '###########################################################################
        If CardID.Trim().Length > 10 Or FirstName.Trim().Length > 15 Or LastName.Trim().Length > 15 Or _
              EmployeeID.Trim().Length > 15 Or idxGroup > 255 Or WorkMode > 7 Or RegisterMode > 4 Then
            ' The limits match the fixed slots in the frame: 15 bytes for each name and the
            ' employee ID, one byte for the group, and small ranges for the two mode values. The
            ' checks run on trimmed text, but the values written later are not trimmed.
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If
        ' Only the presence of a colon is checked here; the hour and minute text is converted with
        ' CInt when the frame is built.
        If InStr(WorkTimeStart, ":") = 0 Or InStr(WorkTimeEnd, ":") = 0 Then 'WorkTimeStart(開始上班時間) 或 WorkTimeEnd(非工作時間) 格式不正確 返回-9:參數輸入錯誤
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If

        Try
            ' Converting the string to a Long throws on non-numeric text, which becomes the input
            ' error. The 4294967295 limit is the largest value the four card bytes (8 to 11) can
            ' carry.
            If CLng(CardID) > 4294967295 Then
                ' Code -8 keeps a number that is too large apart from text that is not a number,
                ' which gets the input-error code.
                __Result = -8
                Return False
            End If
        Catch ex As Exception
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End Try


        ' New Byte(512) creates 513 bytes. Only index 7 of the reply is read later, as the
        ' terminal's status.
        Dim Ack As Byte() = New Byte(512) {}
        Dim conn As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim i As Integer
        Dim tmpPELPsw(9) As Byte
        Dim tmpPELPFirstName(14), tmpPELPLastName(14), tmpPELPEmpID(14) As Byte
        ' Lang 1 selects Big5 and Lang 2 selects GB2312; 0 and any other value use the system
        ' default code page.
        Dim _Encoding As System.Text.Encoding = System.Text.Encoding.Default
        If Lang = 1 Then _Encoding = System.Text.Encoding.GetEncoding("big5")
        If Lang = 2 Then _Encoding = System.Text.Encoding.GetEncoding("gb2312")
        ' Left limits characters, not bytes. In a double-byte code page a 15-character name can
        ' give 30 bytes, and the copy loops keep only the first 15 bytes.
        tmpPELPFirstName = System.Text.Encoding.GetEncoding(_Encoding.HeaderName).GetBytes(Left(FirstName, 15).ToCharArray)
        tmpPELPLastName = System.Text.Encoding.GetEncoding(_Encoding.HeaderName).GetBytes(Left(LastName, 15).ToCharArray)
        tmpPELPEmpID = System.Text.Encoding.GetEncoding(_Encoding.HeaderName).GetBytes(Left(EmployeeID, 15).ToCharArray)
        ' .NET's ASCII encoding turns non-ASCII characters into '?', so the password slot only
        ' holds 7-bit text.
        tmpPELPsw = System.Text.Encoding.ASCII.GetBytes(Left(Password, 10).ToCharArray)

        Try
            ' The timeout and buffer size are set before Connect. A connect or send failure raises
            ' a SocketException, which is handled at the bottom as code -5.
            conn.ReceiveTimeout = __INT_ReceiveTimeOut
            conn.ReceiveBufferSize = 512
            conn.Connect(IPAddress, Port)

            If __AccessKey = "" Then '當沒有加密

                ' New Byte(99 + n) gives 100 + n bytes. For NF=1 and TemplateSize=352 that is 452
                ' bytes, and the same 452 goes into bytes 2 to 5 as the frame length.
                Dim DATA() As Byte = New Byte(99 + (NF * TemplateSize)) {}  '定義數據區長度
                ' Bytes 0 and 1 (06 02) open the frame, byte 6 addresses the terminal, and byte 7
                ' (AB) is the command.
                DATA(0) = &H6
                DATA(1) = &H2
                CalcIntToNByte(100 + (NF * TemplateSize), DATA, 2, 5)
                DATA(6) = TerminalID
                DATA(7) = &HAB
                ' The card number takes the four bytes 8 to 11, which is why it was limited to
                ' 4294967295 above.
                CalcIntToNByte(CLng(CardID), DATA, 8, 11)
                If OverWrite = True Then
                    DATA(12) = &H1
                Else
                    DATA(12) = &H0
                End If
                ' These and the other Integer fields are stored as single bytes. A value outside 0
                ' to 255 throws an OverflowException, which the SocketException handler does not
                ' catch.
                DATA(13) = idxDesignation
                DATA(14) = idxDepartment

                For i = 15 To 22
                    DATA(i) = &H0
                Next i

                ' ReDim Preserve pads a short byte array with zeros up to 15, so the loop never
                ' reads past its end. A longer array is cut off, because the loop copies just 15
                ' bytes.
                If tmpPELPFirstName.Length < 15 Then ReDim Preserve tmpPELPFirstName(14)
                For i = 23 To 37
                    DATA(i) = tmpPELPFirstName(i - 23)
                Next i

                If tmpPELPLastName.Length < 15 Then ReDim Preserve tmpPELPLastName(14)
                For i = 38 To 52
                    DATA(i) = tmpPELPLastName(i - 38)
                Next i

                DATA(53) = idxGroup
                If Status = True Then
                    DATA(54) = &H1
                Else
                    DATA(54) = &H0
                End If

                DATA(55) = WorkMode
                ' For "08:30", InStr finds the colon at 3. Left takes 2 characters ("08" becomes
                ' 8) and Right takes 5 - 3 = 2 characters ("30" becomes 30).
                DATA(56) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1))
                DATA(57) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
                DATA(58) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1))
                DATA(59) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))

                If tmpPELPEmpID.Length < 15 Then ReDim Preserve tmpPELPEmpID(14)
                For i = 60 To 74
                    DATA(i) = tmpPELPEmpID(i - 60)
                Next i

                DATA(75) = &H0
                DATA(76) = &H0
                DATA(77) = RegisterMode


                ' With no expiry, flag byte 78 is 0 and both dates are filled with today, with
                ' two-digit years (2024 becomes 24).
                If CheckExpire = False Then
                    DATA(78) = &H0
                    DATA(79) = Now.Year - 2000
                    DATA(80) = Now.Month
                    DATA(81) = Now.Day
                    DATA(82) = Now.Year - 2000
                    DATA(83) = Now.Month
                    DATA(84) = Now.Day
                Else
                    DATA(78) = &H1
                    ' Years from 2000 on are stored as an offset from 2000. Earlier years are
                    ' stored as they are, so a Date left as Nothing (year 1, January 1) is sent as
                    ' 1/1/1.
                    If ExpireDateStart.Year >= 2000 Then
                        DATA(79) = ExpireDateStart.Year - 2000
                    Else
                        DATA(79) = ExpireDateStart.Year
                    End If
                    DATA(80) = ExpireDateStart.Month
                    DATA(81) = ExpireDateStart.Day
                    If ExpireDateEnd.Year >= 2000 Then
                        DATA(82) = ExpireDateEnd.Year - 2000
                    Else
                        DATA(82) = ExpireDateEnd.Year
                    End If
                    DATA(83) = ExpireDateEnd.Month
                    DATA(84) = ExpireDateEnd.Day
                End If


                If tmpPELPsw.Length < 10 Then ReDim Preserve tmpPELPsw(9)
                For i = 85 To 94
                    DATA(i) = tmpPELPsw(i - 85)
                Next

                ' Byte 95 holds the finger count and bytes 96 and 97 hold the size of one
                ' template. These decide how long the tail of the frame is.
                DATA(95) = NF
                CalcIntToNByte(TemplateSize, DATA, 96, 97)

                ' With no fingers, byte 98 holds the checksum and byte 99 holds the closing 03.
                ' Each case writes the checksum only after every data byte is in place.
                Select Case NF
                    Case 0
                        DATA(98) = CheckSum(DATA, UBound(DATA))
                        DATA(99) = &H3
                    Case 1
                        ' A short FingerData is padded with zeros up to one template. Each Int32
                        ' element goes into one byte, so it must be between 0 and 255. For
                        ' TemplateSize=352 the template fills bytes 98 to 449, the checksum goes
                        ' at 450, and 03 at 451.
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For i = 98 To 97 + TemplateSize
                            DATA(i) = FingerData(i - 98)
                        Next i
                        DATA(98 + TemplateSize) = CheckSum(DATA, UBound(DATA))
                        DATA(99 + TemplateSize) = &H3
                    Case 2
                        ' Two templates are copied back to back from one array, so the caller must
                        ' pass 2 × TemplateSize values.
                        If FingerData.Length < (TemplateSize * 2) Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        For i = 98 To 97 + TemplateSize * 2
                            DATA(i) = FingerData(i - 98)
                        Next i
                        DATA(98 + TemplateSize * 2) = CheckSum(DATA, UBound(DATA))
                        DATA(99 + TemplateSize * 2) = &H3
                End Select

                ' The whole frame goes out in one Send, and ReceiveReply fills Ack before the
                ' connection is closed.
                conn.Send(DATA)
                ReceiveReply(conn, Ack)
                conn.Close()

            Else

                '=================================
                '當有加密，4.6協議
                '=================================
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                ' Six extra bytes hold the key. Every field from the card number on sits 6 bytes
                ' later than in the plain layout, for example the card number at 14 to 17 instead
                ' of 8 to 11.
                Dim DATA1() As Byte = New Byte(99 + (NF * TemplateSize) + 6) {}      '定義數據區長度

                DATA1(0) = &H6
                DATA1(1) = &H2
                ' The length field also counts the six key bytes, so it always equals the array
                ' size.
                CalcIntToNByte(100 + (NF * TemplateSize) + 6, DATA1, 2, 5)
                DATA1(6) = TerminalID
                DATA1(7) = &HAB
                DATA1(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                DATA1(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                DATA1(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                DATA1(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                DATA1(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                DATA1(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                CalcIntToNByte(CLng(CardID), DATA1, 14, 17)
                If OverWrite = True Then
                    DATA1(18) = &H1
                Else
                    DATA1(18) = &H0
                End If
                DATA1(19) = idxDesignation
                DATA1(20) = idxDepartment

                For i = 21 To 28
                    DATA1(i) = &H0
                Next i

                ' The name, ID and password copies follow the same pad-or-cut rule as the plain
                ' layout, at offsets moved up by 6.
                If tmpPELPFirstName.Length < 15 Then ReDim Preserve tmpPELPFirstName(14)
                For i = 29 To 43
                    DATA1(i) = tmpPELPFirstName(i - 29)
                Next i

                If tmpPELPLastName.Length < 15 Then ReDim Preserve tmpPELPLastName(14)
                For i = 44 To 58
                    DATA1(i) = tmpPELPLastName(i - 44)
                Next i

                DATA1(59) = idxGroup
                If Status Then
                    DATA1(60) = &H1
                Else
                    DATA1(60) = &H0
                End If

                DATA1(61) = WorkMode
                DATA1(62) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1))
                DATA1(63) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
                DATA1(64) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1))
                DATA1(65) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))

                If tmpPELPEmpID.Length < 15 Then ReDim Preserve tmpPELPEmpID(14)
                For i = 66 To 80
                    DATA1(i) = tmpPELPEmpID(i - 66)
                Next i

                DATA1(81) = &H0
                DATA1(82) = &H0
                DATA1(83) = RegisterMode

                ' The expiry handling is the same as in the plain layout, at bytes 84 to 90.
                If CheckExpire = False Then
                    DATA1(84) = &H0
                    DATA1(85) = Now.Year - 2000
                    DATA1(86) = Now.Month
                    DATA1(87) = Now.Day
                    DATA1(88) = Now.Year - 2000
                    DATA1(89) = Now.Month
                    DATA1(90) = Now.Day
                Else
                    DATA1(84) = &H1
                    If ExpireDateStart.Year >= 2000 Then
                        DATA1(85) = ExpireDateStart.Year - 2000
                    Else
                        DATA1(85) = ExpireDateStart.Year
                    End If
                    DATA1(86) = ExpireDateStart.Month
                    DATA1(87) = ExpireDateStart.Day
                    If ExpireDateEnd.Year >= 2000 Then
                        DATA1(88) = ExpireDateEnd.Year - 2000
                    Else
                        DATA1(88) = ExpireDateEnd.Year
                    End If
                    DATA1(89) = ExpireDateEnd.Month
                    DATA1(90) = ExpireDateEnd.Day
                End If

                If tmpPELPsw.Length < 10 Then ReDim Preserve tmpPELPsw(9)
                For i = 91 To 100
                    DATA1(i) = tmpPELPsw(i - 91)
                Next

                DATA1(101) = NF
                CalcIntToNByte(TemplateSize, DATA1, 102, 103)

                Select Case NF
                    Case 0
                        DATA1(104) = CheckSum(DATA1, UBound(DATA1))
                        DATA1(105) = &H3

                    Case 1
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For i = 104 To 103 + TemplateSize
                            DATA1(i) = FingerData(i - 104)
                        Next i
                        ' For TemplateSize=352 the template fills bytes 104 to 455, the checksum
                        ' goes at 456, and 03 at 457, the last index of DATA1.
                        DATA1(104 + TemplateSize) = CheckSum(DATA1, UBound(DATA1))
                        DATA1(105 + TemplateSize) = &H3

                    Case 2
                        If FingerData.Length < (TemplateSize * 2) Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        For i = 104 To 103 + TemplateSize * 2
                            DATA1(i) = FingerData(i - 104)
                        Next i
                        DATA1(104 + TemplateSize * 2) = CheckSum(DATA1, UBound(DATA1))
                        DATA1(105 + TemplateSize * 2) = &H3
                End Select

                conn.Send(DATA1)
                ReceiveReply(conn, Ack)
                conn.Close()
            End If

            ' Byte 7 of the reply is kept in __Result whatever its value, and only 0 counts as
            ' success.
            __Result = Ack(7)
            If Ack(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException
            ' The socket error is shown in a message box and then reported to the caller as code
            ' -5.
            MsgBox(ex.Message)
            __Result = -5
            Return False
        Finally
            ' Finally closes the socket on every path, including the early Return for a bad access
            ' key.
            conn.Close()
        End Try

    End Function

#End Region

End Class
