' Sends single-command request packets to a networked access terminal over a fresh TCP connection
' per call, to read the anti-duress and door status data, switch a door relay, and add or delete
' holidays. Every method builds a frame with the same layout: the bytes 6 and 2, the total frame
' length written into bytes 2 to 5, TerminalID, a command byte, six key bytes when __AccessKey is
' not empty, the command data, a CheckSum byte, and a closing 3. ReceiveReply fills readBuf, and
' the terminal's result code is read from reply byte 7, with any returned data starting at byte 9.
' The outcome is stored in the shared __Result field: the reply code, _ERR_INPUT_ERROR for
' rejected input, or -5 for a SocketException.
Imports System.Net.Sockets
Partial Public Class oTerminal

    ''' <summary>
    ''' Sends command &amp;H97 and, when the reply code is 0, returns the four bytes at reply
    ''' offsets 9 to 12. On any other outcome the caller gets the preset array and must check
    ''' __Result to tell success from failure.
    ''' </summary>
    Public Function GetAntiDuress() As Array

        Dim readBuf(512) As Byte
        Dim arrResult(0 To 3) As Byte
        Dim byPacketBuff() As Byte

        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' This is set before Try so that every failure path returns an array with 9 in the first
        ' element and zeros after it; a successful reply overwrites all four elements.
        arrResult(0) = &H9
        Try
            s.ReceiveTimeout = __INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            ' Connect comes before the key check, so a bad key still opens a connection; the
            ' Finally block closes it after Exit Function.
            s.Connect(IPAddress, Port)

            ' With no access key the frame has 10 bytes: header 0 to 5, terminal 6, command 7,
            ' checksum 8 and terminator 9.
            If __AccessKey = "" Then
                ReDim byPacketBuff(9)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                ' The value written is the whole frame's element count (ReDim 9 gives 10
                ' elements), and it fills bytes 2 through 5.
                CalcIntToNByte(10, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &H97 'command
                ' UBound is 9 here, the terminator's slot, so the checksum is computed while byte
                ' 9 is still zero.
                byPacketBuff(8) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(9) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            Else
                ' The key length is checked after trimming. The parsing below reads AccessKey and
                ' uses only characters 1-2, 4-5, 7-8, 10-11, 13-14 and 16-17 as hex pairs, so the
                ' characters at positions 3, 6, 9, 12 and 15 can be any separator.
                If __AccessKey.Trim.Length <> 17 Then
                    GetAntiDuress = arrResult
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' With a key the frame grows by six bytes to 16: the key takes bytes 8 to 13, the
                ' checksum moves to 14 and the terminator to 15.
                ReDim byPacketBuff(15)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(16, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &H97 'command
                byPacketBuff(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byPacketBuff(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byPacketBuff(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byPacketBuff(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byPacketBuff(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byPacketBuff(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byPacketBuff(14) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(15) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            End If

            ' The reply code is stored before it is tested, so __Result holds the terminal's own
            ' code even when no data is copied.
            __Result = readBuf(7)
            If readBuf(7) = 0 Then
                For i As Integer = 0 To 3
                    arrResult(i) = readBuf(9 + i)
                Next
                GetAntiDuress = arrResult
                Return GetAntiDuress
            End If
            GetAntiDuress = arrResult

        Catch ex As SocketException
            ' Only SocketException is caught here. Connect failures and receive timeouts set -5
            ' and return the preset array.
            __Result = -5

            GetAntiDuress = arrResult
        Finally
            ' This runs on every exit path, including the early Exit Function after a bad key, so
            ' a socket is never left open by this method.
            s.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the same exchange as GetAntiDuress with command &amp;H54, but copies nine reply bytes
    ''' (offsets 9 to 17) into a nine-element array. Its first element is preset to 9 for every
    ''' failure path.
    ''' </summary>
    Public Function GetDoorStatus() As Array

        Dim readBuf(512) As Byte
        Dim arrResult(0 To 8) As Byte
        Dim byPacketBuff() As Byte

        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        arrResult(0) = &H9
        Try
            s.ReceiveTimeout = __INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim byPacketBuff(9)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2

                CalcIntToNByte(10, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &H54 'command
                byPacketBuff(8) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(9) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetDoorStatus = arrResult
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ReDim byPacketBuff(15)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(16, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &H54 'command
                byPacketBuff(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byPacketBuff(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byPacketBuff(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byPacketBuff(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byPacketBuff(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byPacketBuff(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byPacketBuff(14) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(15) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            End If

            __Result = readBuf(7)
            If readBuf(7) = 0 Then
                ' The nine bytes come from offsets 9 to 17 of readBuf. readBuf has 513 elements,
                ' so these indexes are always in range.
                For i As Integer = 0 To 8
                    arrResult(i) = readBuf(9 + i)
                Next
                GetDoorStatus = arrResult
                Return GetDoorStatus
            End If
            GetDoorStatus = arrResult

        Catch ex As SocketException
            __Result = -5

            GetDoorStatus = arrResult
        Finally
            s.Close()
        End Try

    End Function
    ''' <summary>
    ''' Returns -1 for an out-of-range door or relay, a bad key or a socket error.
    ''' Otherwise it returns the terminal's result code.
    ''' </summary>
    Public Function BF20RelayControl(ByVal nDoor As Integer, _
                                     ByVal RelayNo As Integer, _
                                     ByVal Action As Boolean) As Integer
        Dim readBuf(512) As Byte
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' Door (1 to 9) and relay (1 to 2) are checked before any socket work, so invalid input
        ' never touches the network. For example, nDoor = 10 returns -1 at once.
        If nDoor < 1 Or nDoor > 9 Then
            BF20RelayControl = -1
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        If RelayNo < 1 Or RelayNo > 2 Then
            BF20RelayControl = -1
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        Dim byPacketBuff() As Byte

        Try
            s.ReceiveTimeout = __INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The unkeyed relay frame has 13 bytes, with door, relay and action at bytes 8 to
                ' 10 just before the checksum at 11.
                ReDim byPacketBuff(12)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(13, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HBF 'command
                byPacketBuff(8) = nDoor
                byPacketBuff(9) = RelayNo
                ' The Boolean is sent as a single byte, 1 for True and 0 for False.
                If Action = False Then
                    byPacketBuff(10) = 0
                Else
                    byPacketBuff(10) = 1
                End If
                byPacketBuff(11) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(12) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    BF20RelayControl = -1
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The keyed frame has 19 bytes: key 8 to 13, door 14, relay 15, action 16,
                ' checksum 17, terminator 18.
                ReDim byPacketBuff(18)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(19, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HBF 'command
                byPacketBuff(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byPacketBuff(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byPacketBuff(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byPacketBuff(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byPacketBuff(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byPacketBuff(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byPacketBuff(14) = nDoor
                byPacketBuff(15) = RelayNo
                If Action = False Then
                    byPacketBuff(16) = 0
                Else
                    byPacketBuff(16) = 1
                End If
                byPacketBuff(17) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(18) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            End If

            __Result = readBuf(7)
            ' The raw reply code is returned as is, so 0 and any other code from the terminal
            ' reach the caller unchanged. Only local failures map to -1.
            BF20RelayControl = readBuf(7)

        Catch ex As SocketException
            __Result = -5

            BF20RelayControl = -1
        Finally
            s.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uploads nCount holiday records of 23 bytes each with command &amp;HAA, sending the count
    ''' byte ahead of the records. It returns True only when the reply code is 0.
    ''' </summary>
    Public Function AddHoliday(ByVal nCount As Integer, ByVal aHoliday() As Byte) As Boolean
        Dim readBuf(512) As Byte
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Dim byPacketBuff() As Byte
        ReDim byPacketBuff(0)
        If nCount < 1 Then
            AddHoliday = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        ' The byte array must hold exactly nCount records. For example, nCount = 2 needs 46 bytes,
        ' and 45 or 47 bytes is rejected before connecting.
        If aHoliday.Length <> nCount * 23 Then
            AddHoliday = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        Try
            s.ReceiveTimeout = __INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' Worked example for nCount = 2: ReDim(56) gives 57 elements, the length field is
                ' 11 + 46 = 57, the records fill bytes 9 to 54, the checksum goes in 55 and the
                ' terminator in 56.
                ReDim byPacketBuff(9 + nCount * 23 + 1)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(11 + nCount * 23, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HAA 'command
                ' The count goes into a single byte, so an nCount above 255 raises an
                ' OverflowException, which the SocketException handler does not catch.
                byPacketBuff(8) = nCount
                For i As Integer = 9 To nCount * 23 + 8
                    byPacketBuff(i) = aHoliday(i - 9)
                Next

                byPacketBuff(9 + nCount * 23) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(10 + nCount * 23) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AddHoliday = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' Keyed example for nCount = 2: ReDim(62) gives 63 elements, the length field is
                ' 17 + 46 = 63, the count is at byte 14, the records fill 15 to 60, the checksum
                ' goes in 61 and the terminator in 62.
                ReDim byPacketBuff(15 + nCount * 23 + 1)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(17 + nCount * 23, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HAA 'command
                byPacketBuff(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byPacketBuff(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byPacketBuff(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byPacketBuff(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byPacketBuff(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byPacketBuff(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byPacketBuff(14) = nCount
                ' The loop bounds make i - 15 run from 0 to nCount * 23 - 1, which covers the
                ' whole of aHoliday thanks to the length check above.
                For i As Integer = 15 To nCount * 23 + 14
                    byPacketBuff(i) = aHoliday(i - 15)
                Next

                byPacketBuff(15 + nCount * 23) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(16 + nCount * 23) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            End If
            ' A nonzero reply code falls through to False and leaves that code in __Result for the
            ' caller.
            __Result = readBuf(7)
            If readBuf(7) = 0 Then
                Return True
            End If
            AddHoliday = False
        Catch ex As SocketException
            __Result = -5

            AddHoliday = False

        Finally
            s.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes one holiday by index with command &amp;HBA. The index is sent as one byte, at
    ''' position 8 without a key or 14 with one.
    ''' </summary>
    Public Function DeleteOneHoliday(ByVal HolidayIdx As Integer) As Boolean
        Dim readBuf(512) As Byte
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim byPacketBuff() As Byte
        Try
            s.ReceiveTimeout = __INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim byPacketBuff(10)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(11, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HBA 'command
                ' HolidayIdx is not range-checked here. Values outside 0 to 255 cannot be stored
                ' in the byte and raise an OverflowException before anything is sent.
                byPacketBuff(8) = HolidayIdx

                byPacketBuff(9) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(10) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneHoliday = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The keyed frame has 17 bytes, with the index at 14, the checksum at 15 and the
                ' terminator at 16. Its length field is 17.
                ReDim byPacketBuff(16)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(17, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HBA 'command
                byPacketBuff(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byPacketBuff(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byPacketBuff(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byPacketBuff(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byPacketBuff(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byPacketBuff(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byPacketBuff(14) = HolidayIdx

                byPacketBuff(15) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(16) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            End If
            ' Success means reply code 0. Any other code returns False, and __Result keeps the
            ' terminal's code.
            __Result = readBuf(7)
            If readBuf(7) = 0 Then
                Return True
            End If
            DeleteOneHoliday = False
        Catch ex As SocketException
            __Result = -5

            DeleteOneHoliday = False

        Finally
            s.Close()
        End Try

    End Function
    ''' <summary>
    ''' Clears all holidays with command &amp;HCA, which carries no data, so the frames have the
    ''' same 10 or 16 byte sizes as the status queries.
    ''' </summary>
    Public Function DeleteAllHoliday() As Boolean
        Dim readBuf(512) As Byte
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim byPacketBuff() As Byte
        Try
            s.ReceiveTimeout = __INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim byPacketBuff(9)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(10, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HCA 'command
                byPacketBuff(8) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(9) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllHoliday = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ReDim byPacketBuff(15)
                byPacketBuff(0) = &H6
                byPacketBuff(1) = &H2


                CalcIntToNByte(16, byPacketBuff, 2, 5)
                byPacketBuff(6) = TerminalID
                byPacketBuff(7) = &HCA 'command
                byPacketBuff(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byPacketBuff(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byPacketBuff(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byPacketBuff(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byPacketBuff(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byPacketBuff(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byPacketBuff(14) = CheckSum(byPacketBuff, UBound(byPacketBuff))
                byPacketBuff(15) = &H3
                s.Send(byPacketBuff)
                ReceiveReply(s, readBuf)
                s.Close()
            End If
            ' As in the other holiday methods, the Boolean only reports whether the code was 0, so
            ' callers needing the reason must read __Result.
            __Result = readBuf(7)
            If readBuf(7) = 0 Then
                Return True
            End If
            DeleteAllHoliday = False
        Catch ex As SocketException
            __Result = -5

            DeleteAllHoliday = False

        Finally
            s.Close()
        End Try

    End Function
End Class
