Imports System.Net.Sockets

Partial Public Class oTerminal

#Region "Public Methods"

    ''' <summary>
    ''' This sends function code 1 with UserID packed into four bytes. It returns True only when the
    ''' reply status is 0. A UserID outside 0 to 4294967295 sets -9 and returns False unsent.
    ''' </summary>
    Public Function DeleteUser(ByVal UserID As String) As Boolean
        '-- Initialize Result Bytes
        Dim ResultBytes(512) As Byte

        '-- Create New Socket
        Dim mySocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            If CLng(UserID) < 0 Or CLng(UserID) > UInteger.MaxValue Then
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Return False
            End If
            '-- Set Receive Timeout and buffer size
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            ' This sets the socket's own buffer, not the read size. ReceiveReply reads the reply
            ' up to its frame length into the 513 bytes of ResultBytes.
            mySocket.ReceiveBufferSize = 512

            '-- Connect
            With mySocket
                .Connect(IPAddress, Port)
            End With


            ' The unkeyed frame is, in order: 6, 2, the length, the terminal ID, the function
            ' code, any data, the checksum and the terminator 3. The keyed frame inserts the six
            ' key bytes right after the function code.
            If __AccessKey = "" Then
                '-- Initialize MessageBytes
                Dim MessageBytes(13) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                ' The four-byte length field holds the size of the whole frame, from preamble to
                ' terminator: 14 is the upper bound 13 plus 1. Adding or removing a field means
                ' changing both the array bound and this value. The keyed frame below is six bytes
                ' longer, so it sends 20.
                CalcIntToNByte(14, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 1

                '-- Add User ID
                CalcIntToNByte(CLng(UserID), MessageBytes, 8, 11)

                '-- Add Checksum and Terminating Character
                MessageBytes(12) = CheckSum(MessageBytes, UBound(MessageBytes))
                ' The checksum is computed while this slot and the checksum slot are still zero.
                ' The last byte must stay 3 for every frame.
                MessageBytes(13) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            Else
                '-- Security Stuff happens here
                If __AccessKey.Trim.Length <> 17 Then
                    '-- Wrong Access Key
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    ' The key is checked only after the connection is opened, and nothing is sent
                    ' in this case. The False return alone looks like a terminal refusal; __Result
                    ' = -9 is what tells them apart.
                    Return False
                End If

                '-- Initialize MessageBytes
                Dim MessageBytes(19) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(20, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 1

                '-- Add Access Key
                MessageBytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                ' The key is read as six two-digit hex pairs starting at character positions 1, 4,
                ' 7, 10, 13 and 16. The single characters between the pairs are skipped and never
                ' checked, so "0A-1B-2C-3D-4E-5F" gives bytes 10, 27, 44, 61, 78 and 95.
                MessageBytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                MessageBytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                MessageBytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                MessageBytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                MessageBytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                '-- Add User ID
                CalcIntToNByte(CLng(UserID), MessageBytes, 14, 17)

                '-- Add Checksum and Terminating Character
                MessageBytes(18) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(19) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            End If

            ' Byte 7 of the reply is the terminal's status, and it is kept in __Result as a value
            ' from 0 to 255. That range cannot collide with the -9 set for a bad key length or
            ' the -5 set for a SocketException.
            __Result = ResultBytes(7)

            '-- A value of 0 (Zero) in the eighth byte of the reply indicates no error
            If ResultBytes(7) = 0 Then
                DeleteUser = True
            Else
                DeleteUser = False
            End If

        Catch exSocket As SocketException
            ' Only SocketException is caught here, which covers a failed connect and a receive
            ' that runs past ReceiveTimeout. A non-numeric UserID or a non-hex pair in the key
            ' raises a different exception, and that one reaches the caller.
            __Result = -5
            Return False
        Finally
            mySocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' This sends function code 2, which carries no user field. It waits a fixed second after
    ''' sending before it reads, and ReceiveTimeout only starts counting once Receive is called.
    ''' </summary>
    Public Function DeleteAllUsers() As Boolean
        '-- Initialize Result Bytes
        Dim ResultBytes(512) As Byte

        '-- Create New Socket
        Dim mySocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            '-- Set Receive Timeout and buffer size
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            mySocket.ReceiveBufferSize = 512

            '-- Connect
            With mySocket
                .Connect(IPAddress, Port)
            End With

            If __AccessKey = "" Then
                '-- Initialize MessageBytes
                Dim MessageBytes(9) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(10, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 2

                '-- Add Checksum and Terminating Character
                MessageBytes(8) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(9) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Added this sleep function because of deleting all the users takes 1 sec
                Threading.Thread.Sleep(1000)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            Else
                '-- Security Stuff happens here
                If __AccessKey.Trim.Length <> 17 Then
                    '-- Wrong Access Key
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                '-- Initialize MessageBytes
                Dim MessageBytes(15) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(16, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 2

                '-- Add Access Key
                MessageBytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                MessageBytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                MessageBytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                MessageBytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                MessageBytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                MessageBytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                '-- Add Checksum and Terminating Character
                MessageBytes(14) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(15) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Added this sleep function because of deleting all the users takes 1 sec
                Threading.Thread.Sleep(1000)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            End If

            __Result = ResultBytes(7)

            '-- A value of 0 (Zero) in the eighth byte of the reply indicates no error
            If ResultBytes(7) = 0 Then
                DeleteAllUsers = True
            Else
                DeleteAllUsers = False
            End If

        Catch exSocket As SocketException
            __Result = -5
            Return False
        Finally
            mySocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' This sends function code 3 and returns True only for status 0. A nonzero status, a socket
    ''' failure and a bad key all return False, and __Result tells them apart. UserID goes through
    ''' CLng, as in DeleteUser, so any card number from 0 to 4294967295 fits the four bytes;
    ''' others set -9.
    ''' </summary>
    Public Function QueryUserRegStatus(ByVal UserID As String) As Boolean
        '-- Initialize Result Bytes
        Dim ResultBytes(512) As Byte

        '-- Create New Socket
        Dim mySocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            If CLng(UserID) < 0 Or CLng(UserID) > UInteger.MaxValue Then
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Return False
            End If
            '-- Set Receive Timeout and buffer size
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            mySocket.ReceiveBufferSize = 512

            '-- Connect
            With mySocket
                .Connect(IPAddress, Port)
            End With

            If __AccessKey = "" Then
                '-- Initialize MessageBytes
                Dim MessageBytes(13) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(14, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 3

                '-- Add User ID
                CalcIntToNByte(CLng(UserID), MessageBytes, 8, 11)

                '-- Add Checksum and Terminating Character
                MessageBytes(12) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(13) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            Else
                '-- Security Stuff happens here
                If __AccessKey.Trim.Length <> 17 Then
                    '-- Wrong Access Key
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                '-- Initialize MessageBytes
                Dim MessageBytes(19) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(20, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 3

                '-- Add Access Key
                MessageBytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                MessageBytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                MessageBytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                MessageBytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                MessageBytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                MessageBytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                '-- Add User ID
                CalcIntToNByte(CLng(UserID), MessageBytes, 14, 17)

                '-- Add Checksum and Terminating Character
                MessageBytes(18) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(19) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            End If

            __Result = ResultBytes(7)

            '-- A value of 0 (Zero) in the eighth byte of the reply indicates no error
            If ResultBytes(7) = 0 Then
                QueryUserRegStatus = True
            Else
                QueryUserRegStatus = False
            End If
        Catch exSocket As SocketException
            __Result = -5
            Return False
        Finally
            mySocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' This sends function code 4 and returns the count from reply bytes 8 and 9. It returns -1 for
    ''' a nonzero status or a socket failure, and -9 for a bad key length. Callers must check for
    ''' these negative values before using the result as a count.
    ''' </summary>
    Public Function QueryCurrentRegUsers() As Long
        '-- Initialize Result Bytes
        Dim ResultBytes(512) As Byte

        '-- Create New Socket
        Dim mySocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            '-- Set Receive Timeout and buffer size
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            mySocket.ReceiveBufferSize = 512

            '-- Connect
            With mySocket
                .Connect(IPAddress, Port)
            End With

            If __AccessKey = "" Then
                '-- Initialize MessageBytes
                Dim MessageBytes(9) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(10, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 4

                '-- Add Checksum and Terminating Character
                MessageBytes(8) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(9) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            Else
                '-- Security Stuff happens here
                If __AccessKey.Trim.Length <> 17 Then
                    '-- Wrong Access Key
                    QueryCurrentRegUsers = _ReturnCode._ERR_INPUT_ERROR
                    ' In this Long function the -9 is also returned directly, so callers can
                    ' detect a bad key length without reading __Result.
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                '-- Initialize MessageBytes
                Dim MessageBytes(15) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(16, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 4

                '-- Add Access Key
                MessageBytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                MessageBytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                MessageBytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                MessageBytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                MessageBytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                MessageBytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                '-- Add Checksum and Terminating Character
                MessageBytes(14) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(15) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            End If

            __Result = ResultBytes(7)

            '-- A value of 0 (Zero) in the eighth byte of the reply indicates no error
            If ResultBytes(7) = 0 Then
                ' Bytes 8 and 9 are joined as four hex digits, with byte 8 as the high part. The
                ' padding matters: bytes 16 and 4 become "1004", but without padding they would
                ' give "104".
                QueryCurrentRegUsers = HexToDec(Hex(ResultBytes(8)).Trim.PadLeft(2, "0"c) + Hex(ResultBytes(9)).Trim.PadLeft(2, "0"c))
            Else
                QueryCurrentRegUsers = -1
            End If
        Catch exSocket As SocketException
            __Result = -5
            Return -1
        Finally
            mySocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' This uses function code 5 and the same reply layout and negative results as
    ''' QueryCurrentRegUsers.
    ''' </summary>
    Public Function QueryMaxAllowRegUsers() As Long
        '-- Initialize Result Bytes
        Dim ResultBytes(512) As Byte

        '-- Create New Socket
        Dim mySocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            '-- Set Receive Timeout and buffer size
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            mySocket.ReceiveBufferSize = 512

            '-- Connect
            With mySocket
                .Connect(IPAddress, Port)
            End With

            If __AccessKey = "" Then
                '-- Initialize MessageBytes
                Dim MessageBytes(9) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(10, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 5

                '-- Add Checksum and Terminating Character
                MessageBytes(8) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(9) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            Else
                '-- Security Stuff happens here
                If __AccessKey.Trim.Length <> 17 Then
                    '-- Wrong Access Key
                    QueryMaxAllowRegUsers = _ReturnCode._ERR_INPUT_ERROR
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                '-- Initialize MessageBytes
                Dim MessageBytes(15) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(16, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 5

                '-- Add Access Key
                MessageBytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                MessageBytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                MessageBytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                MessageBytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                MessageBytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                MessageBytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                '-- Add Checksum and Terminating Character
                MessageBytes(14) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(15) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            End If

            __Result = ResultBytes(7)

            '-- A value of 0 (Zero) in the eighth byte of the reply indicates no error
            If ResultBytes(7) = 0 Then
                ' This is the same two-byte decoding as in QueryCurrentRegUsers, so bytes 1 and
                ' 244 give "01F4".
                QueryMaxAllowRegUsers = HexToDec(Hex(ResultBytes(8)).Trim.PadLeft(2, "0"c) + Hex(ResultBytes(9)).Trim.PadLeft(2, "0"c))
            Else
                QueryMaxAllowRegUsers = -1
            End If
        Catch exSocket As SocketException
            __Result = -5
            Return -1
        Finally
            mySocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' This sends function code 16 and returns text. On success the text has the form yyyy-mm-dd.
    ''' On failure it is the string "-1" for a status or socket error, or "-9" for a bad key.
    ''' Callers must compare the text to detect failure.
    ''' </summary>
    Public Function QueryDateOfTheTerminal() As String
        '-- Initialize Result Bytes
        Dim ResultBytes(512) As Byte

        '-- Create New Socket
        Dim mySocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            '-- Set Receive Timeout and buffer size
            mySocket.ReceiveTimeout = __INT_ReceiveTimeOut
            mySocket.ReceiveBufferSize = 512

            '-- Connect
            With mySocket
                .Connect(IPAddress, Port)
            End With

            If __AccessKey = "" Then
                '-- Initialize MessageBytes
                Dim MessageBytes(9) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(10, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 16

                '-- Add Checksum and Terminating Character
                MessageBytes(8) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(9) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            Else
                '-- Security Stuff happens here
                If __AccessKey.Trim.Length <> 17 Then
                    '-- Wrong Access Key
                    QueryDateOfTheTerminal = "-9"
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                '-- Initialize MessageBytes
                Dim MessageBytes(15) As Byte

                '-- Add Message Preamble
                MessageBytes(0) = 6
                MessageBytes(1) = 2
                CalcIntToNByte(16, MessageBytes, 2, 5)

                '-- Add Terminal ID
                MessageBytes(6) = TerminalID

                '-- Add Function Code
                MessageBytes(7) = 16

                '-- Add Access Key
                MessageBytes(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                MessageBytes(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                MessageBytes(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                MessageBytes(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                MessageBytes(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                MessageBytes(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                '-- Add Checksum and Terminating Character
                MessageBytes(14) = CheckSum(MessageBytes, UBound(MessageBytes))
                MessageBytes(15) = 3

                '-- Send Message
                mySocket.Send(MessageBytes)

                '-- Receive Reply
                ReceiveReply(mySocket, ResultBytes)

                '-- Disconnect
                mySocket.Close()
            End If

            ' On status 0, byte 8 is taken as years after 2000, so the year runs from 2000 to
            ' 2255. Adding 2000 widens the Byte to Integer, so the sum cannot overflow. Bytes 9
            ' and 10 are the month and day, each zero-padded to two digits.
            __Result = ResultBytes(7)

            '-- A value of 0 (Zero) in the eighth byte of the reply indicates no error
            If ResultBytes(7) = 0 Then
                '-- y = Year, m = Month, d = Day
                QueryDateOfTheTerminal = (ResultBytes(8) + 2000).ToString + "-" + ResultBytes(9).ToString.PadLeft(2, "0"c) + "-" + ResultBytes(10).ToString.PadLeft(2, "0"c)
            Else
                QueryDateOfTheTerminal = "-1"
            End If
        Catch exSocket As SocketException
            __Result = -5
            Return "-1"
        Finally
            mySocket.Close()
        End Try
    End Function
#End Region

End Class
