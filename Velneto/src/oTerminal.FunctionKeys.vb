' Sends function key definition and deletion requests to a terminal, opening a new TCP connection
' for each call. Both public methods check the key name and number, map the pair to a slot index
' from 1 to 40, then build a byte frame whose layout depends on whether the access key is set.
' With a key, six key bytes follow the command byte and every later field moves up by six. Each
' call sends one frame, reads the reply into a buffer and copies the reply's byte 7 into __Result,
' returning True only when it is zero. Both methods read IPAddress, Port, TerminalID,
' __INT_ReceiveTimeOut and the access key from the instance, and both use CalcIntToNByte, CheckSum
' and ReceiveReply.
Imports System.Net.Sockets

Partial Public Class oTerminal

#Region " public methods "

    ''' <summary>
    ''' Stores a 15-byte definition for one key and number slot on the terminal. strFKey must be
    ''' exactly "F1" to "F4" and strNumber exactly "None" or "1" to "9", matched case-sensitively
    ''' with no trimming. Any other value sets __Result to _ERR_INPUT_ERROR and returns False before
    ''' any connection is made.
    ''' </summary>
    Public Function SetFunctionKeyDEF(ByVal strFKey As String, _
                                    ByVal strNumber As String, ByVal bDefinition() As Byte) As Boolean
        Dim j As Integer, i As Integer
        ' Reply buffer for ReceiveReply. Only index 7 is read afterwards.
        Dim a(512) As Byte
        Dim socket As Socket
        socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
        ProtocolType.Tcp)
        ' Slot index sent to the terminal. The validation below ensures one of the Select branches
        ' always overwrites this 0.
        j = 0

        '' F1-F4のチェック
        If strFKey <> "F1" And strFKey <> "F2" And strFKey <> "F3" And strFKey <> "F4" Then
            SetFunctionKeyDEF = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return SetFunctionKeyDEF
        End If

        '' 数字のチェック
        If strNumber <> "None" And strNumber <> "1" And strNumber <> "2" And strNumber <> "3" And strNumber <> "4" And strNumber <> "5" And strNumber <> "6" And strNumber <> "7" And strNumber <> "8" And strNumber <> "9" Then
            SetFunctionKeyDEF = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return SetFunctionKeyDEF
        End If

        ' "None" gives F1 to F4 the slots 1 to 4. For a digit n, F1 gets 4+n, F2 gets 13+n, F3
        ' gets 22+n and F4 gets 31+n, so each key owns a block of nine slots. For example, F3 with
        ' "5" gives 22+5 = 27. The same table appears in DeleteFunctionKey, so any change must be
        ' made in both places.
        Select Case strNumber
            Case "None"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 1
                    Case "F2"
                        j = 2
                    Case "F3"
                        j = 3
                    Case "F4"
                        j = 4
                End Select
            Case "1"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 5
                    Case "F2"
                        j = 14
                    Case "F3"
                        j = 23
                    Case "F4"
                        j = 32
                End Select
            Case "2"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 6
                    Case "F2"
                        j = 15
                    Case "F3"
                        j = 24
                    Case "F4"
                        j = 33
                End Select
            Case "3"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 7
                    Case "F2"
                        j = 16
                    Case "F3"
                        j = 25
                    Case "F4"
                        j = 34
                End Select
            Case "4"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 8
                    Case "F2"
                        j = 17
                    Case "F3"
                        j = 26
                    Case "F4"
                        j = 35
                End Select
            Case "5"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 9
                    Case "F2"
                        j = 18
                    Case "F3"
                        j = 27
                    Case "F4"
                        j = 36
                End Select
            Case "6"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 10
                    Case "F2"
                        j = 19
                    Case "F3"
                        j = 28
                    Case "F4"
                        j = 37
                End Select
            Case "7"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 11
                    Case "F2"
                        j = 20
                    Case "F3"
                        j = 29
                    Case "F4"
                        j = 38
                End Select
            Case "8"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 12
                    Case "F2"
                        j = 21
                    Case "F3"
                        j = 30
                    Case "F4"
                        j = 39
                End Select
            Case "9"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 13
                    Case "F2"
                        j = 22
                    Case "F3"
                        j = 31
                    Case "F4"
                        j = 40
                End Select
        End Select

        Try
            ' Timeout and buffer size are set before Connect so they also apply to the
            ' ReceiveReply below.
            socket.ReceiveTimeout = __INT_ReceiveTimeOut
            socket.ReceiveBufferSize = 512
            socket.Connect(IPAddress, Port)

            ' An empty access key selects the shorter 26-byte frame. A non-empty key selects the
            ' 32-byte frame, which carries the key bytes.
            If __AccessKey = "" Then
                '定義の設定
                Dim b(25) As Byte
                ' Frame layout: bytes 0 and 1 are fixed header values, 2 to 5 come from
                ' CalcIntToNByte, 6 is the terminal ID, 7 is command 41, 8 is the slot, 9 to 23
                ' hold the definition, 24 is the checksum and 25 is the trailer 3.
                b(0) = 6
                b(1) = 2
                ' The value 26 is the total frame length, which is the element count of b(25). It
                ' must change whenever the frame grows or shrinks.
                CalcIntToNByte(26, b, 2, 5)
                ' CByte throws an OverflowException if TerminalID is outside 0 to 255.
                ' SocketException does not catch it, but Finally still closes the socket.
                b(6) = CByte(TerminalID)
                b(7) = 41
                b(8) = CByte(j)

                ' Pads a short definition with zero bytes up to 15. Only the parameter's local
                ' reference is replaced, so the caller's array is left as it was. Bytes past index
                ' 14 in a longer array are never sent.
                If bDefinition.Length < 15 Then
                    ReDim Preserve bDefinition(14)
                End If

                For i = 9 To 23
                    b(i) = bDefinition(i - 9)
                Next i

                ' The checksum is computed only after every preceding byte is in place, and it
                ' receives the last index, 25. Writing any earlier byte after this line would
                ' leave the checksum stale.
                b(24) = CheckSum(b, UBound(b))
                b(25) = 3
                socket.Send(b)

                ReceiveReply(socket, a)
                socket.Close()
            Else
                ' This check runs after Connect, inside Try. Returning here still runs Finally,
                ' which closes the socket.
                If __AccessKey.Trim.Length <> 17 Then
                    SetFunctionKeyDEF = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return SetFunctionKeyDEF
                End If

                '定義の設定
                Dim b(31) As Byte
                b(0) = 6
                b(1) = 2
                CalcIntToNByte(32, b, 2, 5)
                b(6) = CByte(TerminalID)
                b(7) = 41
                '' Access Keyをセット
                b(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                b(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                b(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                b(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                b(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                b(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                ' With the key present, the slot moves from byte 8 to byte 14, and the definition
                ' now fills bytes 15 to 29.
                b(14) = CByte(j)

                If bDefinition.Length < 15 Then
                    ReDim Preserve bDefinition(14)
                End If

                For i = 15 To 29
                    b(i) = bDefinition(i - 15)
                Next i

                ' Checksum at byte 30 over the 32-byte frame (last index 31), followed by the
                ' trailer at byte 31.
                b(30) = CheckSum(b, UBound(b))
                b(31) = 3
                socket.Send(b)

                ReceiveReply(socket, a)
                socket.Close()

            End If


            ' Byte 7 of the reply is the terminal's status. Zero is reported as success, and any
            ' other value is copied unchanged into __Result for the caller to inspect.
            __Result = a(7)

            If a(7) = 0 Then
                SetFunctionKeyDEF = True
            Else
                SetFunctionKeyDEF = False
            End If

        Catch ex As SocketException
            ' Connection, send and receive failures, including a receive timeout, are all reported
            ' as -5.
            __Result = -5
            SetFunctionKeyDEF = False
        Finally
            ' Runs on every path, including the early Return and any exception that is not caught.
            socket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Clears the definition in one slot. Validation, slot numbering and reply handling are
    ''' identical to SetFunctionKeyDEF, but the frame uses command 42 and carries no definition
    ''' bytes.
    ''' </summary>
    Public Function DeleteFunctionKey(ByVal strFKey As String, _
                                    ByVal strNumber As String) As Boolean
        Dim j As Integer
        Dim a(512) As Byte
        Dim socket As Socket
        socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, _
        ProtocolType.Tcp)
        j = 0

        '' F1-F4のチェック
        If strFKey <> "F1" And strFKey <> "F2" And strFKey <> "F3" And strFKey <> "F4" Then
            DeleteFunctionKey = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return DeleteFunctionKey
        End If

        '' 数字のチェック
        If strNumber <> "None" And strNumber <> "1" And strNumber <> "2" And strNumber <> "3" And strNumber <> "4" And strNumber <> "5" And strNumber <> "6" And strNumber <> "7" And strNumber <> "8" And strNumber <> "9" Then
            DeleteFunctionKey = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return DeleteFunctionKey
        End If

        ' Same slot table as in SetFunctionKeyDEF. For example, F1 with "None" gives 1 and F4 with
        ' "9" gives 31+9 = 40.
        Select Case strNumber
            Case "None"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 1
                    Case "F2"
                        j = 2
                    Case "F3"
                        j = 3
                    Case "F4"
                        j = 4
                End Select
            Case "1"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 5
                    Case "F2"
                        j = 14
                    Case "F3"
                        j = 23
                    Case "F4"
                        j = 32
                End Select
            Case "2"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 6
                    Case "F2"
                        j = 15
                    Case "F3"
                        j = 24
                    Case "F4"
                        j = 33
                End Select
            Case "3"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 7
                    Case "F2"
                        j = 16
                    Case "F3"
                        j = 25
                    Case "F4"
                        j = 34
                End Select
            Case "4"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 8
                    Case "F2"
                        j = 17
                    Case "F3"
                        j = 26
                    Case "F4"
                        j = 35
                End Select
            Case "5"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 9
                    Case "F2"
                        j = 18
                    Case "F3"
                        j = 27
                    Case "F4"
                        j = 36
                End Select
            Case "6"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 10
                    Case "F2"
                        j = 19
                    Case "F3"
                        j = 28
                    Case "F4"
                        j = 37
                End Select
            Case "7"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 11
                    Case "F2"
                        j = 20
                    Case "F3"
                        j = 29
                    Case "F4"
                        j = 38
                End Select
            Case "8"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 12
                    Case "F2"
                        j = 21
                    Case "F3"
                        j = 30
                    Case "F4"
                        j = 39
                End Select
            Case "9"
                Select Case strFKey
                    '' case strFKey
                    Case "F1"
                        j = 13
                    Case "F2"
                        j = 22
                    Case "F3"
                        j = 31
                    Case "F4"
                        j = 40
                End Select
        End Select

        Try
            socket.ReceiveTimeout = __INT_ReceiveTimeOut
            socket.ReceiveBufferSize = 512
            socket.Connect(IPAddress, Port)

            ' An empty key selects an 11-byte frame: header at 0 to 5, terminal ID at 6, command
            ' 42 at 7, slot at 8, checksum at 9 and trailer at 10.
            If __AccessKey = "" Then
                '定義の削除
                Dim b(10) As Byte
                b(0) = 6
                b(1) = 2
                ' The value 11 is the element count of b(10) and must track the frame size.
                CalcIntToNByte(11, b, 2, 5)
                b(6) = CByte(TerminalID)
                b(7) = 42
                b(8) = CByte(j)
                ' The checksum receives the last index, 10, and is computed after the slot byte is
                ' set.
                b(9) = CheckSum(b, UBound(b))
                b(10) = 3
                socket.Send(b)

                ReceiveReply(socket, a)
                socket.Close()
            Else
                ' Same 17-character length check as in SetFunctionKeyDEF. This early Return also
                ' passes through Finally.
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteFunctionKey = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return DeleteFunctionKey
                End If

                '定義の削除
                Dim b(16) As Byte
                b(0) = 6
                b(1) = 2
                ' With the key, the frame is 17 bytes: key bytes at 8 to 13, slot at 14, checksum
                ' at 15 and trailer at 16.
                CalcIntToNByte(17, b, 2, 5)
                b(6) = CByte(TerminalID)
                b(7) = 42

                '' Access Keyをセット
                b(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                b(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                b(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                b(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                b(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                b(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                b(14) = CByte(j)
                b(15) = CheckSum(b, UBound(b))
                b(16) = 3
                socket.Send(b)

                ReceiveReply(socket, a)
                socket.Close()

            End If

            ' A status byte of 0 in the reply means the slot was cleared. Any other value is
            ' returned through __Result.
            __Result = a(7)

            If a(7) = 0 Then
                DeleteFunctionKey = True
            Else
                DeleteFunctionKey = False
            End If

        Catch ex As SocketException
            ' Socket errors, including a receive timeout, map to -5, the same code
            ' SetFunctionKeyDEF uses.
            __Result = -5
            DeleteFunctionKey = False
        Finally
            ' Closes the socket on every exit path, including the early Return inside Try.
            socket.Close()
        End Try

    End Function


#End Region


End Class
