' Sends binary request frames to a terminal over TCP to read a user record by card number and to
' add or delete a department by index. Each request frame is laid out the same way: start byte,
' version, a four-byte total length, terminal ID, command byte, an optional six-byte access key,
' the payload, a checksum and an end byte. When __AccessKey is empty the short frame is sent;
' otherwise the key's six hex pairs are placed after the command and the payload moves six bytes
' later. After ReceiveReply fills the buffer, reply byte 7 is stored in __Result as the status,
' and only status 0 counts as success.
Option Strict Off
Option Explicit On
Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Net

Partial Public Class oTerminal

    ''' <summary>
    ''' Returns the user record for a card number, cut from the reply starting at byte 9, or Nothing
    ''' when input is rejected, the status is not 0, the sizes do not fit the buffer, or a socket
    ''' error occurs. Callers must check __Result to tell these cases apart.
    ''' </summary>
    Public Function GetUserData(ByVal CardID As String) As System.Array

        Dim recvData(1024) As Byte
        Dim RetData() As Byte
        Dim ResponseDataLen As Integer
        Dim i As Integer

        Dim ClientSock As New System.Net.Sockets.Socket _
        (System.Net.Sockets.AddressFamily.InterNetwork, _
        System.Net.Sockets.SocketType.Stream, _
        System.Net.Sockets.ProtocolType.Tcp)

        ' The card number must parse as a Long and be no more than 4294967295, the largest value
        ' that fits the four bytes it is written into. A non-numeric string makes CLng throw, and
        ' the catch reports that as an input error.
        If CardID.Trim.Length > 10 Then
            GetUserData = RetData
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        Else
            Try
                If (CLng(CardID) > 4294967295) Then
                    GetUserData = RetData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
            Catch ex As Exception
                GetUserData = RetData
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Exit Function
            End Try
        End If

        Try
            ' The connection is opened before the access key is checked, so a bad key still
            ' connects; the Finally block then closes the socket.
            ClientSock.ReceiveTimeout = __INT_ReceiveTimeOut
            ClientSock.ReceiveBufferSize = 1024
            ClientSock.Connect(IPAddress, Port)

            If __AccessKey = "" Then

                Dim Msg(13) As Byte

                ' 메시지 작성 *******************
                ' [0] Protocol Start
                ' [1] Protocol Version
                ' [2 3 4 5] 전체 길이
                ' [6] Terminal ID
                ' [7] COMMAND (219)
                ' [8 9 10 11] 카드 번호
                ' [12] check Sum
                ' [13] End

                Msg(0) = &H6
                Msg(1) = &H2
                ' The first argument to CalcIntToNByte is the whole frame length, 14 bytes with no
                ' key, written into bytes 2 to 5.
                CalcIntToNByte(14, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HDB
                CalcIntToNByte(CLng(CardID), Msg, 8, 11)
                ' The checksum runs only after every earlier field is set, so any new field must
                ' be written before this line. The end byte is still zero when it runs.
                Msg(12) = CheckSum(Msg, UBound(Msg))
                Msg(13) = &H3

                ' 데이터 송신
                ClientSock.Send(Msg)

                ' 데이터 수신
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            Else
                ' The key must be 17 characters: six two-digit hex values, each followed by a
                ' single separator, as in "01-23-45-67-89-AB".
                If __AccessKey.Trim.Length <> 17 Then
                    GetUserData = RetData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                Dim Msg(19) As Byte

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(20, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HDB
                ' The hex pairs are read from AccessKey at 1-based positions 1, 4, 7, 10, 13 and
                ' 16, so the separator characters are never parsed.
                Msg(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                Msg(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                Msg(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                Msg(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                Msg(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                Msg(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                ' With the key taking bytes 8 to 13, the card number moves to bytes 14 to 17 and
                ' the frame grows to 20 bytes.
                CalcIntToNByte(CLng(CardID), Msg, 14, 17)
                Msg(18) = CheckSum(Msg, UBound(Msg))
                Msg(19) = &H3

                ClientSock.Send(Msg)
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            End If

            '*********************************************************
            '' 통신 결과를 변수에 담아둔다.
            ''**********************************************************
            __Result = recvData(7)

            If (recvData(7) = 0) Then

                ' Bytes 96 and 97 are each formatted as two hex digits and joined. For example,
                ' 0x01 and 0x2C give "012C", which is passed to HexToDec as a big-endian 16-bit
                ' record length.
                ResponseDataLen = HexToDec(Hex(recvData(96)).Trim.PadLeft(2, "0") & Hex(recvData(97)).Trim.PadLeft(2, "0"))

                ' Byte 95 acts as a count of variable-length entries. When it is zero, a fixed
                ' 86-byte block is returned, copied from reply bytes 9 to 94.
                If (recvData(95) = 0) Then
                    ReDim RetData(85)
                Else
                    ' This makes sure the copy below stays inside the 1025-byte buffer. With
                    ' length 10 and count 3, the sum is 87+30+2+9 = 128, which passes. Its last
                    ' read is index 9 + 118 = 127. The Long conversion keeps the product from
                    ' overflowing Integer.
                    If (87 + CLng(ResponseDataLen) * recvData(95) + 2 + 9 > recvData.Length) Then
                        __Result = -9
                        Return RetData
                    End If
                    ' The upper bound is 88 + length × count, giving 89 + length × count bytes. In
                    ' the example above that is 119 bytes.
                    ReDim RetData(87 + ResponseDataLen * recvData(95) + 1)
                End If

                ' Reply bytes 0 to 8 are header and are not returned, so index i of the result is
                ' reply byte i + 9.
                For i = 0 To RetData.Length - 1
                    RetData(i) = recvData(i + 9)
                Next

                Return RetData
            Else
                Return RetData
            End If

        Catch se As SocketException
            ' On a socket error __Result is -5 and Nothing is returned.
            __Result = -5
            ' A modal message box shows the socket error before the method returns, so this call
            ' blocks until a user dismisses it.
            MsgBox(se.Message)
            Return RetData
        Finally
            ClientSock.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends the same request as GetUserData but reads the larger layout. The count is at byte 125,
    ''' the length at bytes 126 and 127, and the fixed block is 116 bytes. A socket error sets
    ''' __Result to 99 and is rethrown as ArgumentException instead of being shown.
    ''' </summary>
    Public Function GetUserData_RU(ByVal CardID As String) As System.Array

        Dim recvData(1024) As Byte
        Dim RetData() As Byte
        Dim ResponseDataLen As Integer
        Dim i As Integer

        Dim ClientSock As New System.Net.Sockets.Socket _
        (System.Net.Sockets.AddressFamily.InterNetwork, _
        System.Net.Sockets.SocketType.Stream, _
        System.Net.Sockets.ProtocolType.Tcp)

        If CardID.Trim.Length > 10 Then
            GetUserData_RU = RetData
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        Else
            Try
                If (CLng(CardID) > 4294967295) Then
                    GetUserData_RU = RetData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
            Catch ex As Exception
                GetUserData_RU = RetData
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Exit Function
            End Try
        End If

        Try
            ClientSock.ReceiveTimeout = __INT_ReceiveTimeOut
            ClientSock.ReceiveBufferSize = 1024
            ClientSock.Connect(IPAddress, Port)

            If __AccessKey = "" Then

                Dim Msg(13) As Byte

                ' 메시지 작성 *******************
                ' [0] Protocol Start
                ' [1] Protocol Version
                ' [2 3 4 5] 전체 길이
                ' [6] Terminal ID
                ' [7] COMMAND (219)
                ' [8 9 10 11] 카드 번호
                ' [12] check Sum
                ' [13] End

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(14, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HDB
                CalcIntToNByte(CLng(CardID), Msg, 8, 11)
                Msg(12) = CheckSum(Msg, UBound(Msg))
                Msg(13) = &H3

                ' 데이터 송신
                ClientSock.Send(Msg)

                ' 데이터 수신
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetUserData_RU = RetData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                Dim Msg(19) As Byte

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(20, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HDB
                Msg(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                Msg(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                Msg(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                Msg(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                Msg(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                Msg(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                CalcIntToNByte(CLng(CardID), Msg, 14, 17)
                Msg(18) = CheckSum(Msg, UBound(Msg))
                Msg(19) = &H3

                ClientSock.Send(Msg)
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            End If

            '*********************************************************
            '' 통신 결과를 변수에 담아둔다.
            ''**********************************************************
            __Result = recvData(7)

            If (recvData(7) = 0) Then

                ' The same two-byte hex joining as in GetUserData, but at offsets 126 and 127.
                ResponseDataLen = HexToDec(Hex(recvData(126)).Trim.PadLeft(2, "0") & Hex(recvData(127)).Trim.PadLeft(2, "0"))

                If (recvData(125) = 0) Then
                    ReDim RetData(115)
                Else
                    ' Same bounds test with 117 as the base. For length 10 and count 3, 117+30+11
                    ' = 158 ≤ 1025, and the last byte copied is index 9 + 148 = 157.
                    If (117 + CLng(ResponseDataLen) * recvData(125) + 2 + 9 > recvData.Length) Then
                        __Result = -9
                        Return RetData
                    End If
                    ReDim RetData(117 + ResponseDataLen * recvData(125) + 1)
                End If

                For i = 0 To RetData.Length - 1
                    RetData(i) = recvData(i + 9)
                Next

                Return RetData
            Else
                Return RetData
            End If

        Catch se As SocketException
            __Result = 99
            ClientSock.Close()
            GetUserData_RU = RetData
            ' The Finally block still closes the socket before the ArgumentException reaches the
            ' caller. Only the message text of the socket error is carried over.
            Throw New ArgumentException(se.Message)
        Finally
            ClientSock.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload that uses a socket the caller has already connected. It sets no timeouts and never
    ''' closes the socket, so the caller owns the connection and can send several requests over it.
    ''' Parsing and error handling match the other GetUserData_RU.
    ''' </summary>
    Public Function GetUserData_RU(ByVal CardID As String, ByVal mySocket As System.Net.Sockets.Socket) As System.Array

        Dim recvData(1024) As Byte
        Dim RetData() As Byte
        Dim ResponseDataLen As Integer
        Dim i As Integer


        If CardID.Trim.Length > 10 Then
            GetUserData_RU = RetData
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        Else
            Try
                If (CLng(CardID) > 4294967295) Then
                    GetUserData_RU = RetData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
            Catch ex As Exception
                GetUserData_RU = RetData
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Exit Function
            End Try
        End If

        Try
            If __AccessKey = "" Then

                Dim Msg(13) As Byte

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(14, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HDB
                CalcIntToNByte(CLng(CardID), Msg, 8, 11)
                Msg(12) = CheckSum(Msg, UBound(Msg))
                Msg(13) = &H3

                ' 데이터 송신
                mySocket.Send(Msg)

                ' 데이터 수신
                ReceiveReply(mySocket, recvData)
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetUserData_RU = RetData
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                Dim Msg(19) As Byte

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(20, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HDB
                Msg(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                Msg(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                Msg(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                Msg(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                Msg(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                Msg(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                CalcIntToNByte(CLng(CardID), Msg, 14, 17)
                Msg(18) = CheckSum(Msg, UBound(Msg))
                Msg(19) = &H3

                mySocket.Send(Msg)
                ReceiveReply(mySocket, recvData)
            End If

            '*********************************************************
            '' 통신 결과를 변수에 담아둔다.
            ''**********************************************************
            __Result = recvData(7)

            If (recvData(7) = 0) Then

                ResponseDataLen = HexToDec(Hex(recvData(126)).Trim.PadLeft(2, "0") & Hex(recvData(127)).Trim.PadLeft(2, "0"))

                If (recvData(125) = 0) Then
                    ReDim RetData(115)
                Else
                    If (117 + CLng(ResponseDataLen) * recvData(125) + 2 + 9 > recvData.Length) Then
                        __Result = -9
                        Return RetData
                    End If
                    ReDim RetData(117 + ResponseDataLen * recvData(125) + 1)
                End If

                For i = 0 To RetData.Length - 1
                    RetData(i) = recvData(i + 9)
                Next

                Return RetData
            Else
                Return RetData
            End If

        Catch se As SocketException
            __Result = 99
            GetUserData_RU = RetData
            ' There is no Finally here, so the caller's socket is left open after the exception.
            Throw New ArgumentException(se.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sends command 0xAD with a one-byte index and a name field of exactly 15 bytes. Returns True
    ''' only when the reply status is 0. Input errors, a non-zero status and socket errors all
    ''' return False, with the cause left in __Result.
    ''' </summary>
    Public Function AddDepartment(ByVal idxDepartment As Integer, ByVal Department As String) As Boolean

        Dim recvData(512) As Byte
        Dim ClientSock As New System.Net.Sockets.Socket _
        (System.Net.Sockets.AddressFamily.InterNetwork, _
        System.Net.Sockets.SocketType.Stream, _
        System.Net.Sockets.ProtocolType.Tcp)
        Dim StrByte(14) As Byte
        Dim sEncoding As System.Text.Encoding = System.Text.Encoding.Default
        Dim i As Integer

        ' Only the trimmed length is checked. The bytes actually sent come from up to 15 untrimmed
        ' characters. The index must fit its one-byte field.
        If (idxDepartment < 0) Or (idxDepartment > 255) Or (Department.Trim.Length > 15) Then
            AddDepartment = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        ' The name is encoded with the system default ANSI code page, looked up again by its
        ' header name. Multibyte characters can make the result longer or shorter than the 15
        ' characters taken.
        StrByte = System.Text.Encoding.GetEncoding(sEncoding.HeaderName).GetBytes(Left(Department, 15).ToCharArray())

        '대략 2바이트 짜임
        If (StrByte.Length < 15) Then
            ' A shorter name is padded with zero bytes up to 15. A longer byte array is not
            ' shrunk; the copy loops below take only its first 15 bytes, which can split a
            ' multibyte character.
            ReDim Preserve StrByte(14)
        End If

        Try
            ClientSock.ReceiveTimeout = __INT_ReceiveTimeOut
            ClientSock.ReceiveBufferSize = 512
            ClientSock.Connect(IPAddress, Port)

            If (__AccessKey = "") Then
                Dim Msg(25) As Byte

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(26, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HAD
                ' Stored in one byte; the index was checked to be 0 to 255 above.
                Msg(8) = idxDepartment
                ' Name bytes fill frame bytes 9 to 23, right after the index, for a 26-byte frame.
                For i = 9 To 23
                    Msg(i) = StrByte(i - 9)
                Next
                Msg(24) = CheckSum(Msg, UBound(Msg))
                Msg(25) = &H3

                ' 데이터 송신
                ClientSock.Send(Msg)

                ' 데이터 수신
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AddDepartment = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                ' With the key, the index moves to byte 14 and the name to bytes 15 to 29, giving
                ' the 32-byte length written below.
                Dim Msg(31) As Byte

                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(32, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HAD
                Msg(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                Msg(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                Msg(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                Msg(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                Msg(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                Msg(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                Msg(14) = idxDepartment
                For i = 15 To 29
                    Msg(i) = StrByte(i - 15)
                Next
                Msg(30) = CheckSum(Msg, UBound(Msg))
                Msg(31) = &H3

                ClientSock.Send(Msg)
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            End If

            __Result = recvData(7)

            ' Only the status byte is checked; nothing else in the reply is read.
            If recvData(7) = 0 Then
                AddDepartment = True
            Else
                AddDepartment = False
            End If

        Catch se As SocketException
            ' A socket error is reported as -5 in __Result rather than thrown, unlike
            ' GetUserData_RU.
            __Result = -5
            AddDepartment = False
        Finally
            ClientSock.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command 0xBD to remove the department at one index, 0 to 255. The result and error
    ''' rules are the same as in AddDepartment.
    ''' </summary>
    Public Function DeleteOneDepartment(ByVal idxDepartment As Integer) As Boolean

        Dim recvData(512) As Byte
        Dim ClientSock As New System.Net.Sockets.Socket _
        (System.Net.Sockets.AddressFamily.InterNetwork, _
        System.Net.Sockets.SocketType.Stream, _
        System.Net.Sockets.ProtocolType.Tcp)

        If (idxDepartment < 0) Or (idxDepartment > 255) Then
            DeleteOneDepartment = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        Try
            ClientSock.ReceiveTimeout = __INT_ReceiveTimeOut
            ClientSock.ReceiveBufferSize = 512
            ClientSock.Connect(IPAddress, Port)
            ' Without a key the frame is 11 bytes: the header, the index at byte 8, the checksum
            ' and the end byte.
            If (__AccessKey = "") Then
                Dim Msg(10) As Byte
                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(11, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HBD
                ' The index was checked above to fit in a byte (0 to 255).
                Msg(8) = idxDepartment
                Msg(9) = CheckSum(Msg, UBound(Msg))
                Msg(10) = &H3
                ClientSock.Send(Msg)
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneDepartment = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                ' With a key the index moves to byte 14, giving 17 bytes.
                Dim Msg(16) As Byte
                Msg(0) = &H6
                Msg(1) = &H2
                CalcIntToNByte(17, Msg, 2, 5)
                Msg(6) = TerminalID
                Msg(7) = &HBD
                Msg(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                Msg(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                Msg(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                Msg(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                Msg(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                Msg(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                Msg(14) = idxDepartment
                Msg(15) = CheckSum(Msg, UBound(Msg))
                Msg(16) = &H3
                ClientSock.Send(Msg)
                ReceiveReply(ClientSock, recvData)
                ClientSock.Close()

            End If

            ' The reply status is stored whatever its value. False then means either input
            ' rejection (set earlier) or a non-zero status from the terminal.
            __Result = recvData(7)

            If recvData(7) = 0 Then
                DeleteOneDepartment = True
            Else
                DeleteOneDepartment = False
            End If

        Catch se As SocketException
            __Result = -5
            DeleteOneDepartment = False
        Finally
            ClientSock.Close()
        End Try

    End Function
End Class
