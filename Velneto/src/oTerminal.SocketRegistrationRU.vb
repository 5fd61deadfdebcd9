' Registers one user record on a terminal over an already connected socket, then reads the
' terminal's reply and closes the socket. RegUserData_RU first validates the inputs and encodes
' the names, employee ID and password into fixed-width byte fields. It then builds one of two
' frame layouts: a plain one, or, when __AccessKey is set, one with six key bytes after the header
' that pushes every later field six bytes along. The reply's byte 7 is stored in __Result, and the
' function returns True only when that byte is zero.
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

Public Function RegUserData_RU(ByVal mySocket As Socket, ByVal CardID As String, _
Optional ByVal OverWrite As Boolean = True, Optional ByVal idxDesignation As Integer = 0, Optional ByVal idxDepartment As Integer = 0, Optional ByVal FirstName As String = "", _
Optional ByVal LastName As String = "", Optional ByVal idxGroup As Integer = 1, Optional ByVal Status As Boolean = True, _
Optional ByVal WorkMode As Integer = 4, Optional ByVal WorkTimeStart As String = "00:00", Optional ByVal WorkTimeEnd As String = "00:00", _
Optional ByVal EmployeeID As String = "", Optional ByVal RegisterMode As Integer = 4, _
Optional ByVal CheckExpire As Boolean = False, Optional ByVal ExpireDateStart As Date = #12:00:00 AM#, Optional ByVal ExpireDateEnd As Date = #12:00:00 AM#, _
Optional ByVal Password As String = "", Optional ByVal NF As Integer = 0, Optional ByVal TemplateSize As Integer = 352, Optional ByVal FingerData() As Integer = Nothing) As Boolean

Dim RTN_Data(512) As Byte
' Limits match the fixed field widths used below: 10-digit card, 30-byte names, 15-byte employee
' ID, and single bytes for group, work mode and register mode.
If CardID.Trim.Length > 10 Or FirstName.Trim.Length > 30 Or LastName.Trim.Length > 30 Or EmployeeID.Trim.Length > 15 Or idxGroup > 255 Or WorkMode > 7 Or RegisterMode > 4 Then
RegUserData_RU = False
__Result = _ReturnCode._ERR_INPUT_ERROR
Exit Function
End If
If InStr(WorkTimeStart, ":") = 0 Or InStr(WorkTimeEnd, ":") = 0 Then
RegUserData_RU = False
__Result = _ReturnCode._ERR_INPUT_ERROR
Exit Function
End If

' CLng throws on an empty or non-numeric CardID, which is reported as an input error. A numeric
' value above the 4-byte maximum gets its own code, -8.
Try
If CLng(CardID) > 4294967295 Then
RegUserData_RU = False
__Result = -8
Exit Function
End If
Catch ex As Exception
RegUserData_RU = False
__Result = _ReturnCode._ERR_INPUT_ERROR
Exit Function
End Try

Dim Password_Data(9) As Byte, FirstName_Data(29) As Byte, LastName_Data(29) As Byte, EmployeeID_Data(14) As Byte, idx As Integer
Dim [Default] As Encoding = Encoding.Default
' Names use the system default code page, so one character may take several bytes. Only the first
' 30 bytes are copied into the frame.
FirstName_Data = Encoding.GetEncoding([Default].HeaderName).GetBytes(Left$(FirstName, 30).ToCharArray())
LastName_Data = Encoding.GetEncoding([Default].HeaderName).GetBytes(Left$(LastName, 30).ToCharArray())
EmployeeID_Data = Encoding.ASCII.GetBytes(Left$(EmployeeID, 15).ToCharArray())
Password_Data = Encoding.ASCII.GetBytes(Left$(Password, 10).ToCharArray())

Try
Dim InputData() As Byte
If __AccessKey = "" Then
' The frame length is 130 + NF * TemplateSize bytes. For example, NF = 1 and TemplateSize = 352
' give upper bound 481, so 482 bytes, and the same 482 is written as the length field at bytes 2
' to 5.
ReDim InputData(128 + NF * TemplateSize + 1)
InputData(0) = &H6 : InputData(1) = &H2
CalcIntToNByte(130 + NF * TemplateSize, InputData, 2, 5)
InputData(6) = TerminalID
InputData(7) = &HAB

CalcIntToNByte(CLng(CardID), InputData, 8, 11)
If OverWrite Then InputData(12) = 1 Else InputData(12) = 0
InputData(13) = idxDesignation
InputData(14) = idxDepartment
For idx = 15 To 22
InputData(idx) = &H0
Next idx
' ReDim Preserve zero-fills short fields to their full width, so the copy loop never reads past
' the encoded bytes and the unused tail goes out as zeros.
If FirstName_Data.Length < 30 Then ReDim Preserve FirstName_Data(29)
For idx = 23 To 52
InputData(idx) = FirstName_Data(idx - 23)
Next idx

If LastName_Data.Length < 30 Then ReDim Preserve LastName_Data(29)
For idx = 53 To 82
InputData(idx) = LastName_Data(idx - 53)
Next idx

InputData(83) = idxGroup : If Status Then InputData(84) = 1 Else InputData(84) = &H0
InputData(85) = WorkMode
' Splits "HH:MM" at the first colon. For "08:30", InStr returns 3, so Left gives "08" (8) and
' Right takes 5 - 3 = 2 characters, "30" (30). A non-numeric part makes CInt throw, and that
' exception is not caught here.
InputData(86) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1))
InputData(87) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
InputData(88) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1))
InputData(89) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))
If EmployeeID_Data.Length < 15 Then ReDim Preserve EmployeeID_Data(14)
For idx = 90 To 104
InputData(idx) = EmployeeID_Data(idx - 90)
Next idx

InputData(105) = 0 : InputData(106) = 0
InputData(107) = RegisterMode
' With expiry off, the flag byte is 0 and both dates are filled with today's date rather than left
' as zeros.
If CheckExpire = False Then
InputData(108) = 0
InputData(109) = Now.Year - 2000 : InputData(110) = Now.Month : InputData(111) = Now.Day
InputData(112) = Now.Year - 2000 : InputData(113) = Now.Month : InputData(114) = Now.Day
Else
InputData(108) = 1
' Years from 2000 on are stored as an offset, so 2025 becomes 25. Earlier years are written
' unchanged.
If ExpireDateStart.Year >= 2000 Then InputData(109) = ExpireDateStart.Year - 2000 Else InputData(109) = ExpireDateStart.Year
InputData(110) = ExpireDateStart.Month : InputData(111) = ExpireDateStart.Day
If ExpireDateEnd.Year >= 2000 Then InputData(112) = ExpireDateEnd.Year - 2000 Else InputData(112) = ExpireDateEnd.Year
InputData(113) = ExpireDateEnd.Month : InputData(114) = ExpireDateEnd.Day
End If
If Password_Data.Length < 10 Then ReDim Preserve Password_Data(9)
For idx = 115 To 124
InputData(idx) = Password_Data(idx - 115)
Next idx
InputData(125) = NF
CalcIntToNByte(TemplateSize, InputData, 126, 127)
' FingerData is appended right after the 128-byte header: nothing when NF is 0, TemplateSize bytes
' when it is 1, and twice that when it is 2. The checksum and the closing 3 always take the last
' two slots of the array.
Select Case NF
Case Is = 0
InputData(128) = CheckSum(InputData, UBound(InputData))
InputData(129) = &H3
Case Is = 1
' A short template array is zero-extended, so the copy loop can run over the full TemplateSize.
If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
For idx = 128 To 128 + TemplateSize - 1
InputData(idx) = FingerData(idx - 128)
Next idx
InputData(128 + TemplateSize) = CheckSum(InputData, UBound(InputData))
InputData(129 + TemplateSize) = &H3
Case Is = 2
If FingerData.Length < (TemplateSize * 2) Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
For idx = 128 To 128 + 2 * TemplateSize - 1
InputData(idx) = FingerData(idx - 128)
Next idx
InputData(128 + TemplateSize * 2) = CheckSum(InputData, UBound(InputData))
InputData(129 + TemplateSize * 2) = &H3
End Select

mySocket.Send(InputData)
ReceiveReply(mySocket, RTN_Data)
mySocket.Close()
Else
If __AccessKey.Trim.Length <> 17 Then
RegUserData_RU = False
__Result = _ReturnCode._ERR_INPUT_ERROR
Exit Function
End If
Dim InputData1() As Byte
' Six bytes longer than the plain frame. With NF = 1 and TemplateSize = 352 the upper bound is
' 487, so the frame is 488 bytes, which matches the length field 130 + 352 + 6.
ReDim InputData1(128 + NF * TemplateSize + 6 + 1)
InputData1(0) = &H6 : InputData1(1) = &H2
CalcIntToNByte(130 + NF * TemplateSize + 6, InputData1, 2, 5)
InputData1(6) = TerminalID
InputData1(7) = &HAB
InputData1(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
InputData1(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
InputData1(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
InputData1(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
InputData1(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
InputData1(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
CalcIntToNByte(CLng(CardID), InputData1, 14, 17)
If OverWrite = True Then InputData1(18) = 1 Else InputData1(18) = 0
InputData1(19) = idxDesignation
InputData1(20) = idxDepartment
For idx = 21 To 28
InputData1(idx) = &H0
Next idx
If FirstName_Data.Length < 30 Then ReDim Preserve FirstName_Data(29)
For idx = 29 To 58
InputData1(idx) = FirstName_Data(idx - 29)
Next idx

If LastName_Data.Length < 30 Then ReDim Preserve LastName_Data(29)
For idx = 59 To 88
InputData1(idx) = LastName_Data(idx - 59)
Next idx


InputData1(89) = idxGroup : If Status = True Then InputData1(90) = 1 Else InputData1(90) = 0
InputData1(91) = WorkMode
InputData1(92) = CInt(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1))
InputData1(93) = CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")))
InputData1(94) = CInt(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1))
InputData1(95) = CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")))
If EmployeeID_Data.Length < 15 Then ReDim Preserve EmployeeID_Data(14)
For idx = 96 To 110
InputData1(idx) = EmployeeID_Data(idx - 96)
Next idx

InputData1(111) = 0 : InputData1(112) = 0
InputData1(113) = RegisterMode
If CheckExpire = False Then
InputData1(114) = 0
InputData1(115) = Now.Year - 2000 : InputData1(116) = Now.Month : InputData1(117) = Now.Day
InputData1(118) = Now.Year - 2000 : InputData1(119) = Now.Month : InputData1(120) = Now.Day
Else
InputData1(114) = 1
If ExpireDateStart.Year >= 2000 Then InputData1(115) = ExpireDateStart.Year - 2000 Else InputData1(115) = ExpireDateStart.Year
InputData1(116) = ExpireDateStart.Month : InputData1(117) = ExpireDateStart.Day
If ExpireDateEnd.Year >= 2000 Then InputData1(118) = ExpireDateEnd.Year - 2000 Else InputData1(118) = ExpireDateEnd.Year
InputData1(119) = ExpireDateEnd.Month : InputData1(120) = ExpireDateEnd.Day
End If
If Password_Data.Length < 10 Then ReDim Preserve Password_Data(9)
For idx = 121 To 130
InputData1(idx) = Password_Data(idx - 121)
Next idx
InputData1(131) = NF
CalcIntToNByte(TemplateSize, InputData1, 132, 133)

Select Case NF
Case Is = 0
' The fingerprint data starts at 134 here, six later than in the plain layout, so the checksum
' index and the closing-byte index also move by six.
InputData1(134) = CheckSum(InputData1, UBound(InputData1))
InputData1(135) = &H3
Case Is = 1
If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
For idx = 134 To 134 + TemplateSize - 1
InputData1(idx) = FingerData(idx - 134)
Next idx
InputData1(134 + TemplateSize) = CheckSum(InputData1, UBound(InputData1))
InputData1(135 + TemplateSize) = &H3
Case Is = 2
If FingerData.Length < (TemplateSize * 2) Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
For idx = 134 To 134 + 2 * TemplateSize - 1
InputData1(idx) = FingerData(idx - 134)
Next idx
InputData1(134 + TemplateSize * 2) = CheckSum(InputData1, UBound(InputData1))
InputData1(135 + TemplateSize * 2) = &H3
End Select

mySocket.Send(InputData1)
ReceiveReply(mySocket, RTN_Data)
mySocket.Close()
End If

' Byte 7 of the reply holds the terminal's status. It is stored even when it is nonzero, so
' callers can read the failure code from __Result.
__Result = RTN_Data(7)
If RTN_Data(7) = 0 Then RegUserData_RU = True Else RegUserData_RU = False

Catch ex As SocketException
' A socket failure sets __Result to 99 and then reaches the caller as an ArgumentException
' carrying the socket message, not as a False return.
__Result = 99
RegUserData_RU = False
Throw New ArgumentException(ex.Message)
End Try
End Function

End Class
