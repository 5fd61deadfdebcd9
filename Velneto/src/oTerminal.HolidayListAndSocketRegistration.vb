' Builds framed binary requests for a networked terminal, sends them over TCP and reads a status
' byte from the reply. GetAllHoliday opens and closes its own connection to IPAddress and Port and
' returns the raw 23-byte records the terminal sends back, while RegUserData writes one user
' record over a socket the caller already holds and leaves open. Both frames share a layout: two
' fixed leading bytes, the total frame length written by CalcIntToNByte into bytes 2 to 5, the
' terminal ID, a command byte, an optional six-byte access key, the payload, a CheckSum byte and a
' closing byte of 3. Each method leaves the reply's status byte, or a local error code, in
' __Result for the caller to read after the call.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal
	
	''' <summary>
	''' Returns the reply's record bytes as one flat Byte array, or Nothing, and reports the outcome
	''' through __Result. A caller splits the array into 23-byte records.
	''' </summary>
	Public Function GetAllHoliday() As Array
        Dim i As Integer
        ' Indexes 0 to 6144 give 6145 bytes. The largest count one byte can report is 255, and 255
        ' records need 10 + 255 * 23 = 5875 bytes, so they fit.
        Dim inBuffer(6144) As Byte
        Dim tempData() As Byte
        Dim bv() As Byte
        Dim newSocket As New Socket(System.Net.Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            newSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            newSocket.ReceiveBufferSize = 6144

            ' The socket is connected here and closed in the Finally block on every path,
            ' including the early exit for a bad access key.
            newSocket.Connect(IPAddress, Port)

            ' With no access key the request is 10 bytes (indexes 0 to 9), and that total is what
            ' goes into bytes 2 to 5.
            If __AccessKey = "" Then
                ReDim bv(9)
                bv(0) = 6
                bv(1) = 2
                CalcIntToNByte(10, bv, 2, 5)
                bv(6) = TerminalID
                bv(7) = 218
                ' CheckSum is given the last index of the frame; it has to be computed after every
                ' other byte is in place and before the closing byte is sent.
                bv(8) = CheckSum(bv, UBound(bv))
                bv(9) = 3
                newSocket.Send(bv)
                ReceiveReply(newSocket, inBuffer)
                newSocket.Close()
            Else
                ' The key must be 17 characters after trimming: six two-digit hex groups with one
                ' separator character between each pair, at positions 3, 6, 9, 12 and 15, which
                ' are skipped.
                If __AccessKey.Trim.Length <> 17 Then
                    GetAllHoliday = tempData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' Adding the six key bytes at 8 to 13 makes the request 16 bytes, so the checksum
                ' moves to index 14 and the closing byte to 15.
                ReDim bv(15)
                bv(0) = 6
                bv(1) = 2
                CalcIntToNByte(16, bv, 2, 5)
                bv(6) = TerminalID
                bv(7) = 218
                ' Each pair is parsed as hexadecimal, so "1F" gives 31. Text that is not valid hex
                ' raises FormatException, which the SocketException handler does not catch.
                bv(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                bv(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bv(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bv(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bv(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bv(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                bv(14) = CheckSum(bv, UBound(bv))
                bv(15) = 3
                newSocket.Send(bv)
                ReceiveReply(newSocket, inBuffer)
                newSocket.Close()
            End If
            ' Byte 7 of the reply is the status, and 0 means success. Any other value is handed to
            ' the caller unchanged through __Result.
            __Result = inBuffer(7)
            If inBuffer(7) = 0 Then
                ' Byte 9 is the record count, and the records begin at byte 10. A count of 3
                ' copies 3 * 23 = 69 bytes, taken from inBuffer(10) through inBuffer(78).
                If inBuffer(9) > 0 Then
                    ReDim tempData(inBuffer(9) * 23 - 1)
                    For i = 0 To inBuffer(9) * 23 - 1
                        tempData(i) = inBuffer(i + 10)
                    Next i
                End If
                ' Nothing is returned when the count is zero, when the terminal reports an error,
                ' and on a socket error, which sets __Result to -5.
                GetAllHoliday = tempData
            Else
                GetAllHoliday = tempData
            End If
        Catch ex As SocketException
            ' -5 marks a socket failure; tempData is still unset at this point, so Nothing is
            ' returned.
            __Result = -5
            GetAllHoliday = tempData
        Finally
            newSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validates the inputs, packs one user record into a command-171 frame, sends it on mySocket
    ''' and returns True only when the reply's status byte is 0. NF is the number of fingerprint
    ''' templates to append, each TemplateSize bytes long.
    ''' </summary>
    Public Function RegUserData(ByVal mySocket As Socket, ByVal CardID As String, _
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
                                Optional ByVal ExpireDateStart As Date = #12:00:00 AM#, _
                                Optional ByVal ExpireDateEnd As Date = #12:00:00 AM#, _
                                Optional ByVal Password As String = "", _
                                Optional ByVal NF As Integer = 0, _
                                Optional ByVal TemplateSize As Integer = 352, _
                                Optional ByVal FingerData() As Integer = Nothing _
                                ) As Boolean
		
		Dim outBuffer() As Byte
        Dim inBuffer() As Byte
        Dim bv() As Byte
        Dim arLastName() As Byte
        Dim arEmployeeID() As Byte
        Dim arFirstName() As Byte
		Dim i As Integer
		Dim nCardID As Long
        Dim arPassword() As Byte
		Dim encode As System.Text.Encoding
		
        ' Limits follow the fixed field widths: card ID up to 10 characters, names and employee ID
        ' up to 15, and group, work mode and register mode at or below their maximums. Any failure
        ' returns False with an input error, and nothing is sent.
        If CardID.Trim.Length > 10 Or FirstName.Trim.Length > 15 Or LastName.Trim.Length > 15 Or EmployeeID.Trim.Length > 15 Or idxGroup > 255 Or WorkMode > 7 Or RegisterMode > 4 Then
            RegUserData = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        ' Both times must contain a colon because each is later split into hour and minute at the
        ' first colon.
        If InStr(WorkTimeStart, ":") = 0 Or InStr(WorkTimeEnd, ":") = 0 Then
            RegUserData = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
		
		Try 
			' The card number goes into four bytes, so anything above 4294967295 (the four-byte
			' maximum) is refused with __Result = -8. Text that CLng cannot convert is reported as
			' an input error instead.
			nCardID = CLng(CardID)
			If nCardID > 4294967295 Then
                RegUserData = False
                __Result = -8
                Exit Function
			End If
		Catch ex As Exception
            RegUserData = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
		End Try
		
        ReDim inBuffer(512)
        ReDim arPassword(9)
        ReDim arFirstName(14)
        ReDim arLastName(14)
        ReDim arEmployeeID(14)
        ' The two names are encoded with the system's default code page, while the employee ID and
        ' password are encoded as ASCII. Left limits the number of characters, but a multi-byte
        ' code page can still produce more than 15 bytes, and only the first 15 are copied.
        encode = System.Text.Encoding.Default
        arFirstName = System.Text.Encoding.GetEncoding(encode.HeaderName).GetBytes((Left((FirstName), 15)).ToCharArray)
        arLastName = System.Text.Encoding.GetEncoding(encode.HeaderName).GetBytes((Left((LastName), 15)).ToCharArray)
        arEmployeeID = System.Text.Encoding.ASCII.GetBytes((Left((EmployeeID), 15)).ToCharArray)
        arPassword = System.Text.Encoding.ASCII.GetBytes((Left((Password), 10)).ToCharArray)

        Try
            If __AccessKey = "" Then
                ' The frame length is 100 + NF * TemplateSize. With NF = 1 and the default 352
                ' that is 452 bytes: the checksum goes at index 450 and the closing byte at 451.
                ReDim bv(99 + NF * TemplateSize)
                bv(0) = 6
                bv(1) = 2
                CalcIntToNByte((100 + NF * TemplateSize), bv, 2, 5)
                bv(6) = TerminalID
                bv(7) = 171
                ' Bytes 8 to 11 hold the card number, which the range check above keeps within
                ' four bytes.
                CalcIntToNByte(nCardID, bv, 8, 11)
                If OverWrite = True Then bv(12) = 1 Else bv(12) = 0
                bv(13) = idxDesignation
                bv(14) = idxDepartment
                For i = 15 To 22
                    bv(i) = 0   'reserved byte
                Next
                ' Text shorter than its field is padded with zero bytes by ReDim Preserve, so the
                ' copy loop below always has 15 bytes to read.
                If arFirstName.Length < 15 Then ReDim Preserve arFirstName(14)
                For i = 23 To 37
                    bv(i) = arFirstName(i - 23)
                Next
                If arLastName.Length < 15 Then ReDim Preserve arLastName(14)
                For i = 38 To 52
                    bv(i) = arLastName(i - 38)
                Next
                bv(53) = idxGroup
                If Status = True Then bv(54) = 1 Else bv(54) = 0
                bv(55) = WorkMode
                ' Splits at the first colon. For "08:30" InStr gives 3, Left takes "08" for hour
                ' 8, and Right takes 5 - 3 = 2 characters, "30", for minute 30. A part that is not
                ' numeric raises InvalidCastException, which is not caught here.
                bv(56) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1))
                bv(57) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
                bv(58) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1))
                bv(59) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))
                If arEmployeeID.Length < 15 Then ReDim Preserve arEmployeeID(14)
                For i = 60 To 74
                    bv(i) = arEmployeeID(i - 60)
                Next
                bv(75) = 0  'reserved byte
                bv(76) = 0  'reserved byte
                bv(77) = RegisterMode ' register mode
                ' When expiry is off, the flag is 0 and today's date fills both date slots, so the
                ' fields always hold a valid date.
                If CheckExpire = False Then
                    bv(78) = 0
                    bv(79) = Now.Year - 2000
                    bv(80) = Now.Month
                    bv(81) = Now.Day
                    bv(82) = Now.Year - 2000
                    bv(83) = Now.Month
                    bv(84) = Now.Day
                Else
                    bv(78) = 1
                    ' A year of 2000 or later is sent as its offset from 2000, so only two digits
                    ' remain. An earlier year is sent unchanged, so the default date parameters
                    ' send year 1, month 1, day 1.
                    If ExpireDateStart.Year >= 2000 Then
                        bv(79) = ExpireDateStart.Year - 2000
                    Else
                        bv(79) = ExpireDateStart.Year
                    End If
                    bv(80) = ExpireDateStart.Month
                    bv(81) = ExpireDateStart.Day
                    If ExpireDateEnd.Year >= 2000 Then
                        bv(82) = ExpireDateEnd.Year - 2000
                    Else
                        bv(82) = ExpireDateEnd.Year
                    End If
                    bv(83) = ExpireDateEnd.Month
                    bv(84) = ExpireDateEnd.Day
                End If
                If arPassword.Length < 10 Then ReDim Preserve arPassword(9)
                For i = 85 To 94
                    bv(i) = arPassword(i - 85)
                Next

                ' Byte 95 holds the template count and bytes 96 and 97 the template size. The
                ' templates start at byte 98, so the checksum and closing byte always end up in
                ' the frame's last two slots.
                bv(95) = NF
                CalcIntToNByte(TemplateSize, bv, 96, 97)
                Select Case NF
                    Case 0
                        bv(98) = CheckSum(bv, UBound(bv))
                        bv(99) = 3
                    Case 1
                        ' Short fingerprint data is padded with zeros to the full template length.
                        ' Each Integer is narrowed with CByte, so a value outside 0 to 255 raises
                        ' OverflowException, which is not caught here.
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For i = 98 To TemplateSize + 97
                            bv(i) = CByte(FingerData(i - 98))
                        Next i
                        bv(TemplateSize + 98) = CheckSum(bv, UBound(bv))
                        bv(TemplateSize + 99) = 3
                    Case 2
                        ' For two templates the data is read as one continuous block of
                        ' TemplateSize * 2 values, first template followed by the second.
                        If FingerData.Length < TemplateSize * 2 Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        For i = 98 To TemplateSize * 2 + 97
                            bv(i) = CByte(FingerData(i - 98))
                        Next i
                        bv(TemplateSize * 2 + 98) = CheckSum(bv, UBound(bv))
                        bv(TemplateSize * 2 + 99) = 3
                End Select

                ' This uses the caller's socket and leaves it open.
                mySocket.Send(bv)
                ReceiveReply(mySocket, inBuffer)
            Else
                ' The keyed frame uses the same 17-character key format as GetAllHoliday and is
                ' refused before anything is sent if the length is wrong.
                If __AccessKey.Trim.Length <> 17 Then
                    RegUserData = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' This frame is six bytes longer because the key sits at bytes 8 to 13, so every
                ' later field is shifted by 6: the card number moves to 14 to 17, the first name
                ' to 29 to 43, and so on.
                ReDim outBuffer(99 + NF * TemplateSize + 6)
                outBuffer(0) = 6
                outBuffer(1) = 2
                CalcIntToNByte((100 + NF * TemplateSize + 6), outBuffer, 2, 5)
                outBuffer(6) = TerminalID
                outBuffer(7) = 171
                outBuffer(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                outBuffer(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                outBuffer(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                outBuffer(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                outBuffer(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                outBuffer(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                CalcIntToNByte(nCardID, outBuffer, 14, 17)
                If OverWrite = True Then outBuffer(18) = 1 Else outBuffer(18) = 0
                outBuffer(19) = idxDesignation
                outBuffer(20) = idxDepartment
                For i = 21 To 28
                    outBuffer(i) = 0   'reserved byte
                Next
                If arFirstName.Length < 15 Then ReDim Preserve arFirstName(14)
                For i = 29 To 43
                    outBuffer(i) = arFirstName(i - 29)
                Next
                If arLastName.Length < 15 Then ReDim Preserve arLastName(14)
                For i = 44 To 58
                    outBuffer(i) = arLastName(i - 44)
                Next
                outBuffer(59) = idxGroup
                If Status = True Then outBuffer(60) = 1 Else outBuffer(60) = 0
                outBuffer(61) = WorkMode
                outBuffer(62) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1))
                outBuffer(63) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
                outBuffer(64) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1))
                outBuffer(65) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))
                If arEmployeeID.Length < 15 Then ReDim Preserve arEmployeeID(14)
                For i = 66 To 80
                    outBuffer(i) = arEmployeeID(i - 66)
                Next
                outBuffer(81) = 0  'reserved byte
                outBuffer(82) = 0  'reserved byte
                outBuffer(83) = RegisterMode ' register mode
                If CheckExpire = False Then
                    outBuffer(84) = 0
                    outBuffer(85) = Now.Year - 2000
                    outBuffer(86) = Now.Month
                    outBuffer(87) = Now.Day
                    outBuffer(88) = Now.Year - 2000
                    outBuffer(89) = Now.Month
                    outBuffer(90) = Now.Day
                Else
                    outBuffer(84) = 1
                    If ExpireDateStart.Year >= 2000 Then
                        outBuffer(85) = ExpireDateStart.Year - 2000
                    Else
                        outBuffer(85) = ExpireDateStart.Year
                    End If
                    outBuffer(86) = ExpireDateStart.Month
                    outBuffer(87) = ExpireDateStart.Day
                    If ExpireDateEnd.Year >= 2000 Then
                        outBuffer(88) = ExpireDateEnd.Year - 2000
                    Else
                        outBuffer(88) = ExpireDateEnd.Year
                    End If
                    outBuffer(89) = ExpireDateEnd.Month
                    outBuffer(90) = ExpireDateEnd.Day
                End If
                If arPassword.Length < 10 Then ReDim Preserve arPassword(9)
                For i = 91 To 100
                    outBuffer(i) = arPassword(i - 91)
                Next

                ' Byte 101 holds the template count and bytes 102 and 103 the template size;
                ' fingerprint data starts at 104 instead of 98.
                outBuffer(101) = NF
                CalcIntToNByte(TemplateSize, outBuffer, 102, 103)
                Select Case NF
                    Case 0
                        outBuffer(104) = CheckSum(outBuffer, UBound(outBuffer))
                        outBuffer(105) = 3
                    Case 1
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For i = 104 To TemplateSize + 103
                            outBuffer(i) = CByte(FingerData(i - 104))
                        Next i
                        outBuffer(TemplateSize + 104) = CheckSum(outBuffer, UBound(outBuffer))
                        outBuffer(TemplateSize + 105) = 3
                    Case 2
                        If FingerData.Length < TemplateSize * 2 Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        For i = 104 To TemplateSize * 2 + 103
                            outBuffer(i) = CByte(FingerData(i - 104))
                        Next i
                        outBuffer(TemplateSize * 2 + 104) = CheckSum(outBuffer, UBound(outBuffer))
                        outBuffer(TemplateSize * 2 + 105) = 3
                End Select

                mySocket.Send(outBuffer)
                ReceiveReply(mySocket, inBuffer)
            End If
            ' Both branches fill inBuffer through ReceiveReply, so the status is read from the
            ' same byte 7 whether or not a key was used.
            __Result = inBuffer(7)
            If inBuffer(7) = 0 Then
                RegUserData = True
            Else
                RegUserData = False
            End If
        Catch ex As SocketException
            ' A socket error shows a message box before returning, which halts a caller on a UI
            ' thread until the user closes the box. __Result is then set to -5, the same code
            ' GetAllHoliday uses.
            MsgBox(ex.Message)
            __Result = -5
            RegUserData = False
            Exit Function
        End Try
	End Function

End Class
