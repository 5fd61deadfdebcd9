' Registers a user record (card number, names, work schedule, validity dates, password and
' optional fingerprint templates) on a terminal over one TCP exchange. RegUserData_RU first checks
' its arguments, then encodes the text fields into fixed-width byte slots and builds a single
' command frame. The frame's layout shifts by six bytes when an access key is set. It then sends
' the frame and reads the reply. The method reads the class's connection settings, terminal ID and
' access key, and leaves its outcome code in __Result for the caller to inspect.
Option Explicit On

Imports System.Net.Sockets
Imports System.Text
Imports System.Net

Partial Public Class oTerminal

    ''' <summary>
    ''' Returns True only when the terminal's reply carries result code 0. Every other outcome
    ''' leaves a code in __Result: the input-error code for rejected arguments, -8 for a card number
    ''' above 4294967295, the terminal's own non-zero code, or 99 just before a socket failure is
    ''' rethrown as ArgumentException.
    ''' </summary>
    Public Function RegUserData_RU(ByVal CardID As String, Optional ByVal OverWrite As Boolean = True, Optional ByVal idxDesignation As Integer = 0, Optional ByVal idxDepartment As Integer = 0, Optional ByVal FirstName As String = "", Optional ByVal LastName As String = "", Optional ByVal idxGroup As Integer = 1, Optional ByVal Status As Boolean = True, Optional ByVal WorkMode As Integer = 4, Optional ByVal WorkTimeStart As String = "00:00", Optional ByVal WorkTimeEnd As String = "00:00", Optional ByVal EmployeeID As String = "", Optional ByVal RegisterMode As Integer = 4, Optional ByVal CheckExpire As Boolean = False, Optional ByVal ExpireDateStart As Date = Nothing, Optional ByVal ExpireDateEnd As Date = Nothing, Optional ByVal Password As String = "", Optional ByVal NF As Integer = 0, Optional ByVal TemplateSize As Integer = 352, Optional ByVal FingerData() As Integer = Nothing) As Boolean
        ' The limits mirror the fixed frame fields below: a four-byte card number, 30-byte name
        ' slots, a 15-byte employee ID slot and a one-byte group. Because Or does not
        ' short-circuit, every test is evaluated.
        If CardID.Trim.Length > 10 Or FirstName.Trim.Length > 30 Or LastName.Trim.Length > 30 Or EmployeeID.Trim.Length > 15 _
           Or idxGroup > 255 Or WorkMode > 7 Or RegisterMode > 4 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If
        ' Each time needs a colon because the hour and minute are split on its first colon further
        ' down.
        If InStr(WorkTimeStart, ":") = 0 Or InStr(WorkTimeEnd, ":") = 0 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If
        Try
            ' The card number must fit the four-byte card field. Non-numeric text makes CLng
            ' throw, and the Catch turns that into an input error instead of -8.
            If CLng(CardID) > 4294967295 Then
                __Result = -8
                Return False
            End If
        Catch ex As Exception
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End Try

        ' The reply buffer holds 513 bytes; ReceiveReply fills it, and only byte 7, the terminal's
        ' result code, is read afterwards.
        Dim recvbytes(512) As Byte
        Dim ConSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        'buffers
        Dim idx As Integer
        Dim pwd(9) As Byte
        Dim FirstNameByte(29) As Byte
        Dim LastNameByte(29) As Byte
        Dim EmployeeIDByte(14) As Byte
        Dim MyEncode As Encoding = Encoding.Default

        ' GetBytes returns new arrays, so the sizes declared above are replaced. Shorter results
        ' are zero-padded later with ReDim Preserve, and only the first 30, 15 or 10 bytes are
        ' ever copied into the frame.
        FirstNameByte = MyEncode.GetEncoding(MyEncode.HeaderName).GetBytes(Left(FirstName, 30).ToCharArray)
        LastNameByte = MyEncode.GetEncoding(MyEncode.HeaderName).GetBytes(Left(LastName, 30).ToCharArray)
        EmployeeIDByte = Encoding.ASCII.GetBytes(Left(EmployeeID, 15).ToCharArray)
        pwd = Encoding.ASCII.GetBytes(Left(Password, 10).ToCharArray)

        Try
            ' The receive timeout, address and port come from class settings; a refused connection
            ' or a timeout raises SocketException, which is handled at the end.
            ConSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            ConSocket.ReceiveBufferSize = 512
            ConSocket.Connect(IPAddress, Port)


            Dim sendbytes() As Byte
            ' An empty access key selects the plain frame. Any other value selects a frame with a
            ' six-byte key inserted after byte 7, which moves every later field six bytes up.
            If __AccessKey = "" Then
                '==For packed data without AccessKey==
                ReDim sendbytes(128 + NF * TemplateSize + 1)
                ' The plain frame is 130 + NF * TemplateSize bytes long. With NF = 1 and
                ' TemplateSize = 352 that is 482 bytes: the template fills bytes 128 to 479, the
                ' checksum sits at 480 and the closing 3 at 481.
                sendbytes(0) = 6
                sendbytes(1) = 2
                ' Bytes 2 to 5 carry the total frame length, the same value as the array length.
                CalcIntToNByte(128 + NF * TemplateSize + 2, sendbytes, 2, 5)
                sendbytes(6) = CByte(TerminalID())
                sendbytes(7) = 171
                ' The card number goes into bytes 8 to 11, the four-byte field that the 4294967295
                ' check protects.
                CalcIntToNByte(CLng(CardID), sendbytes, 8, 11)

                'OverWrite on duplicate ?
                If OverWrite Then
                    sendbytes(12) = &H1
                Else
                    sendbytes(12) = &H0
                End If
                sendbytes(13) = CByte(idxDesignation)
                sendbytes(14) = CByte(idxDepartment)

                For idx = 15 To 22
                    sendbytes(idx) = &H0
                Next idx

                'FirstName/Add First Name
                If FirstNameByte.Length < 30 Then
                    ' ReDim Preserve pads with zero bytes, so a short name is sent zero-filled to
                    ' the full 30-byte slot.
                    ReDim Preserve FirstNameByte(29)
                End If
                For idx = 23 To 52
                    sendbytes(idx) = FirstNameByte(idx - 23)
                Next idx
                'Last Name / Add Last Name
                If LastNameByte.Length < 30 Then
                    ReDim Preserve LastNameByte(29)
                End If
                For idx = 53 To 82
                    sendbytes(idx) = LastNameByte(idx - 53)
                Next idx
                'Add Group No.
                sendbytes(83) = CByte(idxGroup)

                'Status =enables or blocks the operation of the user
                If Status Then
                    sendbytes(84) = CByte(&H1)
                Else
                    sendbytes(84) = CByte(&H0)
                End If

                ' Add Work Mode
                sendbytes(85) = CByte(WorkMode)
                ' Hour and minute are split around the first colon. For "08:30" InStr gives 3,
                ' Left takes "08" (8), and Right takes 5 - 3 = 2 characters, "30" (30). Each part
                ' must be 0 to 255 or CByte overflows.
                sendbytes(86) = CByte(CInt(Left(WorkTimeStart, (InStr(WorkTimeStart, ":") - 1))))
                sendbytes(87) = CByte(CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":"))))
                sendbytes(88) = CByte(CInt(Left(WorkTimeEnd, (InStr(WorkTimeEnd, ":") - 1))))
                sendbytes(89) = CByte(CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":"))))

                'Add EmployeeID
                If EmployeeIDByte.Length < 15 Then
                    ReDim Preserve EmployeeIDByte(14)
                End If
                For idx = 90 To 104
                    sendbytes(idx) = EmployeeIDByte(idx - 90)
                Next idx

                sendbytes(105) = &H0
                sendbytes(106) = &H0

                'Add Register Mode
                sendbytes(107) = CByte(RegisterMode)

                ' Without an expiry check the flag is 0 and both date fields are filled with
                ' today's date, with the year counted from 2000.
                If CheckExpire = False Then
                    sendbytes(108) = &H0
                    sendbytes(109) = CByte(Now.Year - 2000)
                    sendbytes(110) = CByte(Now.Month)
                    sendbytes(111) = CByte(Now.Day)
                    sendbytes(112) = CByte(Now.Year - 2000)
                    sendbytes(113) = CByte(Now.Month)
                    sendbytes(114) = CByte(Now.Day)
                Else
                    sendbytes(108) = &H1
                    ' Years from 2000 on are sent as an offset, so 2025 becomes 25. Earlier years
                    ' go in unchanged, so a default Date, whose year is 1, is sent as 1, while a
                    ' year from 256 to 1999 makes CByte overflow.
                    If ExpireDateStart.Year >= 2000 Then
                        sendbytes(109) = CByte(ExpireDateStart.Year - 2000)
                    Else
                        sendbytes(109) = CByte(ExpireDateStart.Year)
                    End If
                    sendbytes(110) = CByte(ExpireDateStart.Month)
                    sendbytes(111) = CByte(ExpireDateStart.Day)
                    If ExpireDateEnd.Year >= 2000 Then
                        sendbytes(112) = CByte(ExpireDateEnd.Year - 2000)
                    Else
                        sendbytes(112) = CByte(ExpireDateEnd.Year)
                    End If
                    sendbytes(113) = CByte(ExpireDateEnd.Month)
                    sendbytes(114) = CByte(ExpireDateEnd.Day)
                End If

                'Add Add password
                If pwd.Length < 10 Then
                    ReDim Preserve pwd(9)
                End If
                For idx = 115 To 124
                    sendbytes(idx) = pwd(idx - 115)
                Next idx

                'Add NF
                sendbytes(125) = CByte(NF)
                ' The template size is written into bytes 126 and 127 whatever NF is, even when no
                ' template follows.
                CalcIntToNByte(TemplateSize, sendbytes, 126, 127)
                ' Only NF values 0, 1 and 2 get a checksum and the closing 3. For any other value
                ' no branch runs, and those trailing bytes stay zero.
                Select Case NF
                    Case 0
                        ' CheckSum runs over the whole frame while its own slot and the final byte
                        ' are still zero, because ReDim without Preserve zero-fills the new array.
                        sendbytes(128) = CByte(CheckSum(sendbytes, UBound(sendbytes)))
                        sendbytes(129) = 3
                    Case 1
                        ' A shorter FingerData is zero-padded to one full template. FingerData
                        ' must be supplied when NF is 1 or 2, and each element must fit CByte's 0
                        ' to 255 range.
                        If FingerData.Length < TemplateSize Then
                            ReDim Preserve FingerData(TemplateSize - 1)
                        End If
                        For idx = 128 To 128 + TemplateSize - 1
                            sendbytes(idx) = CByte(FingerData(idx - 128))
                        Next idx
                        sendbytes(128 + TemplateSize) = CByte(CheckSum(sendbytes, UBound(sendbytes)))
                        sendbytes(128 + TemplateSize + 1) = 3
                    Case 2
                        ' Two templates are sent back to back, so FingerData is padded to twice
                        ' TemplateSize and copied as one run.
                        If FingerData.Length < (TemplateSize * 2) Then
                            ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        End If
                        For idx = 128 To 128 + TemplateSize * 2 - 1
                            sendbytes(idx) = CByte(FingerData(idx - 128))
                        Next idx
                        sendbytes(128 + TemplateSize * 2) = CByte(CheckSum(sendbytes, UBound(sendbytes)))
                        sendbytes(128 + TemplateSize * 2 + 1) = 3
                End Select
                '========================================================

                ConSocket.Send(sendbytes)
                ' The reply is read on the same connection before the socket is closed.
                ReceiveReply(ConSocket, recvbytes)
                ConSocket.Close()

            Else
                '==Confirm the length of AccessKey==
                If Not (__AccessKey.Trim.Length = 17) Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                '-----With AccessKey----
                ReDim sendbytes(129 + NF * TemplateSize + 6)
                sendbytes(0) = 6
                sendbytes(1) = 2
                ' This frame is 136 + NF * TemplateSize bytes long, six more than the plain one.
                ' With NF = 0 the checksum lands at 134 and the closing 3 at 135.
                CalcIntToNByte(129 + NF * TemplateSize + 6 + 1, sendbytes, 2, 5)
                sendbytes(6) = CByte(TerminalID)
                sendbytes(7) = 171
                'Add Access Key 6 byte
                sendbytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                sendbytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                sendbytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                sendbytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                sendbytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                sendbytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                'Add Card 4 byte
                CalcIntToNByte(CLng(CardID), sendbytes, 14, 17)

                ''OverWrite on duplicate ?
                If OverWrite Then
                    sendbytes(18) = &H1
                Else
                    sendbytes(18) = &H0
                End If
                ' From here on, every field matches the plain frame, placed six bytes later.
                sendbytes(19) = CByte(idxDesignation)
                sendbytes(20) = CByte(idxDepartment)

                'REserve 8 byte
                For idx = 21 To 28
                    sendbytes(idx) = &H0
                Next idx

                'FirstName/Add First Name
                If FirstNameByte.Length < 30 Then
                    ReDim Preserve FirstNameByte(29)
                End If
                For idx = 29 To 58
                    sendbytes(idx) = FirstNameByte(idx - 29)
                Next idx
                'Last Name / Add Last Name
                If LastNameByte.Length < 30 Then
                    ReDim Preserve LastNameByte(29)
                End If
                For idx = 59 To 88
                    sendbytes(idx) = LastNameByte(idx - 59)
                Next idx

                'Add Group No.
                sendbytes(89) = CByte(idxGroup)

                'Status =enables or blocks the operation of the user
                If Status Then
                    sendbytes(90) = CByte(&H1)
                Else
                    sendbytes(90) = CByte(&H0)
                End If

                'Add Work Mode
                sendbytes(91) = CByte(WorkMode)
                sendbytes(92) = CByte(CInt(Left(WorkTimeStart, (InStr(WorkTimeStart, ":") - 1))))
                sendbytes(93) = CByte(CInt(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":"))))
                sendbytes(94) = CByte(CInt(Left(WorkTimeEnd, (InStr(WorkTimeEnd, ":") - 1))))
                sendbytes(95) = CByte(CInt(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":"))))

                'Add EmployeeID
                If EmployeeIDByte.Length < 15 Then
                    ReDim Preserve EmployeeIDByte(14)
                End If
                For idx = 96 To 110
                    sendbytes(idx) = EmployeeIDByte(idx - 96)
                Next idx

                sendbytes(111) = &H0
                sendbytes(112) = &H0

                'Add Register Mode
                sendbytes(113) = CByte(RegisterMode)

                ' This uses the same date rules as the plain frame, so today's date fills both
                ' fields when no expiry is checked.
                If CheckExpire = False Then
                    sendbytes(114) = &H0
                    sendbytes(115) = CByte(Now.Year - 2000)
                    sendbytes(116) = CByte(Now.Month)
                    sendbytes(117) = CByte(Now.Day)
                    sendbytes(118) = CByte(Now.Year - 2000)
                    sendbytes(119) = CByte(Now.Month)
                    sendbytes(120) = CByte(Now.Day)
                Else
                    sendbytes(114) = &H1
                    If ExpireDateStart.Year >= 2000 Then
                        sendbytes(115) = CByte(ExpireDateStart.Year - 2000)
                    Else
                        sendbytes(115) = CByte(ExpireDateStart.Year)
                    End If
                    sendbytes(116) = CByte(ExpireDateStart.Month)
                    sendbytes(117) = CByte(ExpireDateStart.Day)
                    If ExpireDateEnd.Year >= 2000 Then
                        sendbytes(118) = CByte(ExpireDateEnd.Year - 2000)
                    Else
                        sendbytes(118) = CByte(ExpireDateEnd.Year)
                    End If
                    sendbytes(119) = CByte(ExpireDateEnd.Month)
                    sendbytes(120) = CByte(ExpireDateEnd.Day)
                End If

                'Add Add password
                If pwd.Length < 10 Then
                    ReDim Preserve pwd(9)
                End If
                For idx = 121 To 130
                    sendbytes(idx) = pwd(idx - 121)
                Next idx

                'Add NF
                sendbytes(131) = CByte(NF)

                ' The template size goes into bytes 132 and 133; template data, if any, starts at
                ' 134.
                CalcIntToNByte(TemplateSize, sendbytes, 132, 133)
                Select Case NF
                    Case 0
                        ' As in the plain frame, the checksum covers the array while this slot and
                        ' the last byte are still zero.
                        sendbytes(134) = CByte(CheckSum(sendbytes, UBound(sendbytes)))
                        sendbytes(135) = 3
                    Case 1
                        If FingerData.Length < TemplateSize Then
                            ReDim Preserve FingerData(TemplateSize - 1)
                        End If
                        For idx = 134 To 134 + TemplateSize - 1
                            sendbytes(idx) = CByte(FingerData(idx - 134))
                        Next idx
                        sendbytes(134 + TemplateSize) = CByte(CheckSum(sendbytes, UBound(sendbytes)))
                        sendbytes(134 + TemplateSize + 1) = 3
                    Case 2
                        If FingerData.Length < (TemplateSize * 2) Then
                            ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        End If
                        For idx = 134 To 134 + TemplateSize * 2 - 1
                            sendbytes(idx) = CByte(FingerData(idx - 134))
                        Next idx
                        sendbytes(134 + TemplateSize * 2) = CByte(CheckSum(sendbytes, UBound(sendbytes)))
                        sendbytes(134 + TemplateSize * 2 + 1) = 3
                End Select
                '========================================================

                ConSocket.Send(sendbytes)
                ReceiveReply(ConSocket, recvbytes)
                ConSocket.Close()
            End If

            'Buffer responds from the device
            __Result = CInt(recvbytes(7)) 'result code 0 = no errors
            ' The raw reply byte is kept in __Result, so after a False result the caller can still
            ' read the terminal's own code.
            If recvbytes(7) = 0 Then '0 no error
                Return True
            Else
                Return False
            End If
        Catch msgEx As SocketException
            ' Failures in connecting, sending or receiving arrive as SocketException. Code 99 is
            ' recorded, and then the exception is rethrown as ArgumentException carrying only the
            ' message, so the False assignment never reaches a caller. Other exceptions, such as a
            ' CByte overflow, pass through unchanged.
            __Result = 99
            RegUserData_RU = False
            Throw New ArgumentException(msgEx.Message)
        Finally
            ' Finally closes the socket on every exit path, including early returns and exceptions
            ' that are not caught. The Close calls inside each branch run before this one.
            ConSocket.Close()
        End Try
    End Function
End Class
