' Sends single-command requests to a terminal, each over a new TCP connection: save the
' configuration, read the list of user IDs, read the serial number, add groups and delete one
' group. Every request uses the same frame: bytes 6 and 2, a four-byte length field filled by
' CalcIntToNByte, TerminalID, a command byte, six access-key bytes when __AccessKey is set, any
' payload, a CheckSum byte and a closing 3. Replies carry a status in byte 7, which each method
' stores in __Result; 0 means success. Socket failures set __Result to -5, and malformed input
' sets _ReturnCode._ERR_INPUT_ERROR before anything is sent.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

#Region "방문자 관리 설정"

    ''' <summary>
    ''' Save Configuration
    ''' </summary>
    ''' <returns>
    ''' <code>
    ''' true or false
    ''' </code>
    ''' </returns>
    Public Function SaveConfiguration() As Boolean

        Dim aConfigTemplate(512) As Byte
        Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512
            ' A refused or unreachable connection raises SocketException here, and the Catch turns
            ' it into __Result = -5.
            sock.Connect(IPAddress, Port)
            ' An empty key selects the 10-byte frame with no key field. Any other key must be 17
            ' characters after trimming and adds six bytes, which gives a 16-byte frame.
            If __AccessKey = "" Then
                Dim rSaveConfiguration(9) As Byte
                rSaveConfiguration(0) = 6
                rSaveConfiguration(1) = 2
                ' Writes the total frame length, 10, into bytes 2 to 5. GetUserIDList parses the
                ' same field from a reply as a big-endian four-byte length.
                CalcIntToNByte(10, rSaveConfiguration, 2, 5)
                rSaveConfiguration(6) = TerminalID
                rSaveConfiguration(7) = &H18
                ' CheckSum gets the frame and its upper bound. At this call the checksum and
                ' trailer slots still hold 0, so the checksum is set before the trailer.
                rSaveConfiguration(8) = CheckSum(rSaveConfiguration, UBound(rSaveConfiguration))
                rSaveConfiguration(9) = 3
                sock.Send(rSaveConfiguration)
                ' ReceiveReply reads the whole reply; a connection that ends first raises
                ' SocketException.
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            Else
                ' Trim is used only for this length test. The key bytes below come from AccessKey
                ' at character positions 1-2, 4-5, 7-8, 10-11, 13-14 and 16-17, which skips
                ' characters 3, 6, 9, 12 and 15.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                Dim rSaveConfiguration(15) As Byte
                rSaveConfiguration(0) = 6
                rSaveConfiguration(1) = 2
                CalcIntToNByte(16, rSaveConfiguration, 2, 5)
                rSaveConfiguration(6) = TerminalID
                rSaveConfiguration(7) = &H18
                ' Each pair is parsed as hexadecimal, so every value fits in a byte. Text that is
                ' not hex raises FormatException, which the SocketException handler does not
                ' catch, so it reaches the caller.
                rSaveConfiguration(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                rSaveConfiguration(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                rSaveConfiguration(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                rSaveConfiguration(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                rSaveConfiguration(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                rSaveConfiguration(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                rSaveConfiguration(14) = CheckSum(rSaveConfiguration, UBound(rSaveConfiguration))
                rSaveConfiguration(15) = 3
                sock.Send(rSaveConfiguration)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            End If
            ' Reply byte 7 is the device status. It is kept in __Result even when it is non-zero,
            ' so a caller can tell why False came back.
            __Result = aConfigTemplate(7)

            If aConfigTemplate(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException
            ' -5 marks a failure to connect, send or receive, and keeps it apart from status bytes
            ' sent by the device.
            __Result = -5
            Return False
        Finally
            ' Also closes the socket on the early return for a bad key and when an exception is
            ' thrown. On normal paths it follows the Close calls above.
            sock.Close()
        End Try
    End Function

    ''' <summary>
    ''' User ID List getter
    ''' </summary>
    ''' <returns>
    ''' <code>
    ''' User ID List
    ''' </code>
    ''' </returns>
    Public Function GetUserIDList() As Array
        ' Returns the IDs as Long values. It returns Nothing when the key is malformed, the device
        ' reports an error, the length does not fit, fewer than 8 bytes arrive, or the socket
        ' fails.
        Dim aRPacket(0) As Byte
        ' Scratch buffer for a single Receive call. Each chunk is copied out of it into aRPacket.
        Dim aPacket(20480) As Byte
        Dim nTotalLen As Integer
        Dim nLenForProtocol As Integer
        Dim nIdlePolls As Integer

        Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 20480
            sock.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                Dim rGetUserIDList(9) As Byte
                rGetUserIDList(0) = 6
                rGetUserIDList(1) = 2
                CalcIntToNByte(10, rGetUserIDList, 2, 5)
                rGetUserIDList(6) = TerminalID
                rGetUserIDList(7) = &H40
                rGetUserIDList(8) = CheckSum(rGetUserIDList, UBound(rGetUserIDList))
                rGetUserIDList(9) = 3
                sock.Send(rGetUserIDList)
                ' The loop reads until 200 polls in a row find nothing, which is about two seconds
                ' of silence. Any data resets the count. Each chunk is appended at offset nTotalLen,
                ' so nTotalLen ends as the total number of bytes received.
                Do Until nIdlePolls >= 200
                    If sock.Available > 0 Then
                        nIdlePolls = 0
                        nLenForProtocol = sock.Receive(aPacket)
                        ' aRPacket starts with one element, and each chunk raises its upper bound
                        ' by the chunk length. It therefore stays one byte longer than nTotalLen:
                        ' after a first chunk of 30 bytes the upper bound is 30. For this reason
                        ' the parsing below is bounded by nTotalLen and not by aRPacket.Length.
                        ReDim Preserve aRPacket(aRPacket.Length + nLenForProtocol - 1)
                        System.Array.Copy(aPacket, 0, aRPacket, nTotalLen, nLenForProtocol)
                        nTotalLen += nLenForProtocol
                        Threading.Thread.Sleep(10)
                    Else
                        nIdlePolls += 1
                        Threading.Thread.Sleep(10)
                    End If
                Loop
                sock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return Nothing
                End If
                Dim rGetUserIDList(15) As Byte
                rGetUserIDList(0) = 6
                rGetUserIDList(1) = 2
                CalcIntToNByte(16, rGetUserIDList, 2, 5)
                rGetUserIDList(6) = TerminalID
                rGetUserIDList(7) = &H40

                rGetUserIDList(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                rGetUserIDList(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                rGetUserIDList(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                rGetUserIDList(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                rGetUserIDList(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                rGetUserIDList(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)

                rGetUserIDList(14) = CheckSum(rGetUserIDList, UBound(rGetUserIDList))
                rGetUserIDList(15) = 3
                sock.Send(rGetUserIDList)
                Do Until nIdlePolls >= 200
                    If sock.Available > 0 Then
                        nIdlePolls = 0
                        nLenForProtocol = sock.Receive(aPacket)
                        ReDim Preserve aRPacket(aRPacket.Length + nLenForProtocol - 1)
                        System.Array.Copy(aPacket, 0, aRPacket, nTotalLen, nLenForProtocol)
                        nTotalLen += nLenForProtocol
                        Threading.Thread.Sleep(10)
                    Else
                        nIdlePolls += 1
                        Threading.Thread.Sleep(10)
                    End If
                Loop
                sock.Close()
            End If
            ' Fewer than 8 bytes in the polling window fails like a socket error.
            If nTotalLen < 8 Then
                __Result = -5
                Return Nothing
            End If
            ' Byte 7 is the device status. Any non-zero value ends with Nothing and leaves the
            ' code in __Result.
            __Result = aRPacket(7)

            If aRPacket(7) = 0 Then
                Dim strID As String = ""

                ' Bytes 2 to 5 are joined as eight hex digits, most significant first, to give the
                ' reply's total length. For example, 00 00 00 12 gives 18.
                For idx As Integer = 2 To 5
                    strID &= Hex(aRPacket(idx)).PadLeft(2, "0")
                Next

                ' Subtracting the 10 framing bytes leaves the data length. A total of 18 gives 8
                ' data bytes, which is enough for two IDs.
                Dim nCount As Integer = Convert.ToInt32(strID, 16) - 10

                ' The upper check keeps every byte read below inside the data actually received
                ' from offset 8. A zero or negative count returns Nothing.
                If nCount > 0 AndAlso nCount <= nTotalLen - 8 Then
                    Dim nIdx As Integer = 0
                    ' Makes one Long for each whole four-byte group and drops any remainder. A
                    ' count of 1 to 3 therefore gives an empty array, not Nothing.
                    Dim arUserID(CType((Int(nCount / 4) - 1), Integer)) As Long

                    ' With 8 data bytes, idx takes the values 8 and 12, so the IDs come from bytes
                    ' 8-11 and 12-15.
                    For idx As Integer = 8 To (7 + nCount - 3) Step 4
                        ' The four bytes are written as eight hex digits, most significant first,
                        ' and passed to HexToDec. Its text is padded with zeros to 10 characters
                        ' and then converted to Long.
                        arUserID(nIdx) = CType(HexToDec(Hex(aRPacket(idx)).PadLeft(2, "0") + Hex(aRPacket(idx + 1)).PadLeft(2, "0") + Hex(aRPacket(idx + 2)).PadLeft(2, "0") + Hex(aRPacket(idx + 3)).PadLeft(2, "0")).ToString().PadLeft(10, "0"), Long)

                        nIdx += 1

                    Next

                    Return arUserID

                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As SocketException
            __Result = -5

            ' Besides setting -5, this path shows the exception text in a message box. No other
            ' method in this file does that.
            MsgBox(ex.Message)
            Return Nothing
        Finally
            sock.Close()
        End Try
    End Function

    ''' <summary>
    ''' Serial Number getter
    ''' </summary>
    ''' <returns>
    ''' <code>
    ''' Serial Number, or -1
    ''' </code>
    ''' </returns>
    Public Function GetSerialNumber() As String

        Dim aConfigTemplate(512) As Byte
        Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512
            sock.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                Dim rGetSerialNumber(9) As Byte
                rGetSerialNumber(0) = 6
                rGetSerialNumber(1) = 2
                CalcIntToNByte(10, rGetSerialNumber, 2, 5)
                rGetSerialNumber(6) = TerminalID
                ' &H61 asks for the serial number. Like the save request, this frame has no
                ' payload.
                rGetSerialNumber(7) = &H61
                rGetSerialNumber(8) = CheckSum(rGetSerialNumber, UBound(rGetSerialNumber))
                rGetSerialNumber(9) = 3
                sock.Send(rGetSerialNumber)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return "-1"
                End If
                Dim rGetSerialNumber(15) As Byte
                rGetSerialNumber(0) = 6
                rGetSerialNumber(1) = 2
                CalcIntToNByte(16, rGetSerialNumber, 2, 5)
                rGetSerialNumber(6) = TerminalID
                rGetSerialNumber(7) = &H61
                rGetSerialNumber(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                rGetSerialNumber(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                rGetSerialNumber(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                rGetSerialNumber(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                rGetSerialNumber(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                rGetSerialNumber(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                rGetSerialNumber(14) = CheckSum(rGetSerialNumber, UBound(rGetSerialNumber))
                rGetSerialNumber(15) = 3
                sock.Send(rGetSerialNumber)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            End If
            __Result = aConfigTemplate(7)

            If aConfigTemplate(7) = 0 Then
                ' The six bytes after the status are shown as two-digit upper-case hex separated
                ' by spaces. For example, bytes 1 and 171 become "01 AB".
                Return Hex(aConfigTemplate(8)).PadLeft(2, "0") & " " _
                               & Hex(aConfigTemplate(9)).PadLeft(2, "0") & " " _
                                 & Hex(aConfigTemplate(10)).PadLeft(2, "0") & " " _
                                  & Hex(aConfigTemplate(11)).PadLeft(2, "0") & " " _
                                   & Hex(aConfigTemplate(12)).PadLeft(2, "0") & " " _
                                    & Hex(aConfigTemplate(13)).PadLeft(2, "0")
            Else
                ' Every failure returns the string "-1". __Result then tells a device status apart
                ' from -5 or an input error.
                Return "-1"
            End If

        Catch ex As SocketException
            __Result = -5
            Return "-1"
        Finally
            sock.Close()
        End Try
    End Function
    ''' <summary>
    ''' Add Group
    ''' </summary>
    ''' <param name="nCount">Group Count</param>
    ''' <param name="aGroup">Group array list</param>
    ''' <returns>
    ''' <code>
    ''' Add Group result 
    ''' </code>
    ''' </returns>
    Public Function AddGroup(ByVal nCount As Integer, ByVal aGroup() As Byte) As Boolean
        Dim aConfigTemplate(512) As Byte
        Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' The count must fit its single byte, from 1 to 255, and aGroup must hold exactly 25 bytes
        ' per group. Both checks run before the connection is opened.
        If nCount < 1 Or nCount > 255 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If
        If aGroup.Length <> nCount * 25 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If

        Try
            Dim i As Integer

            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512
            sock.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' An upper bound of 10 + 25n gives 11 + 25n bytes: 8 header bytes, the count, the
                ' records, the checksum and the trailer. For two groups that is 61 bytes, with
                ' records at 9 to 58, the checksum at 59 and the trailer at 60.
                Dim rAddGroup(10 + nCount * 25) As Byte
                rAddGroup(0) = 6
                rAddGroup(1) = 2
                CalcIntToNByte(11 + nCount * 25, rAddGroup, 2, 5)
                rAddGroup(6) = TerminalID
                rAddGroup(7) = &HA8
                rAddGroup(8) = nCount

                ' Copies aGroup byte for byte. The 25-byte record layout is not read here.
                For i = 9 To nCount * 25 + 8
                    rAddGroup(i) = aGroup(i - 9)
                Next

                rAddGroup(9 + nCount * 25) = CheckSum(rAddGroup, UBound(rAddGroup))
                rAddGroup(10 + nCount * 25) = 3
                sock.Send(rAddGroup)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                ' With a key, the count moves to byte 14 and the records start at 15. For two
                ' groups the frame is 67 bytes, with the checksum at 65 and the trailer at 66.
                Dim rAddGroup(16 + nCount * 25) As Byte
                rAddGroup(0) = 6
                rAddGroup(1) = 2
                CalcIntToNByte(17 + nCount * 25, rAddGroup, 2, 5)
                rAddGroup(6) = TerminalID
                rAddGroup(7) = &HA8
                rAddGroup(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                rAddGroup(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                rAddGroup(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                rAddGroup(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                rAddGroup(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                rAddGroup(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)

                rAddGroup(14) = nCount
                For i = 15 To nCount * 25 + 14
                    rAddGroup(i) = aGroup(i - 15)
                Next

                rAddGroup(15 + nCount * 25) = CheckSum(rAddGroup, UBound(rAddGroup))
                rAddGroup(16 + nCount * 25) = 3
                sock.Send(rAddGroup)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            End If
            __Result = aConfigTemplate(7)
            If aConfigTemplate(7) = 0 Then
                Return True
            End If
            Return False

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            sock.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delete One Group 
    ''' </summary>
    ''' <param name="idxGroup">Group list id</param>
    ''' <returns>
    ''' <code>
    ''' Delete group result
    ''' </code>
    ''' </returns>
    Public Function DeleteOneGroup(ByVal idxGroup As Integer) As Boolean
        Dim aConfigTemplate(512) As Byte
        Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' Checked before connecting, so a bad index fails without any network traffic.
        If idxGroup < 0 Or idxGroup > 255 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If

        Try
            sock.ReceiveTimeout = __INT_ReceiveTimeOut
            sock.ReceiveBufferSize = 512
            sock.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                Dim rDeleteOneGroup(10) As Byte
                rDeleteOneGroup(0) = 6
                rDeleteOneGroup(1) = 2
                CalcIntToNByte(11, rDeleteOneGroup, 2, 5)
                rDeleteOneGroup(6) = TerminalID
                rDeleteOneGroup(7) = &HB8
                ' The group index is sent in one byte; values outside 0 to 255 are rejected above.
                rDeleteOneGroup(8) = idxGroup
                rDeleteOneGroup(9) = CheckSum(rDeleteOneGroup, UBound(rDeleteOneGroup))
                rDeleteOneGroup(10) = 3
                sock.Send(rDeleteOneGroup)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If

                ' With a key, the index follows the six key bytes at offset 14, so the frame is 17
                ' bytes long instead of 11.
                Dim rDeleteOneGroup(16) As Byte
                rDeleteOneGroup(0) = 6
                rDeleteOneGroup(1) = 2
                CalcIntToNByte(17, rDeleteOneGroup, 2, 5)
                rDeleteOneGroup(6) = TerminalID
                rDeleteOneGroup(7) = &HB8
                rDeleteOneGroup(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                rDeleteOneGroup(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                rDeleteOneGroup(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                rDeleteOneGroup(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                rDeleteOneGroup(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                rDeleteOneGroup(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)

                rDeleteOneGroup(14) = idxGroup
                rDeleteOneGroup(15) = CheckSum(rDeleteOneGroup, UBound(rDeleteOneGroup))
                rDeleteOneGroup(16) = 3
                sock.Send(rDeleteOneGroup)
                ReceiveReply(sock, aConfigTemplate)
                sock.Close()
            End If
            ' Status is handled as in the other methods: 0 is success, and any other byte stays in
            ' __Result for the caller.
            __Result = aConfigTemplate(7)
            If aConfigTemplate(7) = 0 Then
                Return True
            End If
            Return False

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            sock.Close()
        End Try
    End Function



#End Region

End Class
