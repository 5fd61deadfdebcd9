' Talks to a networked terminal in two ways: UDP datagrams to fixed port 5050 for a presence check
' and an information query, and length-prefixed TCP frames to the configured Port for a check, a
' card-key command and a second information query. The properties only hold settings. Each public
' method opens its own socket, sends one request, reads one reply and closes the socket, so calls
' share no connection and need no particular order once IPAddress is set, plus Port for TCP. TCP
' methods build frames with CalcIntToNByte and CheckSum, read replies with ReceiveReply and record
' the reply status or an error code in __Result. The information queries turn fixed reply offsets
' into fixed-slot string arrays.
Imports System.Net.Sockets
Partial Public Class oTerminal
    ''' <summary>
    ''' Parsed with IPAddress.Parse by the UDP methods, so there it must be a literal address. The
    ''' TCP methods pass it to Socket.Connect with the port.
    ''' </summary>
    Dim __IPAddress As String
    ''' <summary>
    ''' Sent as one byte at offset 6 of every TCP frame, so only 0 to 255 fits. A larger value
    ''' raises OverflowException while the frame is built. The UDP methods do not send it.
    ''' </summary>
    Dim __TerminalID As Integer
    ''' <summary>
    ''' Used only by the TCP methods; the UDP methods always use port 5050.
    ''' </summary>
    Dim __Port As Integer
    ''' <summary>
    ''' Empty or Nothing selects the short TCP frames. Otherwise it must be 17 characters after
    ''' Trim, read as six two-digit hex groups at positions 1, 4, 7, 10, 13 and 16; for example
    ''' "01-23-45-67-89-AB" gives bytes 1, 35, 69, 103, 137, 171.
    ''' </summary>
    Dim __AccessKey As String
    ''' <summary>
    ''' Stays -1 until a TCP request sets it. A value of -9 means the access key was not 17
    ''' characters after trimming and -5 a socket error or timeout; otherwise it holds byte 7 of
    ''' the terminal's reply, where 0 means success.
    ''' </summary>
    Dim __Result As Integer = -1
    ''' <summary>
    ''' Milliseconds applied as Socket.ReceiveTimeout, so it bounds each single Receive call in
    ''' ReceiveReply, not the whole reply. The UDP methods ignore it.
    ''' </summary>
    Dim __INT_ReceiveTimeOut As Integer = 3000
    Public Property IPAddress() As Object
        Get
            IPAddress = __IPAddress
        End Get
        Set(ByVal Value As Object)
            __IPAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Like Port and INT_ReceiveTimeOut, this Object property converts on assignment into an
    ''' Integer field. A numeric string such as "7" is accepted, while non-numeric text raises
    ''' InvalidCastException in the setter.
    ''' </summary>
    Public Property TerminalID() As Object
        Get
            TerminalID = __TerminalID
        End Get
        Set(ByVal Value As Object)
            __TerminalID = Value
        End Set
    End Property
    Public Property Port() As Object
        Get
            Port = __Port
        End Get
        Set(ByVal Value As Object)
            __Port = Value
        End Set
    End Property
    Public Property AccessKey() As Object
        Get
            AccessKey = __AccessKey
        End Get
        Set(ByVal Value As Object)
            __AccessKey = Value
        End Set
    End Property
    Public Property INT_ReceiveTimeOut() As Object
        Get
            INT_ReceiveTimeOut = __INT_ReceiveTimeOut
        End Get
        Set(ByVal Value As Object)
            __INT_ReceiveTimeOut = Value
        End Set
    End Property
    ''' <summary>
    ''' Read after a TCP method to learn why it returned False. The UDP methods never change it, so
    ''' it can still hold the outcome of an earlier TCP call.
    ''' </summary>
    Public ReadOnly Property Result() As Object
        Get
            Result = __Result
        End Get
    End Property
    ''' <summary>
    ''' Leaves every setting at its default, so IPAddress must be set before any call and Port
    ''' before a TCP call.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The access key defaults to empty, which selects the shorter frames without key bytes.
    ''' </summary>
    Public Sub New(ByVal xIPAddress As String, ByVal xTerminalID As Integer, ByVal xPort As Integer, Optional ByVal xAccessKey As String = "")
        __IPAddress = xIPAddress
        __TerminalID = xTerminalID
        __Port = xPort
        __AccessKey = xAccessKey
    End Sub

    ''' <summary>
    ''' Adds the first DataLen bytes modulo 256. Callers pass UBound of the frame, which covers the
    ''' checksum slot itself, but that slot is still zero then and adds nothing. Example, 10-byte
    ''' frame with TerminalID 1: 6 + 2 + 0 + 0 + 0 + 10 + 1 + 32 = 51.
    ''' </summary>
    Private Function CheckSum(ByVal Data() As Byte, ByVal DataLen As Integer) As Integer
        Dim I As Integer
        Dim CS As Integer
        For I = 0 To DataLen - 1
            CS = (CS + Data(I)) Mod 256
        Next I
        CheckSum = CS
    End Function

    ''' <summary>
    ''' Receives one reply into Buffer and returns its byte count. Reply bytes 2 to 5 hold the frame
    ''' length, big-endian, so it reads until that many bytes, or a full Buffer, are in. A connection
    ''' that ends before then raises SocketException, as a receive timeout does.
    ''' </summary>
    Private Function ReceiveReply(ByVal Sock As Socket, ByVal Buffer() As Byte) As Integer
        Dim Count As Integer = 0
        ' Starts at 8 so that byte 7, the status the callers read, is received before the length
        ' bytes are known and even when a frame claims fewer bytes.
        Dim Length As Long = 8
        Do While Count < Math.Min(Length, Buffer.Length)
            ' Asks only for what is still missing up to the current target, so bytes beyond this
            ' frame are not pulled in. With the callers' 513-byte buffers a longer frame is cut at
            ' 513.
            Dim Got As Integer = Sock.Receive(Buffer, Count, CInt(Math.Min(Length, Buffer.Length)) - Count, SocketFlags.None)
            ' Receive returns 0 when the peer has closed the connection, so an early close takes
            ' the same SocketException path as a timeout, which callers map to -5.
            If Got = 0 Then Throw New SocketException(CInt(SocketError.ConnectionReset))
            Count += Got
            ' Recomputed after each read once bytes 2 to 5 are in. Header bytes 0, 0, 0, 100 make
            ' the target 100, while a claimed 3 leaves it at 8.
            If Count >= 6 Then Length = Math.Max(8, FrameLength(Buffer))
        Loop
        Return Count
    End Function

    ''' <summary>
    ''' The frame length that bytes 2 to 5 of a reply hold, big-endian.
    ''' </summary>
    Private Function FrameLength(ByVal Data() As Byte) As Long
        ' Example: bytes 0, 0, 1, 44 give 256 + 44 = 300. The Long multipliers keep the product
        ' from overflowing Integer when byte 2 is 128 or more.
        Return Data(2) * 16777216L + Data(3) * 65536L + Data(4) * 256L + Data(5)
    End Function

    ''' <summary>
    ''' Reads a hex string most significant digit first, weighting each digit by 16 to the power of
    ''' the digits after it. Characters from "A" up count as code minus 55, others as code minus 48.
    ''' Example: "01F4" gives 256 + 15 * 16 + 4 = 500. A lowercase "a" would count as 42; callers
    ''' pass Hex output, which is uppercase.
    ''' </summary>
    Private Function HexToDec(ByVal strHEX As String) As Long
        Dim intIndex As Integer = strHEX.Length
        For I As Integer = 1 To strHEX.Length
            Dim lc As Integer = Asc(Mid(strHEX, I, 1))
            intIndex = strHEX.Length - I
            If lc >= Asc("A"c) Then
                ' 16 ^ intIndex is a Double, so each sum is a Double converted back to Long on
                ' assignment. This is exact for the four-digit strings the callers pass.
                HexToDec = HexToDec + (16 ^ intIndex) * (lc - 55)
            Else
                HexToDec = HexToDec + (16 ^ intIndex) * (lc - 48)
            End If
        Next
    End Function

    ''' <summary>
    ''' Writes Int0 big-endian into Bytes from EndIdx back to StartIdx: each step stores the low
    ''' eight bits and shifts right by eight. Once the value is used up, the leading bytes get
    ''' zeros. Example: 300 into indexes 2 to 5 gives 0, 0, 1, 44. High bits that do not fit in the
    ''' range are dropped.
    ''' </summary>
    Private Sub CalcIntToNByte(ByVal Int0 As UInteger, ByRef Bytes() As Byte, ByRef StartIdx As Integer, ByRef EndIdx As Integer)
        For I As Integer = EndIdx To StartIdx Step -1
            If Int0 = 0 Then
                Bytes(I) = 0
            Else
                ' The high hex digit times 16 plus the low hex digit equals Int0 Mod 256, so CByte
                ' never overflows.
                Bytes(I) = CByte((Int0 \ 16 Mod 16) * 16 + Int0 Mod 16)
                Int0 = CUInt(Int0 \ 256)
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Sends a 20-byte UDP probe to port 5050 and returns True only when a datagram with 5 at byte
    ''' 16 arrives within about three seconds. No reply, another value, a short reply or any
    ''' exception gives False. Port, TerminalID, AccessKey and Result play no part.
    ''' </summary>
    Public Function isAlive() As Boolean
        ' Receive below replaces this array with one exactly as long as the datagram.
        Dim xReceiveBuf(8192) As Byte
        Dim xCommand(19) As Byte
        Dim xCount As Integer ' 대기 중이던 총 시간(단위: 10ms) 을 저장합니다. 

        '-----------------------------------------------------------------------------------------------------------
        '1. 단말기에 데이터를 보내서 연결되어 있는 상태를 확인합니다.
        'Commnad List
        xCommand(0) = Asc("C") 'CHIYU
        xCommand(1) = Asc("H")
        xCommand(2) = Asc("I")
        xCommand(3) = Asc("Y")
        xCommand(4) = Asc("U")
        xCommand(5) = 32       'Space
        xCommand(6) = Asc("T") 'TECH
        xCommand(7) = Asc("E")
        xCommand(8) = Asc("C")
        xCommand(9) = Asc("H")
        xCommand(10) = 32      'Space
        xCommand(11) = Asc("I")  'INC.
        xCommand(12) = Asc("N")
        xCommand(13) = Asc("C")
        xCommand(14) = Asc(".")
        xCommand(15) = 0

        ' A good reply carries 5 at this position. TerminalInfo sends these identical 20 bytes, so
        ' one request serves both calls.
        xCommand(16) = 4 'BYTE(4)
        xCommand(17) = 0
        xCommand(18) = 0
        xCommand(19) = 0
        '-------------------------------------------------------------------------------------------------------    
        Dim xResult As Boolean
        Dim udpSocket As New UdpClient
        Try

            Dim ipepServer As System.Net.IPEndPoint
            ' Uses port 5050, not the Port property. Parse rejects host names, and a parse failure
            ' lands in the Catch and returns False.
            ipepServer = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(__IPAddress), 5050)
            ' Connect on a UdpClient only fixes the default destination and exchanges no packet,
            ' so an unreachable terminal shows up only as a missing reply.
            udpSocket.Connect(ipepServer)

            udpSocket.Send(xCommand, 20)

            '-------------------------------------------------------------------------------------------------------
            '2. xReceiveBuf() 읽어 들이기
            Do While udpSocket.Available = 0
                System.Threading.Thread.Sleep(10) ' 0.01초 대기
                ' Each pass sleeps 10 ms and the loop stops after 301 passes, so the method waits
                ' at least about three seconds before giving up.
                xCount += 1
                If xCount > 300 Then Exit Do
            Loop

            If udpSocket.Available > 0 Then '불러들일 데이터가 있다면

                ' Receive fills ipepServer with the sender's endpoint. A reply shorter than 17
                ' bytes makes the byte 16 check throw, which ends in the Catch.
                xReceiveBuf = udpSocket.Receive(ipepServer)

                If xReceiveBuf(16) = 5 Then ' 성공일 때
                    xResult = True
                    ' Leaving the Try by GoTo still runs Finally, so the socket is closed before
                    ' Exit_Function returns.
                    GoTo Exit_Function
                Else
                    xResult = False
                    GoTo Exit_Function
                End If
            Else '주어진 시간동안 데이타 없는 경우                
                xResult = False
            End If 'If udpSocket.Available > 0 Then    
            '----------------------------------------------------------------------
        Catch ex As Exception
            xResult = False
        Finally
            udpSocket.Close()
        End Try
Exit_Function:
        Return xResult

    End Function

    ''' <summary>
    ''' Sends the same request as isAlive to port 5050 and decodes the reply into a ten-slot string
    ''' array. nReceTimeOut counts 1 ms sleeps. With no reply in time the function returns Nothing.
    ''' For a reply shorter than 108 bytes, the IndexOutOfRangeException is caught and the array
    ''' comes back holding only the slots decoded before it.
    ''' </summary>
    Public Function TerminalInfo(Optional ByVal nReceTimeOut As Integer = 100) As Array
        Dim xCommand(19) As Byte
        Dim xReceiveBuf(8192) As Byte
        Dim UDPServer As New UdpClient
        Dim RetByteIndex As Integer
        Dim nPollCount As Integer
        Dim MsgFromServer As String
        Dim xlblVersion As String
        Dim xlblModifiedDate As String
        Dim xlblRegisterDate As String
        Dim xlblIPAddress As String
        Dim xlblMACAddress As String
        ' Slots 0 to 9 come from reply offsets 20-35, 36-51, 52-83, 84-87, 88-91, 92-95, 96-101,
        ' 102-105, 106 and 107.
        Dim SendArray(9) As String
        Dim xName, xRegChar As String
        Dim chCode As String
        Dim chNumber As String

        'Command List
        xCommand(0) = Asc("C") 'CHIYU
        xCommand(1) = Asc("H")
        xCommand(2) = Asc("I")
        xCommand(3) = Asc("Y")
        xCommand(4) = Asc("U")
        xCommand(5) = 32       'Space
        xCommand(6) = Asc("T") 'TECH
        xCommand(7) = Asc("E")
        xCommand(8) = Asc("C")
        xCommand(9) = Asc("H")
        xCommand(10) = 32      'Space
        xCommand(11) = Asc("I")  'INC.
        xCommand(12) = Asc("N")
        xCommand(13) = Asc("C")
        xCommand(14) = Asc(".")
        xCommand(15) = 0

        xCommand(16) = 4 'BYTE(4)
        xCommand(17) = 0
        xCommand(18) = 0
        xCommand(19) = 0
        '----------------------------------------------------------------------

        Try

            Dim ipepServer As System.Net.IPEndPoint
            ipepServer = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(__IPAddress), 5050)

            UDPServer.Connect(ipepServer)

            '----------------------------------------------------------------------

            UDPServer.Send(xCommand, 20)

            '----------------------------------------------------------------------
            Do While UDPServer.Available = 0
                ' Sleep(1) can last longer than a millisecond, so the real wait can exceed
                ' nReceTimeOut milliseconds.
                System.Threading.Thread.Sleep(1) ' 0.001 delay
                nPollCount = nPollCount + 1
                If nPollCount > nReceTimeOut Then Exit Do
            Loop

            ' Only this branch returns. When nothing arrived the Try falls through with no Return,
            ' and the function yields Nothing rather than the empty array.
            If UDPServer.Available > 0 Then
                xReceiveBuf = UDPServer.Receive(ipepServer)

                For RetByteIndex = 20 To 35
                    ' A byte above 127 starts a two-byte code. Its hex digits and the next byte's
                    ' are joined, read back as one number and passed to Chr, and the index is
                    ' advanced so the second byte is not read again. Example: 176 and 161 give
                    ' "B0A1", that is 45217.
                    If xReceiveBuf(RetByteIndex) > 127 Then
                        chNumber = chNumber & Hex(xReceiveBuf(RetByteIndex))
                        chNumber = chNumber & Hex(xReceiveBuf(RetByteIndex + 1))
                        MsgFromServer = MsgFromServer & Chr(Convert.ToInt32(chNumber, 16))
                        chNumber = ""
                        RetByteIndex = RetByteIndex + 1
                    Else
                        ' Zero bytes are dropped wherever they occur, so the zero padding of a
                        ' short field leaves no characters behind.
                        MsgFromServer = MsgFromServer & IIf(xReceiveBuf(RetByteIndex) = 0, "", Chr(xReceiveBuf(RetByteIndex)))
                    End If

                    If RetByteIndex = 35 Then

                        SendArray(0) = MsgFromServer

                    End If
                Next

                For RetByteIndex = 36 To 51
                    If xReceiveBuf(RetByteIndex) > 127 Then
                        chCode = chCode & Hex(xReceiveBuf(RetByteIndex))
                        chCode = chCode & Hex(xReceiveBuf(RetByteIndex + 1))
                        xRegChar = xRegChar & Chr(Convert.ToInt32(chCode, 16))
                        chCode = ""
                        RetByteIndex = RetByteIndex + 1
                    Else
                        xRegChar = xRegChar & IIf(xReceiveBuf(RetByteIndex) = 0, "", Chr(xReceiveBuf(RetByteIndex)))
                    End If

                    If RetByteIndex = 51 Then
                        SendArray(1) = xRegChar
                    End If
                Next


                For RetByteIndex = 52 To 83
                    ' This 32-byte field takes each nonzero byte as one character; no two-byte
                    ' decoding is done here.
                    xName = xName & IIf(xReceiveBuf(RetByteIndex) = 0, "", Chr(xReceiveBuf(RetByteIndex)))
                    If RetByteIndex = 83 Then

                        SendArray(2) = xName

                    End If
                Next

                For RetByteIndex = 84 To 87
                    xlblVersion = xlblVersion & xReceiveBuf(RetByteIndex).ToString.Trim & "."

                    If RetByteIndex = 87 Then
                        xlblVersion = xlblVersion.Substring(0, xlblVersion.Length - 1)
                        SendArray(3) = xlblVersion
                    End If

                Next

                For RetByteIndex = 88 To 91
                    xlblModifiedDate = xlblModifiedDate & xReceiveBuf(RetByteIndex).ToString.Trim & "."

                    If RetByteIndex = 91 Then
                        xlblModifiedDate = xlblModifiedDate.Substring(0, xlblModifiedDate.Length - 1)
                        SendArray(4) = xlblModifiedDate
                    End If
                Next

                For RetByteIndex = 92 To 95
                    xlblRegisterDate = xlblRegisterDate & xReceiveBuf(RetByteIndex).ToString.Trim & "."

                    If RetByteIndex = 95 Then
                        xlblRegisterDate = xlblRegisterDate.Substring(0, xlblRegisterDate.Length - 1)
                        SendArray(5) = xlblRegisterDate
                    End If

                Next

                For RetByteIndex = 96 To 101
                    ' Each byte becomes two uppercase hex digits and a space, so six bytes give 18
                    ' characters such as "00 1A 2B 3C 4D 5E ", with the trailing space kept.
                    xlblMACAddress = xlblMACAddress & Hex(xReceiveBuf(RetByteIndex)).PadLeft(2, "0"c) & " "

                    If RetByteIndex = 101 Then
                        SendArray(6) = xlblMACAddress

                    End If

                Next

                For RetByteIndex = 102 To 105
                    xlblIPAddress = xlblIPAddress & xReceiveBuf(RetByteIndex).ToString.Trim & "."

                    If RetByteIndex = 105 Then
                        xlblIPAddress = xlblIPAddress.Substring(0, xlblIPAddress.Length - 1)
                        SendArray(7) = xlblIPAddress
                    End If

                Next

                ' Str puts a leading space before a non-negative number, hence the Trim. Both last
                ' slots hold one byte as decimal text.
                SendArray(8) = Str(xReceiveBuf(106)).Trim
                SendArray(9) = xReceiveBuf(107).ToString.Trim

                Return SendArray

            End If

        Catch ex As Exception
            Return SendArray
        Finally
            UDPServer.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends a status frame with command character " " to IPAddress and Port over TCP, waits for
    ''' one reply and returns True when reply byte 7 is 0. Result ends as that byte, -5 on a
    ''' connect, send or receive failure, or -9 for a bad access key. Other exceptions, such as a
    ''' non-hex key group or a TerminalID above 255, are not caught and reach the caller.
    ''' </summary>
    Public Function __isAlive() As Boolean
        Dim xSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, _
                                                     Net.Sockets.SocketType.Stream, _
                                                     Net.Sockets.ProtocolType.Tcp)
        Dim SendByte() As Byte
        Dim xReceiveBuf(512) As Byte   'Receive buffer

        Try


            xSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            xSocket.ReceiveBufferSize = 512
            ' The connection opens before the access key is checked, so an unreachable terminal
            ' reports -5 even when the key is also malformed.
            xSocket.Connect(IPAddress, Port)


            If __AccessKey = "" Then
                ' Layout: 6, 2, four-byte big-endian total length, TerminalID, command character,
                ' checksum, 3. The length written is the frame's own size, 10.
                ReDim SendByte(9)       'Total Data
                SendByte(0) = 6         'STX
                SendByte(1) = 2         'Protocol
                CalcIntToNByte(10, SendByte, 2, 5)

                SendByte(6) = TerminalID
                SendByte(7) = Asc(" ")
                SendByte(8) = CheckSum(SendByte, UBound(SendByte))   'CheckSum
                SendByte(9) = 3                             'ETX
                xSocket.Send(SendByte)

                ' Only byte 7 of the reply is used; the returned count is not needed.
                ReceiveReply(xSocket, xReceiveBuf)

                xSocket.Close()
            Else
                ' A bad key sends nothing. The already opened socket is still closed by Finally.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                ' The keyed frame inserts six key bytes after the command character, making 16
                ' bytes, and the length field says 16.
                ReDim SendByte(15)
                SendByte(0) = 6
                SendByte(1) = 2
                CalcIntToNByte(16, SendByte, 2, 5)
                SendByte(6) = TerminalID
                SendByte(7) = Asc(" ")
                ' Each two-character group is parsed as base 16. A non-hex group raises
                ' FormatException, which the SocketException handler does not catch.
                SendByte(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendByte(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendByte(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendByte(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendByte(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendByte(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                'STX + BYTE(4) + KEY BYTE(6) + DATA BYTE(n) + CheckSum + ETX = n + 13
                SendByte(14) = CheckSum(SendByte, UBound(SendByte))   'CheckSum    
                SendByte(15) = 3                             'ETX
                xSocket.Send(SendByte)

                ReceiveReply(xSocket, xReceiveBuf)

                xSocket.Close()

            End If
            ' ReceiveReply has read at least eight bytes by now, so byte 7 comes from the reply.
            ' It is kept in Result whether or not it is 0.
            __Result = xReceiveBuf(7)
            If xReceiveBuf(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException

            __Result = -5
            Return False
        Finally
            ' Runs on every exit, including the early key-check Return. A Close after the earlier
            ' Close has no further effect.
            xSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends the "!" command carrying six bytes from KeyValue, a KeyType byte and a StartBlock
    ''' byte, framed as in __isAlive. It returns True when reply byte 7 is 0, recording that byte in
    ''' Result. KeyValue must hold at least six bytes, and KeyType and StartBlock must fit in a
    ''' byte; otherwise an exception this method does not catch is raised while the frame is built.
    ''' </summary>
    Public Function SetMifareKey(ByVal InspectionCode As String, _
                                ByVal KeyType As Integer, _
                                ByVal KeyValue() As Byte, _
                                ByVal StartBlock As Integer) As Boolean

        Dim xReceiveBuf(512) As Byte   'Receive buffer
        Dim xSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, _
                                                     Net.Sockets.SocketType.Stream, _
                                                     Net.Sockets.ProtocolType.Tcp)
        Dim SendByte() As Byte


        ' Any other InspectionCode gets a message box and False before a connection is made, and
        ' Result is left unchanged.
        If InspectionCode <> "ZenmeDex" Then
            MsgBox("You can't use this function")
            Return False
        End If

        Try

            xSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            xSocket.ReceiveBufferSize = 512
            xSocket.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' 18 bytes: six header bytes, TerminalID, "!", six key bytes, KeyType, StartBlock,
                ' checksum and ETX.
                ReDim SendByte(17)       'Total Data
                SendByte(0) = 6         'STX
                SendByte(1) = 2         'Protocol
                CalcIntToNByte(18, SendByte, 2, 5)
                SendByte(6) = TerminalID
                SendByte(7) = Asc("!")

                SendByte(8) = KeyValue(0)       ' "FF"
                SendByte(9) = KeyValue(1)       '"FF"
                SendByte(10) = KeyValue(2)      '"FF"
                SendByte(11) = KeyValue(3)      '"FF"
                SendByte(12) = KeyValue(4)      '"FF"
                SendByte(13) = KeyValue(5)      '"FF"

                ' Integers stored into bytes, so a value outside 0 to 255 raises
                ' OverflowException.
                SendByte(14) = KeyType
                SendByte(15) = StartBlock

                'STX + BYTE(4) + KEY BYTE(6) + DATA BYTE(n) + CheckSum + ETX = n + 13

                SendByte(16) = CheckSum(SendByte, UBound(SendByte))   'CheckSum    
                SendByte(17) = 3                             'ETX

                xSocket.Send(SendByte)

                ReceiveReply(xSocket, xReceiveBuf)

                xSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                ' With an access key, the key bytes sit at 8 to 13 and the KeyValue bytes move to
                ' 14 to 19, giving 24 bytes.
                ReDim SendByte(23)
                SendByte(0) = 6
                SendByte(1) = 2
                CalcIntToNByte(24, SendByte, 2, 5)
                SendByte(6) = TerminalID
                SendByte(7) = Asc("!")
                SendByte(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendByte(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendByte(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendByte(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendByte(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendByte(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                SendByte(14) = KeyValue(0)       ' "FF"
                SendByte(15) = KeyValue(1)       '"FF"
                SendByte(16) = KeyValue(2)      '"FF"
                SendByte(17) = KeyValue(3)      '"FF"
                SendByte(18) = KeyValue(4)      '"FF"
                SendByte(19) = KeyValue(5)      '"FF"

                SendByte(20) = KeyType
                SendByte(21) = StartBlock

                'STX + BYTE(4) + KEY BYTE(6) + DATA BYTE(n) + CheckSum + ETX = n + 13
                SendByte(22) = CheckSum(SendByte, UBound(SendByte))  'CheckSum   
                SendByte(23) = 3                             'ETX

                xSocket.Send(SendByte)

                ReceiveReply(xSocket, xReceiveBuf)

                xSocket.Close()
            End If
            ' Same status handling as __isAlive: byte 7 goes to Result and 0 means success.
            __Result = xReceiveBuf(7)
            If xReceiveBuf(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException

            __Result = -5
            Return False
        Finally
            xSocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the same status frame as __isAlive and, when reply byte 7 is 0, decodes fixed reply
    ''' offsets into a twelve-slot string array. A nonzero status returns the array with every slot
    ''' Nothing, as does a socket failure, which also sets Result to -5. A malformed access key
    ''' instead returns a one-element Integer array holding the input error code, so a caller
    ''' reading strings has to check the element type first.
    ''' </summary>
    Public Function TerminalInfo_TCP() As Array
        Dim xSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, _
                                                     Net.Sockets.SocketType.Stream, _
                                                     Net.Sockets.ProtocolType.Tcp)

        Dim xReceiveBuf(512) As Byte   'Receive buffer
        Dim SendByte() As Byte
        Dim RetParam() As Integer
        Dim RetByteIndex As Integer
        Dim chNumber As String
        Dim xlblVersion As String
        Dim xlblModifiedDate As String
        Dim xlblRegisterDate As String
        Dim xlblIPAddress As String
        Dim xlblMACAddress As String
        Dim xlblTypeName As String
        Dim xlblManDate As String
        Dim xlblFirmVersion As String
        ' Slots 0 to 11 come from offsets 9-24, 25-40, 41-72, 73-76, 77-80, 81-84, 89-94, 85-88,
        ' 6, 99, 95-96 and 97-98. Slots 6 and 7 use the same hex and dotted formats as in
        ' TerminalInfo.
        Dim SendArray(11) As String

        Try

            xSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            xSocket.ReceiveBufferSize = 512
            xSocket.Connect(IPAddress, Port)


            If __AccessKey = "" Then
                ReDim SendByte(9)       'Total Data
                SendByte(0) = 6         'STX
                SendByte(1) = 2         'Protocol
                CalcIntToNByte(10, SendByte, 2, 5)
                SendByte(6) = TerminalID
                SendByte(7) = Asc(" ")
                SendByte(8) = CheckSum(SendByte, UBound(SendByte))   'CheckSum
                SendByte(9) = 3                             'ETX
                xSocket.Send(SendByte)

                ReceiveReply(xSocket, xReceiveBuf)

                xSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    ReDim RetParam(0)
                    RetParam(0) = _ReturnCode._ERR_INPUT_ERROR
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return RetParam
                End If
                ReDim SendByte(15)
                SendByte(0) = 6
                SendByte(1) = 2
                CalcIntToNByte(16, SendByte, 2, 5)
                SendByte(6) = TerminalID
                SendByte(7) = Asc(" ")
                SendByte(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendByte(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendByte(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendByte(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendByte(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendByte(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                'STX + BYTE(4) + KEY BYTE(6) + DATA BYTE(n) + CheckSum + ETX = n + 13
                SendByte(14) = CheckSum(SendByte, UBound(SendByte))   'CheckSum    
                SendByte(15) = 3                             'ETX
                xSocket.Send(SendByte)

                ReceiveReply(xSocket, xReceiveBuf)

                xSocket.Close()
            End If
            __Result = xReceiveBuf(7)
            If xReceiveBuf(7) = 0 Then

                ' Bytes 9 to 24 and 25 to 40 decode like the UDP text fields, double-byte codes
                ' included, into slots 0 and 1. Bytes past the reply's frame length read as
                ' zero.
                For RetByteIndex = 9 To 24
                    If xReceiveBuf(RetByteIndex) > 127 Then
                        chNumber = chNumber & Hex(xReceiveBuf(RetByteIndex))
                        chNumber = chNumber & Hex(xReceiveBuf(RetByteIndex + 1))
                        xlblTypeName = xlblTypeName & Chr(Convert.ToInt32(chNumber, 16))
                        chNumber = ""
                        RetByteIndex = RetByteIndex + 1
                    Else
                        xlblTypeName = xlblTypeName & IIf(xReceiveBuf(RetByteIndex) = 0, "", Chr(xReceiveBuf(RetByteIndex)))
                    End If
                    If RetByteIndex = 24 Then
                        SendArray(0) = xlblTypeName
                    End If
                Next

                For RetByteIndex = 25 To 40
                    If xReceiveBuf(RetByteIndex) > 127 Then
                        chNumber = chNumber & Hex(xReceiveBuf(RetByteIndex))
                        chNumber = chNumber & Hex(xReceiveBuf(RetByteIndex + 1))
                        xlblModifiedDate = xlblModifiedDate & Chr(Convert.ToInt32(chNumber, 16))
                        chNumber = ""
                        RetByteIndex = RetByteIndex + 1
                    Else
                        xlblModifiedDate = xlblModifiedDate & IIf(xReceiveBuf(RetByteIndex) = 0, "", Chr(xReceiveBuf(RetByteIndex)))
                    End If

                    If RetByteIndex = 40 Then
                        SendArray(1) = xlblModifiedDate
                    End If
                Next

                For RetByteIndex = 41 To 72
                    ' The 32-byte field at 41 to 72 is read one byte per character, with zeros
                    ' dropped.
                    xlblManDate = xlblManDate & IIf(xReceiveBuf(RetByteIndex) = 0, "", Chr(xReceiveBuf(RetByteIndex)))
                    If RetByteIndex = 72 Then
                        SendArray(2) = xlblManDate
                    End If
                Next

                For RetByteIndex = 73 To 76
                    xlblVersion = xlblVersion & xReceiveBuf(RetByteIndex).ToString.Trim & "."
                    If RetByteIndex = 76 Then
                        xlblVersion = xlblVersion.Substring(0, xlblVersion.Length - 1)
                        SendArray(3) = xlblVersion
                    End If

                Next

                For RetByteIndex = 77 To 80
                    xlblRegisterDate = xlblRegisterDate & xReceiveBuf(RetByteIndex).ToString.Trim & "."
                    If RetByteIndex = 80 Then
                        xlblRegisterDate = xlblRegisterDate.Substring(0, xlblRegisterDate.Length - 1)
                        SendArray(4) = xlblRegisterDate
                    End If

                Next

                For RetByteIndex = 81 To 84
                    xlblFirmVersion = xlblFirmVersion & xReceiveBuf(RetByteIndex).ToString.Trim & "."
                    If RetByteIndex = 84 Then
                        xlblFirmVersion = xlblFirmVersion.Substring(0, xlblFirmVersion.Length - 1)
                        SendArray(5) = xlblFirmVersion
                    End If

                Next

                For RetByteIndex = 85 To 88
                    xlblIPAddress = xlblIPAddress & xReceiveBuf(RetByteIndex).ToString.Trim & "."
                    If RetByteIndex = 88 Then
                        xlblIPAddress = xlblIPAddress.Substring(0, xlblIPAddress.Length - 1)
                        SendArray(7) = xlblIPAddress
                    End If
                Next
                For RetByteIndex = 89 To 94
                    xlblMACAddress = xlblMACAddress & Hex(xReceiveBuf(RetByteIndex)).PadLeft(2, "0"c) & " "
                    If RetByteIndex = 94 Then
                        SendArray(6) = xlblMACAddress
                    End If
                Next

                ' Two bytes are joined as four zero-padded hex digits and converted back, giving
                ' the big-endian value of byte 95 times 256 plus byte 96. Example: 1 and 244 make
                ' "01F4", that is 500.
                SendArray(10) = HexToDec(Hex(xReceiveBuf(95)).Trim.PadLeft(2, "0"c) & Hex(xReceiveBuf(96)).Trim.PadLeft(2, "0"c)).ToString
                SendArray(11) = HexToDec(Hex(xReceiveBuf(97)).Trim.PadLeft(2, "0"c) & Hex(xReceiveBuf(98)).Trim.PadLeft(2, "0"c)).ToString
                SendArray(9) = xReceiveBuf(99).ToString.Trim
                ' Slot 8 takes reply byte 6, the position that carries TerminalID in the request.
                SendArray(8) = xReceiveBuf(6).ToString

                Return SendArray
            End If

            ' Reached when the status byte is nonzero: all slots are still Nothing and Result
            ' holds the status.
            Return SendArray
        Catch ex As SocketException
            ' Only socket errors are caught. FormatException from key parsing and
            ' OverflowException from frame building reach the caller instead.
            __Result = -5
            Return SendArray
        Finally
            xSocket.Close()
        End Try

    End Function
End Class
