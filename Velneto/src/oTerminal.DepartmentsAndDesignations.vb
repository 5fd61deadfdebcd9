' Manages department and designation records on a networked terminal, opening a new TCP connection
' for each call. Each public function builds a byte frame with one shared layout: 6 and 2 in the
' first two slots, a length field in slots 2 to 5, TerminalID, a command code, an optional
' six-byte access key, any payload, a CheckSum byte and a closing 3. The keyed form is chosen
' whenever __AccessKey is non-empty and makes the frame six bytes longer. ReceiveReply fills a
' reply buffer whose slot 7 holds the terminal's status. That status is copied into __Result,
' where 0 means success, while socket errors become -5 and rejected input becomes
' _ERR_INPUT_ERROR.
Imports System.Net.Sockets
Imports System.Math
Imports System.Text
Partial Public Class oTerminal
#Region " Delete All Department "
    ''' <summary>
    ''' Sends command 205 and returns True only when the terminal's result byte is 0; that byte is
    ''' also stored in __Result. A SocketException, including a receive timeout, returns False and
    ''' sets __Result to -5.
    ''' </summary>
    Public Function DeleteAllDepartment() As Boolean
        ' 513 slots (indices 0 to 512); only the status byte at index 7 of the reply is read.
        Dim msg(512) As Byte
        Dim SendMsg() As Byte
        Dim SendMsg2() As Byte

        Dim cp As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            cp.ReceiveTimeout = __INT_ReceiveTimeOut
            cp.ReceiveBufferSize = 512
            cp.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                'Send Command
                ReDim SendMsg(9)
                ' The keyless frame is 10 bytes: header 6 and 2, length in slots 2 to 5, terminal
                ' ID, command, checksum, and a trailing 3.
                SendMsg(0) = 6
                SendMsg(1) = 2
                ' The call is given the whole frame length, 10, which matches the ReDim above
                ' (indices 0 to 9); a changed layout must update both.
                CalcIntToNByte(10, SendMsg, 2, 5)
                SendMsg(6) = TerminalID
                SendMsg(7) = 205
                ' CheckSum gets 9, the last index, as its bound while slots 8 and 9 still hold 0,
                ' so neither the checksum nor the trailing 3 is present when it is computed.
                SendMsg(8) = CheckSum(SendMsg, UBound(SendMsg))
                SendMsg(9) = 3
                cp.Send(SendMsg)
                ReceiveReply(cp, msg)
                ' Finally closes the socket again, which also covers the Exit Function and
                ' exception paths.
                cp.Close()
            Else
                ' This check runs after Connect, so a bad key still opens a connection (closed in
                ' Finally) before returning with -9.
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllDepartment = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                'Send Command
                ReDim SendMsg2(15)
                SendMsg2(0) = 6
                SendMsg2(1) = 2
                CalcIntToNByte(16, SendMsg2, 2, 5)
                SendMsg2(6) = TerminalID
                SendMsg2(7) = 205
                ' The key is read as six two-digit hex pairs at characters 1-2, 4-5, 7-8, 10-11,
                ' 13-14 and 16-17, skipping characters 3, 6, 9, 12 and 15, which is why 17
                ' characters are required. A pair that is not hex makes Convert.ToInt32 throw
                ' FormatException, which the SocketException handler does not catch.
                SendMsg2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendMsg2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendMsg2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendMsg2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendMsg2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendMsg2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendMsg2(14) = CheckSum(SendMsg2, UBound(SendMsg2))
                SendMsg2(15) = 3
                cp.Send(SendMsg2)
                ReceiveReply(cp, msg)
                cp.Close()
            End If
            ' Index 7 of the reply carries the status, and a nonzero code stays in __Result for
            ' the caller to inspect.
            __Result = msg(7)
            If msg(7) = 0 Then
                DeleteAllDepartment = True
            Else
                DeleteAllDepartment = False
            End If
        Catch ex As SocketException
            __Result = -5
            DeleteAllDepartment = False
        Finally
            cp.Close()
        End Try
    End Function
#End Region
#Region " Get All Department "
    ''' <summary>
    ''' Requests department records with command 221 and returns them as one flat Byte array, 16
    ''' bytes per record. It returns Nothing on any failure and also when the terminal reports zero
    ''' records, so callers must check for Nothing and read __Result.
    ''' </summary>
    Public Function GetAllDepartment() As Array
        Dim I As Integer
        Dim g() As Byte
        ' 6145 slots. The largest reply body, 255 records of 16 bytes starting at index 10, ends
        ' at index 4089, so it fits.
        Dim msg(6144) As Byte
        Dim SendMsg() As Byte
        Dim SendMsg2() As Byte
        Dim cp As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            ' A receive that runs past this timeout raises SocketException, which leaves g as
            ' Nothing and sets __Result to -5.
            cp.ReceiveTimeout = __INT_ReceiveTimeOut
            cp.ReceiveBufferSize = 6144
            cp.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                'Send Command
                ReDim SendMsg(9)
                SendMsg(0) = 6
                SendMsg(1) = 2
                CalcIntToNByte(10, SendMsg, 2, 5)
                SendMsg(6) = TerminalID
                SendMsg(7) = 221
                SendMsg(8) = CheckSum(SendMsg, UBound(SendMsg))
                SendMsg(9) = 3
                cp.Send(SendMsg)
                ReceiveReply(cp, msg)
                cp.Close()
            Else
                ' A malformed key returns Nothing with the input error code; the connection
                ' already opened above is closed in Finally.
                If __AccessKey.Trim.Length <> 17 Then
                    GetAllDepartment = g
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                'Send Command
                ReDim SendMsg2(15)
                SendMsg2(0) = 6
                SendMsg2(1) = 2
                CalcIntToNByte(16, SendMsg2, 2, 5)
                SendMsg2(6) = TerminalID
                SendMsg2(7) = 221
                SendMsg2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendMsg2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendMsg2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendMsg2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendMsg2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendMsg2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendMsg2(14) = CheckSum(SendMsg2, UBound(SendMsg2))
                SendMsg2(15) = 3
                cp.Send(SendMsg2)
                ReceiveReply(cp, msg)
                cp.Close()
            End If
            __Result = msg(7)
            If msg(7) = 0 Then
                ' Slot 9 holds the record count. A Byte times the Integer literal 16 is computed
                ' as an Integer, so 255 records give 4080 without overflowing a Byte.
                If msg(9) > 0 Then
                    ' For example, a count of 3 sizes g to 48 bytes (0 to 47) and copies reply
                    ' indices 10 through 57.
                    ReDim g(msg(9) * 16 - 1)
                    For I = 0 To msg(9) * 16 - 1
                        g(I) = msg(I + 10)
                    Next
                End If
                GetAllDepartment = g
            Else
                ' g was never assigned on this path, so a nonzero status returns Nothing.
                GetAllDepartment = g
            End If
        Catch ex As SocketException
            __Result = -5
            GetAllDepartment = g
        Finally
            cp.Close()
        End Try
    End Function
#End Region
#Region " Add designation "
    ''' <summary>
    ''' Stores designation text at slot idxDesignation with command 172; the name is always sent as
    ''' exactly 15 bytes.
    ''' </summary>
    Public Function AddDesignation(ByVal idxDesignation As Integer, ByVal Designation As String) As Boolean
        Dim msg(512) As Byte
        Dim SendMsg() As Byte
        Dim SendMsg2() As Byte
        Dim cp As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' GetBytes below replaces this array, so only the length of the replacement matters.
        Dim b() As Byte = New Byte(14) {}
        Dim ec As Encoding = Encoding.Default
        Dim i As Integer
        ' An index outside 0 to 255 does not fit its Byte slot and is rejected. Or evaluates both
        ' sides, so a Nothing name throws here even when the index is out of range.
        If idxDesignation < 0 Or idxDesignation > 255 Or Designation.Trim.Length > 15 Then
            AddDesignation = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        ' Left takes at most 15 characters from the untrimmed name, so leading spaces can push
        ' visible text out. The system default code page is used; a character that encodes to more
        ' than one byte can make b longer than 15, and only its first 15 bytes are sent.
        b = Encoding.GetEncoding(ec.HeaderName).GetBytes(Left(Designation, 15).ToCharArray)
        If b.Length < 15 Then
            ' Pads with zero bytes up to 15; for example "Manager" gives 7 text bytes followed by
            ' 8 zeros, and an empty name gives 15 zeros.
            ReDim Preserve b(14)
        End If
        Try
            cp.ReceiveTimeout = __INT_ReceiveTimeOut
            cp.ReceiveBufferSize = 512
            cp.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' The keyless layout is 26 bytes: index at 8, name at 9 to 23, checksum at 24,
                ' trailing 3 at 25.
                ReDim SendMsg(25)
                SendMsg(0) = 6
                SendMsg(1) = 2
                CalcIntToNByte(26, SendMsg, 2, 5)
                SendMsg(6) = TerminalID
                SendMsg(7) = 172
                ' Fits in one Byte because the earlier check limits the index to 0 to 255.
                SendMsg(8) = idxDesignation
                For i = 9 To 23
                    SendMsg(i) = b(i - 9)
                Next
                SendMsg(24) = CheckSum(SendMsg, UBound(SendMsg))
                SendMsg(25) = 3
                cp.Send(SendMsg)
                ReceiveReply(cp, msg)
                cp.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AddDesignation = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' The keyed layout is 32 bytes. The key at 8 to 13 moves the index to 14, the name
                ' to 15 to 29, the checksum to 30 and the trailing 3 to 31.
                ReDim SendMsg2(31)
                SendMsg2(0) = 6
                SendMsg2(1) = 2
                CalcIntToNByte(32, SendMsg2, 2, 5)
                SendMsg2(6) = TerminalID
                SendMsg2(7) = 172
                SendMsg2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendMsg2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendMsg2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendMsg2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendMsg2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendMsg2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendMsg2(14) = idxDesignation
                For i = 15 To 29
                    SendMsg2(i) = b(i - 15)
                Next
                SendMsg2(30) = CheckSum(SendMsg2, UBound(SendMsg2))
                SendMsg2(31) = 3
                cp.Send(SendMsg2)
                ReceiveReply(cp, msg)
                cp.Close()
            End If
            __Result = msg(7)
            If msg(7) = 0 Then
                AddDesignation = True
            Else
                AddDesignation = False
            End If
        Catch ex As SocketException
            __Result = -5
            AddDesignation = False
        Finally
            cp.Close()
        End Try
    End Function
#End Region
#Region " Delete One Designation "
    ''' <summary>
    ''' Removes one designation by index with command 188; the index must be 0 to 255.
    ''' </summary>
    Public Function DeleteOneDesignation(ByVal idxDesignation As Integer) As Boolean
        Dim msg(512) As Byte
        Dim SendMsg() As Byte
        Dim SendMsg2() As Byte
        Dim cp As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' This check runs before Connect, so an out-of-range index never reaches the network.
        If idxDesignation < 0 Or idxDesignation > 255 Then
            DeleteOneDesignation = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If
        Try
            cp.ReceiveTimeout = __INT_ReceiveTimeOut
            cp.ReceiveBufferSize = 512
            cp.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ' An 11-byte frame: the one payload byte at 8 moves the checksum to 9 and the
                ' trailing 3 to 10.
                ReDim SendMsg(10)
                SendMsg(0) = 6
                SendMsg(1) = 2
                CalcIntToNByte(11, SendMsg, 2, 5)
                SendMsg(6) = TerminalID
                SendMsg(7) = 188
                SendMsg(8) = idxDesignation
                SendMsg(9) = CheckSum(SendMsg, UBound(SendMsg))
                SendMsg(10) = 3
                cp.Send(SendMsg)
                ReceiveReply(cp, msg)
                cp.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneDesignation = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                ' 17 bytes: key at 8 to 13, index at 14, checksum at 15, trailing 3 at 16.
                ReDim SendMsg2(16)
                SendMsg2(0) = 6
                SendMsg2(1) = 2
                CalcIntToNByte(17, SendMsg2, 2, 5)
                SendMsg2(6) = TerminalID
                SendMsg2(7) = 188
                SendMsg2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendMsg2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendMsg2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendMsg2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendMsg2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendMsg2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendMsg2(14) = idxDesignation
                SendMsg2(15) = CheckSum(SendMsg2, UBound(SendMsg2))
                SendMsg2(16) = 3
                cp.Send(SendMsg2)
                ReceiveReply(cp, msg)
                cp.Close()
            End If
            __Result = msg(7)
            If msg(7) = 0 Then
                DeleteOneDesignation = True
            Else
                DeleteOneDesignation = False
            End If
        Catch ex As SocketException
            __Result = -5
            DeleteOneDesignation = False
        Finally
            cp.Close()
        End Try
    End Function
#End Region
#Region " Delete all Designation "
    ''' <summary>
    ''' Clears all designations with command 204; the frame shapes match DeleteAllDepartment and
    ''' only the command code differs.
    ''' </summary>
    Public Function DeleteAllDesignation() As Boolean
        Dim msg(512) As Byte
        Dim SendMsg() As Byte
        Dim SendMsg2() As Byte
        Dim cp As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            cp.ReceiveTimeout = __INT_ReceiveTimeOut
            cp.ReceiveBufferSize = 512
            cp.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ReDim SendMsg(9)
                SendMsg(0) = 6
                SendMsg(1) = 2
                CalcIntToNByte(10, SendMsg, 2, 5)
                SendMsg(6) = TerminalID
                SendMsg(7) = 204
                SendMsg(8) = CheckSum(SendMsg, UBound(SendMsg))
                SendMsg(9) = 3
                cp.Send(SendMsg)
                ReceiveReply(cp, msg)
                cp.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllDesignation = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                'Send Command
                ReDim SendMsg2(15)
                SendMsg2(0) = 6
                SendMsg2(1) = 2
                CalcIntToNByte(16, SendMsg2, 2, 5)
                SendMsg2(6) = TerminalID
                SendMsg2(7) = 204
                SendMsg2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendMsg2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendMsg2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendMsg2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendMsg2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendMsg2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendMsg2(14) = CheckSum(SendMsg2, UBound(SendMsg2))
                SendMsg2(15) = 3
                cp.Send(SendMsg2)
                ReceiveReply(cp, msg)
                cp.Close()
            End If
            ' The return value follows the status byte alone: True for 0, False for any other
            ' code.
            __Result = msg(7)
            If msg(7) = 0 Then
                DeleteAllDesignation = True
            Else
                DeleteAllDesignation = False
            End If
        Catch ex As SocketException
            __Result = -5
            DeleteAllDesignation = False
        Finally
            cp.Close()
        End Try
    End Function
#End Region
#Region " Get All Designation "
    ''' <summary>
    ''' Works like GetAllDepartment but sends command 220, returning 16 bytes per designation, or
    ''' Nothing when none are returned or the call fails.
    ''' </summary>
    Public Function GetAllDesignation() As Array
        Dim i As Integer
        Dim g() As Byte
        Dim msg(6144) As Byte
        Dim SendMsg() As Byte
        Dim SendMsg2() As Byte
        Dim cp As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            cp.ReceiveTimeout = __INT_ReceiveTimeOut
            cp.ReceiveBufferSize = 6144
            cp.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                'Send Command
                ReDim SendMsg(9)
                SendMsg(0) = 6
                SendMsg(1) = 2
                CalcIntToNByte(10, SendMsg, 2, 5)
                SendMsg(6) = TerminalID
                SendMsg(7) = 220
                SendMsg(8) = CheckSum(SendMsg, UBound(SendMsg))
                SendMsg(9) = 3
                cp.Send(SendMsg)
                ReceiveReply(cp, msg)
                cp.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetAllDesignation = g
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If
                'Send Command
                ReDim SendMsg2(15)
                SendMsg2(0) = 6
                SendMsg2(1) = 2
                CalcIntToNByte(16, SendMsg2, 2, 5)
                SendMsg2(6) = TerminalID
                SendMsg2(7) = 220
                SendMsg2(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendMsg2(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendMsg2(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendMsg2(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendMsg2(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendMsg2(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendMsg2(14) = CheckSum(SendMsg2, UBound(SendMsg2))
                SendMsg2(15) = 3
                cp.Send(SendMsg2)
                ReceiveReply(cp, msg)
                cp.Close()
            End If
            __Result = msg(7)
            If msg(7) = 0 Then
                ' A successful reply with count 0 leaves g as Nothing, just as a failure does;
                ' only __Result tells them apart (0 versus a nonzero code).
                If msg(9) > 0 Then
                    ReDim g(msg(9) * 16 - 1)
                    For i = 0 To msg(9) * 16 - 1
                        g(i) = msg(i + 10)
                    Next
                End If
                GetAllDesignation = g
            Else
                GetAllDesignation = g
            End If
        Catch ex As SocketException
            ' -5 is set for any socket failure, such as a refused Connect as well as a receive
            ' timeout.
            __Result = -5
            GetAllDesignation = g
        Finally
            cp.Close()
        End Try
    End Function
#End Region

End Class
