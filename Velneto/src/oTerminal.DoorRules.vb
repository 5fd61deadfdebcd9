' Builds and sends byte frames over TCP to a terminal to read or set door-related settings: a
' relay-trigger table, anti-passback, dual-door interlocking and anti-duress. Each public function
' opens its own socket to IPAddress and Port, sends one frame and reads one reply through
' ReceiveReply, then closes the socket. Every method chooses between two frame layouts based on
' __AccessKey: a short frame when it is empty, and a frame six bytes longer when the key's six
' bytes are inserted after the command byte. Each call stores the reply's status byte (index 7) in
' __Result, or -5 when a SocketException occurs, so callers check __Result to tell a device error
' from a transport failure.
Partial Public Class oTerminal

#Region "Function"

    ''' <summary>
    ''' Returns 18 bytes copied from reply bytes 10 to 27 when the status is 0; on any failure it
    ''' returns the default array, and __Result holds the cause.
    ''' </summary>
    Public Function GetAllBF20RelayTrigger() As Array

        ' Declared with upper bound 512, so it has 513 elements; every reply index read below (up
        ' to 27) lies inside it even if the reply is short, and unread bytes stay 0.
        Dim in_arr_ReadData(512) As Byte
        Dim out_arr_Result(17) As Byte
        Dim sock_Velneto As New System.Net.Sockets.Socket(
            Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream,
            Net.Sockets.ProtocolType.Tcp)
        out_arr_Result = New Byte(17) {}
        ' The default result is &H9 in element 0 and zeros elsewhere; a successful reply
        ' overwrites element 0 as well, so callers cannot rely on that first byte alone to detect
        ' failure.
        out_arr_Result(0) = &H9

        Try

            ' Without a receive timeout a silent terminal would block ReceiveReply forever; with
            ' it, the wait ends in a SocketException that the handler below turns into Result -5.
            sock_Velneto.ReceiveTimeout = __INT_ReceiveTimeOut
            sock_Velneto.ReceiveBufferSize = 512
            sock_Velneto.Connect(IPAddress, Port)

            Dim arr_Command As Byte()
            ' The check is against an exact empty string, so a key made only of spaces takes the
            ' keyed branch and then fails the 17-character check.
            If __AccessKey = "" Then
                arr_Command = New Byte(9) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                ' The value 10 matches the frame's element count (upper bound 9); CalcIntToNByte
                ' gets it with indexes 2 and 5, the only positions before byte 6 that are not set
                ' directly. Any change to the frame size must change this value too.
                CalcIntToNByte(10, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H79
                ' The checksum is computed only after every byte before it is set, so any new
                ' payload byte must be written before this call; the frame always ends with &H3 at
                ' the last index.
                arr_Command(8) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(9) = &H3

                sock_Velneto.Send(arr_Command)
                ' A timeout or a closed connection raises SocketException and the method returns
                ' the default array with Result -5.
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            Else
                ' The length is checked on the trimmed key, and the socket is already connected at
                ' this point; the early return still passes through Finally, which closes it.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return out_arr_Result
                End If

                arr_Command = New Byte(15) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(16, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H79
                ' Six two-character hex fields are read from AccessKey at character positions 1,
                ' 4, 7, 10, 13 and 16, skipping the characters in between. A non-hex field raises
                ' FormatException, which the SocketException handler does not catch, so it reaches
                ' the caller.
                arr_Command(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                arr_Command(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                arr_Command(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                arr_Command(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                arr_Command(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                arr_Command(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                arr_Command(14) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(15) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            End If
            ' Reply byte 7 is treated as the status; 0 means success, and any other value is
            ' passed through unchanged in __Result.
            __Result = in_arr_ReadData(7)
            If in_arr_ReadData(7) = 0 Then
                For i = 0 To 17
                    out_arr_Result(i) = in_arr_ReadData(i + 10)
                Next
                Return out_arr_Result
            End If
            Return out_arr_Result
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            Return out_arr_Result
        Finally
            ' Finally runs on every exit path, including the early input-error return and the
            ' exception path, so each call ends with its socket closed.
            sock_Velneto.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends Enable as a 0/1 byte followed by ToleranceTime as two bytes, high byte first; returns
    ''' True only when the reply status is 0.
    ''' </summary>
    Public Function SetDoorAntiPassback(ByVal Enable As Boolean, ByVal ToleranceTime As Long) As Boolean
        Dim in_arr_ReadData(512) As Byte
        Dim sock_Velneto As New System.Net.Sockets.Socket(
   Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream,
   Net.Sockets.ProtocolType.Tcp)
        ' The range check runs before the Try and before Connect, so an out-of-range value never
        ' opens a connection; 65535 is the largest value that fits the two bytes built below.
        If ToleranceTime < 0 Or ToleranceTime > 65535 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            sock_Velneto.Close()
            Return False
        End If
        Try

            sock_Velneto.ReceiveTimeout = __INT_ReceiveTimeOut
            sock_Velneto.ReceiveBufferSize = 512
            sock_Velneto.Connect(IPAddress, Port)

            Dim arr_Command As Byte()
            If __AccessKey = "" Then
                arr_Command = New Byte(12) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(13, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &HE9
                ' Enable becomes a single byte, &H0 for False and &H1 for True, placed just after
                ' the command byte in the short frame.
                If Enable = False Then
                    arr_Command(8) = &H0
                Else
                    arr_Command(8) = &H1
                End If
                ' Example: 300 gives Hex "12C", padded to "012C"; "01" goes to byte 9 and "2C" to
                ' byte 10 through HexToDec, putting the high byte first. The range check above
                ' keeps the hex at four digits or fewer, so padding never needs to truncate.
                arr_Command(9) = HexToDec(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Conversion.Hex(ToleranceTime).PadLeft(4, "0"c), 2))
                arr_Command(10) = HexToDec(Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Conversion.Hex(ToleranceTime).PadLeft(4, "0"c), 2))
                arr_Command(11) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(12) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                ' The keyed frame is 19 bytes: six key bytes at indexes 8 to 13 push the Enable
                ' and tolerance bytes from 8–10 up to 14–16.
                arr_Command = New Byte(18) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(19, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &HE9
                arr_Command(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                arr_Command(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                arr_Command(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                arr_Command(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                arr_Command(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                arr_Command(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                If Enable = False Then
                    arr_Command(14) = &H0
                Else
                    arr_Command(14) = &H1
                End If
                ' The same big-endian split as the short frame, shifted by the six key bytes.
                arr_Command(15) = HexToDec(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Conversion.Hex(ToleranceTime).PadLeft(4, "0"c), 2))
                arr_Command(16) = HexToDec(Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Conversion.Hex(ToleranceTime).PadLeft(4, "0"c), 2))
                arr_Command(17) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(18) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            End If
            ' True is returned only for status 0; a nonzero status returns False, and __Result
            ' keeps the device's code so it can be told apart from -5 or an input error.
            __Result = in_arr_ReadData(7)
            If in_arr_ReadData(7) = 0 Then
                Return True
            End If
            Return False
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            Return False
        Finally
            sock_Velneto.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the anti-passback setting as three bytes taken from reply bytes 9 to 11, which mirror
    ''' the Enable byte and two tolerance bytes that SetDoorAntiPassback sends.
    ''' </summary>
    Public Function GetDoorAntiPassback() As Array
        Dim in_arr_ReadData(512) As Byte
        Dim out_arr_Result(2) As Byte
        Dim sock_Velneto As New System.Net.Sockets.Socket(
    Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream,
    Net.Sockets.ProtocolType.Tcp)
        out_arr_Result = New Byte(2) {}
        ' On failure the caller gets &H9, 0, 0; a successful read replaces all three elements.
        out_arr_Result(0) = &H9

        Try

            sock_Velneto.ReceiveTimeout = __INT_ReceiveTimeOut
            sock_Velneto.ReceiveBufferSize = 512
            sock_Velneto.Connect(IPAddress, Port)

            Dim arr_Command As Byte()
            If __AccessKey = "" Then
                arr_Command = New Byte(9) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(10, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                ' The read request carries no payload, so the short frame is 10 bytes and the
                ' keyed frame 16, the same sizes as GetAllBF20RelayTrigger but with a different
                ' command byte.
                arr_Command(7) = &HF9
                arr_Command(8) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(9) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return out_arr_Result
                End If

                ' The same key layout as the other methods: six parsed bytes at indexes 8 to 13,
                ' then the checksum and &H3.
                arr_Command = New Byte(15) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(16, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &HF9
                arr_Command(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                arr_Command(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                arr_Command(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                arr_Command(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                arr_Command(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                arr_Command(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                arr_Command(14) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(15) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            End If
            __Result = in_arr_ReadData(7)
            If in_arr_ReadData(7) = 0 Then
                ' Reply bytes 9 to 11 are copied here, while GetAllBF20RelayTrigger starts its
                ' copy at byte 10; the starting offset depends on the command's reply layout.
                For i = 0 To 2
                    out_arr_Result(i) = in_arr_ReadData(i + 9)
                Next
                Return out_arr_Result
            End If
            Return out_arr_Result
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            Return out_arr_Result
        Finally
            sock_Velneto.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends a single 0/1 flag; returns True only when the reply status is 0.
    ''' </summary>
    Public Function SetDualDoorInterlocking(ByVal Enable As Boolean) As Boolean
        Dim in_arr_ReadData(512) As Byte
        Dim sock_Velneto As New System.Net.Sockets.Socket(
   Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream,
   Net.Sockets.ProtocolType.Tcp)
        Try

            sock_Velneto.ReceiveTimeout = __INT_ReceiveTimeOut
            sock_Velneto.ReceiveBufferSize = 512
            sock_Velneto.Connect(IPAddress, Port)

            Dim arr_Command As Byte()
            If __AccessKey = "" Then
                ' Eleven bytes: the six-byte header, the command byte, one flag byte, the checksum
                ' and &H3.
                arr_Command = New Byte(10) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(11, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H99
                If Enable = False Then
                    arr_Command(8) = &H0
                Else
                    arr_Command(8) = &H1
                End If
                arr_Command(9) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(10) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                ' Keyed frame of 17 bytes, with the flag moved from index 8 to index 14 after the
                ' key bytes.
                arr_Command = New Byte(16) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(17, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H99
                arr_Command(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                arr_Command(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                arr_Command(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                arr_Command(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                arr_Command(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                arr_Command(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                If Enable = False Then
                    arr_Command(14) = &H0
                Else
                    arr_Command(14) = &H1
                End If
                arr_Command(15) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(16) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            End If
            ' A False result alone does not say why; __Result holds the device status, -5 for a
            ' socket failure, or the input-error code.
            __Result = in_arr_ReadData(7)
            If in_arr_ReadData(7) = 0 Then
                Return True
            End If
            Return False
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            Return False
        Finally
            sock_Velneto.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns reply byte 9 as an Integer in the range 0 to 255 on success, and -1 for every
    ''' failure, so a negative value always means failure.
    ''' </summary>
    Public Function GetDualDoorInterlocking() As Integer
        Dim in_arr_ReadData(512) As Byte
        Dim sock_Velneto As New System.Net.Sockets.Socket(
   Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream,
   Net.Sockets.ProtocolType.Tcp)
        Try

            sock_Velneto.ReceiveTimeout = __INT_ReceiveTimeOut
            sock_Velneto.ReceiveBufferSize = 512
            sock_Velneto.Connect(IPAddress, Port)

            Dim arr_Command As Byte()
            If __AccessKey = "" Then
                arr_Command = New Byte(9) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(10, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H89
                arr_Command(8) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(9) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    ' -1 cannot be confused with a successful reply, because a byte value is never
                    ' negative.
                    Return -1
                End If

                arr_Command = New Byte(15) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(16, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H89
                arr_Command(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                arr_Command(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                arr_Command(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                arr_Command(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                arr_Command(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                arr_Command(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                arr_Command(14) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(15) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            End If
            __Result = in_arr_ReadData(7)
            If in_arr_ReadData(7) = 0 Then
                ' Only byte 9 is returned; any other bytes in the reply are ignored.
                Return in_arr_ReadData(9)
            End If
            Return -1
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            ' The same -1 as an input error; __Result (-5 here) separates a connection failure
            ' from a rejected key.
            Return -1
        Finally
            sock_Velneto.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends an enable flag and a password of up to three ASCII bytes, zero-padded; returns True
    ''' only when the reply status is 0.
    ''' </summary>
    Public Function SetAntiDuress(ByVal Enable As Boolean, ByVal Password As String) As Boolean
        Dim in_arr_ReadData(512) As Byte
        Dim out_arr_Password() As Byte
        Dim sock_Velneto As New System.Net.Sockets.Socket(
   Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream,
   Net.Sockets.ProtocolType.Tcp)

        ' Password must not be Nothing, because Trim is called before the Try. Only the trimmed
        ' length is checked, and the rejection happens before any connection is made.
        If Password.Trim.Length > 3 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            sock_Velneto.Close()
            Return False
        End If

        ' Encoding.ASCII replaces characters outside ASCII with "?", so such a password is sent
        ' with &H3F in those positions.
        out_arr_Password = System.Text.Encoding.ASCII.GetBytes(Password.ToCharArray)
        If out_arr_Password.Length < 3 Then
            ' Shorter passwords are padded with zero bytes. Example: "12" gives bytes &H31, &H32,
            ' then ReDim Preserve grows the array to four elements, and byte 2 becomes 0. An empty
            ' password yields three zero bytes, and only elements 0 to 2 are ever sent.
            ReDim Preserve out_arr_Password(3)
        End If
        Try

            sock_Velneto.ReceiveTimeout = __INT_ReceiveTimeOut
            sock_Velneto.ReceiveBufferSize = 512
            sock_Velneto.Connect(IPAddress, Port)

            Dim arr_Command As Byte()
            If __AccessKey = "" Then
                arr_Command = New Byte(13) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(14, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H96
                If Enable = False Then
                    arr_Command(8) = &H0
                Else
                    arr_Command(8) = &H1
                End If
                ' The password bytes follow the Enable byte at indexes 9 to 11, before the
                ' checksum is computed.
                arr_Command(9) = out_arr_Password(0)
                arr_Command(10) = out_arr_Password(1)
                arr_Command(11) = out_arr_Password(2)
                arr_Command(12) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(13) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                ' Keyed frame of 20 bytes: the key occupies indexes 8 to 13, Enable is at 14 and
                ' the password at 15 to 17.
                arr_Command = New Byte(19) {}
                arr_Command(0) = &H6
                arr_Command(1) = &H2
                CalcIntToNByte(20, arr_Command, 2, 5)

                arr_Command(6) = TerminalID
                arr_Command(7) = &H96
                arr_Command(8) = Convert.ToInt32(Microsoft.VisualBasic.Left(AccessKey, 2), 16)
                arr_Command(9) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 4, 2), 16)
                arr_Command(10) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 7, 2), 16)
                arr_Command(11) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 10, 2), 16)
                arr_Command(12) = Convert.ToInt32(Microsoft.VisualBasic.Mid(AccessKey, 13, 2), 16)
                arr_Command(13) = Convert.ToInt32(Microsoft.VisualBasic.Right(AccessKey, 2), 16)
                If Enable = False Then
                    arr_Command(14) = &H0
                Else
                    arr_Command(14) = &H1
                End If
                ' The same three padded password bytes as the short frame, shifted by the six key
                ' bytes.
                arr_Command(15) = out_arr_Password(0)
                arr_Command(16) = out_arr_Password(1)
                arr_Command(17) = out_arr_Password(2)
                arr_Command(18) = CheckSum(arr_Command, UBound(arr_Command))
                arr_Command(19) = &H3

                sock_Velneto.Send(arr_Command)
                ReceiveReply(sock_Velneto, in_arr_ReadData)
                sock_Velneto.Close()
            End If
            ' Reply status byte 7 decides the Boolean result and is kept in __Result for the
            ' caller.
            __Result = in_arr_ReadData(7)
            If in_arr_ReadData(7) = 0 Then
                Return True
            End If
            Return False
        Catch ex As Net.Sockets.SocketException
            __Result = -5
            Return False
        Finally
            ' Closes the socket on every path, including the keyed-branch input error, which
            ' returns after Connect has succeeded.
            sock_Velneto.Close()
        End Try
    End Function


#End Region

End Class
