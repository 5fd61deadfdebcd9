' Each method opens its own TCP connection to IPAddress and Port, sends one framed request, reads
' one reply and closes the socket, so no connection is kept between calls. A request frame starts
' with bytes 6 and 2 and carries its total length at offsets 2 to 5, TerminalID at offset 6 and a
' command code at offset 7. When __AccessKey is set, six key bytes follow, then any arguments, a
' checksum byte and a closing byte 3. The reply's byte at offset 7 is stored in __Result, which
' also receives an input-error code or -5 on local failures, so callers read __Result after a
' False or Nothing return. IPAddress, Port, TerminalID, __INT_ReceiveTimeOut and the key must be
' set before any call.
Imports System.Net.Sockets

Partial Public Class oTerminal

    ''' <summary>
    ''' Sends command &amp;HC8 with no arguments and returns True only when the terminal answers
    ''' with result code 0; the frame is 10 bytes without a key and 16 with one.
    ''' </summary>
    Function DeleteAllGroup() As Boolean
        Dim Socket_Terminal As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer2() As Byte
        Dim Receive_Data(512) As Byte

        Try
            ' A receive that exceeds this timeout raises SocketException, which lands in the
            ' handler below and sets __Result to -5.
            Socket_Terminal.ReceiveTimeout = __INT_ReceiveTimeOut
            Socket_Terminal.ReceiveBufferSize = 512
            Socket_Terminal.Connect(IPAddress, Port)

            ' VB string equality treats Nothing as equal to "", so an unset key also selects the
            ' short frame; a whitespace-only key goes to the keyed branch and then fails the
            ' 17-character check.
            If __AccessKey = "" Then
                ' Keyless layout in 10 bytes: 0 and 1 are the fixed header 6 and 2, 2 to 5 the
                ' length, 6 the terminal, 7 the command, 8 the checksum and 9 the closing 3.
                ReDim SendBuffer(9)
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                ' The length passed is the full frame size including header, checksum and closing
                ' byte, which is UBound plus one (10 here).
                Me.CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = CType(TerminalID, Byte)
                SendBuffer(7) = &HC8
                ' CheckSum receives the buffer while the checksum slot and the closing slot are
                ' still zero from ReDim, so the closing 3 must be written after this line and not
                ' before.
                SendBuffer(8) = CType(CheckSum(SendBuffer, UBound(SendBuffer)), Byte)
                SendBuffer(9) = 3
                Socket_Terminal.Send(SendBuffer)
                ' ReceiveReply reads the whole reply; a connection that ends first raises
                ' SocketException.
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            Else
                ' This check runs after Connect, so a rejected key still opens a connection; the
                ' Finally block closes it after Exit Function.
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteAllGroup = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' Keyed layout in 16 bytes: header and length as before, terminal at 6, command at
                ' 7, key bytes at 8 to 13, checksum at 14 and closing 3 at 15.
                ReDim SendBuffer2(15)
                SendBuffer2(0) = 6
                SendBuffer2(1) = 2
                Me.CalcIntToNByte(16, SendBuffer2, 2, 5)
                SendBuffer2(6) = CType(TerminalID, Byte)
                SendBuffer2(7) = &HC8
                ' The key is read as six two-digit hex pairs at character positions 1, 4, 7, 10,
                ' 13 and 16, so the characters at 3, 6, 9, 12 and 15 act as separators and are
                ' ignored; each pair yields 0 to 255, which fits a byte.
                SendBuffer2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                ' Right(AccessKey, 2) takes characters 16 and 17; a pair that is not hex makes
                ' Convert.ToInt32 throw FormatException, which the SocketException handler does
                ' not catch.
                SendBuffer2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer2(14) = CType(CheckSum(SendBuffer2, UBound(SendBuffer2)), Byte)
                SendBuffer2(15) = 3
                Socket_Terminal.Send(SendBuffer2)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            End If

            ' Offset 7 of the reply holds the terminal's result code. After a SocketException,
            ' __Result is -5.
            __Result = Receive_Data(7)
            If Receive_Data(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch exp As SocketException
            __Result = -5
            Return False
        Finally
            ' Runs on every exit from the Try block, including the early Exit Function on a bad
            ' key, so the socket is closed even when no request was sent.
            Socket_Terminal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;HD8 with nIndex as its one argument and, on result code 0, returns a
    ''' 25-byte Byte array taken from the reply; on any failure it returns Nothing and leaves the
    ''' reason in __Result.
    ''' </summary>
    Function GetOneGroup(ByVal nIndex As Integer) As Array
        Dim Socket_Terminal As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer2() As Byte
        Dim Receive_Data(512) As Byte
        Dim i As Integer

        ' Checked before the Try block, so an out-of-range index returns without connecting.
        If nIndex < 0 Or nIndex > 255 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return Nothing
        End If

        Try
            Socket_Terminal.ReceiveTimeout = __INT_ReceiveTimeOut
            Socket_Terminal.ReceiveBufferSize = 512
            Socket_Terminal.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' Keyless frame of 11 bytes: the index sits at offset 8, checksum at 9 and closing
                ' 3 at 10.
                ReDim SendBuffer(10)
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                Me.CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = CType(TerminalID, Byte)
                SendBuffer(7) = &HD8
                ' nIndex is sent in one byte; values outside 0 to 255 are rejected above with -9.
                SendBuffer(8) = CType(nIndex, Byte)
                SendBuffer(9) = CType(CheckSum(SendBuffer, UBound(SendBuffer)), Byte)
                SendBuffer(10) = 3
                Socket_Terminal.Send(SendBuffer)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    GetOneGroup = Nothing
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' Keyed frame of 17 bytes: key at 8 to 13, index at 14, checksum at 15 and closing
                ' 3 at 16.
                ReDim SendBuffer2(16)
                SendBuffer2(0) = 6
                SendBuffer2(1) = 2
                Me.CalcIntToNByte(17, SendBuffer2, 2, 5)
                SendBuffer2(6) = CType(TerminalID, Byte)
                SendBuffer2(7) = &HD8
                SendBuffer2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer2(14) = CType(nIndex, Byte)
                SendBuffer2(15) = CType(CheckSum(SendBuffer2, UBound(SendBuffer2)), Byte)
                SendBuffer2(16) = 3
                Socket_Terminal.Send(SendBuffer2)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            End If


            ' __Result takes the reply's result byte before the success test, so the caller sees
            ' the terminal's code on both success and failure.
            __Result = Receive_Data(7)
            If __Result = 0 Then
                ' The record is copied from reply offsets 9 through 33 (9 + 0 to 9 + 24), skipping
                ' offset 8; aryTemp(24) declares 25 elements.
                Dim aryTemp(24) As Byte
                For i = 0 To 24 Step 1
                    aryTemp(i) = Receive_Data(9 + i)
                Next i
                Return aryTemp
            Else
                Return Nothing
            End If

        Catch exp As System.Net.Sockets.SocketException
            __Result = -5
            Return Nothing
        Finally
            Socket_Terminal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uploads nCount entries of 40 bytes each with command &amp;HA7, sending the count byte
    ''' followed by the flat TimeZone array in order; it returns True only on result code 0.
    ''' </summary>
    Function AddTimeZone(ByVal nCount As Integer, ByVal TimeZone() As Byte) As Boolean
        Dim Socket_Terminal As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer2() As Byte
        Dim Receive_Data(512) As Byte
        Dim i As Integer

        If nCount < 1 Or nCount > 255 Then
            AddTimeZone = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        ElseIf TimeZone.Length <> nCount * 40 Then
            AddTimeZone = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        Try
            Socket_Terminal.ReceiveTimeout = __INT_ReceiveTimeOut
            Socket_Terminal.ReceiveBufferSize = 512
            Socket_Terminal.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' For nCount 2 the upper bound is 90, giving 91 bytes: 9 header-and-count bytes,
                ' 80 data bytes, a checksum and the closing 3; the length field below gets 91.
                ReDim SendBuffer(10 + (nCount * 40))
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                Me.CalcIntToNByte(11 + (nCount * 40), SendBuffer, 2, 5)
                SendBuffer(6) = CType(TerminalID, Byte)
                SendBuffer(7) = &HA7
                ' nCount is sent as one byte, so counts above 255 are rejected above.
                SendBuffer(8) = CType(nCount, Byte)
                ' Data byte k of TimeZone goes to frame offset k + 9, so for nCount 2 the loop
                ' fills offsets 9 to 88 from TimeZone(0) to TimeZone(79).
                For i = 9 To (nCount * 40) + 8 Step 1
                    SendBuffer(i) = TimeZone(i - 9)
                Next i
                ' The checksum goes right after the data, at 89 for nCount 2, and the closing 3 at
                ' 90, the last index.
                SendBuffer(9 + (nCount * 40)) = CType(CheckSum(SendBuffer, UBound(SendBuffer)), Byte)
                SendBuffer(10 + (nCount * 40)) = 3
                Socket_Terminal.Send(SendBuffer)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    AddTimeZone = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The keyed frame is six bytes longer: for nCount 2 it has 97 bytes, with the key
                ' at 8 to 13, the count at 14, data at 15 to 94, checksum at 95 and closing 3 at
                ' 96.
                ReDim SendBuffer2(16 + (nCount * 40))
                SendBuffer2(0) = 6
                SendBuffer2(1) = 2
                Me.CalcIntToNByte(17 + (nCount * 40), SendBuffer2, 2, 5)
                SendBuffer2(6) = CType(TerminalID, Byte)
                SendBuffer2(7) = &HA7
                SendBuffer2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer2(14) = CType(nCount, Byte)
                ' Data byte k of TimeZone goes to frame offset k + 15 here, after the count byte
                ' at 14.
                For i = 15 To (nCount * 40) + 14 Step 1
                    SendBuffer2(i) = TimeZone(i - 15)
                Next i
                SendBuffer2(15 + (nCount * 40)) = CType(CheckSum(SendBuffer2, UBound(SendBuffer2)), Byte)
                SendBuffer2(16 + (nCount * 40)) = 3
                Socket_Terminal.Send(SendBuffer2)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            End If

            __Result = Receive_Data(7)
            If Receive_Data(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch exp As SocketException
            __Result = -5
            Return False
        Finally
            Socket_Terminal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same flow as AddTimeZone, but entries are 144 bytes each and the command code is &amp;HA5.
    ''' </summary>
    Function AddTimeZone_16(ByVal nCount As Integer, ByVal TimeZone() As Byte) As Boolean
        Dim Socket_Terminal As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer2() As Byte
        Dim Receive_Data(512) As Byte
        Dim i As Integer

        If nCount < 1 Or nCount > 255 Then
            AddTimeZone_16 = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        ElseIf TimeZone.Length <> nCount * 144 Then
            AddTimeZone_16 = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        Try
            Socket_Terminal.ReceiveTimeout = __INT_ReceiveTimeOut
            Socket_Terminal.ReceiveBufferSize = 512
            Socket_Terminal.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' For nCount 1 the frame is 155 bytes: data at 9 to 152, checksum at 153 and
                ' closing 3 at 154.
                ReDim SendBuffer(10 + (nCount * 144))
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                Me.CalcIntToNByte(11 + (nCount * 144), SendBuffer, 2, 5)
                SendBuffer(6) = CType(TerminalID, Byte)
                SendBuffer(7) = &HA5
                SendBuffer(8) = CType(nCount, Byte)
                For i = 9 To (nCount * 144) + 8 Step 1
                    SendBuffer(i) = TimeZone(i - 9)
                Next i
                SendBuffer(9 + (nCount * 144)) = CType(CheckSum(SendBuffer, UBound(SendBuffer)), Byte)
                SendBuffer(10 + (nCount * 144)) = 3
                Socket_Terminal.Send(SendBuffer)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    AddTimeZone_16 = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' For nCount 1 the keyed frame is 161 bytes: count at 14, data at 15 to 158,
                ' checksum at 159 and closing 3 at 160.
                ReDim SendBuffer2(16 + (nCount * 144))
                SendBuffer2(0) = 6
                SendBuffer2(1) = 2
                Me.CalcIntToNByte(17 + (nCount * 144), SendBuffer2, 2, 5)
                SendBuffer2(6) = CType(TerminalID, Byte)
                SendBuffer2(7) = &HA5
                SendBuffer2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer2(14) = CType(nCount, Byte)
                For i = 15 To (nCount * 144) + 14 Step 1
                    SendBuffer2(i) = TimeZone(i - 15)
                Next i
                SendBuffer2(15 + (nCount * 144)) = CType(CheckSum(SendBuffer2, UBound(SendBuffer2)), Byte)
                SendBuffer2(16 + (nCount * 144)) = 3
                Socket_Terminal.Send(SendBuffer2)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            End If

            ' A nonzero reply code is returned as False with that code left in __Result for the
            ' caller to inspect.
            __Result = Receive_Data(7)
            If Receive_Data(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch exp As SocketException
            __Result = -5
            Return False
        Finally
            Socket_Terminal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends command &amp;HB7 with a one-byte index and returns True only on result code 0; the
    ''' frame shapes match GetOneGroup, 11 bytes without a key and 17 with one.
    ''' </summary>
    Function DeleteOneTimeZone(ByVal nIndex As Integer) As Boolean
        Dim Socket_Terminal As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer2() As Byte
        Dim Receive_Data(512) As Byte

        ' Rejected before connecting, because CType to Byte below would throw OverflowException
        ' for values outside 0 to 255.
        If nIndex < 0 Or nIndex > 255 Then
            DeleteOneTimeZone = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        Try
            Socket_Terminal.ReceiveTimeout = __INT_ReceiveTimeOut
            Socket_Terminal.ReceiveBufferSize = 512
            Socket_Terminal.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim SendBuffer(10)
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                Me.CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = CType(TerminalID, Byte)
                SendBuffer(7) = &HB7
                ' Keyless frame: the index at 8, checksum at 9 and closing 3 at 10.
                SendBuffer(8) = CType(nIndex, Byte)
                SendBuffer(9) = CType(CheckSum(SendBuffer, UBound(SendBuffer)), Byte)
                SendBuffer(10) = 3
                Socket_Terminal.Send(SendBuffer)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteOneTimeZone = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ReDim SendBuffer2(16)
                SendBuffer2(0) = 6
                SendBuffer2(1) = 2
                Me.CalcIntToNByte(17, SendBuffer2, 2, 5)
                SendBuffer2(6) = CType(TerminalID, Byte)
                SendBuffer2(7) = &HB7
                SendBuffer2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                ' In the keyed frame the index follows the six key bytes at offset 14.
                SendBuffer2(14) = CType(nIndex, Byte)
                SendBuffer2(15) = CType(CheckSum(SendBuffer2, UBound(SendBuffer2)), Byte)
                SendBuffer2(16) = 3
                Socket_Terminal.Send(SendBuffer2)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            End If

            ' The result byte is stored before the test, so __Result reflects the terminal's
            ' answer whether the call returns True or False.
            __Result = Receive_Data(7)
            If Receive_Data(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch exp As SocketException
            __Result = -5
            Return False
        Finally
            Socket_Terminal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;HC7 with no arguments; the frame shapes are identical to DeleteAllGroup
    ''' (10 bytes without a key, 16 with one), and only the command code at offset 7 differs.
    ''' </summary>
    Function DeleteAllTimeZone() As Boolean
        Dim Socket_Terminal As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer2() As Byte
        Dim Receive_Data(512) As Byte

        Try
            Socket_Terminal.ReceiveTimeout = __INT_ReceiveTimeOut
            Socket_Terminal.ReceiveBufferSize = 512
            Socket_Terminal.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim SendBuffer(9)
                SendBuffer(0) = 6
                SendBuffer(1) = 2
                Me.CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = CType(TerminalID, Byte)
                SendBuffer(7) = &HC7
                ' The checksum is computed over a buffer whose offset 9 is still zero; the closing
                ' 3 is written only afterwards.
                SendBuffer(8) = CType(CheckSum(SendBuffer, UBound(SendBuffer)), Byte)
                SendBuffer(9) = 3
                Socket_Terminal.Send(SendBuffer)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteAllTimeZone = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' Keyed frame of 16 bytes: key at 8 to 13, checksum at 14 and closing 3 at 15.
                ReDim SendBuffer2(15)
                SendBuffer2(0) = 6
                SendBuffer2(1) = 2
                Me.CalcIntToNByte(16, SendBuffer2, 2, 5)
                SendBuffer2(6) = CType(TerminalID, Byte)
                SendBuffer2(7) = &HC7
                SendBuffer2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer2(14) = CType(CheckSum(SendBuffer2, UBound(SendBuffer2)), Byte)
                SendBuffer2(15) = 3
                Socket_Terminal.Send(SendBuffer2)
                ReceiveReply(Socket_Terminal, Receive_Data)
                Socket_Terminal.Close()
            End If


            ' Result code 0 means success; any other byte value is passed through unchanged in
            ' __Result.
            __Result = Receive_Data(7)
            If Receive_Data(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch exp As SocketException
            __Result = -5
            Return False
        Finally
            ' Closes the socket on every path, including after the socket error handler has set
            ' __Result to -5.
            Socket_Terminal.Close()
        End Try
    End Function

End Class
