' Sends door commands to one terminal over TCP. Each method opens its own socket to IPAddress and
' Port, sends one framed request, reads one reply into a 513-byte buffer and closes the socket, so
' no call depends on an earlier one. Every request frame starts with &H6, the source byte 2, the
' frame's total length in bytes 2 to 5, TerminalID at 6 and a function code at 7, and ends with a
' CheckSum byte and &H3. When __AccessKey is not empty, six bytes parsed from the access key are
' put in at 8 to 13, and every later offset moves up by six. Each method leaves the reply status,
' -5 or the input error code in __Result, which is how callers learn why they got False or an
' all-zero array.
Option Explicit On

Imports System
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports System.Net
Imports System.IO

Partial Public Class oTerminal

#Region "DOOR SETTINGS"

    'SET SINGLE DOOR SETTINGS
    Public Function DoorSetting(ByVal nDoor As Integer, ByVal Position As Byte(), Optional ByVal DoorOpenDelayTime As Integer = 10, Optional ByVal LockReleaseTime As Integer = 10, Optional ByVal CardPinTimeZone As Integer = 0, Optional ByVal LockReleaseTimeZone As Integer = 0, Optional ByVal ExitButtonTimeZone As Integer = 0, Optional ByVal FPPinTimeZone As Integer = 0, Optional ByVal AntiPassBackLevelIn As Integer = 0, Optional ByVal AntiPassBackLevelOut As Integer = 0, Optional ByVal RelayTrigger As Integer = 0, Optional ByVal DoorType As Integer = 0, Optional ByVal ReaderTypeIn As Integer = 0, Optional ByVal ReaderTypeOut As Integer = 0, Optional ByVal DoubleBadgeTimeZone As Integer = 0, Optional ByVal DoubleBadgeApplied As Integer = 0, Optional ByVal RecordTransaction As Integer = 1) As Boolean

        'SET DOORSETTING FUNCTION
        Dim Buffer(512) As Byte
        ' Sends function &HA9 with one door's settings. Returns True only when the reply status
        ' byte at index 7 is 0. A SocketException, including a receive timeout, returns False and
        ' sets __Result to -5.
        Dim TCPClient As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim i As Integer

        ' Door numbers outside 1 to 9 are turned away before any connection is made, so nothing is
        ' sent and __Result holds the input error code.
        If nDoor < 1 Or nDoor > 9 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If

        ' An early Return inside this Try, such as the access key length check, still runs the
        ' Finally block, so the connected socket is closed on every path out.
        Try
            TCPClient.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPClient.ReceiveBufferSize = 512
            TCPClient.Connect(IPAddress, Port)

            If __AccessKey = "" Then     'NO ACCESS KEY
                ' The keyless frame is 48 bytes: header 0 to 7, a zero at 8, the door at 9, 20
                ' Position bytes at 10 to 29, 15 settings at 30 to 44, a zero at 45, the checksum
                ' at 46 and &H3 at 47. The 48 given to CalcIntToNByte equals SendData.Length.
                Dim SendData(47) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(48, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID                
                SendData(7) = &HA9 'function code
                SendData(8) = 0 'locale sector
                SendData(9) = nDoor
                ' A Position array shorter than 20 is grown with zero padding, so the loop never
                ' reads past its end, and a longer array has only its first 20 bytes sent. ReDim
                ' acts on the ByVal parameter, so the caller's own array keeps its size.
                If Position.Length < 20 Then ReDim Preserve Position(19)
                For i = 0 To 19
                    SendData(i + 10) = Position(i)
                Next
                ' The settings are Integer but go into Byte elements, so each must be 0 to 255. A
                ' value outside that range throws OverflowException, which the SocketException
                ' handler does not catch.
                SendData(30) = DoorOpenDelayTime
                SendData(31) = LockReleaseTime
                SendData(32) = CardPinTimeZone
                SendData(33) = LockReleaseTimeZone
                SendData(34) = ExitButtonTimeZone
                SendData(35) = FPPinTimeZone
                SendData(36) = AntiPassBackLevelIn
                SendData(37) = AntiPassBackLevelOut
                SendData(38) = RelayTrigger
                SendData(39) = DoorType
                SendData(40) = ReaderTypeIn
                SendData(41) = ReaderTypeOut
                SendData(42) = DoubleBadgeTimeZone
                SendData(43) = DoubleBadgeApplied
                SendData(44) = RecordTransaction
                SendData(45) = 0
                ' CheckSum gets the frame and its upper bound while bytes 46 and 47 are still
                ' zero, so the sum is taken before its own slot and the &H3 end byte are filled.
                SendData(46) = CheckSum(SendData, UBound(SendData))
                SendData(47) = 3
                TCPClient.Send(SendData)
                ' Reads the whole reply, up to the length in its bytes 2 to 5.
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            Else    'HAS ACCESS KEY
                ' The trimmed key must be 17 characters, which is six two-digit hex pairs with one
                ' separator between each pair. Left, Mid at 4, 7, 10 and 13, and Right pick out
                ' the pairs, so a key shaped like 0A-1B-2C-3D-4E-5F gives &H0A through &H5F.
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                ' The keyed frame is 54 bytes. It is the keyless layout with the key at 8 to 13,
                ' so the locale byte moves to 14, the door to 15, Position to 16 to 35, the
                ' settings to 36 to 50 and the checksum to 52.
                Dim SendData(53) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(54, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID       
                SendData(7) = &HA9 'function code
                ' Convert.ToInt32 with base 16 throws FormatException for a pair that is not hex,
                ' and that exception is not caught here. Two hex digits give at most 255, so each
                ' value fits its byte.
                SendData(8) = Convert.ToInt32((Left(AccessKey, 2)), 16) 'Hex to int
                SendData(9) = Convert.ToInt32((Mid(AccessKey, 4, 2)), 16) 'Hex to int
                SendData(10) = Convert.ToInt32((Mid(AccessKey, 7, 2)), 16) 'Hex to int
                SendData(11) = Convert.ToInt32((Mid(AccessKey, 10, 2)), 16) 'Hex to int
                SendData(12) = Convert.ToInt32((Mid(AccessKey, 13, 2)), 16) 'Hex to int
                SendData(13) = Convert.ToInt32((Right(AccessKey, 2)), 16) 'Hex to int
                SendData(14) = 0 'locale sector
                SendData(15) = nDoor
                If Position.Length < 20 Then ReDim Preserve Position(19)
                For i = 0 To 19
                    SendData(i + 16) = Position(i)
                Next
                SendData(36) = DoorOpenDelayTime
                SendData(37) = LockReleaseTime
                SendData(38) = CardPinTimeZone
                SendData(39) = LockReleaseTimeZone
                SendData(40) = ExitButtonTimeZone
                SendData(41) = FPPinTimeZone
                SendData(42) = AntiPassBackLevelIn
                SendData(43) = AntiPassBackLevelOut
                SendData(44) = RelayTrigger
                SendData(45) = DoorType
                SendData(46) = ReaderTypeIn
                SendData(47) = ReaderTypeOut
                SendData(48) = DoubleBadgeTimeZone
                SendData(49) = DoubleBadgeApplied
                SendData(50) = RecordTransaction
                SendData(51) = 0
                SendData(52) = CheckSum(SendData, UBound(SendData))
                SendData(53) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            End If

            ' Reply byte 7 is stored in __Result before the test, so a caller that gets False can
            ' read the terminal's own status code.
            __Result = Buffer(7)
            If Buffer(7) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            TCPClient.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads one door's settings with function &amp;HD9 and returns a 36-element Byte array. A bad
    ''' door number, a bad key length, a SocketException or a reply whose byte 5 is not &amp;H31 all
    ''' return the array still filled with zeros. Callers must therefore check Result to tell a
    ''' failure from settings that really are zero.
    ''' </summary>
    Public Function GetDoorSetting(ByVal nDoor As Integer) As Array
        Dim Buffer(512) As Byte
        Dim TCPClient As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' The 36 elements match reply offsets 10 to 45. That is the same span DoorSetting's
        ' keyless frame fills with Position, the 15 settings and the trailing zero.
        Dim _arrDS(35) As Byte

        If nDoor < 1 Or nDoor > 9 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return _arrDS
        End If

        Try
            ' With ReceiveTimeout set, a terminal that never answers ends the receive with a
            ' SocketException, and the Catch turns it into -5 with the zero array returned.
            TCPClient.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPClient.ReceiveBufferSize = 512
            TCPClient.Connect(IPAddress, Port)
            If __AccessKey = "" Then     'NO ACCESS KEY
                ' The keyless request is 12 bytes: the header, a zero at 8, the door at 9, the
                ' checksum at 10 and &H3 at 11.
                Dim SendData(11) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(12, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID
                SendData(7) = &HD9 'function code
                SendData(8) = 0 'locale sector
                SendData(9) = nDoor
                SendData(10) = CheckSum(SendData, UBound(SendData))
                SendData(11) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            Else    'HAS ACCESS KEY
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return _arrDS
                End If
                ' With a key, the request is 18 bytes: the key bytes at 8 to 13, then the zero at
                ' 14 and the door at 15.
                Dim SendData(17) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(18, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID       
                SendData(7) = &HD9 'function code
                SendData(8) = Convert.ToInt32((Left(AccessKey, 2)), 16) 'Hex to int
                SendData(9) = Convert.ToInt32((Mid(AccessKey, 4, 2)), 16) 'Hex to int
                SendData(10) = Convert.ToInt32((Mid(AccessKey, 7, 2)), 16) 'Hex to int
                SendData(11) = Convert.ToInt32((Mid(AccessKey, 10, 2)), 16) 'Hex to int
                SendData(12) = Convert.ToInt32((Mid(AccessKey, 13, 2)), 16) 'Hex to int
                SendData(13) = Convert.ToInt32((Right(AccessKey, 2)), 16) 'Hex to int
                SendData(14) = 0 'locale sector
                SendData(15) = nDoor
                SendData(16) = CheckSum(SendData, UBound(SendData))
                SendData(17) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            End If

            __Result = Buffer(7)
            ' The data is taken only when reply byte 5 is &H31, and the status byte at 7 is
            ' checked separately. So __Result can be nonzero while data comes back, or 0 while the
            ' zero array comes back.
            If Buffer(5) = &H31 Then    'GOOD DATA
                Dim rdt As Integer
                For rdt = 0 To 35
                    ' Element k is Buffer(k + 10), so element 0 comes from reply byte 10 and
                    ' element 35 from byte 45.
                    _arrDS(rdt) = Buffer(rdt + 10)
                Next
                Return _arrDS
            End If
        Catch ex As SocketException
            __Result = -5
            'nothing to catch
        Finally
            TCPClient.Close()
        End Try

        ' This line is reached after a SocketException or a reply that failed the byte 5 test, and
        ' the array is still all zeros.
        Return _arrDS

    End Function

    ''' <summary>
    ''' Switches security bypass for one door with function &amp;HB9, sending a state byte of 1 for
    ''' on and 0 for off. A SocketException sets Result to -5, and the function returns the
    ''' default False.
    ''' </summary>
    Public Function SetSecurityByPass(ByVal nDoor As Integer, ByVal isON As Boolean) As Boolean
        Dim Buffer(512) As Byte
        Dim TCPClient As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim nState As Integer

        If nDoor < 1 Or nDoor > 9 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If

        ' The Boolean is mapped here to 1 or 0, so the state byte sent is only ever one of those
        ' two values.
        If isON = True Then
            nState = 1
        Else
            nState = 0
        End If

        Try
            TCPClient.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPClient.ReceiveBufferSize = 512
            TCPClient.Connect(IPAddress, Port)
            If __AccessKey = "" Then     'NO ACCESS KEY
                ' The keyless frame is 13 bytes: a zero at 8, the door at 9, the state at 10, the
                ' checksum at 11 and &H3 at 12.
                Dim SendData(12) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(13, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID    
                SendData(7) = &HB9 'function code
                SendData(8) = 0 'locale sector
                SendData(9) = nDoor
                SendData(10) = nState
                SendData(11) = CheckSum(SendData, UBound(SendData))
                SendData(12) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            Else    'HAS ACCESS KEY
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                ' With a key, the frame is 19 bytes, moving the zero to 14, the door to 15 and the
                ' state to 16.
                Dim SendData(18) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(19, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID       
                SendData(7) = &HB9 'function code
                SendData(8) = Convert.ToInt32((Left(AccessKey, 2)), 16) 'Hex to int
                SendData(9) = Convert.ToInt32((Mid(AccessKey, 4, 2)), 16) 'Hex to int
                SendData(10) = Convert.ToInt32((Mid(AccessKey, 7, 2)), 16) 'Hex to int
                SendData(11) = Convert.ToInt32((Mid(AccessKey, 10, 2)), 16) 'Hex to int
                SendData(12) = Convert.ToInt32((Mid(AccessKey, 13, 2)), 16) 'Hex to int
                SendData(13) = Convert.ToInt32((Right(AccessKey, 2)), 16) 'Hex to int
                SendData(14) = 0 'locale sector
                SendData(15) = nDoor
                SendData(16) = nState
                SendData(17) = CheckSum(SendData, UBound(SendData))
                SendData(18) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            End If
            ' As in DoorSetting, the status is kept in __Result and only a status of 0 counts as
            ' success.
            __Result = Buffer(7)
            If Buffer(7) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As SocketException
            __Result = -5

        Finally
            TCPClient.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads bypass data with function &amp;H98, which takes no door number. It returns nine bytes
    ''' copied from the reply when the status byte is 0. Any failure returns the nine-element array
    ''' still filled with zeros, with __Result holding the status, -5 or the input error code.
    ''' </summary>
    Public Function GetSecurityByPass() As Array
        Dim Buffer(512) As Byte
        Dim TCPClient As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim _arrSP(8) As Byte

        Try
            TCPClient.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPClient.ReceiveBufferSize = 512
            TCPClient.Connect(IPAddress, Port)
            If __AccessKey = "" Then     'NO ACCESS KEY
                ' The keyless request is only 10 bytes: the header, the checksum at 8 and &H3 at
                ' 9. Unlike the door commands, it has no zero byte at 8.
                Dim SendData(9) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(10, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID
                SendData(7) = &H98 'function code
                SendData(8) = CheckSum(SendData, UBound(SendData))
                SendData(9) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            Else    'HAS ACCESS KEY
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return _arrSP
                End If
                ' With a key, the request is 16 bytes, with the key at 8 to 13 and the checksum at
                ' 14.
                Dim SendData(15) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(16, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID       
                SendData(7) = &H98 'function code
                SendData(8) = Convert.ToInt32((Left(AccessKey, 2)), 16) 'Hex to int
                SendData(9) = Convert.ToInt32((Mid(AccessKey, 4, 2)), 16) 'Hex to int
                SendData(10) = Convert.ToInt32((Mid(AccessKey, 7, 2)), 16) 'Hex to int
                SendData(11) = Convert.ToInt32((Mid(AccessKey, 10, 2)), 16) 'Hex to int
                SendData(12) = Convert.ToInt32((Mid(AccessKey, 13, 2)), 16) 'Hex to int
                SendData(13) = Convert.ToInt32((Right(AccessKey, 2)), 16) 'Hex to int
                SendData(14) = CheckSum(SendData, UBound(SendData))
                SendData(15) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            End If
            __Result = Buffer(7)
            If Buffer(7) = 0 Then
                Dim rpdt As Integer
                For rpdt = 0 To 8
                    ' Element k is Buffer(k + 9), so the copy covers reply bytes 9 to 17, starting
                    ' one byte earlier than GetDoorSetting's start at 10.
                    _arrSP(rpdt) = Buffer(rpdt + 9)
                Next
                Return _arrSP
            End If
        Catch ex As SocketException
            __Result = -5

        Finally
            TCPClient.Close()
        End Try

        Return _arrSP

    End Function

    ''' <summary>
    ''' Assigns a relay to an event with function &amp;H69. EventType must be 0 to 5, and RelayNo
    ''' must be 0, 2 or 3, with 1 rejected. HoldTime is sent as one byte, so it must be 0 to 255. A
    ''' SocketException returns the default False.
    ''' </summary>
    Public Function SetBF20RelayTrigger(ByVal EventType As Integer, ByVal RelayNo As Integer, ByVal HoldTime As Integer) As Boolean
        Dim Buffer(512) As Byte
        Dim TCPClient As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' These range checks run before the socket connects. Because they cap EventType at 5,
        ' RelayNo at 3 and HoldTime at 255, the Byte assignments below cannot overflow.
        If EventType < 0 Or EventType > 5 Or HoldTime < 0 Or HoldTime > 255 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        End If
        If RelayNo < 0 Or RelayNo > 3 Then
            __Result = _ReturnCode._ERR_INPUT_ERROR
            Return False
        Else
            If RelayNo = 1 Then
                __Result = _ReturnCode._ERR_INPUT_ERROR
                Return False
            End If
        End If
        Try
            TCPClient.ReceiveTimeout = __INT_ReceiveTimeOut
            TCPClient.ReceiveBufferSize = 512
            TCPClient.Connect(IPAddress, Port)
            If __AccessKey = "" Then     'NO ACCESS KEY
                ' Unlike the door commands, this frame has no zero byte before its data.
                ' EventType, RelayNo and HoldTime sit at 8, 9 and 10, giving 13 bytes.
                Dim SendData(12) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(13, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID
                SendData(7) = &H69 'function code
                SendData(8) = EventType
                SendData(9) = RelayNo
                SendData(10) = HoldTime
                SendData(11) = CheckSum(SendData, UBound(SendData))
                SendData(12) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            Else    'HAS ACCESS KEY
                If __AccessKey.Trim.Length <> 17 Then
                    __Result = _ReturnCode._ERR_INPUT_ERROR
                    Return False
                End If
                ' With a key, the three values move to 14, 15 and 16, and the frame grows to 19
                ' bytes.
                Dim SendData(18) As Byte
                SendData(0) = &H6 'START CMD
                SendData(1) = 2 'Source
                CalcIntToNByte(19, SendData, 2, 5)
                SendData(6) = TerminalID 'terminal ID       
                SendData(7) = &H69 'function code
                SendData(8) = Convert.ToInt32((Left(AccessKey, 2)), 16) 'Hex to int
                SendData(9) = Convert.ToInt32((Mid(AccessKey, 4, 2)), 16) 'Hex to int
                SendData(10) = Convert.ToInt32((Mid(AccessKey, 7, 2)), 16) 'Hex to int
                SendData(11) = Convert.ToInt32((Mid(AccessKey, 10, 2)), 16) 'Hex to int
                SendData(12) = Convert.ToInt32((Mid(AccessKey, 13, 2)), 16) 'Hex to int
                SendData(13) = Convert.ToInt32((Right(AccessKey, 2)), 16) 'Hex to int
                SendData(14) = EventType
                SendData(15) = RelayNo
                SendData(16) = HoldTime
                SendData(17) = CheckSum(SendData, UBound(SendData))
                SendData(18) = 3
                TCPClient.Send(SendData)
                ReceiveReply(TCPClient, Buffer)
                TCPClient.Close()
            End If
            ' Only a reply status of 0 counts as success, and the status is kept in __Result
            ' either way.
            __Result = Buffer(7)
            If Buffer(7) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As SocketException
            __Result = -5

        Finally
            TCPClient.Close()
        End Try

    End Function

#End Region

End Class
