' Each public method sends one request to the terminal and reads one reply over a new TCP
' connection to IPAddress and Port, so every call connects and disconnects on its own. Every
' request frame has the same shape: &H6 and &H2, the total frame length in bytes 2 to 5,
' TerminalID in byte 6, a command byte in byte 7, six access-key bytes when __AccessKey is set,
' the payload, a checksum and a final &H3. ReceiveReply fills a 513-byte buffer, and byte 7 of
' that buffer is the terminal's result code, which is copied into __Result. Callers read __Result
' after each call: -9 means the input was rejected before the request was sent, -5 means a
' SocketException, and any other value is the code the terminal returned.
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

#Region "  Public Methods  "


    ''' <summary>
    ''' Sends one system parameter and returns True only when the reply's result code is 0. __Result
    ''' is -9 for a rejected parameter number or access key, -5 for a socket error, and otherwise
    ''' holds the code the terminal sent back.
    ''' </summary>
    Public Function SetSystemParameter(ByVal setParameter As Integer, ByVal bValue() As Byte) As Boolean '▣ Xml_Start

        '이 함수는 단말기의 특정 시스템 파라메타를 설정하기 위한 함수입니다.

        '설명 :
        '        1) Return 0 => True, 이외는 False.
        '        2) Parameter :
        '            (1) setParameter As Integer
        '                       : 설정 할 파라메타
        '                  각 파라메타 중 단말기의 제한치에 따라 Length가 제한되며, 입력되는 Length가 더 작을 경우
        '                  단말기 내부의 값은 변경되지만, 입력되는 Length가 더 큰 경우 제한치만큼만 변경된다.
        '            (2) bValue() As Byte
        '                       : 설정할 값의 ByteArray 값.

        Dim bTemp() As Byte = New Byte(512) {}

        ' The socket is created before the parameter number is checked, so the rejecting branch
        ' below must close it before it exits.
        Dim socket As New Socket(AddressFamily.InterNetwork, _
                       SocketType.Stream, _
                       ProtocolType.Tcp)

        ' nParamLen is the fixed width the terminal expects for the chosen parameter. It sets the
        ' frame size and the number of bytes taken from bValue.
        Dim nParamLen As Integer
        Dim nCount As Integer

        ' Parameter numbers 0 through 25 are all mapped to a width here. For example, parameter 5
        ' falls in the 4-byte group, so exactly four value bytes are sent.
        Select Case setParameter

            Case 0, 1  '---> 15Byte

                nParamLen = 15

                If bValue.Length < 15 Then

                    ' ReDim Preserve pads a short value with zero bytes up to the required width.
                    ' Because bValue is passed ByVal, the resized array replaces only the local
                    ' reference and the caller's array is left unchanged. A value longer than the
                    ' width is not trimmed here, but the copy loop below takes only its first
                    ' nParamLen bytes.
                    ReDim Preserve bValue(14)
                    Exit Select

                End If

            Case 2, 3, 4, 6, 7, 8, 9, 10, 12, 13, 15, 16, 17, 18, 19, 24  '---> 1Byte

                nParamLen = 1

                If bValue.Length < 1 Then

                    ReDim Preserve bValue(0)
                    Exit Select

                End If

            Case 5, 14, 20, 21, 22, 23  '---> 4Byte

                nParamLen = 4

                If bValue.Length < 4 Then

                    ReDim Preserve bValue(3)
                    Exit Select

                End If

            Case 11, 25  '---> 2Byte

                nParamLen = 2

                If bValue.Length < 2 Then

                    ReDim Preserve bValue(1)
                    Exit Select

                End If

            Case Else

                ' Any number outside 0 to 25 is rejected with -9 before a connection is made.
                SetSystemParameter = False
                __Result = -9
                socket.Close()

                Exit Function

        End Select

        Try
            ' The receive timeout limits how long the read in ReceiveReply waits for the terminal
            ' to answer.
            socket.ReceiveTimeout = __INT_ReceiveTimeOut  ' 수신 타임 아웃 설정
            socket.ReceiveBufferSize = 512 ' 수신 버퍼 설정
            socket.Connect(IPAddress, Port)
            ' #. AccessKey 유무 확인.
            If __AccessKey = "" Then

                ' Without a key the frame is 11 + nParamLen bytes long: eight header bytes, the
                ' parameter number, the value, the checksum and ETX. For example, a 15-byte
                ' parameter gives 26 bytes, with the value in bytes 9 to 23, the checksum in byte
                ' 24 and ETX in byte 25.
                Dim bSend() As Byte = New Byte(10 + nParamLen) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' The length field holds the size of the whole frame, which equals bSend.Length.
                ' CalcIntToNByte spreads that number across bytes 2 to 5.
                CalcIntToNByte(11 + nParamLen, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H26
                ' In the keyless layout byte 8 carries the parameter number, and the value starts
                ' at byte 9.
                bSend(8) = CByte(setParameter) ' - 커맨드 코드.
                '----> Parameter 노출.

                For nCount = 0 To nParamLen - 1 '설정 파라메타 값

                    bSend(nCount + 9) = bValue(nCount)

                Next

                ' CheckSum runs before the checksum and ETX bytes are filled, so those two bytes
                ' are still 0 while it reads the frame up to UBound.
                bSend(9 + nParamLen) = CheckSum(bSend, UBound(bSend))
                bSend(10 + nParamLen) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ' The reply lands in bTemp, and its byte 7 is read below as the result code. The
                ' Finally block closes the socket again on every path.
                ReceiveReply(socket, bTemp)
                socket.Close()

            Else
                '#. AccessKey가 있다면...

                If __AccessKey.Trim.Length <> 17 Then
                    ' A key is rejected here when its trimmed length is not 17. By this point the
                    ' connection is already open, so the Finally block closes it.
                    __Result = -9
                    Return False
                End If
                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend(16 + nParamLen) As Byte
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' A key adds six bytes to the frame, so the length becomes 17 + nParamLen.
                CalcIntToNByte(17 + nParamLen, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H26

                ' The 17-character key is read as six two-digit hex pairs starting at character
                ' positions 1, 4, 7, 10, 13 and 16, and the character between each pair is
                ' skipped. A pair that is not valid hex makes Convert.ToInt32 throw a
                ' FormatException, which the Catch below does not handle.
                bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))

                ' With a key, the parameter number moves to byte 14 and the value starts at byte
                ' 15.
                bSend(14) = CByte(setParameter)
                '----> Parameter 노출.

                For nCount = 0 To nParamLen - 1 '설정 파라메타 값

                    bSend(nCount + 15) = bValue(nCount)

                Next

                ' The checksum byte sits at 15 + nParamLen. For a 1-byte parameter that is byte
                ' 16, and ETX is byte 17.
                bSend(15 + nParamLen) = CheckSum(bSend, UBound(bSend))
                bSend(16 + nParamLen) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            End If
            '# Result code.
            __Result = bTemp(7)
            ' Only result code 0 counts as success. Any other code is kept in __Result for the
            ' caller.
            If bTemp(7) = 0 Then

                Return True

            Else

                Return False

            End If

        Catch ex As SocketException
            ' Only a SocketException from Connect, Send or the receive is turned into -5. Other
            ' exceptions still propagate, although the Finally block closes the socket first.
            __Result = -5
            Return False
        Finally
            socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns Object: on success, a Byte array of the parameter's width; on any failure, a
    ''' one-element Integer array holding -1. Callers tell the two apart by the element type or by
    ''' checking __Result.
    ''' </summary>
    Public Function GetSystemParameter(ByVal getParameter As Integer) As Object '▣ Xml_Start

        '이 함수는 단말기의 특정 시스템 파라메타를 획득하기 위한 함수입니다.

        '설명 :
        '        1) Return 성공 - 해당 길이의 Byte 배열, 실패 - Integer 배열(-1).
        '        2) Parameter :
        '            (1) getParameter As Integer
        '                       : 획득할 파라메타
        '        3) 해당 파라메타에 따라 획득 길이는 달라진다.
        '        4) Response 파라메타이므로 각각 길이만큼 값을 Loop로 조합해야 한다.

        Dim bTemp() As Byte = New Byte(512) {}       ' - 수신 버퍼 설정
        ' This initial six-byte size is always replaced in the Select below, because every
        ' accepted parameter resizes the array.
        Dim bParamValue() As Byte = New Byte(5) {}   '획득 파라메타 값 저장

        Dim socket As New Socket(AddressFamily.InterNetwork, _
                       SocketType.Stream, _
                       ProtocolType.Tcp)

        Dim nParamLen As Integer
        Dim nCount As Integer
        Dim nErrResult(0) As Integer
        ' The hex literal &HFFFFFFFF is the Integer -1, so every failure path returns an array
        ' containing only -1.
        nErrResult(0) = &HFFFFFFFF
        ' This width table must match the one in SetSystemParameter, because it decides how many
        ' reply bytes are copied.
        Select Case getParameter

            Case 0, 1  '---> 15Byte
                nParamLen = 15
                ReDim bParamValue(14)

            Case 2, 3, 4, 6, 7, 8, 9, 10, 12, 13, 15, 16, 17, 18, 19, 24  '---> 1Byte

                nParamLen = 1
                ReDim bParamValue(0)

            Case 5, 14, 20, 21, 22, 23  '---> 4Byte

                nParamLen = 4
                ReDim bParamValue(3)

            Case 11, 25  '---> 2Byte

                nParamLen = 2
                ReDim bParamValue(1)

            Case Else

                GetSystemParameter = nErrResult
                __Result = -9
                socket.Close()
                Exit Function

        End Select

        Try
            socket.ReceiveTimeout = __INT_ReceiveTimeOut  ' 수신 타임 아웃 설정
            socket.ReceiveBufferSize = 512 ' 수신 버퍼 설정
            socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then

                '#. AccessKey가 없는 경우
                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+체크썸+ETX)
                Dim bSend() As Byte = New Byte(10) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' The read request carries no value, only the parameter number in byte 8, so it is
                ' always 11 bytes long.
                CalcIntToNByte(11, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                ' Command &H2D reads a parameter, while &H26 in SetSystemParameter writes one.
                ' Both use the same parameter numbers.
                bSend(7) = &H2D
                bSend(8) = CByte(getParameter) '- 커맨드 코드.
                bSend(9) = CheckSum(bSend, UBound(bSend))
                bSend(10) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            Else

                If __AccessKey.Trim.Length <> 17 Then
                    __Result = -9
                    Return nErrResult
                End If

                '#. AccessKey가 있는 경우

                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend() As Byte = New Byte(16) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' With a key the request is always 17 bytes long, and the parameter number sits in
                ' byte 14.
                CalcIntToNByte(17, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H2D

                bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))

                bSend(14) = CByte(getParameter) '- 커맨드 코드.

                bSend(15) = CheckSum(bSend, UBound(bSend))
                bSend(16) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            End If

            __Result = bTemp(7)
            ' On success the value starts at reply byte 9. Each byte passes through its decimal
            ' string and back, so the stored byte equals the received one.
            If bTemp(7) = 0 Then

                '----> 해당 길이만큼의 값을 할당시킨다.

                For nCount = 0 To nParamLen - 1
                    '--->len만큼 loop.
                    bParamValue(nCount) = bTemp(nCount + 9).ToString
                Next

                ' For example, parameter 11 returns a new 2-byte array holding reply bytes 9 and
                ' 10.
                Return bParamValue

            Else

                Return nErrResult

            End If

        Catch ex As SocketException
            __Result = -5

            Return nErrResult

        Finally
            socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Validates the level, ID and password, packs them into fixed 47-byte and 35-byte zero-padded
    ''' fields, sends them with command &amp;H14, and returns True only when the result code is 0.
    ''' </summary>
    Public Function SetWEBLogOnPassword(ByVal nLevel As Integer, ByVal strID As String, ByVal strPassword As String) As Boolean '▣ Xml_Start '

        'AccesKey모드로 동작(2013-11-28)
        Dim bTemp() As Byte = New Byte(512) {} ' - 수신 버퍼 설정
        Dim bTemp_Send() As Byte
        Dim bTemp_Password() As Byte = New Byte(34) {}

        Dim socket As New Socket(AddressFamily.InterNetwork, _
                       SocketType.Stream, _
                       ProtocolType.Tcp)
        Dim nCount As Integer
        ' The ID field is 47 bytes, indexes 0 to 46. The Else branch below rebuilds it from the
        ' encoded ID.
        ReDim bTemp_Send(46)

        '#. nLevel 유호성체크
        If nLevel < 0 Or nLevel > 1 Then
            ' Only levels 0 and 1 are accepted. All three checks run before any connection is
            ' made.
            SetWEBLogOnPassword = False
            __Result = -9
            socket.Close()
            Exit Function
        End If
        '#. ID 체크
        If strID.Trim.Length = 0 Or strID.Trim.Length > 47 Then
            SetWEBLogOnPassword = False
            __Result = -9
            socket.Close()
            Exit Function
        Else
            ' The length check uses the trimmed ID, but the untrimmed text is encoded, so
            ' surrounding spaces are sent as well. ASCII encoding turns non-ASCII characters into
            ' '?', and ReDim Preserve zero-fills the field to 47 bytes or cuts longer text at 47.
            bTemp_Send = Encoding.ASCII.GetBytes(strID.ToCharArray)
            ReDim Preserve bTemp_Send(46)
        End If
        '#. Password 체크
        If strPassword.Trim.Length = 0 Or strPassword.Trim.Length > 35 Then
            SetWEBLogOnPassword = False
            __Result = -9
            socket.Close()
            Exit Function
        Else
            ' The password gets the same treatment with a 35-byte field: it must be 1 to 35
            ' characters after trimming, and it is zero-padded or cut to 35 bytes.
            bTemp_Password = Encoding.ASCII.GetBytes(strPassword.ToCharArray)
            ReDim Preserve bTemp_Password(34)
        End If

        Try
            socket.ReceiveTimeout = __INT_ReceiveTimeOut  ' 수신 타임 아웃 설정
            socket.ReceiveBufferSize = 512 ' 수신 버퍼 설정
            socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then

                ' #. AccessKey 없는경우.

                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend() As Byte = New Byte(92) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' Keyless layout, 93 bytes in total: level in byte 8, ID in bytes 9 to 55,
                ' password in bytes 56 to 90, checksum in byte 91 and ETX in byte 92.
                CalcIntToNByte(93, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H14
                bSend(8) = CByte(nLevel)
                For nCount = 0 To 46
                    bSend(nCount + 9) = bTemp_Send(nCount)
                Next
                For nCount = 0 To 34
                    bSend(nCount + 56) = bTemp_Password(nCount)
                Next
                bSend(91) = CheckSum(bSend, UBound(bSend))
                bSend(92) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            Else

                '#. AccessKey가 있는경우.

                If __AccessKey.Trim.Length <> 17 Then
                    __Result = -9
                    Return False
                End If

                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend() As Byte = New Byte(98) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' Keyed layout, 99 bytes in total: key in bytes 8 to 13, level in byte 14, ID in
                ' bytes 15 to 61, password in bytes 62 to 96, checksum in byte 97 and ETX in byte
                ' 98.
                CalcIntToNByte(99, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H14

                bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))

                bSend(14) = CByte(nLevel)
                For nCount = 0 To 46
                    bSend(nCount + 15) = bTemp_Send(nCount)
                Next
                For nCount = 0 To 34
                    bSend(nCount + 62) = bTemp_Password(nCount)
                Next
                bSend(97) = CheckSum(bSend, UBound(bSend))
                bSend(98) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            End If
            '#. Result code.
            __Result = bTemp(7)
            If bTemp(7) = 0 Then

                Return True

            Else

                Return False

            End If

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored ID and password for the level, joined as "ID,password". On a rejected
    ''' level, a bad key, a socket error or a non-zero result code it returns the string "-1".
    ''' </summary>
    Public Function GetWEBLogOnPassword(ByVal nLevel As Integer) As String '▣ Xml_Start

        'AccesKey모드로 동작(2013-11-28)
        Dim bTemp() As Byte = New Byte(512) {} ' - 수신 버퍼 설정

        Dim socket As New Socket(AddressFamily.InterNetwork, _
                       SocketType.Stream, _
                       ProtocolType.Tcp)

        '#. nLevel 유호성체크
        If nLevel < 0 Or nLevel > 1 Then
            GetWEBLogOnPassword = "-1"
            __Result = -9
            socket.Close()
            Exit Function
        End If
        Try
            socket.ReceiveTimeout = __INT_ReceiveTimeOut  ' 수신 타임 아웃 설정
            socket.ReceiveBufferSize = 512 ' 수신 버퍼 설정
            socket.Connect(IPAddress, Port)
            If __AccessKey = "" Then

                ' #. AccessKey 없는경우.

                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend() As Byte = New Byte(10) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                CalcIntToNByte(11, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                ' Command &H15 reads what &H14 writes, and the only payload is the level in byte
                ' 8.
                bSend(7) = &H15
                bSend(8) = CByte(nLevel)
                bSend(9) = CheckSum(bSend, UBound(bSend))
                bSend(10) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            Else

                '#. AccessKey가 있는 경우.

                If __AccessKey.Trim.Length <> 17 Then
                    __Result = -9
                    Return "-1"
                End If

                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend() As Byte = New Byte(16) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                CalcIntToNByte(17, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H15

                bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))

                bSend(14) = CByte(nLevel)
                bSend(15) = CheckSum(bSend, UBound(bSend))
                bSend(16) = &H3
                '----> 패킷 전송
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            End If
            '#. Result code.
            __Result = bTemp(7)
            Dim strTemp As String = ""
            Dim i As Integer
            ' The reply holds the ID in bytes 8 to 54 (47 bytes) and the password in bytes 55 to
            ' 89 (35 bytes). Each field is read up to its first zero byte. For example, ID bytes
            ' "abc" followed by zeros and password bytes "xyz" followed by zeros give "abc,xyz".
            If bTemp(7) = 0 Then
                For i = 8 To 54
                    If bTemp(i) = 0 Then
                        Exit For
                    Else
                        strTemp = strTemp & Chr(bTemp(i))
                    End If
                Next
                ' The comma is always added, so a successful reply with both fields empty returns
                ' ",". An ID that itself contains a comma cannot be told apart from the separator.
                strTemp = strTemp & ","
                For i = 55 To 89
                    If bTemp(i) = 0 Then
                        Exit For
                    Else
                        strTemp = strTemp & Chr(bTemp(i))
                    End If
                Next
                Return strTemp
            Else
                Return "-1"
            End If

        Catch ex As SocketException
            __Result = -5
            Return "-1"
        Finally
            socket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends up to five administrator IDs, each packed into four bytes, with command &amp;H16.
    ''' Returns True only when the result code is 0.
    ''' </summary>
    Public Function SetAdministratorID(ByVal nCount As Integer, ByVal IDList() As Integer) As Boolean '▣ Xml_Start

        Dim bTemp() As Byte = New Byte(512) {}          ' - 수신 버퍼 설정
        Dim bTemp_Send() As Byte

        Dim socket As New Socket(AddressFamily.InterNetwork, _
                       SocketType.Stream, _
                       ProtocolType.Tcp)
        ' The packing buffer is sized before the count is checked, so a count of 0 gives an empty
        ' array. Each ID is later written into bytes n*4 to n*4+3 by CalcIntToNByte, the same
        ' helper that writes the frame length.
        ReDim bTemp_Send((nCount * 4) - 1)
        Dim n As Integer

        ' The count must be between 0 and 5 and must equal the length of IDList. Otherwise the
        ' call returns -9 without connecting.
        If nCount < 0 Or nCount > 5 Then '갯수 체크

            SetAdministratorID = False
            __Result = -9
            socket.Close()

            Exit Function

        ElseIf IDList.Length <> nCount Then   '갯수체크

            SetAdministratorID = False
            __Result = -9
            socket.Close()

            Exit Function

        Else

            '패킷 조합
            For n = 0 To nCount - 1 '설정 파라메타 값
                '4Byte binary array
                CalcIntToNByte(IDList(n), bTemp_Send, (n * 4), (n * 4) + 3)

            Next
            Try
                socket.ReceiveTimeout = __INT_ReceiveTimeOut  ' 수신 타임 아웃 설정
                socket.ReceiveBufferSize = 512 ' 수신 버퍼 설정
                socket.Connect(IPAddress, Port)
                ' #. AccessKey 유무 확인.
                If __AccessKey = "" Then

                    ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID(1)+CMD_CODE(1) + Add. +체크썸+ETX)

                    '#. AccessKey 없는 경우.

                    Dim bSend() As Byte = New Byte(10 + (nCount * 4)) {}
                    '---> 전송 패킷 조합
                    bSend(0) = &H6
                    bSend(1) = &H2
                    ' The frame length is 11 + 4 * nCount, e.g. 3 IDs give 23 bytes. With a key it
                    ' is 17 + 4 * nCount.
                    CalcIntToNByte(11 + (nCount * 4), bSend, 2, 5)
                    bSend(6) = CByte(TerminalID)
                    bSend(7) = &H16
                    ' The ID count goes in byte 8, and the packed IDs start at byte 9.
                    bSend(8) = CByte(nCount)
                    '----> Parameter 노출
                    For n = 0 To (nCount * 4) - 1

                        bSend(n + 9) = bTemp_Send(n)

                    Next
                    bSend(9 + (nCount * 4)) = CheckSum(bSend, UBound(bSend))
                    bSend(10 + (nCount * 4)) = &H3
                    '----> 패킷 전송
                    socket.Send(bSend)
                    ReceiveReply(socket, bTemp)
                    socket.Close()

                Else

                    If __AccessKey.Trim.Length <> 17 Then
                        __Result = -9
                        Return False
                    End If

                    ' #. AccessKey 있는 경우.

                    ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID(1)+CMD_CODE(1) + Add. +체크썸+ETX)
                    Dim bSend() As Byte = New Byte(16 + (nCount * 4)) {}
                    '---> 전송 패킷 조합
                    bSend(0) = &H6
                    bSend(1) = &H2
                    ' With a key, the frame is 17 + 4 * nCount bytes. For example, 3 IDs give 29
                    ' bytes: count in byte 14, IDs in bytes 15 to 26, checksum in byte 27 and ETX
                    ' in byte 28.
                    CalcIntToNByte(17 + (nCount * 4), bSend, 2, 5)
                    bSend(6) = CByte(TerminalID)
                    bSend(7) = &H16


                    bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                    bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                    bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                    bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                    bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                    bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))


                    bSend(14) = CByte(nCount)

                    '----> Parameter 노출
                    For n = 0 To (nCount * 4) - 1

                        bSend(n + 15) = bTemp_Send(n)

                    Next
                    bSend(15 + (nCount * 4)) = CheckSum(bSend, UBound(bSend))
                    bSend(16 + (nCount * 4)) = &H3
                    '----> 패킷 전송
                    socket.Send(bSend)
                    ReceiveReply(socket, bTemp)
                    socket.Close()

                End If
                __Result = bTemp(7)
                If bTemp(7) = 0 Then

                    Return True

                Else

                    Return False

                End If

            Catch ex As SocketException
                __Result = -5
                Return False
            Finally
                socket.Close()
            End Try

        End If

    End Function

    ''' <summary>
    ''' Reads the administrator IDs with command &amp;H17 and returns their raw bytes, four per ID,
    ''' without converting them back to integers.
    ''' </summary>
    Public Function GetAdministratorID() As Object '▣ Xml_Start

        Dim bTemp() As Byte = New Byte(512) {}      ' 전송받은 패킷을 담을 버퍼
        Dim bAdminIDs() As Byte
        Dim socket As New Socket(AddressFamily.InterNetwork, _
    SocketType.Stream, _
    ProtocolType.Tcp)
        ' The default one-element zero array is returned on every failure and also when the
        ' terminal reports no IDs, so only __Result tells these cases apart.
        ReDim bAdminIDs(0)
        Dim nCount As Integer

        Try
            socket.ReceiveTimeout = __INT_ReceiveTimeOut      ' 수신 타임 아웃 설정, 타임아웃 해제 0
            socket.ReceiveBufferSize = 512      ' 수신 버퍼 설정
            socket.Connect(IPAddress, Port)
            ' #. AccessKey 유무 확인.
            If __AccessKey = "" Then

                ' #. AccessKey 없는경우.

                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID(1)+CMD_CODE(1)+ +체크썸+ETX)
                Dim bSend() As Byte = New Byte(9) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                ' The request has no payload, so it is 10 bytes long, or 16 with a key.
                CalcIntToNByte(10, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H17
                bSend(8) = CheckSum(bSend, UBound(bSend))
                bSend(9) = &H3
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            Else

                ' #. AccessKey 있는경우.

                If __AccessKey.Trim.Length <> 17 Then
                    __Result = -9
                    Return bAdminIDs
                End If

                '----> 패킷 전송
                Dim bSend() As Byte = New Byte(15) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                CalcIntToNByte(16, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H17

                bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))

                bSend(14) = CheckSum(bSend, UBound(bSend))
                bSend(15) = &H3
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            End If
            __Result = bTemp(7)
            If bTemp(7) = 0 Then

                ' Reply byte 8 is the ID count, and the IDs follow from byte 9. For example, a
                ' count of 2 copies 8 bytes from reply bytes 9 to 16.
                If bTemp(8) < 1 Then

                    ReDim bAdminIDs(0)

                Else

                    ReDim bAdminIDs((bTemp(8) * 4) - 1)
                    For nCount = 0 To (bTemp(8) * 4) - 1
                        'len만큼 loop
                        bAdminIDs(nCount) = bTemp(nCount + 9)
                    Next

                End If

                Return bAdminIDs

            Else

                Return bAdminIDs

            End If

        Catch ex As SocketException
            __Result = -5
            Return bAdminIDs
        Finally
            socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command &amp;H18 with no payload, using the same 10-byte or keyed 16-byte frame as
    ''' GetAdministratorID, and returns True only when the result code is 0.
    ''' </summary>
    Public Function SaveConfiguration() As Boolean '▣ Xml_Start

        Dim bTemp() As Byte = New Byte(512) {}      ' - 수신 버퍼 설정

        Dim socket As New Socket(AddressFamily.InterNetwork, _
SocketType.Stream, _
ProtocolType.Tcp)

        Try

            socket.ReceiveTimeout = __INT_ReceiveTimeOut  ' 수신 타임 아웃 설정
            socket.ReceiveBufferSize = 512 ' 수신 버퍼 설정
            socket.Connect(IPAddress, Port)

            ' #. AccessKey 유무 확인.
            If __AccessKey = "" Then

                '#. AccessKey가 없는 경우.
                ' - 전송 버퍼 설정(STX+길이+커맨드+DeviceID+Length(1)+체크썸+ETX)
                Dim bSend() As Byte = New Byte(9) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                CalcIntToNByte(10, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H18
                bSend(8) = CheckSum(bSend, UBound(bSend))
                bSend(9) = &H3
                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            Else

                '#. AccessKey 있는경우.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = -9
                    Return False
                End If

                '----> 패킷 전송

                Dim bSend() As Byte = New Byte(15) {}
                '---> 전송 패킷 조합
                bSend(0) = &H6
                bSend(1) = &H2
                CalcIntToNByte(16, bSend, 2, 5)
                bSend(6) = CByte(TerminalID)
                bSend(7) = &H18

                bSend(8) = CByte(Convert.ToInt32(Left(AccessKey, 2), 16))
                bSend(9) = CByte(Convert.ToInt32(Mid(AccessKey, 4, 2), 16))
                bSend(10) = CByte(Convert.ToInt32(Mid(AccessKey, 7, 2), 16))
                bSend(11) = CByte(Convert.ToInt32(Mid(AccessKey, 10, 2), 16))
                bSend(12) = CByte(Convert.ToInt32(Mid(AccessKey, 13, 2), 16))
                bSend(13) = CByte(Convert.ToInt32(Right(AccessKey, 2), 16))

                bSend(14) = CheckSum(bSend, UBound(bSend))
                bSend(15) = &H3

                socket.Send(bSend)
                ReceiveReply(socket, bTemp)
                socket.Close()

            End If
            ' Only code 0 returns True, and __Result keeps the terminal's code in either case.
            __Result = bTemp(7)
            If bTemp(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            socket.Close()
        End Try

    End Function

#End Region


End Class
