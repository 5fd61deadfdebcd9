' Reads and writes terminal settings over TCP: numbered system parameters, a log-on ID and
' password for levels 0 and 1, and a list of up to five administrator IDs. Each public method
' opens its own socket to IPAddress and Port, sends one framed request, fills RecBuffer through
' ReceiveReply and closes the socket in Finally. Every request starts with bytes 6 and 2, then the
' total frame length in bytes 2–5, TerminalID at 6 and a command code at 7. When __AccessKey is
' set, six key bytes follow. Then come the payload, a CheckSum byte and a closing 3. The reply's
' byte 7 is copied into the shared __Result, where 0 means success; bad input sets
' _ERR_INPUT_ERROR and a SocketException sets -5.
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

#Region "Exposed Method: GetSystemParameter"
    Public Function GetSystemParameter(ByVal getParameter As Integer) As Array
        Dim RecBuffer(512) As Byte
        Dim ReturnBuffer(5) As Byte
        Dim myArray() As Integer = {-1}
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim i As Integer
        Dim j As Integer
        ' Maps each parameter number to its reply payload length i and a ReturnBuffer of exactly
        ' that size, e.g. 14 gives 4 bytes and 0 gives 15. Any unlisted number, including a
        ' negative one, returns {-1} with the input error before any connection is attempted.
        Select Case getParameter
            Case 0, 1
                i = 15
                ReDim ReturnBuffer(14)
            Case 2, 3, 4, 6, 7, 8, 9, 10, 12, 13, 15, 16, 17, 18, 19, 24
                i = 1
                ReDim ReturnBuffer(0)
            Case 5
                i = 64
                ReDim ReturnBuffer(63)
            Case 14, 20, 21, 22, 23
                i = 4
                ReDim ReturnBuffer(3)
            Case 11, 25
                i = 2
                ReDim ReturnBuffer(1)
            Case Else
                GetSystemParameter = myArray
                __Result = _ReturnCode._ERR_INPUT_ERROR

                Exit Function
        End Select

        Try
            objSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            objSocket.ReceiveBufferSize = 512
            objSocket.Connect(IPAddress, Port)
            ' An empty key selects the 11-byte frame with the parameter number at byte 8.
            ' Otherwise a 17-byte frame carries six key bytes at 8–13 and the parameter at 14.
            If __AccessKey = "" Then 'message without AccessKey
                Dim SendBuffer(10) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                ' The length written into bytes 2–5 is the whole frame, equal to the array length:
                ' 11 here, 17 in the keyed frame.
                CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H2D
                SendBuffer(8) = getParameter
                ' The checksum is taken only after every earlier field is written, passing the
                ' index of the last byte, so it must stay after all payload writes.
                SendBuffer(9) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(10) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            Else
                ' The key length is checked only after the connection is open. A trimmed length
                ' other than 17 returns the input error, and Finally still closes the socket.
                If __AccessKey.Trim.Length <> 17 Then
                    GetSystemParameter = myArray
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                'message with AccessKey
                Dim SendBuffer(16) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(17, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H2D
                ' Six hex pairs are read from characters 1, 4, 7, 10, 13 and 16 of the
                ' 17-character key, skipping the single character between pairs. A pair that is
                ' not hex throws FormatException, which the SocketException handler does not
                ' catch.
                SendBuffer(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer(14) = getParameter
                SendBuffer(15) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(16) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            End If

            ' Reply byte 7 is the status for every command here. On status 0 the payload begins at
            ' reply byte 9.
            __Result = RecBuffer(7)
            If RecBuffer(7) = 0 Then
                ' For parameter 5 the count comes from the frame length in reply bytes 2–5 minus
                ' 11 framing bytes, so a reported length of 43 copies 32 bytes.
                If getParameter = 5 Then i = HexToDec(Hex(RecBuffer(2)).PadLeft(2, "0") & Hex(RecBuffer(3)).PadLeft(2, "0") & Hex(RecBuffer(4)).PadLeft(2, "0") & Hex(RecBuffer(5)).PadLeft(2, "0")) - 11
                ' This clamp stops a large reported length from overrunning ReturnBuffer: a length
                ' of 100 gives 89, which is cut to 64. Bytes past i stay zero, and a count of zero
                ' or less copies nothing.
                If i > ReturnBuffer.Length Then i = ReturnBuffer.Length
                For j = 0 To i - 1
                    ReturnBuffer(j) = RecBuffer(j + 9)
                Next
                GetSystemParameter = ReturnBuffer
            Else
                ' A failure returns the Integer array {-1}, while success returns a Byte array, so
                ' the type and __Result both tell the cases apart.
                GetSystemParameter = myArray
            End If
        Catch ex As Net.Sockets.SocketException
            ' -5 marks a SocketException from connecting, sending or receiving.
            __Result = -5
            GetSystemParameter = myArray
        Finally
            objSocket.Close()
        End Try
    End Function


#End Region


#Region "Exposed Method: SetWEBLogOnPassword"
    Public Function SetWEBLogOnPassword(ByVal nLevel As Integer, ByVal strID As String, ByVal strPassword As String) As Boolean
        Dim RecBuffer(512) As Byte
        Dim PasswordBuffer(34) As Byte
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim byID(46) As Byte
        Dim i As Integer

        '參數檢查
        If nLevel < 0 Or nLevel > 1 Then
            ' Only levels 0 and 1 are accepted; anything else returns False before connecting.
            SetWEBLogOnPassword = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        ' The length rule uses the trimmed ID, but the untrimmed string is encoded, so surrounding
        ' spaces still take bytes. ReDim Preserve then pads with zeros or truncates to exactly 47
        ' bytes, so "admin" becomes 5 ASCII bytes and 42 zeros.
        If strID.Trim.Length = 0 Or strID.Trim.Length > 47 Then
            SetWEBLogOnPassword = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        Else
            ' Encoding.ASCII turns any non-ASCII character into '?'.
            byID = System.Text.Encoding.ASCII.GetBytes(strID.ToCharArray)
            ReDim Preserve byID(46)
        End If

        ' The password follows the same rule with a fixed field of 35 bytes, zero-padded or
        ' truncated.
        If strPassword.Trim.Length = 0 Or strPassword.Trim.Length > 35 Then
            SetWEBLogOnPassword = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        Else
            PasswordBuffer = System.Text.Encoding.ASCII.GetBytes(strPassword.ToCharArray)
            ReDim Preserve PasswordBuffer(34)
        End If

        Try
            '連制TCPIP
            objSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            objSocket.ReceiveBufferSize = 512
            objSocket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' The 93-byte layout holds the level at 8, the ID at 9–55, the password at 56–90,
                ' the checksum at 91 and the closing 3 at 92 (9 + 47 + 35 + 2 = 93).
                Dim SendBuffer(92) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(93, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H14
                SendBuffer(8) = nLevel
                For i = 0 To 46
                    SendBuffer(i + 9) = byID(i)
                Next
                For i = 0 To 34
                    SendBuffer(i + 56) = PasswordBuffer(i)
                Next
                SendBuffer(91) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(92) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    SetWEBLogOnPassword = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The keyed frame shifts every payload field by the six key bytes, giving 99 bytes
                ' with the level at 14, the ID at 15–61 and the password at 62–96.
                Dim SendBuffer(98) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(99, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H14
                SendBuffer(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer(14) = nLevel
                For i = 0 To 46
                    SendBuffer(i + 15) = byID(i)
                Next
                For i = 0 To 34
                    SendBuffer(i + 62) = PasswordBuffer(i)
                Next
                SendBuffer(97) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(98) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            End If

            __Result = RecBuffer(7)
            ' True only when the terminal reports status 0; any other status returns False with
            ' that status left in __Result.
            If RecBuffer(7) = 0 Then
                SetWEBLogOnPassword = True
            Else
                SetWEBLogOnPassword = False
            End If
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            SetWEBLogOnPassword = False
        Finally
            objSocket.Close()
        End Try
    End Function

#End Region

#Region "Exposed Method: GetWEBLogOnPassword"
    Public Function GetWEBLogOnPassword(ByVal nLevel As Integer) As String
        Dim RecBuffer(512) As Byte
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' The level must be 0 or 1. Every failure in this method returns the string "-1" rather
        ' than Nothing.
        If nLevel < 0 Or nLevel > 1 Then
            GetWEBLogOnPassword = "-1"
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        Try
            '連制TCPIP
            objSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            objSocket.ReceiveBufferSize = 512
            objSocket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' The request payload is only the level byte, so the frame is 11 bytes, or 17 with
                ' a key.
                Dim SendBuffer(10) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H15
                SendBuffer(8) = nLevel
                SendBuffer(9) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(10) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetWEBLogOnPassword = "-1"
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                Dim SendBuffer(16) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(17, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H15
                SendBuffer(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer(14) = nLevel
                SendBuffer(15) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(16) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            End If

            __Result = RecBuffer(7)
            If RecBuffer(7) = 0 Then
                Dim i As Integer
                Dim returnID As String
                returnID = ""
                ' The reply holds the ID in bytes 8–54 (47 bytes) and the password in 55–89 (35
                ' bytes). Each field ends early at its first zero byte, and the two are joined
                ' with a comma. An ID "admin" and password "1234" return "admin,1234", and an
                ' empty ID gives ",1234".
                For i = 8 To 46 + 8
                    If RecBuffer(i) = 0 Then Exit For
                    returnID = returnID & Chr(RecBuffer(i))
                Next
                returnID = returnID & ","
                For i = 47 + 8 To 47 + 42
                    If RecBuffer(i) = 0 Then Exit For
                    returnID = returnID & Chr(RecBuffer(i))
                Next
                GetWEBLogOnPassword = returnID
            Else
                GetWEBLogOnPassword = "-1"
            End If
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            GetWEBLogOnPassword = "-1"
        Finally
            objSocket.Close()
        End Try
    End Function
#End Region

#Region "Exposed Method: SetAdministratorID"
    Public Function SetAdministratorID(ByVal nCount As Integer, ByVal IDList() As Int32) As Boolean
        Dim RecBuffer(512) As Byte
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' byID is sized before nCount is checked, so a negative count sizes it as 0. nCount = 0
        ' gives an empty array and a frame with no IDs.
        Dim byID(Math.Max(nCount, 0) * 4 - 1) As Byte
        Dim i As Integer
        ' Accepts 0 to 5 IDs. IDList must hold exactly nCount entries, and every check runs before
        ' connecting.
        If nCount < 0 Or nCount > 5 Then
            SetAdministratorID = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        If IDList.Length <> nCount Then
            SetAdministratorID = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        For i = 0 To nCount - 1
            ' Each ID fills four bytes at i*4 to i*4+3, so three IDs give 12 bytes and a frame of
            ' 11 + 12 = 23 bytes, or 29 with a key. A negative ID does not fit and is rejected.
            If IDList(i) < 0 Then
                SetAdministratorID = False
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Exit Function
            End If
            CalcIntToNByte(IDList(i), byID, i * 4, i * 4 + 3)
        Next


        Try
            '連制TCPIP
            objSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            objSocket.ReceiveBufferSize = 512
            objSocket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' The frame is 11 + 4n bytes: the count at 8, the IDs from 9, the checksum at 9 +
                ' 4n and 3 at 10 + 4n. Five IDs give 31 bytes, and zero IDs give 11.
                Dim SendBuffer(10 + nCount * 4) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(11 + nCount * 4, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H16
                SendBuffer(8) = nCount
                For i = 0 To nCount * 4 - 1
                    SendBuffer(i + 9) = byID(i)
                Next
                SendBuffer(9 + nCount * 4) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(10 + nCount * 4) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    SetAdministratorID = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The keyed frame is 17 + 4n bytes, with the count at 14 and the IDs from 15.
                Dim SendBuffer(16 + nCount * 4) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(17 + nCount * 4, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H16
                SendBuffer(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer(14) = nCount
                For i = 0 To nCount * 4 - 1
                    SendBuffer(i + 15) = byID(i)
                Next
                SendBuffer(15 + nCount * 4) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(16 + nCount * 4) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            End If

            __Result = RecBuffer(7)
            ' Success is decided only by reply status 0; the IDs are not read back.
            If RecBuffer(7) = 0 Then
                SetAdministratorID = True
            Else
                SetAdministratorID = False
            End If
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            SetAdministratorID = False
        Finally
            objSocket.Close()
        End Try
    End Function
#End Region

#Region "Exposed Method: GetAdministratorID"
    Public Function GetAdministratorID() As Array
        Dim RecBuffer(512) As Byte
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' byID stays Nothing unless the reply lists at least one ID. So every failure path, and a
        ' reply with a count of 0, returns Nothing.
        Dim byID() As String
        Dim i As Integer

        Try
            '連制TCPIP
            objSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            objSocket.ReceiveBufferSize = 512
            objSocket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' The request has no payload: 10 bytes with command &H17, or 16 with a key.
                Dim SendBuffer(9) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H17
                SendBuffer(8) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(9) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetAdministratorID = byID
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                Dim SendBuffer(15) As Byte
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                CalcIntToNByte(16, SendBuffer, 2, 5)
                SendBuffer(6) = TerminalID
                SendBuffer(7) = &H17
                SendBuffer(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer(14) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(15) = 3
                objSocket.Send(SendBuffer)

                'WaitReceiving event
                ReceiveReply(objSocket, RecBuffer)
                objSocket.Close()
            End If

            __Result = RecBuffer(7)
            If RecBuffer(7) = 0 Then
                If RecBuffer(8) >= 1 Then
                    ' The count byte is clamped to how many 4-byte IDs fit after byte 9 of the
                    ' 513-byte RecBuffer, (513 − 9) \ 4 = 126. This keeps even a count of 255 from
                    ' reading past the buffer.
                    Dim nAdmin As Integer = Math.Min(CInt(RecBuffer(8)), (RecBuffer.Length - 9) \ 4)
                    ReDim byID(nAdmin - 1)
                    For i = 0 To nAdmin * 4 - 1 Step 4
                        ' ID k is read from the four bytes starting at 9 + 4k, first byte most
                        ' significant, turned into decimal and padded to 10 digits. Bytes 00 00 04
                        ' D2 give "0000001234".
                        byID(i \ 4) = HexToDec(Hex(RecBuffer(i + 9)).PadLeft(2, "0") & Hex(RecBuffer(i + 10)).PadLeft(2, "0") & Hex(RecBuffer(i + 11)).PadLeft(2, "0") & Hex(RecBuffer(i + 12)).PadLeft(2, "0")).ToString.PadLeft(10, "0")
                    Next
                End If
                ' On success the result is a String array, not the Int32 values that
                ' SetAdministratorID takes.
                GetAdministratorID = byID
            Else
                GetAdministratorID = byID
            End If
        Catch ex As Net.Sockets.SocketException
            ' A socket failure sets -5 and returns byID, which is still Nothing.
            __Result = -5
            GetAdministratorID = byID
        Finally
            objSocket.Close()
        End Try
    End Function
#End Region


End Class
