' Sends one command per call to a networked terminal over a new TCP connection: listing user IDs,
' reading the serial number, and adding, deleting or reading groups and time zones. Each function
' builds a frame of &H6, &H2, a four-byte total length, the TerminalID byte and a command byte,
' then six access-key bytes when a key is set, then any payload, a checksum byte and &H3. It sends
' the frame and reads the reply into a buffer through ReceiveReply. Reply byte 7 is the device
' status, copied into __Result, where 0 means success. Rejected input sets __Result to -9 and
' socket exceptions set it to -5, and every function uses the instance's IPAddress, Port,
' TerminalID, __AccessKey and __INT_ReceiveTimeOut.
Imports System.Net.Sockets

Partial Public Class oTerminal

    ''' <summary>
    ''' Returns a Long array of user IDs read in four-byte groups from the reply's data area; every
    ''' failure path returns the initial one-element array, which holds 0, and __Result tells the
    ''' cases apart.
    ''' </summary>
    Public Function GetUserIDList() As Object
        ' Indexes 0 to 20480 give 20481 bytes, and this length caps how many IDs the length check
        ' below will accept.
        Dim aRData(1024 * 20) As Byte '결과값을 담는 Buffer
        Dim arrUID(0) As Long '사용자 ID 리스트

        ' A new socket is opened for each call, and the Finally block closes it on every path
        ' through Try, including each Exit Function.
        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 1024 * 20
            winSock.Connect(Me.IPAddress, Me.Port)

            ' An empty key sends the 10-byte frame; any other key must pass the 17-character check
            ' and adds six key bytes, making 16.
            If __AccessKey = "" Then

                Dim aSData(9) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                ' The total frame length, 10 here, goes into bytes 2 to 5; the reply's bytes 2 to
                ' 5 are read back below as a big-endian length.
                CalcIntToNByte(10, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &H40
                ' The checksum takes the next-to-last byte and ETX &H3 closes the frame, so both
                ' sit at the two highest indexes.
                aSData(8) = CheckSum(aSData, UBound(aSData))
                aSData(9) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                ' The key is checked after connecting, so a malformed key still opens a
                ' connection, which the Finally block then closes.
                If __AccessKey.Trim.Length <> 17 Then
                    GetUserIDList = arrUID
                    __Result = -9
                    Exit Function
                End If

                Dim aSData(15) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(16, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &H40
                ' The key is read as six two-digit hex pairs at character positions 1, 4, 7, 10,
                ' 13 and the last two, so characters 3, 6, 9, 12 and 15 are never parsed; a pair
                ' that is not hex makes Convert.ToInt32 throw FormatException, which the
                ' SocketException handler does not catch.
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CheckSum(aSData, UBound(aSData))
                aSData(15) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            ' The status is stored before it is tested, so callers can read the device's code from
            ' __Result even when the default result is returned.
            __Result = aRData(7)

            If aRData(7) = 0 Then '성공

                Dim i As Integer
                Dim strTemp As String = ""
                ' Bytes 2 to 5 are joined as zero-padded hex digits, most significant first; for
                ' example 00 00 00 16 gives "00000016", which is 22.
                For i = 2 To 5
                    strTemp &= Hex(aRData(i)).PadLeft(2, "0")
                Next

                ' Subtracting 10 removes the eight header bytes, the checksum and ETX, leaving the
                ' data length; a total of 22 leaves 12.
                Dim nDataTotLen As Integer = Convert.ToInt32(strTemp, 16) - 10

                ' At least one four-byte ID is required, and because data starts at offset 8, the
                ' cap of aRData.Length - 8 keeps every read below inside the buffer.
                If nDataTotLen >= 4 AndAlso nDataTotLen <= aRData.Length - 8 Then

                    Dim n As Integer = 0
                    ' Int truncates, so a data length of 14 still gives three IDs and the two
                    ' extra bytes are ignored; 12 gives indexes 0 to 2.
                    ReDim arrUID(Int(nDataTotLen / 4) - 1)

                    ' For three IDs i takes 8, 12 and 16, so the last ID ends at byte 19, inside
                    ' the 12 data bytes that start at 8.
                    For i = 8 To 8 + UBound(arrUID) * 4 Step 4
                        ' The four bytes are joined most significant first into an eight-digit hex
                        ' string for HexToDec; for example 00 00 30 39 gives "00003039".
                        arrUID(n) = HexToDec(Hex(aRData(i)).PadLeft(2, "0") & Hex(aRData(i + 1)).PadLeft(2, "0") & _
                                             Hex(aRData(i + 2)).PadLeft(2, "0") & Hex(aRData(i + 3)).PadLeft(2, "0")).ToString.PadLeft(10, "0")
                        n += 1
                    Next
                    GetUserIDList = arrUID
                    Exit Function
                Else
                    ' A data length under 4 or over the cap returns the one-element default even
                    ' though __Result is 0.
                    GetUserIDList = arrUID
                    Exit Function
                End If
            Else '실패
                GetUserIDList = arrUID
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            ' -5 separates a socket failure both from -9 for rejected input and from any status
            ' byte the device sends.
            __Result = -5
            ' Only SocketException is handled here, which covers connect failures and receive
            ' timeouts.
            GetUserIDList = arrUID
        Finally
            winSock.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns reply bytes 8 to 13 as uppercase two-digit hex values joined by spaces, such as "0A
    ''' 1B 2C 3D 4E 5F"; every failure returns the string "-1".
    ''' </summary>
    Public Function GetSerialNumber() As String
        Dim aRData(512) As Byte 'RCV Buffer

        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            If __AccessKey = "" Then
                Dim aSData(9) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(10, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                ' Command &H61 carries no payload, so the frame has the same 10 or 16 bytes as the
                ' user-ID request.
                aSData(7) = &H61
                aSData(8) = CheckSum(aSData, UBound(aSData))
                aSData(9) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                ' The same 17-character rule applies; when it fails, this function returns "-1"
                ' and leaves the device unqueried.
                If __AccessKey.Trim.Length <> 17 Then
                    GetSerialNumber = "-1"
                    __Result = -9
                    Exit Function
                End If

                Dim aSData(15) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(16, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &H61
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CheckSum(aSData, UBound(aSData))
                aSData(15) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            ' Only a status of 0 leads to reading bytes 8 to 13; any other status returns "-1"
            ' with that status in __Result.
            __Result = aRData(7)

            If aRData(7) = 0 Then
                GetSerialNumber = Hex(aRData(8)).PadLeft(2, "0") & " " & Hex(aRData(9)).PadLeft(2, "0") & " " & _
                    Hex(aRData(10)).PadLeft(2, "0") & " " & Hex(aRData(11)).PadLeft(2, "0") & " " & Hex(aRData(12)).PadLeft(2, "0") & " " & _
                    Hex(aRData(13)).PadLeft(2, "0")
                Exit Function
            Else '실패
                GetSerialNumber = "-1"
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            GetSerialNumber = "-1"
        Finally
            winSock.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends nCount group records of 25 bytes each in one frame under command &amp;HA8, and returns
    ''' True only when the reply status is 0.
    ''' </summary>
    Public Function AddGroup(ByVal nCount As Integer, ByVal aGroup() As Byte) As Boolean
        Dim aRData(512) As Byte 'RCV Buffer

        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        ' nCount must fit the single count byte, and aGroup must hold exactly nCount records, so
        ' two groups need 50 bytes; both checks run before any connection is made.
        If nCount < 1 Or nCount > 255 Then
            AddGroup = False
            __Result = -9
            Exit Function
        ElseIf aGroup.Length <> nCount * 25 Then
            AddGroup = False
            __Result = -9
            Exit Function
        End If

        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            Dim idx As Integer
            If __AccessKey = "" Then
                ' Without a key the frame holds 11 + 25n bytes: 8 header bytes, the count, the
                ' records, the checksum and ETX; for n = 2 that is 61 bytes, with records at 9 to
                ' 58, the checksum at 59 and ETX at 60.
                Dim aSData(10 + nCount * 25) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(11 + nCount * 25, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HA8
                aSData(8) = CByte(nCount)
                ' aGroup is copied unchanged, byte 0 going to offset 9, so the caller's record
                ' layout reaches the device as given.
                For idx = 9 To nCount * 25 + 8
                    aSData(idx) = aGroup(idx - 9)
                Next
                aSData(9 + nCount * 25) = CheckSum(aSData, UBound(aSData))
                aSData(10 + nCount * 25) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AddGroup = False
                    __Result = -9
                    Exit Function
                End If

                ' With a key the records shift six bytes to start at 15; for n = 2 the frame has
                ' 67 bytes, with the checksum at 65 and ETX at 66.
                Dim aSData(16 + nCount * 25) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(17 + nCount * 25, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HA8
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                ' Here the count byte follows the key at offset 14 rather than sitting at 8.
                aSData(14) = CByte(nCount)
                For idx = 15 To nCount * 25 + 14
                    aSData(idx) = aGroup(idx - 15)
                Next
                aSData(15 + nCount * 25) = CheckSum(aSData, UBound(aSData))
                aSData(16 + nCount * 25) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            ' True depends only on this status byte; the reply carries nothing else that the
            ' function checks.
            __Result = aRData(7)

            If aRData(7) = 0 Then
                AddGroup = True
                Exit Function
            Else '실패
                AddGroup = False
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            AddGroup = False
        Finally
            winSock.Close()
        End Try
    End Function
    ''' <summary>
    ''' idxGroup must be 0 to 255 for CByte. Outside that range it returns False with __Result -9.
    ''' </summary>
    Public Function DeleteOneGroup(ByVal idxGroup As Integer) As Boolean
        Dim aRData(512) As Byte 'RCV Buffer

        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        If idxGroup < 0 Or idxGroup > 255 Then
            DeleteOneGroup = False
            __Result = -9
            Exit Function
        End If
        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            If __AccessKey = "" Then
                Dim aSData(10) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(11, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                ' Command &HB8 carries the group index as its only payload byte, giving 11 bytes
                ' here or 17 with the key, where the index sits at 14.
                aSData(7) = &HB8
                aSData(8) = CByte(idxGroup)
                aSData(9) = CheckSum(aSData, UBound(aSData))
                aSData(10) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneGroup = False
                    __Result = -9
                    Exit Function
                End If

                Dim aSData(16) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(17, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HB8
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CByte(idxGroup)
                aSData(15) = CheckSum(aSData, UBound(aSData))
                aSData(16) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            __Result = aRData(7)

            If aRData(7) = 0 Then
                DeleteOneGroup = True
                Exit Function
            Else '실패
                DeleteOneGroup = False
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            DeleteOneGroup = False
        Finally
            winSock.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;HC8 with no index or payload, in 10 bytes or 16 with the key, and returns
    ''' True only when the reply status is 0.
    ''' </summary>
    Public Function DeleteAllGroup() As Boolean
        Dim aRData(512) As Byte 'RCV Buffer
        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            If __AccessKey = "" Then
                Dim aSData(9) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(10, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HC8
                aSData(8) = CheckSum(aSData, UBound(aSData))
                aSData(9) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                ' A malformed key returns False with -9 before anything is sent, though the
                ' connection is already open.
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllGroup = False
                    __Result = -9
                    Exit Function
                End If

                Dim aSData(15) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(16, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HC8
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CheckSum(aSData, UBound(aSData))
                aSData(15) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            __Result = aRData(7)

            If aRData(7) = 0 Then
                DeleteAllGroup = True
                Exit Function
            Else '실패
                DeleteAllGroup = False
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            DeleteAllGroup = False
        Finally
            winSock.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a 25-byte group record copied from reply offset 9. An index outside 0 to 255, a
    ''' malformed key, a non-zero status or a socket error returns the nine-byte default with
    ''' &amp;HFF first.
    ''' </summary>
    Public Function GetOneGroup(ByVal nIndex As Integer) As Object
        Dim aRData(512) As Byte 'RCV Buffer
        Dim arrData(0) As Byte

        ReDim arrData(8)
        arrData(0) = &HFF

        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        ' The index is checked before connecting, so an out-of-range index never reaches the
        ' device.
        If nIndex < 0 Or nIndex > 255 Then
            GetOneGroup = arrData
            __Result = -9
            Exit Function
        End If
        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            If __AccessKey = "" Then
                Dim aSData(10) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(11, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                ' Command &HD8 puts nIndex at offset 8 here, or at 14 after the key, in an 11- or
                ' 17-byte frame.
                aSData(7) = &HD8
                aSData(8) = CByte(nIndex)
                aSData(9) = CheckSum(aSData, UBound(aSData))
                aSData(10) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetOneGroup = arrData
                    __Result = -9
                    Exit Function
                End If

                Dim aSData(16) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(17, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HD8
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CByte(nIndex)
                aSData(15) = CheckSum(aSData, UBound(aSData))
                aSData(16) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            __Result = aRData(7)

            Dim i As Integer

            If aRData(7) = 0 Then
                ' arrData is always nine bytes at this point, so the ReDim runs every time and,
                ' lacking Preserve, replaces it with a zeroed 25-byte array that drops the &HFF
                ' marker before the loop fills all 25 bytes.
                If arrData.Length < 25 Then ReDim arrData(24)
                For i = 0 To 24
                    ' Reply bytes 9 to 33 are read, well inside the 513-byte buffer.
                    arrData(i) = aRData(i + 9)
                Next

                GetOneGroup = arrData
                Exit Function
            Else '실패
                GetOneGroup = arrData
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            GetOneGroup = arrData
        Finally
            winSock.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works like AddGroup but sends 40-byte time-zone records under command &amp;HA7, and returns
    ''' True only when the reply status is 0.
    ''' </summary>
    Public Function AddTimeZone(ByVal nCount As Integer, ByVal TimeZone() As Byte) As Boolean
        Dim aRData(512) As Byte 'RCV Buffer

        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        ' TimeZone must hold exactly nCount records of 40 bytes, so three zones need 120 bytes; a
        ' zero or negative count fails before the length test.
        If nCount < 1 Or nCount > 255 Then
            AddTimeZone = False
            __Result = -9
            Exit Function
        ElseIf TimeZone.Length <> nCount * 40 Then
            AddTimeZone = False
            __Result = -9
            Exit Function
        End If

        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            Dim idx As Integer
            If __AccessKey = "" Then
                ' For n = 1 the keyless frame has 51 bytes, with the count at 8, the record at 9
                ' to 48, the checksum at 49 and ETX at 50.
                Dim aSData(10 + nCount * 40) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(11 + nCount * 40, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HA7
                aSData(8) = CByte(nCount)
                For idx = 9 To nCount * 40 + 8
                    aSData(idx) = TimeZone(idx - 9)
                Next
                aSData(9 + nCount * 40) = CheckSum(aSData, UBound(aSData))
                aSData(10 + nCount * 40) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AddTimeZone = False
                    __Result = -9
                    Exit Function
                End If

                ' For n = 1 the keyed frame has 57 bytes, with the count at 14, the record at 15
                ' to 54, the checksum at 55 and ETX at 56.
                Dim aSData(16 + nCount * 40) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(17 + nCount * 40, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HA7
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CByte(nCount)
                For idx = 15 To nCount * 40 + 14
                    aSData(idx) = TimeZone(idx - 15)
                Next
                aSData(15 + nCount * 40) = CheckSum(aSData, UBound(aSData))
                aSData(16 + nCount * 40) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            ' As in the other commands, the device's status lands in __Result whether or not it is
            ' 0.
            __Result = aRData(7)

            If aRData(7) = 0 Then
                AddTimeZone = True
                Exit Function
            Else '실패
                AddTimeZone = False
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            AddTimeZone = False
        Finally
            winSock.Close()
        End Try
    End Function

    ''' <summary>
    ''' nIndex must be 0 to 255 for CByte, else it returns False with __Result -9. It goes in the
    ''' byte after the key, or at offset 8 without one.
    ''' </summary>
    Public Function DeleteOneTimeZone(ByVal nIndex As Integer) As Boolean
        Dim aRData(512) As Byte 'RCV Buffer

        Dim winSock As New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        If nIndex < 0 Or nIndex > 255 Then
            DeleteOneTimeZone = False
            __Result = -9
            Exit Function
        End If
        Try
            winSock.ReceiveTimeout = __INT_ReceiveTimeOut
            winSock.ReceiveBufferSize = 512
            winSock.Connect(Me.IPAddress, Me.Port)

            If __AccessKey = "" Then
                Dim aSData(10) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(11, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                ' Command &HB7 follows the same one-byte-index layout as the group delete under
                ' &HB8, with only the command byte changed.
                aSData(7) = &HB7
                aSData(8) = CByte(nIndex)
                aSData(9) = CheckSum(aSData, UBound(aSData))
                aSData(10) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneTimeZone = False
                    __Result = -9
                    Exit Function
                End If

                Dim aSData(16) As Byte '전송할 데이터
                aSData(0) = &H6
                aSData(1) = &H2
                CalcIntToNByte(17, aSData, 2, 5)
                aSData(6) = CByte(TerminalID)
                aSData(7) = &HB7
                aSData(8) = Convert.ToInt32(Left(Me.AccessKey, 2), 16)
                aSData(9) = Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16)
                aSData(10) = Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16)
                aSData(11) = Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16)
                aSData(12) = Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16)
                aSData(13) = Convert.ToInt32(Right(Me.AccessKey, 2), 16)
                aSData(14) = CByte(nIndex)
                aSData(15) = CheckSum(aSData, UBound(aSData))
                aSData(16) = &H3

                winSock.Send(aSData)
                ReceiveReply(winSock, aRData)
                winSock.Close()
            End If

            __Result = aRData(7)

            If aRData(7) = 0 Then
                DeleteOneTimeZone = True
                Exit Function
            Else '실패
                DeleteOneTimeZone = False
                Exit Function
            End If

        Catch ex As System.Net.Sockets.SocketException
            ' A timeout or refused connection ends here as False with -5, and the Finally block
            ' still closes the socket.
            __Result = -5
            DeleteOneTimeZone = False
        Finally
            winSock.Close()
        End Try
    End Function
End Class
