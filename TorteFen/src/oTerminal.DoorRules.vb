' Sends door-related settings to a networked terminal, or reads them back, with one TCP request
' and one reply per call. Each method validates its arguments, connects to IPAddress and Port, and
' builds a frame: 6 and 2 as lead bytes, the frame length, TerminalID, a command byte, an optional
' six-byte access key, the payload, CheckSum and a closing 3. ReceiveReply fills a 513-byte
' buffer, and reply byte 7 is the device status, copied into __Result, where 0 means success.
' Rejected arguments set __Result to -9 and a SocketException sets it to -5, so callers read
' __Result to tell failures apart.
Imports System
Imports System.Net.Sockets

Partial Public Class oTerminal


    ''' <summary>
    ''' Turns the security bypass on or off for one door with command &amp;HB9; the payload is the
    ''' door number followed by 1 for on or 0 for off, and the function returns True only when reply
    ''' status byte 7 is 0.
    ''' </summary>
    Public Function SetSecurityByPass(ByVal nDoor As Integer, ByVal isON As Boolean) As Boolean
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)
        Dim code As Integer

        ' Only doors 1 to 9 are accepted; this check runs before Try, so no connection is
        ' attempted and __Result is -9.
        If nDoor < 1 Or nDoor > 9 Then
            SetSecurityByPass = False
            __Result = -9
            Exit Function
        End If

        ' The Boolean becomes the single on/off byte the frame carries after the door number.
        If isON = True Then
            code = 1
        Else
            code = 0
        End If

        Try
            ' The receive timeout must be set before Connect and ReceiveReply so that a silent
            ' device cannot block the call indefinitely.
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            'Access Key Mode
            If __AccessKey = "" Then 'Old Mode

                ' Frame used when no access key is set: indices 0 to 12 give 13 bytes, being 8
                ' header bytes, 3 payload bytes (0, door, code), the checksum and the end byte.
                Dim byteOutput(12) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                ' The length written here must match the element count of byteOutput: 13 here, and
                ' 19 once the six access-key bytes are added.
                CalcIntToNByte(13, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &HB9
                byteOutput(8) = 0
                byteOutput(9) = nDoor
                byteOutput(10) = code
                ' CheckSum receives the whole frame and its upper bound, so every earlier byte has
                ' to be filled in first; its result sits just before the closing 3.
                byteOutput(11) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(12) = 3
                oSocket.Send(byteOutput)

                ' ReceiveReply fills byteData; the status read below is taken from index 7 of this
                ' buffer.
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                ' The access key must be 17 characters after trimming, six two-digit hex pairs
                ' with one character between each pair; otherwise the call returns -9 after
                ' connecting, and the Finally block closes the socket.
                If __AccessKey.Trim.Length <> 17 Then
                    SetSecurityByPass = False
                    __Result = -9
                    Exit Function
                End If

                ' Access-key frame: the six key bytes at indices 8 to 13 push the payload to 14 to
                ' 16, so the length becomes 13 + 6 = 19.
                Dim byteOutput(18) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(19, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &HB9
                ' The pairs are read at 1-based positions 1, 4, 7, 10, 13 and 16 and parsed as
                ' base-16, so each byte is 0 to 255; a non-hex pair makes Convert.ToInt32 throw a
                ' FormatException, which the SocketException handler does not catch.
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                byteOutput(14) = 0
                byteOutput(15) = nDoor
                byteOutput(16) = code
                byteOutput(17) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(18) = 3
                oSocket.Send(byteOutput)

                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If
            ' The reply status is stored in __Result whether it signals success or not, so callers
            ' can read the device's own error code.
            __Result = byteData(7)
            If byteData(7) = 0 Then
                SetSecurityByPass = True
                Exit Function
            Else
                SetSecurityByPass = False
                Exit Function
            End If

        Catch erro As SocketException
            ' -5 marks a network failure, such as a refused connection or a receive timeout, as
            ' distinct from -9 for invalid input.
            __Result = -5
            SetSecurityByPass = False
            Exit Function
        Finally
            ' Finally runs even after Exit Function inside Try, so the socket is closed here as
            ' well as after ReceiveReply.
            oSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the security bypass state with command &amp;H98, which has no payload. With no As
    ''' clause, the function returns an Object that holds a 9-byte array.
    ''' </summary>
    Public Function GetSecurityByPass()
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)
        ' Nine zero bytes are returned unchanged on any failure, so callers must check __Result to
        ' tell a failure from an all-zero reply.
        Dim result(8) As Byte

        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            'Access Key Mode
            If __AccessKey = "" Then 'Old Mode

                ' A request with no payload is 10 bytes: 8 header bytes, the checksum and the end
                ' byte, or 16 with the access key.
                Dim byteOutput(9) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(10, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H98
                byteOutput(8) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(9) = 3
                oSocket.Send(byteOutput)

                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                If __AccessKey.Trim.Length <> 17 Then
                    ' A malformed key returns the zero array with __Result set to -9.
                    GetSecurityByPass = result
                    __Result = -9
                    Exit Function
                End If

                Dim byteOutput(15) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(16, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H98
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                byteOutput(14) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(15) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If

            __Result = byteData(7)

            If byteData(7) = 0 Then
                ' On success, reply bytes 9 to 17 are copied into result(0) to result(8).
                For i = 0 To 8
                    result(i) = byteData(i + 9)
                Next
                GetSecurityByPass = result
                Exit Function
            Else
                GetSecurityByPass = result
                Exit Function
            End If

        Catch erro As SocketException
            __Result = -5
            GetSecurityByPass = result
            Exit Function
        Finally
            oSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets which relay a given event type triggers and how long it is held, using command &amp;H69
    ''' with a three-byte payload of event type, relay and hold time.
    ''' </summary>
    Public Function SetBF20RelayTrigger(ByVal EventType As Integer, ByVal RelayNo As Integer, _
                                                                    ByVal HoldTime As Integer) As Boolean
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)
        ' Only event types 0 to 5 are accepted. HoldTime is written into a single byte, so it
        ' must be 0 to 255.
        If EventType < 0 Or EventType > 5 Or HoldTime < 0 Or HoldTime > 255 Then
            SetBF20RelayTrigger = False
            __Result = -9
            Exit Function
        End If

        ' Relay numbers 0, 2 and 3 are accepted; 1 is rejected along with anything outside 0 to 3.
        If RelayNo < 0 Or RelayNo > 3 Or RelayNo = 1 Then
            SetBF20RelayTrigger = False
            __Result = -9
            Exit Function
        End If

        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then 'Old Mode ------------------------

                Dim byteOutput(12) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(13, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H69
                ' The integer arguments are narrowed into single bytes, which the range checks
                ' above keep within 0 to 255.
                byteOutput(8) = EventType
                byteOutput(9) = RelayNo
                byteOutput(10) = HoldTime
                byteOutput(11) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(12) = 3
                oSocket.Send(byteOutput)

                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                If __AccessKey.Trim.Length <> 17 Then
                    SetBF20RelayTrigger = False
                    __Result = -9
                    Exit Function
                End If

                Dim byteOutput(18) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(19, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H69
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                ' The same three payload bytes as in the shorter frame, moved six places along by
                ' the key bytes.
                byteOutput(14) = EventType
                byteOutput(15) = RelayNo
                byteOutput(16) = HoldTime
                byteOutput(17) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(18) = 3
                oSocket.Send(byteOutput)

                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If

            ' Status 0 makes the function return True; any other status, kept in __Result, returns
            ' False.
            __Result = byteData(7)
            If byteData(7) = 0 Then
                SetBF20RelayTrigger = True
                Exit Function
            Else
                SetBF20RelayTrigger = False
                Exit Function
            End If

        Catch erro As SocketException
            __Result = -5
            SetBF20RelayTrigger = False
            Exit Function
        Finally
            oSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads every relay trigger setting with command &amp;H79 and returns an Object holding an
    ''' 18-byte array.
    ''' </summary>
    Public Function GetAllBF20RelayTrigger()
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)
        Dim result(17) As Byte
        ' result(0) starts at 9, so every failure path returns a 9 followed by zeros; a successful
        ' reply overwrites this first byte.
        result(0) = 9

        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then 'Old Mode ---------------------------------

                Dim byteOutput(9) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(10, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H79
                byteOutput(8) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(9) = 3
                oSocket.Send(byteOutput)

                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                If __AccessKey.Trim.Length <> 17 Then
                    ' A malformed key returns the array that still holds the leading 9, with
                    ' __Result set to -9.
                    GetAllBF20RelayTrigger = result
                    __Result = -9
                    Exit Function
                End If

                Dim byteOutput(15) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(16, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H79
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                byteOutput(14) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(15) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If

            __Result = byteData(7)

            If byteData(7) = 0 Then
                ' This reply's data starts at offset 10, not 9 as in the other getters: bytes 10
                ' to 27 fill result(0) to result(17).
                For i = 0 To 17
                    result(i) = byteData(i + 10)
                Next
                GetAllBF20RelayTrigger = result
                Exit Function
            Else
                GetAllBF20RelayTrigger = result
                Exit Function
            End If

        Catch erro As SocketException
            __Result = -5
            GetAllBF20RelayTrigger = result
            Exit Function
        Finally
            oSocket.Close()
        End Try

    End Function
    ''' <summary>
    ''' Enables or disables anti-passback with a tolerance time, using command &amp;HE9 and a
    ''' payload of an enable byte followed by the time as two bytes.
    ''' </summary>
    Public Function SetDoorAntiPassback(ByVal Enable As Boolean, ByVal ToleranceTime As Long) As Boolean
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)
        ' The tolerance must fit in two bytes, 0 to 65535; a value outside that range is rejected
        ' before any connection.
        If ToleranceTime < 0 Or ToleranceTime > 65535 Then
            SetDoorAntiPassback = False
            __Result = -9
            Exit Function
        End If
        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then 'Old Mode
                Dim byteOutput(12) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(13, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &HE9
                ' The Boolean is sent as a single byte, 1 for enabled and 0 for disabled.
                If Enable = False Then
                    byteOutput(8) = &H0
                Else
                    byteOutput(8) = &H1
                End If
                ' The time is written high byte first. For example, 300 gives Hex "12C", padded to
                ' "012C", so this byte gets "01" (1) and the next gets "2C" (44), and 1*256 + 44 =
                ' 300.
                byteOutput(9) = HexToDec(Strings.Left(Hex(ToleranceTime).PadLeft(4, "0"), 2))
                byteOutput(10) = HexToDec(Strings.Right(Hex(ToleranceTime).PadLeft(4, "0"), 2))
                byteOutput(11) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(12) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()
            Else 'Access Key Mode
                If __AccessKey.Trim.Length <> 17 Then
                    SetDoorAntiPassback = False
                    __Result = -9
                    Exit Function
                End If

                Dim byteOutput(18) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(19, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &HE9
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                If Enable = False Then
                    byteOutput(14) = &H0
                Else
                    byteOutput(14) = &H1
                End If
                ' Same high-then-low split as the shorter frame, placed after the six key bytes.
                byteOutput(15) = HexToDec(Strings.Left(Hex(ToleranceTime).PadLeft(4, "0"), 2))
                byteOutput(16) = HexToDec(Strings.Right(Hex(ToleranceTime).PadLeft(4, "0"), 2))


                byteOutput(17) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(18) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()
            End If
            __Result = byteData(7)
            If byteData(7) = 0 Then
                SetDoorAntiPassback = True
                Exit Function
            Else
                SetDoorAntiPassback = False
                Exit Function
            End If
        Catch erro As SocketException
            __Result = -5
            SetDoorAntiPassback = False
            Exit Function
        Finally
            oSocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the anti-passback setting with command &amp;HF9 and returns an Object holding a 3-byte
    ''' array that starts with 9 on any failure.
    ''' </summary>
    Public Function GetDoorAntiPassback()
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)
        Dim result(2) As Byte
        result(0) = 9
        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then 'Old Mode ---------------------------------

                Dim byteOutput(9) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(10, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &HF9
                byteOutput(8) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(9) = 3

                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                If __AccessKey.Trim.Length <> 17 Then

                    GetDoorAntiPassback = result
                    __Result = -9
                    Exit Function

                End If

                Dim byteOutput(15) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(16, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &HF9
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                byteOutput(14) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(15) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If

            __Result = byteData(7)

            If byteData(7) = 0 Then

                ' On success, reply bytes 9 to 11 replace the whole array, including the leading
                ' 9.
                For i = 0 To 2
                    result(i) = byteData(i + 9)
                Next

                GetDoorAntiPassback = result
                Exit Function

            Else

                GetDoorAntiPassback = result
                Exit Function

            End If

        Catch erro As SocketException
            __Result = -5

            GetDoorAntiPassback = result
            Exit Function

        Finally
            oSocket.Close()
        End Try

    End Function
    ''' <summary>
    ''' Switches dual-door interlocking on or off with command &amp;H99 and a one-byte payload. No
    ''' argument check is needed because a Boolean can only map to 0 or 1.
    ''' </summary>
    Public Function SetDualDoorInterlocking(ByVal Enable As Boolean) As Boolean
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)

        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then 'Old Mode ------------------------------------------------
                Dim byteOutput(10) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                ' One payload byte gives 8 + 1 + 2 = 11 bytes, or 17 with the access key.
                CalcIntToNByte(11, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H99
                If Enable = False Then
                    byteOutput(8) = 0
                Else
                    byteOutput(8) = 1
                End If
                byteOutput(9) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(10) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                If __AccessKey.Trim.Length <> 17 Then
                    SetDualDoorInterlocking = False
                    __Result = -9
                    Exit Function
                End If

                Dim byteOutput(16) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(17, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H99
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                If Enable = False Then
                    byteOutput(14) = 0
                Else
                    byteOutput(14) = 1
                End If
                ' The checksum slot moves to index 15 because the key bytes come before the flag
                ' at index 14.
                byteOutput(15) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(16) = 3
                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If

            __Result = byteData(7)
            If byteData(7) = 0 Then
                SetDualDoorInterlocking = True
                Exit Function
            Else
                SetDualDoorInterlocking = False
                Exit Function
            End If

        Catch erro As SocketException
            __Result = -5
            SetDualDoorInterlocking = False
            Exit Function
        Finally
            oSocket.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reads the interlocking setting with command &amp;H89 and returns it as an Integer, with -1
    ''' on every failure path.
    ''' </summary>
    Public Function GetDualDoorInterlocking() As Integer
        Dim byteData(512) As Byte
        Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
             ProtocolType.Tcp)

        Try
            oSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            oSocket.ReceiveBufferSize = 512
            oSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then 'Old Mode ------------------------------------------------
                Dim byteOutput(9) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(10, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H89
                byteOutput(8) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(9) = 3

                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            Else 'Access Key Mode

                If __AccessKey.Trim.Length <> 17 Then
                    GetDualDoorInterlocking = -1
                    __Result = -9
                    Exit Function
                End If

                Dim byteOutput(15) As Byte
                byteOutput(0) = 6
                byteOutput(1) = 2
                CalcIntToNByte(16, byteOutput, 2, 5)
                byteOutput(6) = TerminalID
                byteOutput(7) = &H89
                byteOutput(8) = Convert.ToInt32(Strings.Left(AccessKey, 2), 16)
                byteOutput(9) = Convert.ToInt32(Strings.Mid(AccessKey, 4, 2), 16)
                byteOutput(10) = Convert.ToInt32(Strings.Mid(AccessKey, 7, 2), 16)
                byteOutput(11) = Convert.ToInt32(Strings.Mid(AccessKey, 10, 2), 16)
                byteOutput(12) = Convert.ToInt32(Strings.Mid(AccessKey, 13, 2), 16)
                byteOutput(13) = Convert.ToInt32(Strings.Right(AccessKey, 2), 16)
                byteOutput(14) = CheckSum(byteOutput, UBound(byteOutput))
                byteOutput(15) = 3

                oSocket.Send(byteOutput)
                ReceiveReply(oSocket, byteData)
                oSocket.Close()

            End If

            __Result = byteData(7)
            If byteData(7) = 0 Then

                ' The setting is the single reply byte at index 9, so a successful result is 0 to
                ' 255 and can never be confused with the -1 failure value.
                GetDualDoorInterlocking = byteData(9)
                Exit Function
            Else
                GetDualDoorInterlocking = -1
                Exit Function
            End If

        Catch erro As SocketException
            ' -5 sets the socket-failure status, and -1 keeps the return value consistent with the
            ' other failure paths.
            __Result = -5
            GetDualDoorInterlocking = -1
            Exit Function
        Finally
            oSocket.Close()
        End Try

    End Function

End Class
