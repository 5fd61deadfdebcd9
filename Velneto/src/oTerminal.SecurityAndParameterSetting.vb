' Sends security and configuration commands to a terminal over TCP, using a new connection for
' each call. Each function connects to IPAddress and Port and builds one request frame: bytes 6
' and 2, the frame length passed for bytes 2 to 5, TerminalID, a command code at byte 7, an
' optional six-byte access key, the payload, CheckSum's result and a closing 3. It then sends the
' frame, fills a buffer through ReceiveReply and reads reply byte 7. The shared __Result field
' receives that status, _ERR_INPUT_ERROR for rejected input, or -5, so callers read it after a
' call to learn why it failed.
Partial Public Class oTerminal

    ''' <summary>
    ''' Sends command 43 with the new password as exactly six bytes and returns True only when the
    ''' terminal answers with status 0. Short passwords are padded with zero bytes and characters
    ''' after the sixth are dropped, so "1234" goes out as 49 50 51 52 0 0 and "abcdefgh" goes out
    ''' as "abcdef".
    ''' </summary>
    Public Function ChangeTerminalPassword(ByVal strPassword As String) As Boolean
        Dim SocketClient As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim bTerminalPassword(5) As Byte
        Dim bBuffer(512) As Byte
        Dim bCommand() As Byte
        Dim bCommandAuthtication() As Byte
        Try
            ' GetBytes replaces the array declared above, so its length now follows the string: an
            ' empty string gives zero bytes, and ASCII encoding turns characters outside ASCII
            ' into question marks.
            bTerminalPassword = System.Text.Encoding.ASCII.GetBytes(strPassword.ToCharArray)
            ' Zero-padding to six bytes guarantees that indexes 0 to 5 exist below; a longer
            ' result keeps its extra bytes, but only the first six are copied into the frame.
            If bTerminalPassword.Length < 6 Then ReDim Preserve bTerminalPassword(5)

            ' The receive timeout limits how long ReceiveReply can block; when it expires the
            ' socket raises a SocketException, which the Catch below handles.
            SocketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            SocketClient.ReceiveBufferSize = 512
            SocketClient.Connect(IPAddress, Port)

            ' An empty access key selects the shorter frame with no key bytes; any other value
            ' must pass the 17-character check before six key bytes are inserted after the command
            ' code.
            If __AccessKey = "" Then
                ' The unkeyed frame is 16 bytes: header at 0 to 7, password at 8 to 13, checksum
                ' at 14 and the closing 3 at 15.
                ReDim bCommand(15)
                bCommand(0) = 6
                bCommand(1) = 2
                ' The value passed is always the frame's total byte count (16 here, for indices 0
                ' to 15), together with positions 2 and 5; every frame in this class keeps to this
                ' rule, so resizing a frame means changing both numbers.
                CalcIntToNByte(16, bCommand, 2, 5)
                bCommand(6) = TerminalID
                bCommand(7) = 43
                bCommand(8) = bTerminalPassword(0)
                bCommand(9) = bTerminalPassword(1)
                bCommand(10) = bTerminalPassword(2)
                bCommand(11) = bTerminalPassword(3)
                bCommand(12) = bTerminalPassword(4)
                bCommand(13) = bTerminalPassword(5)
                ' Order matters: CheckSum is given the whole array up to UBound while the checksum
                ' slot and the last byte are still zero, so writing the closing 3 first could
                ' change the bytes it reads.
                bCommand(14) = CheckSum(bCommand, UBound(bCommand))
                bCommand(15) = 3

                SocketClient.Send(bCommand)
                ReceiveReply(SocketClient, bBuffer)
                ' Closing here and again in Finally does no harm, because Socket.Close may be
                ' called more than once.
                SocketClient.Close()
            Else
                ' This length test runs after Connect, so a malformed key still opens a
                ' connection; Exit Function inside the Try still runs Finally, which closes the
                ' socket.
                If __AccessKey.Trim.Length <> 17 Then
                    ChangeTerminalPassword = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ' The keyed frame is 22 bytes: key at 8 to 13, password at 14 to 19, checksum
                    ' at 20 and the closing 3 at 21.
                    ReDim bCommandAuthtication(21)
                    bCommandAuthtication(0) = 6
                    bCommandAuthtication(1) = 2
                    CalcIntToNByte(22, bCommandAuthtication, 2, 5)
                    bCommandAuthtication(6) = TerminalID
                    bCommandAuthtication(7) = 43
                    ' Six hex pairs are read at character positions 1, 4, 7, 10, 13 and 16, and
                    ' the characters between them are skipped without being checked. For
                    ' "1A-2B-3C-4D-5E-6F" bytes 8 to 13 become 26, 43, 60, 77, 94 and 111. A pair
                    ' that is not hex throws FormatException, which this function does not catch.
                    bCommandAuthtication(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                    bCommandAuthtication(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                    bCommandAuthtication(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                    bCommandAuthtication(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                    bCommandAuthtication(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                    bCommandAuthtication(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                    bCommandAuthtication(14) = bTerminalPassword(0)
                    bCommandAuthtication(15) = bTerminalPassword(1)
                    bCommandAuthtication(16) = bTerminalPassword(2)
                    bCommandAuthtication(17) = bTerminalPassword(3)
                    bCommandAuthtication(18) = bTerminalPassword(4)
                    bCommandAuthtication(19) = bTerminalPassword(5)
                    bCommandAuthtication(20) = CheckSum(bCommandAuthtication, UBound(bCommandAuthtication))
                    bCommandAuthtication(21) = 3

                    SocketClient.Send(bCommandAuthtication)
                    ReceiveReply(SocketClient, bBuffer)
                    SocketClient.Close()
                End If
            End If
            ' Byte 7 of the reply is the terminal's status, and 0 means success. A socket error,
            ' including a receive timeout, skips this line and sets __Result to -5.
            __Result = bBuffer(7)
            If bBuffer(7) = 0 Then
                ChangeTerminalPassword = True
            Else
                ChangeTerminalPassword = False
            End If
        Catch ex As System.Net.Sockets.SocketException
            ' Only SocketException is handled here; a null password or a key with bad hex throws
            ' past this Catch and reaches the caller once Finally has closed the socket.
            __Result = -5
            ChangeTerminalPassword = False
        Finally
            SocketClient.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command 36 with no payload and returns reply byte 8 as the current level, or -1 on any
    ''' failure. A reply byte ranges from 0 to 255, so -1 never collides with a reported level, and
    ''' __Result tells which failure happened.
    ''' </summary>
    Public Function CheckSecurityLevel() As Integer
        Dim SocketClient As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim bBuffer(512) As Byte
        Dim bCommand() As Byte
        Dim bCommandAuthtication() As Byte
        Try
            SocketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            SocketClient.ReceiveBufferSize = 512
            SocketClient.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The unkeyed query is 10 bytes: header at 0 to 7, checksum at 8 and the closing 3
                ' at 9.
                ReDim bCommand(9)
                bCommand(0) = 6
                bCommand(1) = 2
                CalcIntToNByte(10, bCommand, 2, 5)
                bCommand(6) = TerminalID
                bCommand(7) = 36
                bCommand(8) = CheckSum(bCommand, UBound(bCommand))
                bCommand(9) = 3

                SocketClient.Send(bCommand)
                ReceiveReply(SocketClient, bBuffer)
                SocketClient.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    CheckSecurityLevel = -1
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ' The keyed query is 16 bytes: key at 8 to 13, checksum at 14 and the closing
                    ' 3 at 15; the key is parsed the same way as in ChangeTerminalPassword.
                    ReDim bCommandAuthtication(15)
                    bCommandAuthtication(0) = 6
                    bCommandAuthtication(1) = 2
                    CalcIntToNByte(16, bCommandAuthtication, 2, 5)
                    bCommandAuthtication(6) = TerminalID
                    bCommandAuthtication(7) = 36
                    bCommandAuthtication(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                    bCommandAuthtication(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                    bCommandAuthtication(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                    bCommandAuthtication(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                    bCommandAuthtication(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                    bCommandAuthtication(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                    bCommandAuthtication(14) = CheckSum(bCommandAuthtication, UBound(bCommandAuthtication))
                    bCommandAuthtication(15) = 3

                    SocketClient.Send(bCommandAuthtication)
                    ReceiveReply(SocketClient, bBuffer)
                    SocketClient.Close()
                End If
            End If
            __Result = bBuffer(7)
            If bBuffer(7) = 0 Then
                ' Byte 8 is read as the level only after status 0; on any other status the
                ' function returns -1 and leaves the status in __Result.
                CheckSecurityLevel = bBuffer(8)
            Else
                CheckSecurityLevel = -1
            End If
        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            CheckSecurityLevel = -1
        Finally
            SocketClient.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command 37 carrying a level from 1 to 5 in a single byte placed after the header or
    ''' the key, and returns True when the terminal answers with status 0.
    ''' </summary>
    Public Function AdjustSecurityLevel(ByVal nSecurityLevel As Integer) As Boolean
        Dim bBuffer(512) As Byte
        Dim bCommand() As Byte
        Dim bCommandAuthtication() As Byte
        Dim SocketClient As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Try
            ' The range check runs before Connect, so a level of 0 or 6 returns False with
            ' _ERR_INPUT_ERROR and sends nothing; Finally still closes the socket, which was never
            ' connected.
            If nSecurityLevel > 5 Or nSecurityLevel < 1 Then
                AdjustSecurityLevel = False
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Exit Function
            End If

            SocketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            SocketClient.ReceiveBufferSize = 512
            SocketClient.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The unkeyed frame is 11 bytes: level at 8, checksum at 9 and the closing 3 at
                ' 10.
                ReDim bCommand(10)
                bCommand(0) = 6
                bCommand(1) = 2
                CalcIntToNByte(11, bCommand, 2, 5)
                bCommand(6) = TerminalID
                bCommand(7) = 37
                bCommand(8) = nSecurityLevel
                bCommand(9) = CheckSum(bCommand, UBound(bCommand))
                bCommand(10) = 3

                SocketClient.Send(bCommand)
                ReceiveReply(SocketClient, bBuffer)
                SocketClient.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AdjustSecurityLevel = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ' The keyed frame is 17 bytes: key at 8 to 13, level at 14, checksum at 15 and
                    ' the closing 3 at 16.
                    ReDim bCommandAuthtication(16)
                    bCommandAuthtication(0) = 6
                    bCommandAuthtication(1) = 2
                    CalcIntToNByte(17, bCommandAuthtication, 2, 5)
                    bCommandAuthtication(6) = TerminalID
                    bCommandAuthtication(7) = 37
                    bCommandAuthtication(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                    bCommandAuthtication(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                    bCommandAuthtication(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                    bCommandAuthtication(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                    bCommandAuthtication(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                    bCommandAuthtication(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                    bCommandAuthtication(14) = nSecurityLevel
                    bCommandAuthtication(15) = CheckSum(bCommandAuthtication, UBound(bCommandAuthtication))
                    bCommandAuthtication(16) = 3

                    SocketClient.Send(bCommandAuthtication)
                    ReceiveReply(SocketClient, bBuffer)
                    SocketClient.Close()
                End If
            End If
            __Result = bBuffer(7)
            If bBuffer(7) = 0 Then
                AdjustSecurityLevel = True
            Else
                AdjustSecurityLevel = False
            End If
        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            AdjustSecurityLevel = False
        Finally
            SocketClient.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command 44 with one flag byte. The return value reports only whether the terminal
    ''' accepted the command with status 0, not which setting is now in force.
    ''' </summary>
    Public Function DuplicateFPEnrolled(ByVal isAllow As Boolean) As Boolean
        Dim bBuffer(512) As Byte
        Dim bCommand() As Byte
        Dim bCommandAuthtication() As Byte
        Dim SocketClient As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Try

            SocketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            SocketClient.ReceiveBufferSize = 512
            SocketClient.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim bCommand(10)
                bCommand(0) = 6
                bCommand(1) = 2
                CalcIntToNByte(11, bCommand, 2, 5)
                bCommand(6) = TerminalID
                bCommand(7) = 44
                ' The flag is inverted in both frame shapes: isAllow True sends 0 and False sends
                ' 1.
                If isAllow = True Then
                    bCommand(8) = 0
                Else
                    bCommand(8) = 1
                End If
                bCommand(9) = CheckSum(bCommand, UBound(bCommand))
                bCommand(10) = 3

                SocketClient.Send(bCommand)
                ReceiveReply(SocketClient, bBuffer)
                SocketClient.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DuplicateFPEnrolled = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ' The keyed frame has the same 17-byte layout as AdjustSecurityLevel's, with
                    ' the flag at 14 in place of the level.
                    ReDim bCommandAuthtication(16)
                    bCommandAuthtication(0) = 6
                    bCommandAuthtication(1) = 2
                    CalcIntToNByte(17, bCommandAuthtication, 2, 5)
                    bCommandAuthtication(6) = TerminalID
                    bCommandAuthtication(7) = 44
                    bCommandAuthtication(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                    bCommandAuthtication(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                    bCommandAuthtication(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                    bCommandAuthtication(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                    bCommandAuthtication(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                    bCommandAuthtication(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                    If isAllow = True Then
                        bCommandAuthtication(14) = 0
                    Else
                        bCommandAuthtication(14) = 1
                    End If
                    bCommandAuthtication(15) = CheckSum(bCommandAuthtication, UBound(bCommandAuthtication))
                    bCommandAuthtication(16) = 3

                    SocketClient.Send(bCommandAuthtication)
                    ReceiveReply(SocketClient, bBuffer)
                    SocketClient.Close()
                End If
            End If
            __Result = bBuffer(7)
            If bBuffer(7) = 0 Then
                DuplicateFPEnrolled = True
            Else
                DuplicateFPEnrolled = False
            End If
        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            DuplicateFPEnrolled = False
        Finally
            SocketClient.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command 46 and rebuilds the password from reply bytes 8 to 13. Every failure returns
    ''' the string "-1", so a stored password that reads "-1" can be told apart from a failure only
    ''' by __Result being 0.
    ''' </summary>
    Public Function GetTerminalPassword() As String
        Dim SocketClient As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim bBuffer(512) As Byte
        Dim bCommand() As Byte
        Dim bCommandAuthtication() As Byte
        Try
            SocketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            SocketClient.ReceiveBufferSize = 512
            SocketClient.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The unkeyed request is 10 bytes with no payload, the same layout as
                ' CheckSecurityLevel's apart from the command code.
                ReDim bCommand(9)
                bCommand(0) = 6
                bCommand(1) = 2
                CalcIntToNByte(10, bCommand, 2, 5)
                bCommand(6) = TerminalID
                bCommand(7) = 46
                bCommand(8) = CheckSum(bCommand, UBound(bCommand))
                bCommand(9) = 3

                SocketClient.Send(bCommand)
                ReceiveReply(SocketClient, bBuffer)
                SocketClient.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetTerminalPassword = "-1"
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ReDim bCommandAuthtication(15)
                    bCommandAuthtication(0) = 6
                    bCommandAuthtication(1) = 2
                    CalcIntToNByte(16, bCommandAuthtication, 2, 5)
                    bCommandAuthtication(6) = TerminalID
                    bCommandAuthtication(7) = 46
                    bCommandAuthtication(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                    bCommandAuthtication(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                    bCommandAuthtication(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                    bCommandAuthtication(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                    bCommandAuthtication(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                    bCommandAuthtication(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                    bCommandAuthtication(14) = CheckSum(bCommandAuthtication, UBound(bCommandAuthtication))
                    bCommandAuthtication(15) = 3

                    SocketClient.Send(bCommandAuthtication)
                    ReceiveReply(SocketClient, bBuffer)
                    SocketClient.Close()
                End If
            End If
            __Result = bBuffer(7)
            If bBuffer(7) = 0 Then
                Dim strTerminalPassword As String = ""
                Dim i As Integer
                ' The loop stops at the first zero byte, which removes the padding
                ' ChangeTerminalPassword adds: reply bytes 49 50 51 52 0 0 give "1234". At most
                ' six characters come back, and a zero at byte 8 gives an empty string.
                For i = 8 To 13
                    If bBuffer(i) = 0 Then Exit For
                    strTerminalPassword = strTerminalPassword & Chr(bBuffer(i))
                Next
                GetTerminalPassword = strTerminalPassword
            Else
                GetTerminalPassword = "-1"
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            GetTerminalPassword = "-1"

        Finally
            SocketClient.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command 38 with a parameter number and a value whose width depends on that number.
    ''' Only the numbers 0 to 25 are accepted; any other returns False with _ERR_INPUT_ERROR.
    ''' </summary>
    Public Function SetSystemParameter(ByVal setParameter As Integer, ByVal bValue() As Byte) As Boolean
        Dim bBuffer(512) As Byte
        Dim bCommand() As Byte
        Dim bCommandAuthtication() As Byte
        Dim nValueSize As Integer
        Dim nLoop As Integer

        Dim SocketClient As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        ' This table sets nValueSize, which sizes both frame shapes and both copy loops. The
        ' Select runs before the Try, so a rejected number returns before Connect and never
        ' reaches Finally.
        Select Case setParameter
            Case 0, 1
                nValueSize = 15
                ' ReDim Preserve gives the ByVal parameter a new array, so the caller's array
                ' stays unchanged. Short values are zero-padded; longer ones keep their extra
                ' bytes, which are not sent.
                If bValue.Length < 15 Then ReDim Preserve bValue(14)
            Case 2, 3, 4, 6, 7, 8, 9, 10, 12, 13, 15, 16, 17, 18, 19, 24
                nValueSize = 1
                If bValue.Length < 1 Then ReDim Preserve bValue(0)
            Case 5
                nValueSize = 64
                ' Unlike the other cases this one resizes every time, trimming or padding the
                ' value to exactly 64 bytes.
                ReDim Preserve bValue(63)
            Case 14, 20, 21, 22, 23
                nValueSize = 4
                If bValue.Length < 4 Then ReDim Preserve bValue(3)
            Case 11, 25
                nValueSize = 2
                If bValue.Length < 2 Then ReDim Preserve bValue(1)
            Case Else
                SetSystemParameter = False
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Exit Function
        End Select
        Try
            SocketClient.ReceiveTimeout = __INT_ReceiveTimeOut
            SocketClient.ReceiveBufferSize = 512
            SocketClient.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The unkeyed frame is 11 + nValueSize bytes. For parameter 11 (two bytes) that is
                ' 13: number at 8, value at 9 and 10, checksum at 11 and the closing 3 at 12.
                ReDim bCommand(10 + nValueSize)
                bCommand(0) = 6
                bCommand(1) = 2
                CalcIntToNByte(11 + nValueSize, bCommand, 2, 5)
                bCommand(6) = TerminalID
                bCommand(7) = 38
                ' The number fits in one byte, because every case the table accepts lies between 0
                ' and 25.
                bCommand(8) = setParameter
                ' Only nValueSize bytes are copied, so this loop depends on the padding above to
                ' keep every index within bValue.
                For nLoop = 0 To nValueSize - 1
                    bCommand(nLoop + 9) = bValue(nLoop)
                Next
                bCommand(9 + nValueSize) = CheckSum(bCommand, UBound(bCommand))
                bCommand(10 + nValueSize) = 3

                SocketClient.Send(bCommand)
                ReceiveReply(SocketClient, bBuffer)
                SocketClient.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    SetSystemParameter = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ' The keyed frame is 17 + nValueSize bytes. For parameter 5 that is 81: key at
                    ' 8 to 13, number at 14, value at 15 to 78, checksum at 79 and the closing 3
                    ' at 80.
                    ReDim bCommandAuthtication(16 + nValueSize)
                    bCommandAuthtication(0) = 6
                    bCommandAuthtication(1) = 2
                    CalcIntToNByte(17 + nValueSize, bCommandAuthtication, 2, 5)
                    bCommandAuthtication(6) = TerminalID
                    bCommandAuthtication(7) = 38
                    bCommandAuthtication(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                    bCommandAuthtication(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                    bCommandAuthtication(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                    bCommandAuthtication(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                    bCommandAuthtication(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                    bCommandAuthtication(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                    bCommandAuthtication(14) = setParameter
                    For nLoop = 0 To nValueSize - 1
                        bCommandAuthtication(nLoop + 15) = bValue(nLoop)
                    Next
                    bCommandAuthtication(15 + nValueSize) = CheckSum(bCommandAuthtication, UBound(bCommandAuthtication))
                    bCommandAuthtication(16 + nValueSize) = 3

                    SocketClient.Send(bCommandAuthtication)
                    ReceiveReply(SocketClient, bBuffer)
                    SocketClient.Close()
                End If
            End If
            ' Success means only that the terminal answered the write with status 0; the value is
            ' not read back to confirm it.
            __Result = bBuffer(7)
            If bBuffer(7) = 0 Then
                SetSystemParameter = True
            Else
                SetSystemParameter = False
            End If
        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            SetSystemParameter = False
        Finally
            SocketClient.Close()
        End Try

    End Function

End Class
