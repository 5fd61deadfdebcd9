' Builds fixed binary request frames for a networked terminal and sends each one over its own TCP
' connection. The frames cover an anti-duress setting, door status, relay switching and a holiday
' table. Every method follows the same sequence: open a socket with the shared receive timeout,
' connect to IPAddress and Port, send one frame, let ReceiveReply fill a buffer, then read the
' status byte at reply index 7. A frame starts with the bytes 6 and 2, then a length span at
' indices 2 to 5, TerminalID at 6 and the command code at 7. When __AccessKey is set, six key
' bytes follow at 8 to 13; after them come the payload, a checksum and a closing 3. Each call also
' leaves its outcome in the shared __Result field: the reply status, -9 for input rejected before
' sending, or -5 for a socket error.
Option Explicit On

Imports System.Net.Sockets
Imports System.Text

Partial Public Class oTerminal

#Region " BF Function Definitions "
    ''' <summary>
    ''' Sends command 150 carrying an on/off flag and a password of up to three ASCII characters,
    ''' and returns True only when the reply status is 0.
    ''' </summary>
    Public Function SetAntiDuress(Enable As Boolean, Password As String) As Boolean

        ' Reply buffer of 513 bytes (upper bound 512), which ReceiveReply fills and whose byte 7
        ' is read as the status afterwards.
        Dim byInDat As Byte() = New Byte(512) {}
        Dim Sock As Socket
        Dim Password_Bin As Byte()
        Dim byOutDat As Byte()

        Sock = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        ReDim Password_Bin(2)

        ' The length test uses the trimmed text, so the limit is three visible characters;
        ' anything longer returns False with __Result -9 before a connection is made.
        If Password.Trim.Length > 3 Then
            SetAntiDuress = False

            __Result = -9
            Exit Function

        End If

        Password_Bin = Encoding.ASCII.GetBytes(Password.ToCharArray)
        ' Short passwords are padded with zeros by ReDim Preserve, so "12" goes out as 49, 50, 0;
        ' the frame always reserves exactly three password bytes.
        If Password_Bin.Length < 3 Then
            ReDim Preserve Password_Bin(2)
        End If

        Try
            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)

            ' An empty key selects the shorter frame; any other key must be 17 characters and adds
            ' six bytes after the command code, shifting the payload by six, which gives 14 bytes
            ' here versus 20 with a key.
            If __AccessKey = "" Then
                ReDim byOutDat(13)
                byOutDat(0) = 6
                byOutDat(1) = 2
                ' The frame's total byte count, here 14 (indices 0 to 13), is handed to
                ' CalcIntToNByte together with positions 2 and 5, the span between the two leading
                ' bytes and TerminalID.
                CalcIntToNByte(14, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 150
                If Not Enable Then
                    byOutDat(8) = 0
                Else
                    byOutDat(8) = 1
                End If

                byOutDat(9) = Password_Bin(0)
                byOutDat(10) = Password_Bin(1)
                byOutDat(11) = Password_Bin(2)

                ' The checksum goes in the second-to-last slot and is computed while the last slot
                ' still holds 0; the terminator 3 is written only afterwards, so reordering these
                ' lines changes what CheckSum sees.
                byOutDat(12) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(13) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)

                Sock.Close()
            Else
                ' The key is expected as six two-digit hex pairs with one separator character
                ' between neighbouring pairs, which is why exactly 17 characters are required.
                If __AccessKey.Trim.Length <> 17 Then
                    SetAntiDuress = False
                    __Result = -9
                    Exit Function
                End If


                ReDim byOutDat(19)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(20, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 150
                ' The pairs are taken from character positions 1, 4, 7, 10, 13 and 16; for a key
                ' such as "0A-1B-2C-3D-4E-5F" the bytes are 10, 27, 44, 61, 78 and 95. A pair that
                ' is not valid hex raises FormatException, which the SocketException handler below
                ' does not catch, so it reaches the caller.
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                If Not Enable Then
                    byOutDat(14) = 0
                Else
                    byOutDat(14) = 1
                End If

                byOutDat(15) = Password_Bin(0)
                byOutDat(16) = Password_Bin(1)
                byOutDat(17) = Password_Bin(2)

                byOutDat(18) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(19) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)

                Sock.Close()

            End If

            ' Reply byte 7 is the device status, copied to __Result and mapped to the Boolean
            ' result, 0 meaning success.
            __Result = byInDat(7)

            If byInDat(7) = 0 Then
                SetAntiDuress = True
            Else
                SetAntiDuress = False
            End If


        Catch ex As SocketException
            ' Socket failures from Connect or Send land here; __Result -5 tells them apart from
            ' the -9 input rejections.
            __Result = -5

            SetAntiDuress = False

        Finally
            ' The Finally runs on every path through the Try, including the early Exit Function
            ' for a wrong-length key.
            Sock.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends command 151 without a payload and returns a four-byte array, boxed as Object, copied
    ''' from reply bytes 9 to 12 when the status is 0.
    ''' </summary>
    Public Function GetAntiDuress() As Object

        Dim byInDat As Byte() = New Byte(512) {}
        Dim byOutDat As Byte()
        Dim byAntiDuress(3) As Byte
        Dim i As Integer
        Dim Sock As Socket

        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        ' The first slot is preset to 9 and the rest stay 0, so a caller gets 9, 0, 0, 0 when the
        ' key is rejected, the status is non-zero or the socket fails; only a successful reply
        ' overwrites it.
        byAntiDuress(0) = 9

        Try
            Sock.ReceiveTimeout = __INT_ReceiveTimeOut

            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim byOutDat(9)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(10, byOutDat, 2, 5)
                byOutDat(6) = TerminalID
                ' With no payload the frame is 10 bytes, or 16 with a key, the checksum sitting at
                ' index 8 or 14.
                byOutDat(7) = 151
                byOutDat(8) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(9) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()

            Else

                If __AccessKey.Trim.Length <> 17 Then
                    GetAntiDuress = byAntiDuress
                    __Result = -9
                    Exit Function
                End If

                ReDim byOutDat(15)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(16, byOutDat, 2, 5)
                byOutDat(6) = TerminalID
                byOutDat(7) = 151
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                byOutDat(14) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(15) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()

            End If
            __Result = byInDat(7)

            ' On success the four data bytes start at reply index 9; index 8 is not read here.
            If byInDat(7) = 0 Then
                For i = 0 To 3
                    byAntiDuress(i) = byInDat(9 + i)
                Next
                GetAntiDuress = byAntiDuress
            Else
                GetAntiDuress = byAntiDuress
            End If

        Catch ex As SocketException
            __Result = -5

            GetAntiDuress = byAntiDuress
        Finally
            Sock.Close()
        End Try

    End Function


    ''' <summary>
    ''' Sends command 84 and returns nine status bytes, boxed as Object, copied from reply indices 9
    ''' to 17; the same 9-then-zeros default array comes back on every failure path, with __Result
    ''' telling the cases apart.
    ''' </summary>
    Public Function GetDoorStatus() As Object

        Dim byInDat As Byte() = New Byte(512) {}
        Dim byOutDat As Byte()
        Dim byDoorStatus(8) As Byte
        Dim i As Integer
        Dim Sock As Socket

        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        byDoorStatus(0) = 9

        Try
            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ReDim byOutDat(9)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(10, byOutDat, 2, 5)
                byOutDat(6) = TerminalID
                byOutDat(7) = 84
                byOutDat(8) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(9) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()
            Else

                If __AccessKey.Trim.Length <> 17 Then
                    GetDoorStatus = byDoorStatus
                    __Result = -9
                    Exit Function
                End If

                ReDim byOutDat(15)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(16, byOutDat, 2, 5)
                byOutDat(6) = TerminalID
                byOutDat(7) = 84
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                byOutDat(14) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(15) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()
            End If
            __Result = byInDat(7)
            ' Only a zero status copies data; a non-zero status is still stored in __Result and
            ' the untouched default array is returned.
            If byInDat(7) = 0 Then
                For i = 0 To 8
                    byDoorStatus(i) = byInDat(9 + i)
                Next
                GetDoorStatus = byDoorStatus
            Else
                GetDoorStatus = byDoorStatus
            End If

        Catch ex As SocketException
            __Result = -5

            GetDoorStatus = byDoorStatus
        Finally
            Sock.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends command 191 to switch relay RelayNo (1-2) of door nDoor (1-9); Action True sends 1,
    ''' False sends 0. Returns reply byte 7, or -1 on an out-of-range door or relay, a wrong-length
    ''' key or a socket error.
    ''' </summary>
    Public Function BF20RelayControl(nDoor As Integer, RelayNo As Integer, Action As Boolean) As Integer

        Dim byInDat As Byte() = New Byte(512) {}
        Dim Sock As Socket

        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' Door and relay are checked before any connection and are each written as a single byte.
        ' Example: door 3, relay 2 and Action True give the payload 3, 2, 1.
        If (nDoor < 1) Or (nDoor > 9) Then
            BF20RelayControl = -1
            __Result = -9
            Exit Function
        End If

        If (RelayNo < 1) Or (RelayNo > 2) Then
            BF20RelayControl = -1
            __Result = -9
            Exit Function
        End If


        Try
            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)
            If __AccessKey = "" Then
                Dim byOutDat(12) As Byte

                byOutDat(0) = 6 'Style Of Protocol
                byOutDat(1) = 2 'Source Addr
                ' Frame length is 13 without a key; the keyed form below is 19 bytes, with door,
                ' relay and action moved to indices 14 to 16.
                CalcIntToNByte(13, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 191

                byOutDat(8) = nDoor
                byOutDat(9) = RelayNo

                If Action = False Then
                    byOutDat(10) = 0
                Else
                    byOutDat(10) = 1
                End If

                byOutDat(11) = CheckSum(byOutDat, UBound(byOutDat)) 'Checksum
                byOutDat(12) = 3 'End of Message

                Sock.Send(byOutDat) 'Send out data string to sock (byOutDat)
                ReceiveReply(Sock, byInDat) 'get in data string from sock

                Sock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    BF20RelayControl = -1
                    __Result = -9
                    Exit Function
                End If

                Dim byOutDat(18) As Byte

                byOutDat(0) = 6 'Style Of Protocol
                byOutDat(1) = 2 'Source Addr
                CalcIntToNByte(19, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 191

                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)

                byOutDat(14) = nDoor
                byOutDat(15) = RelayNo

                If Action = False Then
                    byOutDat(16) = 0
                Else
                    byOutDat(16) = 1
                End If

                byOutDat(17) = CheckSum(byOutDat, UBound(byOutDat)) 'Checksum
                byOutDat(18) = 3 'End of Message

                Sock.Send(byOutDat) 'Send out data string to sock (byOutDat)
                ReceiveReply(Sock, byInDat) 'get in data string from sock

                Sock.Close()
            End If

            __Result = byInDat(7)

            ' The raw status is returned rather than a Boolean, so 0 means success, and -1 can
            ' only come from this method's own checks or a socket error, since a reply byte is
            ' never negative.
            BF20RelayControl = byInDat(7)

        Catch ex As SocketException
            __Result = -5

            BF20RelayControl = -1

        Finally
            Sock.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends command 170 with nCount holiday records of 23 bytes each, copied unchanged from
    ''' aHoliday, and returns True when the reply status is 0.
    ''' </summary>
    Public Function AddHoliday(nCount As Integer, aHoliday As Byte()) As Boolean

        Dim byInDat As Byte() = New Byte(512) {}
        Dim byOutDat As Byte()

        Dim Sock As Socket

        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        ' The count travels as a single byte at index 8 (or 14 with a key), so it must lie in 1 to
        ' 255.
        If nCount < 1 Or nCount > 255 Then
            AddHoliday = False
            __Result = -9
            Exit Function
        End If

        ' aHoliday must hold exactly nCount records; for nCount 2 that is 46 bytes, and any other
        ' length is rejected with __Result -9 before connecting.
        If aHoliday.Length <> nCount * 23 Then
            AddHoliday = False
            __Result = -9
            Exit Function
        End If

        Try
            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' The frame is 11 + 23 × nCount bytes. For nCount 2 it is 57 bytes, with records
                ' at indices 9 to 54, the checksum at 55 and the terminator at 56.
                ReDim byOutDat(10 + nCount * 23)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(11 + nCount * 23, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 170
                byOutDat(8) = nCount
                ' Frame index i takes record byte i - 9, so aHoliday(0) lands right after the
                ' count byte and the last record byte fills index nCount × 23 + 8.
                For i As Integer = 9 To nCount * 23 + 8
                    byOutDat(i) = aHoliday(i - 9)
                Next
                byOutDat(9 + nCount * 23) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(10 + nCount * 23) = 3

                'Send out data string to sock (byOutDat)
                Sock.Send(byOutDat)
                'get in data string from sock
                ReceiveReply(Sock, byInDat)


                Sock.Close()
            Else

                If __AccessKey.Trim.Length <> 17 Then
                    AddHoliday = False
                    __Result = -9
                    Exit Function
                End If

                ' With a key the header grows by six bytes: for nCount 2 the frame is 63 bytes,
                ' with the count at 14, records at 15 to 60, the checksum at 61 and the terminator
                ' at 62.
                ReDim byOutDat(16 + nCount * 23)
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(17 + nCount * 23, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 170
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                byOutDat(14) = nCount
                ' Same copy as the keyless branch, offset by six: frame index i takes record byte
                ' i - 15.
                For i As Integer = 15 To nCount * 23 + 14
                    byOutDat(i) = aHoliday(i - 15)
                Next
                byOutDat(15 + nCount * 23) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(16 + nCount * 23) = 3


                'Send out data string to sock (byOutDat)
                Sock.Send(byOutDat)
                'get in data string from sock
                ReceiveReply(Sock, byInDat)


                Sock.Close()
            End If

            __Result = byInDat(7)

            If byInDat(7) = 0 Then
                AddHoliday = True
            Else
                AddHoliday = False
            End If

        Catch ex As SocketException
            __Result = -5

            AddHoliday = False

        Finally
            Sock.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command 186 with HolidayIdx as one byte. An index outside 0-255 returns False with
    ''' __Result -9 before anything is sent.
    ''' </summary>
    Public Function DeleteOneHoliday(HolidayIdx As Integer) As Boolean

        Dim byInDat As Byte() = New Byte(512) {}
        Dim Sock As Socket

        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        If HolidayIdx < 0 Or HolidayIdx > 255 Then
            DeleteOneHoliday = False
            __Result = -9
            Exit Function
        End If

        Try

            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)

            If __AccessKey = "" Then
                ' Eleven bytes, with the index as the only payload byte at position 8; the keyed
                ' 17-byte frame below carries it at 14.
                Dim byOutDat(10) As Byte
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(11, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 186
                byOutDat(8) = HolidayIdx
                byOutDat(9) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(10) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)

                Sock.Close()
            Else

                If __AccessKey.Trim.Length <> 17 Then
                    DeleteOneHoliday = False
                    __Result = -9
                    Exit Function
                End If

                Dim byOutDat(16) As Byte
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(17, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 186
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                byOutDat(14) = HolidayIdx
                byOutDat(15) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(16) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)

                Sock.Close()
            End If
            __Result = byInDat(7)
            If byInDat(7) = 0 Then
                DeleteOneHoliday = True
            Else
                DeleteOneHoliday = False
            End If

        Catch ex As SocketException
            __Result = -5

            DeleteOneHoliday = False

        Finally
            Sock.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends command 202 with no payload and returns True when the reply status is 0; its frames
    ''' have the same 10-byte and 16-byte shapes as those of GetAntiDuress.
    ''' </summary>
    Public Function DeleteAllHoliday() As Boolean

        Dim byInDat As Byte() = New Byte(512) {}
        Dim Sock As Socket

        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

        Try
            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 512
            Sock.Connect(IPAddress, Port)


            If __AccessKey = "" Then
                Dim byOutDat(9) As Byte
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(10, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 202
                byOutDat(8) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(9) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    DeleteAllHoliday = False
                    __Result = -9
                    Exit Function
                End If

                Dim byOutDat(15) As Byte
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(16, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 202
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                byOutDat(14) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(15) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()
            End If
            __Result = byInDat(7)
            If byInDat(7) = 0 Then
                DeleteAllHoliday = True
            Else
                DeleteAllHoliday = False
            End If

        Catch ex As SocketException
            __Result = -5

            DeleteAllHoliday = False

        Finally
            Sock.Close()
        End Try


    End Function
    ''' <summary>
    ''' Sends command 218 and returns the holiday records as a Byte() inside an Object, or Nothing
    ''' on a wrong-length key, a non-zero status or a socket error.
    ''' </summary>
    Public Function GetAllHoliday() As Object


        ' The 6145-byte buffer can hold a reply with 255 records: records start at index 10 and
        ' 255 × 23 = 5865 bytes reach index 5874.
        Dim byInDat As Byte() = New Byte(6144) {}

        Dim Sock As Socket


        Dim byHoliday As Byte()
        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Try

            Sock.ReceiveTimeout = __INT_ReceiveTimeOut
            Sock.ReceiveBufferSize = 6144
            Sock.Connect(IPAddress, Port)


            If __AccessKey = "" Then
                Dim byOutDat(9) As Byte
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(10, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 218
                byOutDat(8) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(9) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()
            Else

                If __AccessKey.Trim.Length <> 17 Then
                    ' byHoliday has not been assigned at this point, so this path returns Nothing.
                    GetAllHoliday = byHoliday
                    __Result = -9
                    Exit Function
                End If

                Dim byOutDat(15) As Byte
                byOutDat(0) = 6
                byOutDat(1) = 2
                CalcIntToNByte(16, byOutDat, 2, 5)

                byOutDat(6) = TerminalID
                byOutDat(7) = 218
                byOutDat(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                byOutDat(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                byOutDat(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                byOutDat(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                byOutDat(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                byOutDat(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                byOutDat(14) = CheckSum(byOutDat, UBound(byOutDat))
                byOutDat(15) = 3
                Sock.Send(byOutDat)
                ReceiveReply(Sock, byInDat)
                Sock.Close()

            End If

            __Result = byInDat(7)

            ' Reply byte 9 is the record count and records start at index 10, 23 bytes each; a
            ' count of 2 copies reply bytes 10 to 55 into a 46-byte array.
            If byInDat(7) = 0 Then

                ' The array is sized to exactly count × 23 bytes; a count of 0 gives an upper
                ' bound of -1, an empty array, and the loop below then runs no times.
                If byHoliday Is Nothing OrElse byHoliday.Length < byInDat(9) * 23 Then
                    ReDim byHoliday(byInDat(9) * 23 - 1)
                End If

                For i As Integer = 0 To byInDat(9) * 23 - 1
                    byHoliday(i) = byInDat(10 + i)
                Next

                GetAllHoliday = byHoliday
            Else
                GetAllHoliday = byHoliday
            End If

        Catch ex As SocketException
            ' As on the other failure paths Nothing is returned; __Result -5 marks a socket error,
            ' whereas a non-zero device status is left in __Result by the branch above.
            __Result = -5

            GetAllHoliday = byHoliday
        Finally
            Sock.Close()
        End Try

    End Function

#End Region

End Class
