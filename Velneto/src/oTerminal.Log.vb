' Reads, counts and deletes log records on a networked terminal, opening a new TCP connection for
' each call. Every method builds a frame with the same layout: 6, 2, a four-byte frame length,
' TerminalID, a command byte, six access-key bytes if a key is set, CheckSum, and a closing 3. It
' sends the frame and reads the reply into a 513-byte buffer. Reply byte 7 is the status and the
' payload starts at byte 8. Each call overwrites the shared __Result field with the device status,
' the input-error code or -5, so callers should read it before making another call on the same
' instance.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class oTerminal

#Region "Read log"

    ''' <summary>
    ''' isDelete chooses the command byte: &amp;H30 when True, &amp;H31 when False. On success it
    ''' returns the 16 reply bytes from index 8 to 23. On any failure it returns the 9-byte array
    ''' whose first byte is &amp;HFF, so callers can test element 0.
    ''' </summary>
    Public Function RetOneLog(ByVal isDelete As Boolean) As Array
        Dim RcvByte(512) As Byte
        Dim MyDevice As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' A 9-byte array with &HFF in slot 0 is returned unchanged from every failure path: a bad
        ' key length, a nonzero status or a socket error.
        Dim RetArray(8) As Byte
        RetArray(0) = &HFF

        Try
            ' The timeout and buffer size are set before Connect, so they also apply to the
            ' ReceiveReply read.
            MyDevice.ReceiveTimeout = __INT_ReceiveTimeOut
            MyDevice.ReceiveBufferSize = 512
            MyDevice.Connect(IPAddress, Port)

            ' An empty key selects the 10-byte frame. Any other key must trim to 17 characters,
            ' and it then adds six key bytes, which makes the frame 16 bytes.
            If __AccessKey = "" Then
                Dim TmpArray(9) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                ' The length written into bytes 2 to 5 always equals the array length (UBound 9
                ' plus 1). If a byte is added to a frame, both the array size and this value must
                ' change.
                CalcIntToNByte(10, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                If isDelete Then
                    TmpArray(7) = &H30
                Else
                    TmpArray(7) = &H31
                End If
                ' The checksum is computed from the array after the header, terminal and command
                ' bytes are filled in. It therefore has to come after them and before the closing
                ' &H3 is sent.
                TmpArray(8) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(9) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            Else
                ' Only the trimmed length is checked. A key with non-hex characters in the pair
                ' positions makes Convert.ToInt32 throw FormatException, and this method does not
                ' catch that exception.
                If __AccessKey.Trim.Length <> 17 Then
                    RetOneLog = RetArray
                    __Result = _ReturnCode._ERR_INPUT_ERROR 'Invalid AccessKey
                    Exit Function
                End If

                Dim TmpArray(15) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(16, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                If isDelete Then
                    TmpArray(7) = &H30
                Else
                    TmpArray(7) = &H31
                End If
                ' The key is read as six two-character hex pairs starting at characters 1, 4, 7,
                ' 10, 13 and 16. The characters at 3, 6, 9, 12 and 15 are skipped. For example,
                ' "0A-1B-2C-3D-4E-5F" gives the bytes 0A 1B 2C 3D 4E 5F.
                TmpArray(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                TmpArray(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                TmpArray(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                TmpArray(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                TmpArray(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                TmpArray(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                TmpArray(14) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(15) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            End If

            ' The status byte is stored in __Result before the branch, so callers also see the
            ' device's nonzero code when the call fails.
            __Result = RcvByte(7)
            If RcvByte(7) = 0 Then
                ' The condition is always true for the 9-byte array. ReDim without Preserve
                ' replaces it with 16 zeroed bytes, which drops the &HFF marker before the copy.
                If RetArray.Length < 16 Then ReDim RetArray(15)
                Dim i As Integer
                For i = 0 To 15
                    ' The payload is copied from reply offsets 8 to 23, so reply bytes 0 to 7
                    ' (header and status) are never returned.
                    RetArray(i) = Rcvbyte(i + 8)
                Next
                Return RetArray
            Else
                Return RetArray
            End If
        Catch objException As SocketException
            ' Only socket errors are caught and mapped to -5. Other exceptions leave the method,
            ' but Finally still closes the socket.
            __Result = -5
            Return RetArray
        Finally
            ' Finally runs on every exit, including the early Exit Function after a bad key, so
            ' the connected socket is always closed. Close may already have been called after the
            ' reply was read.
            MyDevice.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses command &amp;H37. It returns the count decoded from reply bytes 8 to 11, or -1 on a bad
    ''' key, a nonzero status or a socket error. A count of -1 therefore always means failure, and
    ''' __Result tells which kind.
    ''' </summary>
    Public Function QueryNumberOfLog() As Long
        Dim RcvByte(512) As Byte
        Dim MyDevice As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            MyDevice.ReceiveTimeout = __INT_ReceiveTimeOut
            MyDevice.ReceiveBufferSize = 512
            MyDevice.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                Dim TmpArray(9) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(10, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H37
                TmpArray(8) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(9) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    QueryNumberOfLog = -1
                    __Result = _ReturnCode._ERR_INPUT_ERROR 'Invalid AccessKey
                    Exit Function
                End If

                Dim TmpArray(15) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(16, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H37
                TmpArray(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                TmpArray(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                TmpArray(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                TmpArray(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                TmpArray(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                TmpArray(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                TmpArray(14) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(15) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            End If

            __Result = RcvByte(7)
            If RcvByte(7) = 0 Then
                ' Each of the four bytes becomes a two-digit hex string padded with a leading
                ' zero, and the strings are joined with byte 8 first. For example, bytes 00 00 01
                ' 2C give "0000012C", which is passed to HexToDec.
                Return HexToDec(Hex(RcvByte(8)).Trim().PadLeft(2, "0") & _
                Hex(RcvByte(9)).Trim().PadLeft(2, "0") & _
                Hex(RcvByte(10)).Trim().PadLeft(2, "0") & _
                Hex(RcvByte(11)).Trim().PadLeft(2, "0"))
            Else
                Return -1
            End If
        Catch objException As SocketException
            __Result = -5
            Return -1
        Finally
            MyDevice.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses command &amp;H33 to delete every record and returns True only when the status byte is
    ''' 0.
    ''' </summary>
    Public Function DeleteAllLog() As Boolean
        Dim RcvByte(512) As Byte
        Dim MyDevice As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            MyDevice.ReceiveTimeout = __INT_ReceiveTimeOut
            MyDevice.ReceiveBufferSize = 512
            MyDevice.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                Dim TmpArray(9) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(10, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H33
                TmpArray(8) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(9) = &H3
                MyDevice.Send(TmpArray)
                ' The one-second pause between Send and reading the reply is unique to this
                ' command. Each call therefore takes at least that long even when the device
                ' answers sooner.
                Thread.Sleep(1000)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllLog = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR 'Invalid AccessKey
                    Exit Function
                End If

                Dim TmpArray(15) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(16, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H33
                TmpArray(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                TmpArray(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                TmpArray(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                TmpArray(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                TmpArray(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                TmpArray(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                TmpArray(14) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(15) = &H3
                MyDevice.Send(TmpArray)
                Thread.Sleep(1000)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            End If

            __Result = RcvByte(7)
            If RcvByte(7) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch objException As SocketException
            __Result = -5
            Return False
        Finally
            MyDevice.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses command &amp;H34 followed by the record index as four bytes, which makes the frames 14
    ''' bytes without a key and 20 bytes with one.
    ''' </summary>
    Public Function DeleteOneLog(ByVal idxLog As Long) As Boolean
        Dim RcvByte(512) As Byte
        Dim MyDevice As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' The range check runs before Connect, so a bad index never reaches the network. The
            ' socket created above is still closed in Finally.
            If idxLog < 0 Or idxLog > 4294967295L Then
                DeleteOneLog = False
                __Result = _ReturnCode._ERR_INPUT_ERROR 'idxLog does not fit its four bytes
                Exit Function
            End If
            MyDevice.ReceiveTimeout = __INT_ReceiveTimeOut
            MyDevice.ReceiveBufferSize = 512
            MyDevice.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                Dim TmpArray(13) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(14, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H34
                ' Without a key, the index fills bytes 8 to 11, directly after the command byte.
                CalcIntToNByte(idxLog, TmpArray, 8, 11)
                TmpArray(12) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(13) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneLog = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR 'Invalid AccessKey
                    Exit Function
                End If

                Dim TmpArray(19) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(20, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H34
                TmpArray(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                TmpArray(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                TmpArray(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                TmpArray(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                TmpArray(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                TmpArray(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                ' With a key, the index moves to bytes 14 to 17, after the six key bytes. This
                ' shifts the checksum to byte 18 and the closing &H3 to byte 19.
                CalcIntToNByte(idxLog, TmpArray, 14, 17)
                TmpArray(18) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(19) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            End If

            __Result = RcvByte(7)
            If RcvByte(7) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch objException As SocketException
            __Result = -5
            Return False
        Finally
            MyDevice.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses command &amp;H38 and decodes reply bytes 8 to 11 exactly as QueryNumberOfLog does. It
    ''' returns -1 on every failure path.
    ''' </summary>
    Public Function QueryMaxLogCapacity() As Long
        Dim RcvByte(512) As Byte
        Dim MyDevice As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            MyDevice.ReceiveTimeout = __INT_ReceiveTimeOut
            MyDevice.ReceiveBufferSize = 512
            MyDevice.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                Dim TmpArray(9) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(10, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H38
                TmpArray(8) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(9) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    QueryMaxLogCapacity = -1
                    __Result = _ReturnCode._ERR_INPUT_ERROR 'Invalid AccessKey
                    Exit Function
                End If

                Dim TmpArray(15) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(16, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H38
                TmpArray(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                TmpArray(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                TmpArray(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                TmpArray(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                TmpArray(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                TmpArray(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                TmpArray(14) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(15) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            End If

            __Result = RcvByte(7)
            If RcvByte(7) = 0 Then
                ' These are the same four-byte-to-hex steps as the count query. For example, bytes
                ' 00 00 27 10 give "00002710".
                Return HexToDec(Hex(RcvByte(8)).Trim().PadLeft(2, "0") & _
                Hex(RcvByte(9)).Trim().PadLeft(2, "0") & _
                Hex(RcvByte(10)).Trim().PadLeft(2, "0") & _
                Hex(RcvByte(11)).Trim().PadLeft(2, "0"))
            Else
                Return -1
            End If
        Catch objException As SocketException
            __Result = -5
            Return -1
        Finally
            MyDevice.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses command &amp;H2F, which has no delete flag. On success it returns the 16 bytes from
    ''' reply index 8. On failure it returns a single-byte array holding &amp;HFF, which differs
    ''' from the 9-byte failure array of RetOneLog.
    ''' </summary>
    Public Function RetOldestLog() As Array
        Dim RcvByte(512) As Byte
        Dim MyDevice As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' The one-element array with &HFF is the failure result. Its Length of 1 lets callers tell
        ' it apart from a 16-byte record.
        Dim RetArray(0) As Byte
        RetArray(0) = &HFF

        Try
            MyDevice.ReceiveTimeout = __INT_ReceiveTimeOut
            MyDevice.ReceiveBufferSize = 512
            MyDevice.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                Dim TmpArray(9) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(10, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H2F
                TmpArray(8) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(9) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    RetOldestLog = RetArray
                    __Result = _ReturnCode._ERR_INPUT_ERROR 'Invalid AccessKey
                    Exit Function
                End If

                Dim TmpArray(15) As Byte
                TmpArray(0) = &H6
                TmpArray(1) = &H2
                CalcIntToNByte(16, TmpArray, 2, 5)
                TmpArray(6) = TerminalID
                TmpArray(7) = &H2F
                TmpArray(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                TmpArray(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                TmpArray(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                TmpArray(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                TmpArray(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                TmpArray(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                TmpArray(14) = CheckSum(TmpArray, UBound(TmpArray))
                TmpArray(15) = &H3
                MyDevice.Send(TmpArray)
                ReceiveReply(MyDevice, RcvByte)
                MyDevice.Close()
            End If

            ' When the key check fails, __Result is -9; on a SocketException it is -5.
            __Result = RcvByte(7)

            If RcvByte(7) = 0 Then
                ' The condition is always true because the array has one element. ReDim makes a
                ' fresh 16-byte array before the copy.
                If RetArray.Length < 16 Then ReDim RetArray(15)
                Dim i As Integer
                For i = 0 To 15
                    RetArray(i) = Rcvbyte(i + 8)
                Next
                Return RetArray
            Else
                Return RetArray
            End If
        Catch objException As SocketException
            ' A socket error during Connect, Send or the reply read sets -5 and returns the
            ' one-byte &HFF array.
            __Result = -5
            Return RetArray
        Finally
            MyDevice.Close()
        End Try
    End Function
#End Region

End Class
