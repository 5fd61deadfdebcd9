' Sends configuration and security commands to a networked terminal, opening a new TCP connection
' for each call, sending one request frame, reading one reply and closing. Every frame starts 0x06
' 0x02 and has its total length in bytes 2 to 5, set by CalcIntToNByte. Then come TerminalID, a
' command byte, an optional six-byte access key, the command's data, a CheckSum byte and a closing
' 0x03. The keyed form is used whenever __AccessKey is not empty, and it requires the key to trim
' to 17 characters. Each method leaves a code in __Result: the reply's status byte, -9 for
' rejected input or key, or -5 when a SocketException occurs.
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

    ''' <summary>
    ''' Turns a function key F1 to F4 and an optional digit into one command code and sends it with
    ''' command byte 0x2A. Returns True only when the reply status is 0. strFKey is compared
    ''' case-sensitively, so "f1" is rejected with __Result = -9 before any connection is made.
    ''' </summary>
    Public Function DeleteFunctionKey(ByVal strFKey As String, ByVal strNumber As String) As Boolean

        Dim bytIn(512) As Byte
        Dim bytOut() As Byte
        Dim iFCode As Integer = 0
        ' The socket is created before validation, so each early exit above the Try has to close
        ' it itself.
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        If strFKey <> "F1" And strFKey <> "F2" And strFKey <> "F3" And strFKey <> "F4" Then
            DeleteFunctionKey = False
            __Result = -9
            tcpSocket.Close()
            Exit Function
        End If

        ' Only "None" and 1 to 9 pass; anything else returns False with __Result = -9. Text
        ' other than "None" that is not numeric makes CInt throw here, outside the Try, so the
        ' caller gets that exception.
        If strNumber <> "None" AndAlso (CInt(strNumber) <= 0 Or CInt(strNumber) > 9) Then
            DeleteFunctionKey = False
            __Result = -9
            tcpSocket.Close()
            Exit Function
        End If

        ' "None" gives codes 1 to 4, and a digit n gives 4 + 9 × (key number − 1) + n, so each key
        ' owns a block of nine codes. Example: F2 with "3" gives 4 + 9 + 3 = 16, and F4 with "9"
        ' gives 4 + 27 + 9 = 40, the highest code.
        Select Case strNumber
            Case "None"
                Select Case strFKey
                    Case "F1" : iFCode = 1
                    Case "F2" : iFCode = 2
                    Case "F3" : iFCode = 3
                    Case "F4" : iFCode = 4
                End Select
            Case "1"
                Select Case strFKey
                    Case "F1" : iFCode = 5
                    Case "F2" : iFCode = 14
                    Case "F3" : iFCode = 23
                    Case "F4" : iFCode = 32
                End Select
            Case "2"
                Select Case strFKey
                    Case "F1" : iFCode = 6
                    Case "F2" : iFCode = 15
                    Case "F3" : iFCode = 24
                    Case "F4" : iFCode = 33
                End Select
            Case "3"
                Select Case strFKey
                    Case "F1" : iFCode = 7
                    Case "F2" : iFCode = 16
                    Case "F3" : iFCode = 25
                    Case "F4" : iFCode = 34
                End Select
            Case "4"
                Select Case strFKey
                    Case "F1" : iFCode = 8
                    Case "F2" : iFCode = 17
                    Case "F3" : iFCode = 26
                    Case "F4" : iFCode = 35
                End Select
            Case "5"
                Select Case strFKey
                    Case "F1" : iFCode = 9
                    Case "F2" : iFCode = 18
                    Case "F3" : iFCode = 27
                    Case "F4" : iFCode = 36
                End Select
            Case "6"
                Select Case strFKey
                    Case "F1" : iFCode = 10
                    Case "F2" : iFCode = 19
                    Case "F3" : iFCode = 28
                    Case "F4" : iFCode = 37
                End Select
            Case "7"
                Select Case strFKey
                    Case "F1" : iFCode = 11
                    Case "F2" : iFCode = 20
                    Case "F3" : iFCode = 29
                    Case "F4" : iFCode = 38
                End Select
            Case "8"
                Select Case strFKey
                    Case "F1" : iFCode = 12
                    Case "F2" : iFCode = 21
                    Case "F3" : iFCode = 30
                    Case "F4" : iFCode = 39
                End Select
            Case "9"
                Select Case strFKey
                    Case "F1" : iFCode = 13
                    Case "F2" : iFCode = 22
                    Case "F3" : iFCode = 31
                    Case "F4" : iFCode = 40
                End Select
        End Select

        Try
            tcpSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            ' The connection is opened before the access key is checked, so an unreachable
            ' terminal reports -5 even when the key would also have been rejected.
            tcpSocket.Connect(IPAddress, Port)

            ' With no access key the frame is 11 bytes: six header bytes, TerminalID, command
            ' 0x2A, the code, the checksum and 0x03.
            If __AccessKey = "" Then
                ReDim bytOut(11 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                ' The total frame length is passed to CalcIntToNByte with the range 2 to 5, the
                ' only header bytes not assigned directly here.
                CalcIntToNByte(CUInt(11), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2A
                bytOut(8) = CByte(iFCode)
                ' CheckSum is called after every data byte is placed and before bytes 9 and 10 are
                ' set, so those are still zero from ReDim. A data byte written after this call
                ' would not be reflected in the checksum byte.
                bytOut(9) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(10) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            Else
                ' Only the trimmed length is checked. Exit Try skips the send and leaves the False
                ' result and -9, and Finally still closes the already connected socket.
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteFunctionKey = False
                    __Result = -9
                    Exit Try
                End If

                ReDim bytOut(17 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(17), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2A
                ' The six key bytes are the hex pairs at characters 1-2, 4-5, 7-8, 10-11, 13-14
                ' and 16-17 of AccessKey, and the characters between them are skipped. A pair that
                ' is not hex makes Convert.ToInt32 throw FormatException, which the
                ' SocketException handler does not catch.
                bytOut(8) = CByte(System.Convert.ToInt32(Left(AccessKey, 2), 16))
                bytOut(9) = CByte(System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bytOut(10) = CByte(System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bytOut(11) = CByte(System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bytOut(12) = CByte(System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bytOut(13) = CByte(System.Convert.ToInt32(Right(AccessKey, 2), 16))
                ' In the keyed frame the data moves from index 8 to index 14, so the frame is six
                ' bytes longer: 17 instead of 11.
                bytOut(14) = CByte(iFCode)
                bytOut(15) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(16) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            End If

            ' Index 7 of the reply is the status, where 0 means success, and any data starts
            ' at index 8.
            __Result = bytIn(7)
            If bytIn(7) = &H0 Then
                DeleteFunctionKey = True
            Else
                DeleteFunctionKey = False
            End If

        Catch err As SocketException
            ' Any SocketException from connecting, sending or receiving ends up here as -5, and
            ' the reply bytes are not examined.
            __Result = -5
            DeleteFunctionKey = False
        Finally
            ' Closing again here covers every path that leaves the Try early, including the
            ' key-length exit and exceptions.
            tcpSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends a six-byte password with command 0x2B and returns True only on reply status 0. A
    ''' password of Nothing makes ToCharArray throw NullReferenceException, which is not caught
    ''' here.
    ''' </summary>
    Public Function ChangeTerminalPassword(ByVal strPassword As String) As Boolean
        Dim bytIn(512) As Byte
        Dim bytOut() As Byte
        Dim bytPassword(6 - 1) As Byte
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' GetBytes replaces the six-byte array, so its length becomes the password length.
            ' A shorter password is padded with zero bytes up to six, and characters past the
            ' sixth are dropped. Non-ASCII characters are sent as '?'.
            bytPassword = Encoding.ASCII.GetBytes(strPassword.ToCharArray)
            If bytPassword.Length < 6 Then ReDim Preserve bytPassword(5)

            tcpSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(IPAddress, Port)

            ' Without a key the frame is 16 bytes: eight header bytes, six password bytes, the
            ' checksum and 0x03. With a key it grows to 22.
            If __AccessKey = "" Then
                ReDim bytOut(16 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(16), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2B
                ' For passwords shorter than six characters, the padding above is what keeps these
                ' six reads in range.
                bytOut(8) = bytPassword(0)
                bytOut(9) = bytPassword(1)
                bytOut(10) = bytPassword(2)
                bytOut(11) = bytPassword(3)
                bytOut(12) = bytPassword(4)
                bytOut(13) = bytPassword(5)
                bytOut(14) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(15) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    ChangeTerminalPassword = False
                    __Result = -9
                    Exit Try
                End If

                ReDim bytOut(22 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(22), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2B
                ' The key bytes are parsed with the same layout as in DeleteFunctionKey, and the
                ' password follows at index 14.
                bytOut(8) = CByte(System.Convert.ToInt32(Left(AccessKey, 2), 16))
                bytOut(9) = CByte(System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bytOut(10) = CByte(System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bytOut(11) = CByte(System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bytOut(12) = CByte(System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bytOut(13) = CByte(System.Convert.ToInt32(Right(AccessKey, 2), 16))
                bytOut(14) = bytPassword(0)
                bytOut(15) = bytPassword(1)
                bytOut(16) = bytPassword(2)
                bytOut(17) = bytPassword(3)
                bytOut(18) = bytPassword(4)
                bytOut(19) = bytPassword(5)
                bytOut(20) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(21) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            End If

            ' As in the other methods, reply byte 7 becomes both __Result and the outcome.
            __Result = bytIn(7)
            If bytIn(7) = &H0 Then
                ChangeTerminalPassword = True
            Else
                ChangeTerminalPassword = False
            End If

        Catch err As SocketException
            __Result = -5
            ChangeTerminalPassword = False
        Finally
            tcpSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Asks for the current security level with command 0x24, which carries no data, and returns
    ''' reply byte 8 when the status is 0. Every failure returns -1, so the caller reads __Result to
    ''' tell a terminal status from -9 or -5. A returned level lies in 0 to 255 because it comes
    ''' from one byte.
    ''' </summary>
    Public Function CheckSecurityLevel() As Integer
        Dim bytIn(512) As Byte
        Dim bytOut() As Byte
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            tcpSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' A request with no data is the minimal 10-byte frame, or 16 bytes with the key.
                ReDim bytOut(10 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(10), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H24
                bytOut(8) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(9) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    CheckSecurityLevel = -1
                    __Result = -9
                    Exit Try
                End If

                ReDim bytOut(16 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(16), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H24
                bytOut(8) = CByte(System.Convert.ToInt32(Left(AccessKey, 2), 16))
                bytOut(9) = CByte(System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bytOut(10) = CByte(System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bytOut(11) = CByte(System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bytOut(12) = CByte(System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bytOut(13) = CByte(System.Convert.ToInt32(Right(AccessKey, 2), 16))
                bytOut(14) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(15) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            End If

            __Result = bytIn(7)
            If bytIn(7) = &H0 Then
                ' Byte 8 is the first data byte of the reply, and here it holds the level.
                CheckSecurityLevel = bytIn(8)
            Else
                CheckSecurityLevel = -1
            End If

        Catch err As SocketException
            __Result = -5
            CheckSecurityLevel = -1
        Finally
            tcpSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets the security level with command 0x25. Levels outside 1 to 5 return False with __Result
    ''' = -9 before connecting. Example: 0 or 6 is rejected, while 3 is sent as byte value 3.
    ''' </summary>
    Public Function AdjustSecurityLevel(ByVal nSecurityLevel As Integer) As Boolean
        Dim bytIn(512) As Byte
        Dim bytOut() As Byte
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' This check sits inside the Try, so Exit Try passes through Finally, which closes the
            ' socket that was never connected.
            If nSecurityLevel > 5 Or nSecurityLevel < 1 Then
                AdjustSecurityLevel = False
                __Result = -9
                Exit Try
            End If

            tcpSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim bytOut(11 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(11), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H25
                bytOut(8) = CByte(nSecurityLevel)
                bytOut(9) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(10) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AdjustSecurityLevel = False
                    __Result = -9
                    Exit Try
                End If

                ReDim bytOut(17 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(17), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H25
                bytOut(8) = CByte(System.Convert.ToInt32(Left(AccessKey, 2), 16))
                bytOut(9) = CByte(System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bytOut(10) = CByte(System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bytOut(11) = CByte(System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bytOut(12) = CByte(System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bytOut(13) = CByte(System.Convert.ToInt32(Right(AccessKey, 2), 16))
                ' The level follows the six key bytes, making a 17-byte frame, and 11 bytes
                ' without a key.
                bytOut(14) = CByte(nSecurityLevel)
                bytOut(15) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(16) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            End If

            __Result = bytIn(7)
            If bytIn(7) = &H0 Then
                AdjustSecurityLevel = True
            Else
                AdjustSecurityLevel = False
            End If

        Catch err As SocketException
            __Result = -5
            AdjustSecurityLevel = False
        Finally
            tcpSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command 0x2C with one flag byte and returns True only on reply status 0.
    ''' </summary>
    Public Function DuplicateFPEnrolled(ByVal isAllow As Boolean) As Boolean
        Dim bytIn(512) As Byte
        Dim bytOut() As Byte
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            tcpSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim bytOut(11 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(11), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2C
                ' The flag is inverted: isAllow = True sends 0 and False sends 1, in both frame
                ' forms.
                If isAllow = True Then
                    bytOut(8) = CByte(0)
                Else
                    bytOut(8) = CByte(1)
                End If
                bytOut(9) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(10) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DuplicateFPEnrolled = False
                    __Result = -9
                    Exit Try
                End If

                ReDim bytOut(17 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(17), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2C
                bytOut(8) = CByte(System.Convert.ToInt32(Left(AccessKey, 2), 16))
                bytOut(9) = CByte(System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bytOut(10) = CByte(System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bytOut(11) = CByte(System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bytOut(12) = CByte(System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bytOut(13) = CByte(System.Convert.ToInt32(Right(AccessKey, 2), 16))
                If isAllow = True Then
                    bytOut(14) = CByte(0)
                Else
                    bytOut(14) = CByte(1)
                End If
                bytOut(15) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(16) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            End If

            __Result = bytIn(7)
            If bytIn(7) = &H0 Then
                DuplicateFPEnrolled = True
            Else
                DuplicateFPEnrolled = False
            End If

        Catch err As SocketException
            __Result = -5
            DuplicateFPEnrolled = False
        Finally
            tcpSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the password with command 0x2E and returns it as text. A key-length error, a nonzero
    ''' status or a SocketException returns "-1", so __Result, not the text, tells a failure apart
    ''' from a stored password of "-1".
    ''' </summary>
    Public Function GetTerminalPassword() As String
        Dim bytIn(512) As Byte
        Dim bytOut() As Byte
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim strPasswordGet As String

        Try

            tcpSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim bytOut(10 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(10), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2E
                bytOut(8) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(9) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetTerminalPassword = "-1"
                    __Result = -9
                    Exit Try
                End If

                ReDim bytOut(16 - 1)
                bytOut(0) = &H6
                bytOut(1) = &H2
                CalcIntToNByte(CUInt(16), bytOut, 2, 5)
                bytOut(6) = TerminalID
                bytOut(7) = &H2E
                bytOut(8) = CByte(System.Convert.ToInt32(Left(AccessKey, 2), 16))
                bytOut(9) = CByte(System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bytOut(10) = CByte(System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bytOut(11) = CByte(System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bytOut(12) = CByte(System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bytOut(13) = CByte(System.Convert.ToInt32(Right(AccessKey, 2), 16))
                bytOut(14) = CByte(CheckSum(bytOut, bytOut.GetUpperBound(0)))
                bytOut(15) = &H3

                tcpSocket.Send(bytOut)
                ReceiveReply(tcpSocket, bytIn)
                tcpSocket.Close()
            End If

            __Result = bytIn(7)
            If bytIn(7) = &H0 Then
                strPasswordGet = ""

                ' The password occupies reply bytes 8 to 13 and ends at the first zero byte, which
                ' matches the zero padding ChangeTerminalPassword adds. Example: bytes 0x31 0x32
                ' 0x33 0 0 0 give "123", six nonzero bytes give all six characters, and a zero at
                ' byte 8 gives an empty string.
                For i As Integer = 8 To 13
                    If bytIn(i) = 0 Then Exit For
                    strPasswordGet = strPasswordGet & Chr(bytIn(i))
                Next

                GetTerminalPassword = strPasswordGet
            Else
                GetTerminalPassword = "-1"
            End If

        Catch err As SocketException
            __Result = -5
            GetTerminalPassword = "-1"
        Finally
            tcpSocket.Close()
        End Try

    End Function

End Class
