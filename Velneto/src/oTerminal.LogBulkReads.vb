' Sends request frames to a terminal over TCP and collects its log replies. Every outgoing frame
' has the same layout: bytes 0 and 1 are &H6 and &H2, bytes 2 to 5 hold the total frame length
' written by CalcIntToNByte, and byte 6 is the terminal number. Byte 7 is the command, followed by
' six key bytes when an access key is set, an optional sub-byte, a checksum and a closing &H3.
' RetOldestNoACKLogB asks for one record with command &H3A and sub-byte &H1, then acknowledges it
' with sub-byte &H3 on the same connection; the three bulk readers send command &H32 or &H39 and
' poll until a whole frame has arrived. Each public method opens its own socket to IPAddress and
' Port, reports the reply status through __Result, and turns socket errors into -5 instead of
' throwing.
Imports System.Net.Sockets

Partial Public Class oTerminal

    ''' <summary>
    ''' Sends the acknowledge frame (command &amp;H3A, sub-byte &amp;H3) on a socket the caller
    ''' has already connected. It reads one reply, then closes that socket. Socket errors set
    ''' Result to -5 and are shown in a message box, not rethrown.
    ''' </summary>
    Private Sub HostACK(ByVal mySocket As Socket)
        Dim BufferRec(512) As Byte
        Dim BufferSend() As Byte
        Try
            ' With no key the frame is 11 bytes: two header bytes, four length bytes, terminal,
            ' command, sub-byte, checksum and trailer.
            If __AccessKey = "" Then
                ReDim BufferSend(10)
                BufferSend(0) = &H6
                BufferSend(1) = &H2
                ' The length field carries the whole frame size, so 11 here is UBound 10 plus 1;
                ' with a key it becomes 17.
                CalcIntToNByte(11, BufferSend, 2, 5)
                BufferSend(6) = CByte(TerminalID)
                BufferSend(7) = &H3A
                BufferSend(8) = &H3
                ' The checksum is computed only after bytes 0 to 8 are filled, so any change to
                ' earlier bytes must come before this line.
                BufferSend(9) = CheckSum(BufferSend, UBound(BufferSend))
                BufferSend(10) = &H3
                mySocket.Send(BufferSend)
                ReceiveReply(mySocket, BufferRec)
                mySocket.Close()
            Else
                ' A key whose trimmed length is not 17 sends nothing, and the only effect is the
                ' input-error code.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                Else
                    ReDim BufferSend(16)
                    BufferSend(0) = &H6
                    BufferSend(1) = &H2
                    CalcIntToNByte(17, BufferSend, 2, 5)
                    BufferSend(6) = CByte(TerminalID)
                    BufferSend(7) = &H3A
                    ' The key text is read as six two-digit hex pairs at character positions 1, 4,
                    ' 7, 10 and 13 plus the last two, so the characters between pairs are skipped;
                    ' a non-hex pair makes Convert.ToInt32 throw a FormatException, which the
                    ' SocketException handler does not catch.
                    BufferSend(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                    BufferSend(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                    BufferSend(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                    BufferSend(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                    BufferSend(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                    BufferSend(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                    ' With a key, the sub-byte moves to index 14, after the six key bytes, and the
                    ' checksum and trailer follow at 15 and 16.
                    BufferSend(14) = &H3
                    BufferSend(15) = CheckSum(BufferSend, UBound(BufferSend))
                    BufferSend(16) = &H3
                    mySocket.Send(BufferSend)
                    ReceiveReply(mySocket, BufferRec)
                    mySocket.Close()
                End If
            End If
        Catch exp As SocketException
            __Result = -5
            MsgBox(exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Requests the oldest unacknowledged record and returns its 16 payload bytes. On a wrong key
    ''' length, on a reply without the success markers, or on a socket error, it returns a
    ''' one-element array holding &amp;HFF.
    ''' </summary>
    Public Function RetOldestNoACKLogB() As Array
        Dim BufferRec(512) As Byte
        Dim BufferSend() As Byte
        Dim my_Socket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim ReturnBuffer(0) As Byte
        ' The &HFF sentinel lets callers detect failure by an array Length of 1.
        ReturnBuffer(0) = &HFF
        Try
            ' ReceiveTimeout limits each blocking receive on this socket, so a silent terminal
            ' surfaces as a SocketException instead of a hang.
            my_Socket.ReceiveTimeout = __INT_ReceiveTimeOut
            my_Socket.ReceiveBufferSize = 512
            my_Socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ReDim BufferSend(10)
                BufferSend(0) = &H6
                BufferSend(1) = &H2
                CalcIntToNByte(11, BufferSend, 2, 5)
                BufferSend(6) = CByte(TerminalID)
                BufferSend(7) = &H3A
                BufferSend(8) = &H1
                BufferSend(9) = CheckSum(BufferSend, UBound(BufferSend))
                BufferSend(10) = &H3
                my_Socket.Send(BufferSend)
                ReceiveReply(my_Socket, BufferRec)
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    ' Exit Function inside Try still runs the Finally block, so the already
                    ' connected socket is closed on this path as well.
                    RetOldestNoACKLogB = ReturnBuffer
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                Else
                    ReDim BufferSend(16)
                    BufferSend(0) = &H6
                    BufferSend(1) = &H2
                    CalcIntToNByte(17, BufferSend, 2, 5)
                    BufferSend(6) = CByte(TerminalID)
                    BufferSend(7) = &H3A
                    BufferSend(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                    BufferSend(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                    BufferSend(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                    BufferSend(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                    BufferSend(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                    BufferSend(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                    BufferSend(14) = &H1
                    BufferSend(15) = CheckSum(BufferSend, UBound(BufferSend))
                    BufferSend(16) = &H3
                    my_Socket.Send(BufferSend)
                    ReceiveReply(my_Socket, BufferRec)
                End If
            End If
            ' __Result takes reply byte 7 before the success test, so a nonzero status reaches the
            ' caller even though the &HFF array is returned.
            __Result = BufferRec(7)
            ' Only status 0 together with byte 8 = &H2 counts as a delivered record. For example,
            ' bytes 7 and 8 of 0 and 2 lead to an acknowledgement and 16 returned bytes, while 0
            ' and 1 return &HFF with __Result 0.
            If BufferRec(7) = &H0 And BufferRec(8) = &H2 Then
                If __AccessKey = "" Then
                    ReDim BufferSend(10)
                    BufferSend(0) = &H6
                    BufferSend(1) = &H2
                    CalcIntToNByte(11, BufferSend, 2, 5)
                    BufferSend(6) = CByte(TerminalID)
                    BufferSend(7) = &H3A
                    BufferSend(8) = &H3
                    BufferSend(9) = CheckSum(BufferSend, UBound(BufferSend))
                    BufferSend(10) = &H3
                    ' Unlike HostACK, this acknowledgement is sent without waiting for a reply
                    ' before the socket is closed.
                    my_Socket.Send(BufferSend)
                    my_Socket.Close()
                Else
                    If __AccessKey.Trim.Length <> 17 Then
                        __Result = _ReturnCode._ERR_INPUT_ERROR
                    Else
                        ReDim BufferSend(16)
                        BufferSend(0) = &H6
                        BufferSend(1) = &H2
                        CalcIntToNByte(17, BufferSend, 2, 5)
                        BufferSend(6) = CByte(TerminalID)
                        BufferSend(7) = &H3A
                        BufferSend(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                        BufferSend(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                        BufferSend(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                        BufferSend(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                        BufferSend(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                        BufferSend(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                        BufferSend(14) = &H3
                        BufferSend(15) = CheckSum(BufferSend, UBound(BufferSend))
                        BufferSend(16) = &H3
                        my_Socket.Send(BufferSend)
                        my_Socket.Close()
                    End If
                End If
                ' ReturnBuffer is still the one-element sentinel at this point, so this ReDim
                ' always runs; without Preserve, the &HFF is dropped, and the loop below fills all
                ' 16 slots.
                If ReturnBuffer.Length < 16 Then
                    ReDim ReturnBuffer(15)
                End If
                For i As Integer = 0 To 15
                    ' The record payload occupies reply bytes 9 to 24, which lie well inside the
                    ' 513-element receive buffer.
                    ReturnBuffer(i) = BufferRec(i + 9)
                Next
                RetOldestNoACKLogB = ReturnBuffer
            Else
                my_Socket.Close()
                RetOldestNoACKLogB = ReturnBuffer
            End If
        Catch exp As SocketException
            __Result = -5
            RetOldestNoACKLogB = ReturnBuffer
        Finally
            ' Socket.Close may be called again after an earlier Close, and this ensures every
            ' path, including early exits and caught errors, releases the socket.
            my_Socket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object, here always an ArrayList. On success it holds the
    ''' received byte array as its one element, on a wrong key length it holds the string "False",
    ''' and after a socket error or timeout it is empty.
    ''' </summary>
    Public Function RetAllLog()
        Dim BufferRec(16383) As Byte
        Dim BufferSend() As Byte
        Dim my_Socket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim AllLogRecLen As Long
        Dim recLen As Long
        Dim ReceDataCounter As Integer
        Dim ReturnBuffer(0) As Byte
        Dim ReturnArray As New Collections.ArrayList
        ' QueryNumberOfLog runs before this method's socket is opened, and its outcome is not used
        ' here.
        QueryNumberOfLog()
        Try
            my_Socket.ReceiveTimeout = __INT_ReceiveTimeOut
            my_Socket.ReceiveBufferSize = 16384
            my_Socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' The bulk request has no sub-byte, so it is one byte shorter: 10 bytes without a
                ' key, with the checksum at index 8.
                ReDim BufferSend(9)
                BufferSend(0) = &H6
                BufferSend(1) = &H2
                CalcIntToNByte(10, BufferSend, 2, 5)
                BufferSend(6) = CByte(TerminalID)
                BufferSend(7) = &H32
                BufferSend(8) = CheckSum(BufferSend, UBound(BufferSend))
                BufferSend(9) = &H3
                my_Socket.Send(BufferSend)
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    ReturnArray.Add("False")
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    RetAllLog = ReturnArray
                    Exit Function
                Else
                    ReDim BufferSend(15)
                    BufferSend(0) = &H6
                    BufferSend(1) = &H2
                    CalcIntToNByte(16, BufferSend, 2, 5)
                    BufferSend(6) = CByte(TerminalID)
                    BufferSend(7) = &H32
                    BufferSend(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                    BufferSend(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                    BufferSend(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                    BufferSend(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                    BufferSend(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                    BufferSend(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                    BufferSend(14) = CheckSum(BufferSend, UBound(BufferSend))
                    BufferSend(15) = &H3
                    my_Socket.Send(BufferSend)
                End If
            End If
            ' A first pause gives the terminal time to start answering before Available is polled.
            System.Threading.Thread.Sleep(100)
            ' ReceDataCounter counts consecutive empty polls of 100 ms and is reset by every
            ' chunk. The loop ends once the frame length in reply bytes 2 to 5 is in, or
            ' after about 10 s of silence (100 × 100 ms).
            While ReceDataCounter < 100
                If my_Socket.Available > 0 Then
                    ReceDataCounter = 0
                    recLen = my_Socket.Receive(BufferRec)
                    ' An upper bound of old Length + recLen − 1 grows the array by exactly recLen,
                    ' keeping it one element longer than the bytes copied. For example, chunks of
                    ' 100 and then 50 bytes give lengths 101 and then 151, with data at indexes 0
                    ' to 149 and the last element left zero.
                    ReDim Preserve ReturnBuffer(ReturnBuffer.Length + recLen - 1)
                    ' Copying at offset AllLogRecLen, the running byte count, places the chunks
                    ' back to back.
                    Array.Copy(BufferRec, 0, ReturnBuffer, AllLogRecLen, recLen)
                    AllLogRecLen += recLen
                    ' After a chunk, a longer 200 ms pause lets more of the frame arrive before
                    ' the next Available check.
                    System.Threading.Thread.Sleep(200)
                Else
                    ' Requiring at least 8 bytes guarantees that the length field and status byte
                    ' 7 are present before FrameLength reads the buffer.
                    If AllLogRecLen >= 8 AndAlso AllLogRecLen >= FrameLength(ReturnBuffer) Then
                        Exit While
                    End If
                    ReceDataCounter += 1
                    System.Threading.Thread.Sleep(100)
                End If
            End While
            ' The socket is closed before the timeout check, because the rest of the method only
            ' works on bytes already received.
            my_Socket.Close()
            ' Reaching the idle limit means the whole frame never came: fail as a socket error.
            If ReceDataCounter >= 100 Then Throw New SocketException(CInt(SocketError.TimedOut))
            ' Byte 7 of the reply is its status. This line is only reached after the loop saw at
            ' least 8 bytes, so the index is valid.
            __Result = ReturnBuffer(7)
            ReturnArray.Add(ReturnBuffer)
            RetAllLog = ReturnArray
        Catch exp As SocketException
            ' The timeout thrown above also lands here. Any partially received bytes are
            ' discarded, because nothing was added to ReturnArray.
            __Result = -5
            RetAllLog = ReturnArray
        Finally
            my_Socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same exchange as RetAllLog, but returns the byte array itself. On a wrong key length or
    ''' a socket error before any byte arrives, that array is the single initial element.
    ''' </summary>
    Public Function RetAllLog_B() As Array
        Dim BufferRec(16383) As Byte
        Dim BufferSend() As Byte
        Dim my_Socket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim AllLogRecLen As Long
        Dim recLen As Long
        Dim ReceDataCounter As Integer
        Dim ReturnBuffer(0) As Byte
        QueryNumberOfLog()
        Try
            ' The socket setup and request frames match RetAllLog, including the 16384-byte
            ' receive buffer for large log replies.
            my_Socket.ReceiveTimeout = __INT_ReceiveTimeOut
            my_Socket.ReceiveBufferSize = 16384
            my_Socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ReDim BufferSend(9)
                BufferSend(0) = &H6
                BufferSend(1) = &H2
                CalcIntToNByte(10, BufferSend, 2, 5)
                BufferSend(6) = CByte(TerminalID)
                BufferSend(7) = &H32
                BufferSend(8) = CheckSum(BufferSend, UBound(BufferSend))
                BufferSend(9) = &H3
                my_Socket.Send(BufferSend)
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    RetAllLog_B = ReturnBuffer
                    Exit Function
                Else
                    ReDim BufferSend(15)
                    BufferSend(0) = &H6
                    BufferSend(1) = &H2
                    CalcIntToNByte(16, BufferSend, 2, 5)
                    BufferSend(6) = CByte(TerminalID)
                    BufferSend(7) = &H32
                    BufferSend(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                    BufferSend(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                    BufferSend(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                    BufferSend(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                    BufferSend(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                    BufferSend(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                    BufferSend(14) = CheckSum(BufferSend, UBound(BufferSend))
                    BufferSend(15) = &H3
                    my_Socket.Send(BufferSend)
                End If
            End If
            System.Threading.Thread.Sleep(100)
            ' The same idle counter and frame-length exit as in RetAllLog apply. Each empty poll
            ' costs 100 ms, and each received chunk resets the count.
            While ReceDataCounter < 100
                If my_Socket.Available > 0 Then
                    ReceDataCounter = 0
                    recLen = my_Socket.Receive(BufferRec)
                    ReDim Preserve ReturnBuffer(ReturnBuffer.Length + recLen - 1)
                    Array.Copy(BufferRec, 0, ReturnBuffer, AllLogRecLen, recLen)
                    AllLogRecLen += recLen
                    System.Threading.Thread.Sleep(200)
                Else
                    If AllLogRecLen >= 8 AndAlso AllLogRecLen >= FrameLength(ReturnBuffer) Then
                        Exit While
                    End If
                    ReceDataCounter += 1
                    System.Threading.Thread.Sleep(100)
                End If
            End While
            my_Socket.Close()
            ' The thrown timeout is caught a few lines below, so it never leaves this method.
            If ReceDataCounter >= 100 Then Throw New SocketException(CInt(SocketError.TimedOut))
            ' The status comes from reply byte 7, which at least 8 received bytes make readable.
            __Result = ReturnBuffer(7)
            RetAllLog_B = ReturnBuffer
        Catch exp As SocketException
            __Result = -5
            ' After a timeout with partial data, this returns the partial buffer, one element
            ' longer than the data, while __Result is -5, so callers must check __Result rather
            ' than the array length.
            RetAllLog_B = ReturnBuffer
        Finally
            my_Socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same exchange and receive loop as RetAllLog_B, but sends command &amp;H39. It
    ''' returns the collected reply bytes, or the one-element zero array on a wrong key length or on
    ''' a socket error before any data arrives.
    ''' </summary>
    Public Function RetAllNoACKLogB() As Array
        Dim BufferRec(16383) As Byte
        Dim BufferSend() As Byte
        Dim my_Socket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim AllLogRecLen As Long
        Dim recLen As Long
        Dim ReceDataCounter As Integer
        Dim ReturnBuffer(0) As Byte
        QueryNumberOfLog()
        Try
            my_Socket.ReceiveTimeout = __INT_ReceiveTimeOut
            my_Socket.ReceiveBufferSize = 16384
            my_Socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ReDim BufferSend(9)
                BufferSend(0) = &H6
                BufferSend(1) = &H2
                CalcIntToNByte(10, BufferSend, 2, 5)
                BufferSend(6) = CByte(TerminalID)
                ' &H39 in byte 7 is the only request byte that differs from RetAllLog_B. The frame
                ' is still 10 bytes without a key and 16 with one.
                BufferSend(7) = &H39
                BufferSend(8) = CheckSum(BufferSend, UBound(BufferSend))
                BufferSend(9) = &H3
                my_Socket.Send(BufferSend)
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    RetAllNoACKLogB = ReturnBuffer
                    ' This early exit still runs Finally, so the connected socket is closed.
                    Exit Function
                Else
                    ReDim BufferSend(15)
                    BufferSend(0) = &H6
                    BufferSend(1) = &H2
                    CalcIntToNByte(16, BufferSend, 2, 5)
                    BufferSend(6) = CByte(TerminalID)
                    BufferSend(7) = &H39
                    BufferSend(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                    BufferSend(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                    BufferSend(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                    BufferSend(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                    BufferSend(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                    BufferSend(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                    BufferSend(14) = CheckSum(BufferSend, UBound(BufferSend))
                    BufferSend(15) = &H3
                    my_Socket.Send(BufferSend)
                End If
            End If
            System.Threading.Thread.Sleep(100)
            While ReceDataCounter < 100
                If my_Socket.Available > 0 Then
                    ReceDataCounter = 0
                    recLen = my_Socket.Receive(BufferRec)
                    ' The buffer grows by each chunk's length and stays one element longer than
                    ' the data, as in RetAllLog.
                    ReDim Preserve ReturnBuffer(ReturnBuffer.Length + recLen - 1)
                    Array.Copy(BufferRec, 0, ReturnBuffer, AllLogRecLen, recLen)
                    AllLogRecLen += recLen
                    System.Threading.Thread.Sleep(200)
                Else
                    ' Polling ends as soon as the received count reaches the length announced in
                    ' reply bytes 2 to 5. Extra bytes beyond that are kept in the buffer.
                    If AllLogRecLen >= 8 AndAlso AllLogRecLen >= FrameLength(ReturnBuffer) Then
                        Exit While
                    End If
                    ReceDataCounter += 1
                    System.Threading.Thread.Sleep(100)
                End If
            End While
            my_Socket.Close()
            ' A timeout is reported like any other socket failure through the handler below,
            ' leaving __Result at -5.
            If ReceDataCounter >= 100 Then Throw New SocketException(CInt(SocketError.TimedOut))
            __Result = ReturnBuffer(7)
            RetAllNoACKLogB = ReturnBuffer
        Catch exp As SocketException
            __Result = -5
            ' On this path the returned array holds whatever arrived before the failure, possibly
            ' only the initial zero element.
            RetAllNoACKLogB = ReturnBuffer
        Finally
            my_Socket.Close()
        End Try

    End Function

End Class
