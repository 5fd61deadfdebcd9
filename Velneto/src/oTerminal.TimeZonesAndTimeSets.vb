' Reads and edits the time zone and time set tables of a networked terminal, one TCP request per
' call. Each public method opens a fresh socket, builds a framed packet, sends it, lets
' ReceiveReply fill a 513-byte buffer, and takes the status from reply byte 7. That status goes
' into the shared __Result field, which callers must read after each call because neither a False
' return nor a Nothing array says why a call failed. Socket errors store -5 and rejected input
' stores _ERR_INPUT_ERROR. Whether the packet carries six access key bytes depends on whether
' __AccessKey is empty, and that choice shifts every later offset by six.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Math
Imports System.Net.Sockets

Partial Public Class oTerminal

    'Time zone manipulation

    Public Function GetOneTimeZone(ByVal nIndex As Integer) As Array
        ' Reads one time zone record, chosen by nIndex, and returns its 40 data bytes. It returns
        ' Nothing when the terminal reports a nonzero status, the key has the wrong length or the
        ' socket fails, because bTZ is never dimensioned on those paths.
        Dim bTZ() As Byte
        ' This buffer holds 513 bytes, large enough for any reply this file reads; the longest,
        ' from GetOneTimeZone_16, ends at index 152.
        Dim bMsgIN(512) As Byte
        ' A new socket is made for each call, so no connection state is shared between calls; only
        ' __Result carries information from one call to the next.
        Dim cSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim i As Integer

        ' The Finally below closes the socket on every way out of this block, including the Exit
        ' Function on a bad key and the SocketException path.
        Try

            ' The receive timeout comes from the class-wide __INT_ReceiveTimeOut setting, so all
            ' requests in this file share one limit.
            cSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            cSocket.ReceiveBufferSize = 512
            ' Connect and Send raise SocketException, which is caught below; other exceptions,
            ' such as an overflow when a value does not fit in a byte, reach the caller instead.
            cSocket.Connect(IPAddress, Port)

            ' Has the user defined an access key on this terminal?
            ' If not then use the official method of commanding the terminal
            If __AccessKey = "" Then
                ' The keyless frame is 11 bytes: two lead bytes, the length in bytes 2 to 5, the
                ' terminal id, the command, the index, the checksum and a closing 3.
                Dim bMsgOut(10) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                ' The value passed is the full packet size including the lead and closing bytes,
                ' so it must equal the array's upper bound plus one.
                CalcIntToNByte(11, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HD7
                ' nIndex is stored into a Byte, so with Option Strict Off a value outside 0 to 255
                ' raises an OverflowException, which the SocketException handler does not catch.
                bMsgOut(8) = nIndex
                ' The checksum is computed while this slot and the closing byte are still zero, so
                ' the order of these two assignments matters if CheckSum reads up to the bound it
                ' is given.
                bMsgOut(9) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(10) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()
            Else

                ' Cheack that the length of the access key is valid
                If __AccessKey.Trim.Length <> 17 Then
                    ' Returns Nothing here because bTZ was never dimensioned.
                    GetOneTimeZone = bTZ
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                ' The keyed frame is 17 bytes and keeps the same layout, but six key bytes sit at
                ' indices 8 to 13. They push the index, checksum and closing byte to 14, 15 and
                ' 16.
                Dim bMsgOut(16) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(17, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HD7
                ' The key is read as six two-digit hex pairs at character positions 1, 4, 7, 10
                ' and 13 and the last two characters. Positions 3, 6, 9, 12 and 15 are never read,
                ' so with 17 characters any separator works, and a non-hex pair throws a
                ' FormatException that is not caught here.
                bMsgOut(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                bMsgOut(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bMsgOut(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bMsgOut(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bMsgOut(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bMsgOut(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                bMsgOut(14) = nIndex
                bMsgOut(15) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(16) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            End If

            ' Reply byte 7 carries the terminal's status, and 0 means success; it is stored before
            ' the check so callers can inspect it either way.
            __Result = bMsgIN(7)
            If __Result = 0 Then
                ' Returns 40 bytes copied from reply indices 9 to 48; reply index 8 is not read.
                ReDim bTZ(39)
                For i = 0 To 39
                    bTZ(i) = bMsgIN(i + 9)
                Next i
                GetOneTimeZone = bTZ
            Else
                GetOneTimeZone = bTZ
            End If


        Catch e As System.Net.Sockets.SocketException
            ' The value -5 marks a network failure and is set directly rather than through
            ' _ReturnCode.
            __Result = -5

            GetOneTimeZone = bTZ
            Exit Function

        Finally
            cSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Performs the same exchange as GetOneTimeZone but with command &amp;HD5, and returns a
    ''' 144-byte result taken from reply indices 9 to 152. The packet layouts, key handling, index
    ''' range and error values are identical.
    ''' </summary>
    Public Function GetOneTimeZone_16(ByVal nIndex As Integer) As Array
        Dim bTZ() As Byte
        Dim bMsgIN(512) As Byte
        Dim cSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim i As Integer

        Try

            cSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            cSocket.ReceiveBufferSize = 512
            cSocket.Connect(IPAddress, Port)

            ' Has the user defined an access key on this terminal?
            ' If not then use the official method of commanding the terminal
            If __AccessKey = "" Then
                Dim bMsgOut(10) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(11, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HD5
                bMsgOut(8) = nIndex
                bMsgOut(9) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(10) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()
            Else

                ' Cheack that the length of the access key is valid
                If __AccessKey.Trim.Length <> 17 Then
                    GetOneTimeZone_16 = bTZ
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                Dim bMsgOut(16) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(17, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HD5
                bMsgOut(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                bMsgOut(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bMsgOut(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bMsgOut(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bMsgOut(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bMsgOut(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                bMsgOut(14) = nIndex
                bMsgOut(15) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(16) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            End If

            __Result = bMsgIN(7)
            If __Result = 0 Then
                ' Copies 144 bytes starting at reply index 9, so the last byte read is index 152,
                ' within the 513-byte buffer.
                ReDim bTZ(143)
                For i = 0 To 143
                    bTZ(i) = bMsgIN(i + 9)
                Next i
                GetOneTimeZone_16 = bTZ
                Exit Function
            Else
                GetOneTimeZone_16 = bTZ
            End If


        Catch e As System.Net.Sockets.SocketException
            __Result = -5

            GetOneTimeZone_16 = bTZ
            Exit Function

        Finally
            cSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads one time set by index with command &amp;HD6 and returns its 5 bytes, or Nothing on any
    ''' failure. Five bytes per entry matches the stride AddTimeSet expects in its TimeSet argument.
    ''' </summary>
    Public Function GetOneTimeSet(ByVal nIndex As Integer) As Array
        Dim bSet() As Byte
        Dim bMsgIN(512) As Byte
        Dim cSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim i As Integer

        Try

            cSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            cSocket.ReceiveBufferSize = 512
            cSocket.Connect(IPAddress, Port)

            ' Has the user defined an access key on this terminal?
            ' If not then use the official method of commanding the terminal
            If __AccessKey = "" Then

                Dim bMsgOut(10) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(11, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HD6
                bMsgOut(8) = nIndex
                bMsgOut(9) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(10) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            Else

                ' Cheack that the length of the access key is valid
                If __AccessKey.Trim.Length <> 17 Then
                    GetOneTimeSet = bSet
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                Dim bMsgOut(16) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(17, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HD6
                bMsgOut(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                bMsgOut(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bMsgOut(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bMsgOut(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bMsgOut(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bMsgOut(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                bMsgOut(14) = nIndex
                bMsgOut(15) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(16) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            End If

            __Result = bMsgIN(7)
            If __Result = 0 Then
                ' Copies five bytes, from reply indices 9 through 13.
                ReDim bSet(4)
                For i = 0 To 4
                    bSet(i) = bMsgIN(i + 9)
                Next i
                GetOneTimeSet = bSet
                Exit Function
            Else
                GetOneTimeSet = bSet
            End If


        Catch e As System.Net.Sockets.SocketException
            __Result = -5

            GetOneTimeSet = bSet
            Exit Function

        Finally
            cSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uploads nCount time sets in one packet, taking them from TimeSet as consecutive 5-byte
    ''' entries, and returns True only when the terminal answers with status 0. Both input checks
    ''' run before any connection is opened.
    ''' </summary>
    Public Function AddTimeSet(ByVal nCount As Integer, ByVal TimeSet() As Byte) As Boolean
        Dim bMsgIN(512) As Byte
        Dim cSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Dim bSet(0) As Byte
        Dim i As Integer

        If nCount < 1 Then
            AddTimeSet = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        ' TimeSet must hold exactly five bytes per entry; for nCount 2 that is 10 bytes, and 9 or
        ' 11 bytes are rejected with _ERR_INPUT_ERROR.
        If TimeSet.Length <> (nCount * 5) Then
            AddTimeSet = False
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Exit Function
        End If

        Try

            cSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            cSocket.ReceiveBufferSize = 512
            cSocket.Connect(IPAddress, Port)

            ' Has the user defined an access key on this terminal?
            ' If not then use the official method of commanding the terminal
            If __AccessKey = "" Then
                ' The packet size is 11 plus the payload; for nCount 2 that gives 21 bytes,
                ' indices 0 to 20, with the entries at 9 to 18, the checksum at 19 and the closing
                ' 3 at 20.
                ReDim bSet(10 + (nCount * 5))
                bSet(0) = 6
                bSet(1) = 2
                CalcIntToNByte(11 + (nCount * 5), bSet, 2, 5)    ' calculate the message length
                bSet(6) = TerminalID
                bSet(7) = &HA6
                ' nCount goes into a single byte, so more than 255 entries raises an
                ' OverflowException; the length field above is what carries the full packet size.
                bSet(8) = nCount
                ' Copies TimeSet byte for byte with an offset of 9, so TimeSet(0) lands just after
                ' the count byte.
                For i = 9 To (nCount * 5) + 8
                    bSet(i) = TimeSet(i - 9)
                Next i
                bSet(9 + (nCount * 5)) = CheckSum(bSet, UBound(bSet))
                bSet((10 + (nCount * 5))) = 3
                cSocket.Send(bSet)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()
            Else

                ' Cheack that the length of the access key is valid
                If __AccessKey.Trim.Length <> 17 Then
                    AddTimeSet = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                ' The keyed layout adds six key bytes; for nCount 2 the packet is 27 bytes, with
                ' entries at 15 to 24, the checksum at 25 and the closing 3 at 26.
                ReDim bSet(16 + (nCount * 5))
                bSet(0) = 6
                bSet(1) = 2
                CalcIntToNByte(17 + (nCount * 5), bSet, 2, 5)    ' calculate the message length
                bSet(6) = TerminalID
                bSet(7) = &HA6
                bSet(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                bSet(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bSet(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bSet(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bSet(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bSet(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                bSet(14) = nCount
                For i = 15 To (nCount * 5) + 14
                    bSet(i) = TimeSet(i - 15)
                Next i
                bSet(15 + (nCount * 5)) = CheckSum(bSet, UBound(bSet))
                bSet((16 + (nCount * 5))) = 3
                cSocket.Send(bSet)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            End If

            ' Only the status byte matters for a write; any reply payload after it is ignored.
            __Result = bMsgIN(7)
            If bMsgIN(7) = 0 Then
                AddTimeSet = True
                Exit Function
            Else
                AddTimeSet = False
            End If


        Catch e As System.Net.Sockets.SocketException
            __Result = -5

            AddTimeSet = False
            Exit Function

        Finally
            cSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one time set by index with command &amp;HB6, using the same 11- or 17-byte frames as
    ''' the read calls, and returns True only on status 0.
    ''' </summary>
    Public Function DeleteOneTimeSet(ByVal nIndex As Integer) As Boolean
        Dim bMsgIN(512) As Byte
        Dim cSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        Try

            cSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            cSocket.ReceiveBufferSize = 512
            cSocket.Connect(IPAddress, Port)

            ' Has the user defined an access key on this terminal?
            ' If not then use the official method of commanding the terminal
            If __AccessKey = "" Then
                Dim bMsgOut(10) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(11, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HB6
                ' nIndex is converted to a byte here, so the same 0 to 255 limit applies as in the
                ' read methods.
                bMsgOut(8) = nIndex
                bMsgOut(9) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(10) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()
            Else

                ' Cheack that the length of the access key is valid
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneTimeSet = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                Dim bMsgOut(16) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(17, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HB6
                bMsgOut(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                bMsgOut(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bMsgOut(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bMsgOut(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bMsgOut(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bMsgOut(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                bMsgOut(14) = nIndex
                bMsgOut(15) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(16) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            End If

            __Result = bMsgIN(7)
            If bMsgIN(7) = 0 Then
                DeleteOneTimeSet = True
                Exit Function
            Else
                DeleteOneTimeSet = False
            End If

        Catch e As System.Net.Sockets.SocketException
            __Result = -5

            DeleteOneTimeSet = False
            Exit Function

        Finally
            cSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Clears every time set with command &amp;HC6. With no index to send, both frames are one byte
    ''' shorter than the single-entry commands.
    ''' </summary>
    Public Function DeleteAllTimeSet() As Boolean
        Dim bMsgIN(512) As Byte
        Dim cSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

        Try

            cSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            cSocket.ReceiveBufferSize = 512
            cSocket.Connect(IPAddress, Port)

            ' Has the user defined an access key on this terminal?
            ' If not then use the official method of commanding the terminal
            If __AccessKey = "" Then
                ' The keyless frame is 10 bytes, so the checksum moves to index 8 and the closing
                ' 3 to index 9.
                Dim bMsgOut(9) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(10, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HC6
                bMsgOut(8) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(9) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()
            Else

                ' Cheack that the length of the access key is valid
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllTimeSet = False
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Exit Function
                End If

                ' The keyed frame is 16 bytes, with the checksum at 14, directly after the last
                ' key byte.
                Dim bMsgOut(15) As Byte
                bMsgOut(0) = 6
                bMsgOut(1) = 2
                CalcIntToNByte(16, bMsgOut, 2, 5)    ' calculate the message length
                bMsgOut(6) = TerminalID
                bMsgOut(7) = &HC6
                bMsgOut(8) = System.Convert.ToInt32(Left(AccessKey, 2), 16)
                bMsgOut(9) = System.Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                bMsgOut(10) = System.Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                bMsgOut(11) = System.Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                bMsgOut(12) = System.Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                bMsgOut(13) = System.Convert.ToInt32(Right(AccessKey, 2), 16)
                bMsgOut(14) = CheckSum(bMsgOut, UBound(bMsgOut))
                bMsgOut(15) = 3
                cSocket.Send(bMsgOut)
                ReceiveReply(cSocket, bMsgIN)
                cSocket.Close()

            End If

            ' The status and return value follow the same rule as the other commands: True only
            ' when reply byte 7 is 0.
            __Result = bMsgIN(7)
            If bMsgIN(7) = 0 Then
                DeleteAllTimeSet = True
                Exit Function
            Else
                DeleteAllTimeSet = False
            End If

        Catch e As System.Net.Sockets.SocketException
            __Result = -5

            DeleteAllTimeSet = False
            Exit Function

        Finally
            cSocket.Close()
        End Try

    End Function

End Class
