' Sends one fixed-layout byte frame per call over a new TCP connection to the terminal at
' IPAddress and Port, to clear or read time zones, add or delete time sets, and write or read one
' door's settings. Each method builds its frame the same way: bytes 0 and 1 fixed, bytes 2 to 5
' filled by CalcIntToNByte from the frame's total length, byte 6 TerminalID, byte 7 a per-method
' code, then six key bytes when an access key is set, then the payload, a checksum and a closing
' 3. The reply is read by ReceiveReply into a 513-byte buffer, and reply byte 7 is copied into
' __Result. A return value of 0 there counts as success everywhere except GetDoorSetting. __Result
' is shared state that the caller reads after each call: -9 means an argument or the key was
' rejected before sending, and -5 means a SocketException.
Option Explicit On
Imports System.IO
Imports System.Math
Imports System.Net
Imports System.Net.Sockets
Imports System.Globalization.CultureInfo

Partial Public Class oTerminal
#Region "New Method on following YY-MM-DD Version 16.10.06"

    ''' <summary>
    ''' Sends a frame with no payload. Returns True only when reply byte 7 is 0, and leaves that
    ''' byte in __Result so a caller can see the terminal's code when the result is False.
    ''' </summary>
    Public Function DeleteAllTimeZone() As Boolean
        ' Bounds 0 to 512 give 513 bytes, so every reply offset read in these methods (at most 48)
        ' lies inside the buffer.
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte

        Try
            ' The timeout is set before Connect, so a terminal that never answers makes the
            ' receive fail with a SocketException, which ends in -5, instead of blocking.
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)

            ' With no key the frame is 10 bytes. With a key it is 16 bytes: six key bytes go in at
            ' 8 to 13, and the checksum and end byte move down by six.
            If (__AccessKey = "") Then
                ReDim SendBuffer(9)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                ' The length passed here equals the array size (UBound 9 plus 1). If the frame
                ' layout changes, this value must change together with the ReDim.
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                SendBuffer(7) = 199
                ' CheckSum runs only after every byte before its slot has been written, and it
                ' gets UBound as its second argument. Any byte added to the frame must be set
                ' before this call.
                SendBuffer(8) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(9) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                ' The key must be exactly 17 characters after trimming: six two-digit hex pairs
                ' with one character between each pair. For example, "0A-1B-2C-3D-4E-5F" puts 0x0A
                ' in byte 8 and 0x5F in byte 13. Exit Function still runs the Finally block, so
                ' the connected socket is closed.
                If (__AccessKey.Trim().Length <> 17) Then
                    DeleteAllTimeZone = False
                    __Result = -9
                    Exit Function
                End If
                ReDim SendBuffer_Extra(15)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(16, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 199
                ' Reads the pairs at character positions 1, 4, 7, 10, 13 and the last two. Text
                ' that is not hex makes Convert.ToInt32 throw a FormatException, which the
                ' SocketException handler does not catch.
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer_Extra(14) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(15) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            ' The status is taken from reply byte 7 in both branches, because the key bytes are
            ' only in the request frame.
            __Result = ReceivedBuffer(7)
            If (ReceivedBuffer(7) = 0) Then
                DeleteAllTimeZone = True
            Else
                DeleteAllTimeZone = False
            End If

        Catch ex As System.Net.Sockets.SocketException
            ' Any SocketException leads here, including a refused connection and a receive
            ' timeout.
            __Result = -5
            DeleteAllTimeZone = False
        Finally
            ' Closes the socket on every exit path, including the -9 return and exceptions. On a
            ' normal run the socket was already closed in its branch.
            TCPSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns 9 bytes with &amp;HFF first when the key is rejected, a socket error occurs or the
    ''' status is not 0, otherwise 40 bytes copied from reply offsets 9 to 48, so callers can tell
    ''' the cases apart by length.
    ''' </summary>
    Public Function GetOneTimeZone(ByVal nIndex As Integer) As Object
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim ReturnBuffer() As Byte
        ' The 9-byte marker with &HFF first is what every path that does not reach the copy below
        ' returns.
        ReDim ReturnBuffer(8)
        ReturnBuffer(0) = &HFF

        Dim i As Integer
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte

        Try
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)

            If (__AccessKey = "") Then
                ReDim SendBuffer(10)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                SendBuffer(7) = 215
                ' CByte throws an OverflowException for an index outside 0 to 255. That exception
                ' is not a SocketException, so it leaves this method uncaught.
                SendBuffer(8) = CByte(nIndex)
                SendBuffer(9) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(10) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then
                    GetOneTimeZone = ReturnBuffer
                    __Result = -9
                    Exit Function
                End If
                ReDim SendBuffer_Extra(16)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(17, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 215
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                ' In the keyed frame the index follows the key, at byte 14. The frame is 17 bytes
                ' against 11 without a key.
                SendBuffer_Extra(14) = CByte(nIndex)
                SendBuffer_Extra(15) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(16) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            __Result = ReceivedBuffer(7)
            If (ReceivedBuffer(7) = 0) Then
                ' ReDim without Preserve replaces the 9-byte marker with 40 zeroed bytes, so the
                ' &HFF does not carry into a successful result.
                If (ReturnBuffer.Length < 40) Then ReDim ReturnBuffer(39)
                For i = 0 To 39
                    ' The last pass, i = 39, reads reply offset 48.
                    ReturnBuffer(i) = ReceivedBuffer(9 + i)
                Next
                GetOneTimeZone = ReturnBuffer
            Else
                GetOneTimeZone = ReturnBuffer
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            GetOneTimeZone = ReturnBuffer
        Finally
            TCPSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' TimeSet is a flat array of nCount entries of 5 bytes each, sent in order after a count byte.
    ''' The frame grows by 5 bytes per entry.
    ''' </summary>
    Public Function AddTimeSet(ByVal nCount As Integer, ByVal TimeSet As Byte()) As Boolean
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Dim i As Integer
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte

        ' These checks run before the Try block, where the Finally close does not yet apply, so
        ' the socket is closed explicitly before each exit.
        If (nCount < 1) Then
            AddTimeSet = False
            __Result = -9
            TCPSocket.Close()
            Exit Function
        End If

        ' For example, nCount = 3 needs exactly 15 bytes; any other length returns False with -9
        ' and sends nothing.
        If TimeSet.Length <> nCount * 5 Then
            AddTimeSet = False
            __Result = -9
            TCPSocket.Close()
            Exit Function
        End If


        Try
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)

            If (__AccessKey = "") Then
                ' The frame is 11 + 5n bytes. For nCount = 2 that is 21 bytes: the count at 8,
                ' entries at 9 to 18, the checksum at 19 and the 3 at 20.
                ReDim SendBuffer(10 + nCount * 5)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(11 + nCount * 5, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                SendBuffer(7) = 166
                ' CByte limits the count to 255. Larger values throw an OverflowException here,
                ' after the connection is open.
                SendBuffer(8) = CByte(nCount)
                ' Copies TimeSet(0) to TimeSet(5n - 1) into offsets 9 to 5n + 8, so each entry
                ' keeps its position in the caller's array.
                For i = 9 To nCount * 5 + 8
                    SendBuffer(i) = TimeSet(i - 9)
                Next
                SendBuffer(9 + nCount * 5) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(10 + nCount * 5) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then
                    AddTimeSet = False
                    __Result = -9
                    Exit Function
                End If
                ' The keyed frame is 17 + 5n bytes. For nCount = 2 that is 27 bytes: the key at 8
                ' to 13, the count at 14, entries at 15 to 24, the checksum at 25 and the 3 at 26.
                ReDim SendBuffer_Extra(16 + nCount * 5)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(17 + nCount * 5, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 166
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer_Extra(14) = CByte(nCount)
                For i = 15 To nCount * 5 + 14
                    SendBuffer_Extra(i) = TimeSet(i - 15)
                Next
                SendBuffer_Extra(15 + nCount * 5) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(16 + nCount * 5) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            ' Only the status byte is checked; the reply carries nothing else that this method
            ' uses.
            __Result = ReceivedBuffer(7)
            If (ReceivedBuffer(7) = 0) Then
                AddTimeSet = True
            Else
                AddTimeSet = False
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            AddTimeSet = False
        Finally
            TCPSocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' Has the same shape as the delete-all methods, plus one index byte: at offset 8 without a key
    ''' and at 14 with one.
    ''' </summary>
    Public Function DeleteOneTimeSet(ByVal nIndex As Integer) As Boolean
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte
        Try
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)

            If (__AccessKey = "") Then
                ReDim SendBuffer(10)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(11, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                SendBuffer(7) = 182
                ' nIndex is narrowed to Byte implicitly, without CByte. A value outside 0 to 255
                ' still throws an OverflowException at run time.
                SendBuffer(8) = nIndex
                SendBuffer(9) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(10) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then
                    DeleteOneTimeSet = False
                    __Result = -9
                    Exit Function
                End If
                ReDim SendBuffer_Extra(16)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(17, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 182
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer_Extra(14) = nIndex
                SendBuffer_Extra(15) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(16) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            __Result = ReceivedBuffer(7)
            If (ReceivedBuffer(7) = 0) Then
                DeleteOneTimeSet = True
            Else
                DeleteOneTimeSet = False
            End If
        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            DeleteOneTimeSet = False
        Finally
            TCPSocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the same 10-byte or 16-byte frames as DeleteAllTimeZone and differs only in the code
    ''' at byte 7.
    ''' </summary>
    Public Function DeleteAllTimeSet() As Boolean
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte
        Try
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)

            If (__AccessKey = "") Then
                ReDim SendBuffer(9)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(10, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                SendBuffer(7) = 198
                SendBuffer(8) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(9) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then
                    DeleteAllTimeSet = False
                    __Result = -9
                    Exit Function
                End If
                ReDim SendBuffer_Extra(15)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(16, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 198
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer_Extra(14) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(15) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            __Result = ReceivedBuffer(7)
            If (ReceivedBuffer(7) = 0) Then
                DeleteAllTimeSet = True
            Else
                DeleteAllTimeSet = False
            End If
        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            DeleteAllTimeSet = False
        Finally
            TCPSocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes one door's configuration: a zero byte, the door number, 20 Position bytes and fifteen
    ''' single-byte options in a fixed order. The defaults are 10 for both times, 1 for
    ''' RecordTransaction and 0 for the rest.
    ''' </summary>
    Public Function DoorSetting(ByVal nDoor As Integer, ByVal Position() As Byte, Optional ByVal DoorOpenDelayTime As Integer = 10, Optional ByVal LockReleaseTime As Integer = 10, Optional ByVal CardPinTimeZone As Integer = 0, Optional ByVal LockReleaseTimeZone As Integer = 0, Optional ByVal ExitButtonTimeZone As Integer = 0, Optional ByVal FPPinTimeZone As Integer = 0, Optional ByVal AntiPassBackLevelIn As Integer = 0, Optional ByVal AntiPassBackLevelOut As Integer = 0, Optional ByVal RelayTrigger As Integer = 0, Optional ByVal DoorType As Integer = 0, Optional ByVal ReaderTypeIn As Integer = 0, Optional ByVal ReaderTypeOut As Integer = 0, Optional ByVal DoubleBadgeTimeZone As Integer = 0, Optional ByVal DoubleBadgeApplied As Integer = 0, Optional ByVal RecordTransaction As Integer = 1) As Boolean
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' Doors 1 to 9 are accepted. The check sits before the Try block, so the socket is closed
        ' by hand.
        If nDoor < 1 Or nDoor > 9 Then
            DoorSetting = False
            __Result = -9
            TCPSocket.Close()
            Exit Function
        End If

        Dim i As Integer
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte
        Try
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ReDim SendBuffer(47)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(48, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                SendBuffer(7) = 169
                ' Byte 8 is always 0 in front of the door number, and byte 45 is always 0 after
                ' the options.
                SendBuffer(8) = 0
                SendBuffer(9) = CByte(nDoor)
                ' A shorter Position array is padded with zeros to 20 bytes, and only the first 20
                ' bytes of a longer one are sent. Because Position is ByVal, ReDim Preserve gives
                ' only the local variable a new array; the caller's array keeps its length.
                If Position.Length < 20 Then ReDim Preserve Position(19)
                For i = 0 To 19
                    SendBuffer(10 + i) = Position(i)
                Next
                ' Each option goes through CByte, so any value outside 0 to 255 throws an
                ' OverflowException, which is not caught here.
                SendBuffer(30) = CByte(DoorOpenDelayTime)
                SendBuffer(31) = CByte(LockReleaseTime)
                SendBuffer(32) = CByte(CardPinTimeZone)
                SendBuffer(33) = CByte(LockReleaseTimeZone)
                SendBuffer(34) = CByte(ExitButtonTimeZone)
                SendBuffer(35) = CByte(FPPinTimeZone)
                SendBuffer(36) = CByte(AntiPassBackLevelIn)
                SendBuffer(37) = CByte(AntiPassBackLevelOut)
                SendBuffer(38) = CByte(RelayTrigger)
                SendBuffer(39) = CByte(DoorType)
                SendBuffer(40) = CByte(ReaderTypeIn)
                SendBuffer(41) = CByte(ReaderTypeOut)
                SendBuffer(42) = CByte(DoubleBadgeTimeZone)
                SendBuffer(43) = CByte(DoubleBadgeApplied)
                SendBuffer(44) = CByte(RecordTransaction)
                SendBuffer(45) = 0
                ' The 48-byte frame is laid out as: header and door number at 0 to 9, positions at
                ' 10 to 29, options at 30 to 44, zero at 45, checksum at 46 and the 3 at 47.
                SendBuffer(46) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(47) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                If __AccessKey.Trim().Length <> 17 Then
                    DoorSetting = False
                    __Result = -9
                    Exit Function
                End If
                ' The keyed frame is 54 bytes. Everything from the zero byte on moves down by six,
                ' so positions sit at 16 to 35 and options at 36 to 50.
                ReDim SendBuffer_Extra(53)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(54, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 169
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer_Extra(14) = 0
                SendBuffer_Extra(15) = CByte(nDoor)
                If Position.Length < 20 Then ReDim Preserve Position(19)
                For i = 0 To 19
                    SendBuffer_Extra(16 + i) = Position(i)
                Next
                SendBuffer_Extra(36) = CByte(DoorOpenDelayTime)
                SendBuffer_Extra(37) = CByte(LockReleaseTime)
                SendBuffer_Extra(38) = CByte(CardPinTimeZone)
                SendBuffer_Extra(39) = CByte(LockReleaseTimeZone)
                SendBuffer_Extra(40) = CByte(ExitButtonTimeZone)
                SendBuffer_Extra(41) = CByte(FPPinTimeZone)
                SendBuffer_Extra(42) = CByte(AntiPassBackLevelIn)
                SendBuffer_Extra(43) = CByte(AntiPassBackLevelOut)
                SendBuffer_Extra(44) = CByte(RelayTrigger)
                SendBuffer_Extra(45) = CByte(DoorType)
                SendBuffer_Extra(46) = CByte(ReaderTypeIn)
                SendBuffer_Extra(47) = CByte(ReaderTypeOut)
                SendBuffer_Extra(48) = CByte(DoubleBadgeTimeZone)
                SendBuffer_Extra(49) = CByte(DoubleBadgeApplied)
                SendBuffer_Extra(50) = CByte(RecordTransaction)
                SendBuffer_Extra(51) = 0
                SendBuffer_Extra(52) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(53) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            ' The reply status alone decides the result; no configuration data is read back here.
            __Result = ReceivedBuffer(7)
            If (ReceivedBuffer(7) = 0) Then
                DoorSetting = True
            Else
                DoorSetting = False
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            DoorSetting = False
        Finally
            TCPSocket.Close()
        End Try
    End Function
    ''' <summary>
    ''' Always returns 36 bytes. They stay zero unless the reply has &amp;H31 at byte 5, so an
    ''' all-zero result may come from a rejected door, a rejected key, a socket error or an
    ''' unexpected reply. Result is -9 for the first two and -5 for a socket error.
    ''' </summary>
    Public Function GetDoorSetting(ByVal nDoor As Integer) As Object
        Dim ReceivedBuffer(512) As Byte
        Dim TCPSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim ReturnBuffer() As Byte
        ReDim ReturnBuffer(35)

        ' Accepts the same door range as DoorSetting and returns the zeroed 36-byte buffer with -9
        ' before any connection is made.
        If (nDoor < 1 Or nDoor > 9) Then
            GetDoorSetting = ReturnBuffer
            __Result = -9
            TCPSocket.Close()
            Exit Function
        End If

        Dim i As Integer
        Dim SendBuffer() As Byte
        Dim SendBuffer_Extra() As Byte
        Try
            TCPSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPSocket.ReceiveBufferSize = 512
            TCPSocket.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                ReDim SendBuffer(11)
                SendBuffer(0) = &H6
                SendBuffer(1) = &H2
                CalcIntToNByte(12, SendBuffer, 2, 5)
                SendBuffer(6) = CByte(TerminalID)
                ' The unkeyed request is 12 bytes: a zero at 8 and the door at 9, the same prefix
                ' DoorSetting uses.
                SendBuffer(7) = 217
                SendBuffer(8) = 0
                SendBuffer(9) = CByte(nDoor)
                SendBuffer(10) = CByte(CheckSum(SendBuffer, UBound(SendBuffer)))
                SendBuffer(11) = 3
                TCPSocket.Send(SendBuffer)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            Else
                If __AccessKey.Trim().Length <> 17 Then
                    GetDoorSetting = ReturnBuffer
                    __Result = -9
                    Exit Function
                End If
                ReDim SendBuffer_Extra(17)
                SendBuffer_Extra(0) = &H6
                SendBuffer_Extra(1) = &H2
                CalcIntToNByte(18, SendBuffer_Extra, 2, 5)
                SendBuffer_Extra(6) = CByte(TerminalID)
                SendBuffer_Extra(7) = 217
                SendBuffer_Extra(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendBuffer_Extra(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendBuffer_Extra(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendBuffer_Extra(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendBuffer_Extra(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendBuffer_Extra(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendBuffer_Extra(14) = 0
                SendBuffer_Extra(15) = CByte(nDoor)
                SendBuffer_Extra(16) = CByte(CheckSum(SendBuffer_Extra, UBound(SendBuffer_Extra)))
                SendBuffer_Extra(17) = 3
                TCPSocket.Send(SendBuffer_Extra)
                ReceiveReply(TCPSocket, ReceivedBuffer)
                TCPSocket.Close()
            End If
            __Result = ReceivedBuffer(7)
            ' Success is judged by reply byte 5 being &H31, not by the status byte. __Result still
            ' gets byte 7, so it may be nonzero even when data is returned.
            If (ReceivedBuffer(5) = &H31) Then
                For i = 0 To 35
                    ' Copies reply offsets 10 to 45; the last pass, i = 35, reads offset 45.
                    ReturnBuffer(i) = ReceivedBuffer(10 + i)
                Next
                GetDoorSetting = ReturnBuffer
            Else
                GetDoorSetting = ReturnBuffer
            End If

        Catch ex As System.Net.Sockets.SocketException
            __Result = -5
            GetDoorSetting = ReturnBuffer
        Finally
            TCPSocket.Close()
        End Try
    End Function

#End Region


End Class
