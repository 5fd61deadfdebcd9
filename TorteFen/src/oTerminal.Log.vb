' Manages the logs stored on a networked terminal over TCP: counting them, reading capacity,
' deleting all or one, and fetching the oldest unacknowledged record with or without
' acknowledgement. Each public method opens its own socket to IPAddress and Port, builds one
' request frame, reads the answer through ReceiveReply and closes the socket in Finally. Frames
' share one layout: 0x06 0x02, a four-byte total length, TerminalID, a command byte, six key bytes
' when AccessKey is set, any payload, a CheckSum byte and a closing 0x03. Public methods record
' their outcome in __Result: the reply status at offset 7, -9 for a rejected argument or key, -5
' for a socket error.
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports Microsoft.Win32
Partial Public Class oTerminal

    ''' <summary>
    ''' Returns the log count via command 0x37, or -1 on any failure; __Result then tells the
    ''' failures apart (-9 bad key length, -5 socket error, otherwise the nonzero status byte).
    ''' </summary>
    Public Function QueryNumberOfLog() As Integer
        '//Declare our Byte arrays to be used in this function
        Dim SendBuffer() As Byte
        Dim SendBuffer1() As Byte
        ' VB sizes arrays by upper bound, so this buffer holds 513 bytes while the socket's
        ' receive buffer below is set to 512.
        Dim ReceiveBuffer(512) As Byte
        '//Declare and Create our socket
        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512 ' Set the buffer size

            ' The connection is opened before the key length is checked, so a bad key still costs
            ' a connect; Finally closes it.
            sock.Connect(Me.IPAddress, Me.Port)
            ' Without an AccessKey the frame is 10 bytes; with one it is 16, the six key bytes
            ' sitting between the command and the checksum.
            If __AccessKey = "" Then
                ReDim SendBuffer(9)
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                ' Offsets 2 to 5 carry the total frame length, here 10, counting the header and
                ' the trailing 0x03.
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H37 '//Command
                ' The checksum is computed while the last byte is still zero; the 0x03 end marker
                ' is written only afterwards.
                SendBuffer(8) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(9) = &H3

                sock.Send(SendBuffer) ' Send our buffer to the server
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            Else
                ' The key must be exactly 17 characters after trimming: six two-digit hex pairs
                ' with one separator between each, e.g. "0A-1B-2C-3D-4E-5F".
                If Me.__AccessKey.Trim.Length <> 17 Then
                    QueryNumberOfLog = -1
                    __Result = -9
                    ' Leaving here still runs Finally, so the already connected socket is closed.
                    Exit Function
                End If
                ReDim SendBuffer1(15)
                SendBuffer1(0) = &H6
                SendBuffer1(1) = &H2
                CalcIntToNByte(16, SendBuffer1, 2, 5)
                SendBuffer1(6) = Me.TerminalID
                SendBuffer1(7) = &H37 '//Command
                ' Pairs are read at character positions 1, 4, 7, 10, 13 and 16, skipping the
                ' separators; two hex digits never exceed 255, so each fits a byte. A non-hex pair
                ' makes Convert.ToInt32 throw FormatException, which the SocketException handler
                ' does not catch, so it reaches the caller with __Result unchanged.
                SendBuffer1(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer1(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer1(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer1(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer1(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer1(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                SendBuffer1(14) = CheckSum(SendBuffer1, UBound(SendBuffer1))
                SendBuffer1(15) = &H3
                sock.Send(SendBuffer1)
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            End If
            ' Offset 7 of the reply is the status byte; 0 means success, and any other value is
            ' stored as is for the caller.
            __Result = ReceiveBuffer(7)
            If ReceiveBuffer(7) = 0 Then
                ' Offsets 8 to 11 hold the count, most significant byte first. Each byte becomes
                ' two hex digits, padded because Hex(5) yields "5"; bytes 00 00 01 2C give
                ' "0000012C" for HexToDec.
                QueryNumberOfLog = HexToDec(Hex(ReceiveBuffer(8)).Trim.PadLeft(2, "0") & Hex(ReceiveBuffer(9)).Trim.PadLeft(2, "0") & Hex(ReceiveBuffer(10)).Trim.PadLeft(2, "0") & Hex(ReceiveBuffer(11)).Trim.PadLeft(2, "0"))
            Else
                QueryNumberOfLog = -1
            End If
        Catch e As System.Net.Sockets.SocketException
            __Result = -5
            ' Connect, send, receive and timeout failures all end here.
            QueryNumberOfLog = -1
        Finally
            ' Covers early exits and exceptions; on the normal path the socket was already closed
            ' inside Try, and this closes it again.
            sock.Close()
        End Try


    End Function
    ''' <summary>
    ''' Clears every stored log with command 0x33 and returns True only on status 0; the frame
    ''' matches QueryNumberOfLog except for the command byte.
    ''' </summary>
    Public Function DeleteAllLog() As Boolean
        Dim ReceiveBuffer(512) As Byte
        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512 ' Set the buffer size
            sock.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                Dim SendBuffer(9) As Byte
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H33 '//Command
                SendBuffer(8) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(9) = &H3
                sock.Send(SendBuffer) ' Send our buffer to the server
                ' The reply is read only after a one-second pause, so this call always takes at
                ' least a second, plus any wait inside ReceiveReply.
                System.Threading.Thread.Sleep(1000)
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            Else
                ' A wrong key length returns False with __Result -9, after the connection has
                ' already been made.
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteAllLog = False
                    __Result = -9
                    Exit Function
                End If
                Dim SendBuffer(15) As Byte
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(16, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H33 '//Command
                SendBuffer(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                SendBuffer(14) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(15) = &H3
                sock.Send(SendBuffer)
                System.Threading.Thread.Sleep(1000)
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            End If

            ' A nonzero status is kept in __Result, so callers can tell a refusal from a socket
            ' error (-5).
            __Result = ReceiveBuffer(7)
            If ReceiveBuffer(7) = 0 Then
                DeleteAllLog = True
            Else
                DeleteAllLog = False
            End If
        Catch e As System.Net.Sockets.SocketException
            __Result = -5
            DeleteAllLog = False
        Finally
            sock.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the log at idxLog with command 0x34. Returns True only on status 0; False covers bad
    ''' key length or index, nonzero status and socket errors alike.
    ''' </summary>
    Public Function DeleteOneLog(ByVal idxLog As Long) As Boolean
        Dim ReceiveBuffer(512) As Byte
        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        ' The index must fit the four bytes it is sent in, 0 to 4294967295 (0xFFFFFFFF). This
        ' check runs before connecting, so a bad index produces no traffic.
        If idxLog < 0 Or idxLog > 4294967295L Then
            DeleteOneLog = False
            __Result = -9
            Exit Function
        End If
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512 ' Set the buffer size
            sock.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                Dim SendBuffer(13) As Byte
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                ' Frame is 14 bytes: the ten-byte base plus the four-byte index.
                CalcIntToNByte(14, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H34 '//Command
                ' The index goes into offsets 8 to 11 through the same helper that writes the
                ' frame length into offsets 2 to 5.
                CalcIntToNByte(idxLog, SendBuffer, 8, 11)
                SendBuffer(12) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(13) = &H3

                sock.Send(SendBuffer) ' Send our buffer to the server
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteOneLog = False
                    __Result = -9
                    Exit Function
                End If
                ' With a key the index moves after the six key bytes, to offsets 14 to 17, and the
                ' frame grows to 20 bytes.
                Dim SendBuffer1(19) As Byte
                SendBuffer1(0) = &H6
                SendBuffer1(1) = &H2
                CalcIntToNByte(20, SendBuffer1, 2, 5)
                SendBuffer1(6) = Me.TerminalID
                SendBuffer1(7) = &H34 '//Command
                SendBuffer1(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer1(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer1(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer1(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer1(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer1(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                CalcIntToNByte(idxLog, SendBuffer1, 14, 17)
                SendBuffer1(18) = CheckSum(SendBuffer1, UBound(SendBuffer1))
                SendBuffer1(19) = &H3
                sock.Send(SendBuffer1)
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            End If

            __Result = ReceiveBuffer(7)
            If ReceiveBuffer(7) = 0 Then
                DeleteOneLog = True
            Else
                DeleteOneLog = False
            End If
        Catch e As System.Net.Sockets.SocketException
            __Result = -5
            DeleteOneLog = False
        Finally
            sock.Close()
        End Try

    End Function
    ''' <summary>
    ''' Same exchange as QueryNumberOfLog but with command 0x38; offsets 8 to 11 of the reply are
    ''' the capacity, decoded the same way, and -1 marks any failure.
    ''' </summary>
    Public Function QueryMaxLogCapacity() As Integer
        '//Declare our Byte arrays to be used in this function
        Dim SendBuffer() As Byte
        Dim SendBuffer1() As Byte
        Dim ReceiveBuffer(512) As Byte
        '//Declare and Create our socket
        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512 ' Set the buffer size

            sock.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                ReDim SendBuffer(9)
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H38 '//Command
                SendBuffer(8) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(9) = &H3

                sock.Send(SendBuffer) ' Send our buffer to the server
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    QueryMaxLogCapacity = -1
                    __Result = -9
                    Exit Function
                End If
                ReDim SendBuffer1(15)
                SendBuffer1(0) = &H6
                SendBuffer1(1) = &H2
                CalcIntToNByte(16, SendBuffer1, 2, 5)
                SendBuffer1(6) = Me.TerminalID
                SendBuffer1(7) = &H38 '//Command
                SendBuffer1(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer1(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer1(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer1(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer1(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer1(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                SendBuffer1(14) = CheckSum(SendBuffer1, UBound(SendBuffer1))
                SendBuffer1(15) = &H3
                sock.Send(SendBuffer1)
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            End If

            __Result = ReceiveBuffer(7)
            If ReceiveBuffer(7) = 0 Then
                QueryMaxLogCapacity = HexToDec(Hex(ReceiveBuffer(8)).Trim.PadLeft(2, "0") & Hex(ReceiveBuffer(9)).Trim.PadLeft(2, "0") & Hex(ReceiveBuffer(10)).Trim.PadLeft(2, "0") & Hex(ReceiveBuffer(11)).Trim.PadLeft(2, "0"))
            Else
                QueryMaxLogCapacity = -1
            End If

        Catch e As System.Net.Sockets.SocketException
            __Result = -5
            QueryMaxLogCapacity = -1
        Finally
            sock.Close()
        End Try


    End Function
    ''' <summary>
    ''' Fetches the oldest unacknowledged log with command 0x2F without acknowledging it. Having no
    ''' declared type, it returns Object holding a Byte array: 16 bytes from reply offsets 8 to 23
    ''' on success, or the single byte 0xFF on any failure, which callers can spot by its length.
    ''' </summary>
    Public Function RetOldestNoACKLog()
        Dim ReceiveBuffer(512) As Byte
        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Dim byLog() As Byte
        ' The one-element array is the failure result, returned unchanged on a bad key, a nonzero
        ' status or a socket error.
        ReDim byLog(0)
        byLog(0) = &HFF
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512 ' Set the buffer size

            sock.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                Dim SendBuffer(9) As Byte
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H2F '//Command
                SendBuffer(8) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(9) = &H3

                sock.Send(SendBuffer) ' Send our buffer to the server
                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    RetOldestNoACKLog = byLog
                    __Result = -9
                    Exit Function
                End If
                Dim SendBuffer1(15) As Byte
                SendBuffer1(0) = &H6
                SendBuffer1(1) = &H2
                CalcIntToNByte(16, SendBuffer1, 2, 5)
                SendBuffer1(6) = Me.TerminalID
                SendBuffer1(7) = &H2F '//Command
                SendBuffer1(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer1(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer1(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer1(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer1(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer1(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                SendBuffer1(14) = CheckSum(SendBuffer1, UBound(SendBuffer1))
                SendBuffer1(15) = &H3
                sock.Send(SendBuffer1)

                ReceiveReply(sock, ReceiveBuffer)
                sock.Close()
            End If
            __Result = ReceiveBuffer(7)
            If ReceiveBuffer(7) = 0 Then
                ' byLog holds one element at this point, so it is enlarged to 16 here, which also
                ' drops the 0xFF marker.
                If byLog.Length < 16 Then ReDim byLog(15)
                Dim i As Integer
                For i = 0 To 15
                    ' The record starts right after the status byte, so offsets 8 to 23 are copied
                    ' in order.
                    byLog(i) = ReceiveBuffer(i + 8)
                Next
                RetOldestNoACKLog = byLog
            Else
                RetOldestNoACKLog = byLog
            End If

        Catch e As System.Net.Sockets.SocketException
            __Result = -5
            RetOldestNoACKLog = byLog
        Finally
            sock.Close()
        End Try


    End Function
    ''' <summary>
    ''' Sends command 0x3A with payload 0x03 on a socket the caller has already connected, reads the
    ''' reply, then closes that socket, so the caller must not use it afterwards. Socket errors set
    ''' __Result to -5 and show a message box instead of propagating; a wrong key length sets -9 and
    ''' leaves the socket open.
    ''' </summary>
    Private Sub HostACK(ByVal mySocket As Socket)
        Dim ReceiveBuffer(512) As Byte

        Try

            If __AccessKey = "" Then
                Dim SendBuffer(10) As Byte
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                ' Frame is 11 bytes: the ten-byte base plus a one-byte payload at offset 8.
                CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H3A '//Command
                SendBuffer(8) = &H3 'ACK
                SendBuffer(9) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(10) = &H3
                mySocket.Send(SendBuffer) ' Send our buffer to the server
                ReceiveReply(mySocket, ReceiveBuffer)
                mySocket.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    __Result = -9
                    Exit Sub
                End If
                Dim SendBuffer(16) As Byte
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(17, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H3A '//Command
                SendBuffer(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                ' With a key the one-byte payload moves to offset 14, after the key, giving a
                ' 17-byte frame.
                SendBuffer(14) = &H3
                SendBuffer(15) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(16) = &H3
                mySocket.Send(SendBuffer)
                ReceiveReply(mySocket, ReceiveBuffer)
                mySocket.Close()
            End If
        Catch e As System.Net.Sockets.SocketException
            __Result = -5
            MsgBox(e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fetches the oldest unacknowledged log with command 0x3A and payload 0x01, and when the reply
    ''' carries 2 at offset 8, sends the 0x03 acknowledgement on the same socket. Returns like
    ''' RetOldestNoACKLog: 16 record bytes, here from reply offsets 9 to 24, or the one-byte 0xFF
    ''' array on failure.
    ''' </summary>
    Public Function RetOldestNoACKLogB()
        Dim ReceiveBuffer(512) As Byte
        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Dim byLog() As Byte
        ReDim byLog(0)
        byLog(0) = &HFF
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512 ' Set the buffer size
            sock.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                Dim SendBuffer(10) As Byte
                SendBuffer(0) = &H6 ' Populate Byte 1
                SendBuffer(1) = &H2 ' Populate Byte 2
                CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H3A '//Command
                SendBuffer(8) = &H1
                SendBuffer(9) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                SendBuffer(10) = &H3
                sock.Send(SendBuffer) ' Send our buffer to the server
                ' Unlike the other methods, the socket stays open after this reply, because the
                ' acknowledgement below goes out on the same connection.
                ReceiveReply(sock, ReceiveBuffer)


            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    RetOldestNoACKLogB = byLog
                    __Result = -9
                    Exit Function
                End If
                Dim SendBuffer(16) As Byte
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(17, SendBuffer, 2, 5)
                SendBuffer(6) = Me.TerminalID
                SendBuffer(7) = &H3A '//Command
                SendBuffer(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                SendBuffer(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                SendBuffer(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                SendBuffer(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                SendBuffer(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                SendBuffer(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                SendBuffer(14) = &H1
                SendBuffer(15) = CheckSum(SendBuffer, UBound(SendBuffer))
                SendBuffer(16) = &H3
                sock.Send(SendBuffer)
                ReceiveReply(sock, ReceiveBuffer)

            End If

            __Result = ReceiveBuffer(7)
            ' The record is taken and acknowledged only when the status is 0 and offset 8 equals
            ' 2; any other value at offset 8 returns the 0xFF array even though __Result is 0.
            If ReceiveBuffer(7) = 0 And ReceiveBuffer(8) = 2 Then
                If __AccessKey = "" Then
                    Dim SendBuffer(10) As Byte
                    SendBuffer(0) = &H6 ' Populate Byte 1
                    SendBuffer(1) = &H2 ' Populate Byte 2
                    CalcIntToNByte(11, SendBuffer, 2, 5)
                    SendBuffer(6) = Me.TerminalID
                    SendBuffer(7) = &H3A '//Command
                    SendBuffer(8) = &H3 'ACK
                    SendBuffer(9) = CheckSum(SendBuffer, UBound(SendBuffer)) ' Populate Byte Check Sum
                    SendBuffer(10) = &H3
                    ' The acknowledgement is sent without reading a reply, unlike HostACK, so
                    ' ReceiveBuffer still holds the record read above.
                    sock.Send(SendBuffer) ' Send our buffer to the server
                    sock.Close()
                Else
                    If Me.__AccessKey.Trim.Length <> 17 Then
                        __Result = -9
                    Else
                        Dim SendBuffer(16) As Byte
                        SendBuffer(0) = &H6
                        SendBuffer(1) = &H2
                        CalcIntToNByte(17, SendBuffer, 2, 5)
                        SendBuffer(6) = Me.TerminalID
                        SendBuffer(7) = &H3A '//Command
                        SendBuffer(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                        SendBuffer(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                        SendBuffer(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                        SendBuffer(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                        SendBuffer(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                        SendBuffer(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                        SendBuffer(14) = &H3
                        SendBuffer(15) = CheckSum(SendBuffer, UBound(SendBuffer))
                        SendBuffer(16) = &H3
                        sock.Send(SendBuffer)
                        sock.Close()
                    End If
                End If
                ' byLog is still the one-element failure array here, so it is always enlarged to
                ' 16.
                If byLog.Length < 16 Then ReDim byLog(15)
                Dim i As Integer
                For i = 0 To 15
                    ' The copy starts at offset 9 rather than 8, because offset 8 holds the flag
                    ' tested above.
                    byLog(i) = ReceiveBuffer(i + 9)
                Next
                RetOldestNoACKLogB = byLog
            Else
                ' On a refused or flagless reply the socket is closed here, and Finally closes it
                ' once more.
                sock.Close()
                RetOldestNoACKLogB = byLog
            End If

        Catch e As System.Net.Sockets.SocketException
            ' A socket error while sending the acknowledgement also lands here, before byLog is
            ' filled, so the record already received is dropped and the 0xFF array is returned.
            __Result = -5
            RetOldestNoACKLogB = byLog
        Finally
            sock.Close()
        End Try


    End Function
End Class
