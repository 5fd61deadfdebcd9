' Wraps a networked terminal for COM clients. A UDP probe on port 5050 checks whether the terminal
' answers and reads its device information. TCP request frames sent to IPAddress and Port delete
' users, count registered or allowed users and read the terminal date. Each TCP method opens its
' own socket and builds a frame: 6, 2, a four-byte big-endian frame length, TerminalID, a command
' byte, six key bytes when AccessKey is set, any payload, a CheckSum byte and a closing 3. It then
' reads one reply through ReceiveReply and stores reply byte 7 in Result, where 0 means success.
' Set IPAddress, Port, TerminalID and optionally AccessKey before calling; every method closes its
' socket before returning.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading


<ComClass(oTerminal.ClassId, oTerminal.InterfaceId, oTerminal.EventsId)> _
Partial Public Class oTerminal

    ''' <summary>
    ''' The three GUIDs identify the COM class, its interface and its event interface to the
    ''' ComClass attribute; changing them breaks COM clients already registered against the old
    ''' values.
    ''' </summary>
    Public Const ClassId As String = "1af66b3e-b0d5-4108-80b5-13e429298140"
    Public Const InterfaceId As String = "fa5cc967-7202-493b-b4b3-624029de692b"
    Public Const EventsId As String = "3a648f6a-a7ba-480d-bb4f-bb70734d9293"

    Private __IPAddress As String
    Public Property IPAddress() As String
        Get
            Return __IPAddress
        End Get
        Set(ByVal Value As String)
            __IPAddress = Value
        End Set
    End Property

    Private __TerminalID As Integer
    Public Property TerminalID() As Integer
        Get
            Return __TerminalID
        End Get
        Set(ByVal Value As Integer)
            __TerminalID = Value
        End Set
    End Property

    Private __Port As Integer
    Public Property Port() As Integer
        Get
            Return __Port
        End Get
        Set(ByVal Value As Integer)
            __Port = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty selects the short frames; otherwise it must be 17 characters holding six two-digit hex
    ''' values separated by single characters, such as "0A 1B 2C 3D 4E 5F", read from fixed
    ''' positions by the TCP methods.
    ''' </summary>
    Private __AccessKey As String
    Public Property AccessKey() As String
        Get
            Return __AccessKey
        End Get
        Set(ByVal Value As String)
            __AccessKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Status of the last TCP call; it stays 0 until one finishes, and the UDP methods isAlive and
    ''' TerminalInfo never change it.
    ''' </summary>
    Private __Result As Integer
    ''' <summary>
    ''' Milliseconds applied to Socket.ReceiveTimeout on every TCP call; a Receive that waits longer
    ''' raises SocketException, which the callers turn into Result -5.
    ''' </summary>
    Private __INT_ReceiveTimeOut As Integer = 300
    Public Property INT_ReceiveTimeOut() As Integer
        Get
            Return __INT_ReceiveTimeOut
        End Get
        Set(ByVal value As Integer)
            __INT_ReceiveTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the status byte (index 7) of the last TCP reply, -9 when the access key had the
    ''' wrong length, or -5 after a socket error.
    ''' </summary>
    Public ReadOnly Property Result() As Object
        Get
            Return __Result
        End Get
    End Property


    ''' <summary>
    ''' COM clients create the object through this parameterless constructor and then set the
    ''' properties one by one.
    ''' </summary>
    Public Sub New()


    End Sub


    ''' <summary>
    ''' Leaving xAccessKey at its default of "" makes every TCP method send the unkeyed frame
    ''' layout.
    ''' </summary>
    Public Sub New(ByVal xIPAddress As String, ByVal xTerminalID As Integer, ByVal xPort As Integer, Optional ByVal xAccessKey As String = "")

        __IPAddress = xIPAddress
        __TerminalID = xTerminalID
        __Port = xPort
        __AccessKey = xAccessKey

    End Sub

#Region "Connection Protocol Fuctions"


    ''' <summary>
    ''' Adds the first DataLen bytes modulo 256. Callers pass UBound(SendData), so the sum stops
    ''' before the trailing 3 but includes the checksum slot itself, still 0 at that moment. For
    ''' DeleteAllUsers without a key and TerminalID 1: 6+2+0+0+0+10+1+2+0 = 21, so byte 8 becomes
    ''' &amp;H15.
    ''' </summary>
    Private Function CheckSum(ByVal Data() As Byte, ByVal DataLen As Integer) As Integer
        Dim R As Integer = 0
        For I As Integer = 0 To DataLen - 1
            R += Data(I)
            R = R Mod 256
        Next
        Return R
    End Function

    ''' <summary>
    ''' Receives one reply into Buffer and returns its byte count. Reply bytes 2 to 5 hold the frame
    ''' length, big-endian, so it reads until that many bytes, or a full Buffer, are in. A connection
    ''' that ends before then raises SocketException, as a receive timeout does.
    ''' </summary>
    Private Function ReceiveReply(ByVal Sock As Socket, ByVal Buffer() As Byte) As Integer
        ' Count is how many reply bytes are in Buffer so far; it also serves as the write offset
        ' for the next Receive.
        Dim Count As Integer = 0
        ' Starting at 8 makes sure the header through status byte 7 is read before the real frame
        ' length is known.
        Dim Length As Long = 8
        Do While Count < Math.Min(Length, Buffer.Length)
            ' Only the bytes still missing up to the target are requested, so the read never runs
            ' past the frame or past the end of Buffer.
            Dim Got As Integer = Sock.Receive(Buffer, Count, CInt(Math.Min(Length, Buffer.Length)) - Count, SocketFlags.None)
            ' Receive returning 0 means the peer closed the connection, which is reported like any
            ' other socket failure.
            If Got = 0 Then Throw New SocketException(CInt(SocketError.ConnectionReset))
            Count += Got
            ' Once bytes 2 to 5 are in, the target becomes their big-endian value, never below 8.
            ' Length bytes 00 00 00 0C stop the loop at 12 bytes; a value above 513 is capped by
            ' Buffer.Length for the 513-byte buffers the callers pass.
            If Count >= 6 Then Length = Math.Max(8, Buffer(2) * 16777216L + Buffer(3) * 65536L + Buffer(4) * 256L + Buffer(5))
        Loop
        Return Count
    End Function

    ''' <summary>
    ''' Parses uppercase hex text by place value: characters from 'A' (code 65) up count as code
    ''' minus 55, the rest as code minus 48. The count queries pass four digits built from reply
    ''' bytes 8 and 9, so bytes 01 and 2C give "012C" = 256 + 32 + 12 = 300. An empty string gives
    ''' 0.
    ''' </summary>
    Private Function HexToDec(ByVal strHEX As String) As Long
        Dim lngDEC As Long
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer

        J = Len(strHEX)

        For I = 1 To Len(strHEX)
            J = Len(strHEX) - I
            K = Asc(Mid(strHEX, I, 1))
            If K >= 65 Then
                lngDEC = lngDEC + (16 ^ J) * (K - 55)
            Else
                lngDEC = lngDEC + (16 ^ J) * (K - 48)
            End If
        Next I

        Return lngDEC
    End Function

    ''' <summary>
    ''' Writes Int0 big-endian into Bytes(StartIdx) through Bytes(EndIdx), filling from EndIdx
    ''' backwards; the Else expression equals Int0 Mod 256, and each step shifts Int0 down by one
    ''' byte. Once Int0 reaches 0 the remaining higher bytes get 0. For UserID 300 into indexes 8 to
    ''' 11 the frame gets 00 00 01 2C.
    ''' </summary>
    Private Sub CalcIntToNByte(ByVal Int0 As UInteger, ByRef Bytes() As Byte, ByRef StartIdx As Integer, ByRef EndIdx As Integer)
        For I As Integer = EndIdx To StartIdx Step -1
            If Int0 = 0 Then
                Bytes(I) = &H0
            Else
                Bytes(I) = ((Int0 \ 16 Mod 16) * 16) + Int0 Mod 16
                Int0 = Int0 \ 256

            End If

        Next
    End Sub

#End Region

    ''<summary>
    '' ¼ì²âÖÕ¶ËÊÇ·ñÄÜͨѶ
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  Îó
    ''</remarks>
    ''<returns></returns> bool ¼ì²â½á¹û

    Public Function isAlive() As Boolean
        ' Sends a fixed 20-byte UDP probe, whose byte 16 is 4, to port 5050 of IPAddress (not
        ' Port). It returns True only when a reply has arrived within 300 ms and that reply's byte
        ' 16 is 5. No reply yet, a bad address, a reply too short to have byte 16, or any other
        ' exception gives False.
        Dim ReceiveData(8192) As Byte
        Dim SendByte(19) As Byte
        SendByte(0) = &H43  'C
        SendByte(1) = &H48  'H
        SendByte(2) = &H49  'I
        SendByte(3) = &H59  'Y
        SendByte(4) = &H55  'U
        SendByte(5) = &H20
        SendByte(6) = &H54  'T
        SendByte(7) = &H45  'E
        SendByte(8) = &H43  'C
        SendByte(9) = &H48  'H
        SendByte(10) = &H20
        SendByte(11) = &H49 'I
        SendByte(12) = &H4E 'N
        SendByte(13) = &H43 'C
        SendByte(14) = &H2E '.
        SendByte(15) = &H0
        SendByte(16) = &H4
        SendByte(17) = &H0
        SendByte(18) = &H0
        SendByte(19) = &H0

        Dim Client As New UdpClient
        Try
            Dim myRemoteEndPoint As New IPEndPoint(System.Net.IPAddress.Parse(__IPAddress), 5050)
            Client.Connect(myRemoteEndPoint)

            '// ¶ÁÈ¡·µ»ØÊý¾Ý

            Client.Send(SendByte, 20)

            ' A single fixed wait is followed by one check of Available, which keeps Receive from
            ' blocking. A reply that arrives later is not seen, and the result is False.
            System.Threading.Thread.Sleep(300)
            If Client.Available > 0 Then
                ' Receive replaces the preallocated array with the datagram, so the array length
                ' from here on is the reply's length.
                ReceiveData = Client.Receive(myRemoteEndPoint)

                If ReceiveData(16) = 5 Then
                    Return True

                Else
                    Return False
                End If
            Else

                Return False

            End If


        Catch ex As Exception
            Return False
        Finally
            Client.Close()
        End Try
    End Function

    ''<summary>
    '' ´Ó¿ØÖÆÆ÷¶ÁȡӲ¼þ²ÎÊý
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  nOvertime;           //¶ÁÈ¡Êý¾Ý³¬Ê±
    ''</remarks>
    ''<returns></returns> string[] Ó²¼þ²ÎÊý½á¹û

    '*******************************************************************
    '   UDPЭÒé£ºÓÃÓÚ»ñÈ¡ÖÕ¶Ë»ù±¾ÐÅÏ¢
    '   ²ÎÊý˵Ã÷£º
    '   »ñÈ¡Êý¾Ý³¬Ê±@nOvertime Ä¬ÈÏ1000ms
    '   Àý×Ö½Ú£º@bCmdType = 4 ;
    '*******************************************************************
    Public Function TerminalInfo(Optional ByVal nReceTimeOut As Integer = 100) As Object
        ' Sends the same probe as isAlive, waits nReceTimeOut milliseconds and decodes fixed
        ' fields of the reply into ten strings. When a reply was available it returns the filled
        ' array. When none had arrived it returns Nothing. On any exception, such as a reply
        ' shorter than 108 bytes, it returns the array as filled so far, with the remaining
        ' entries left Nothing. The declared type is Object, but the value is a String array.
        Dim strInfo(9) As String
        Dim ReceiveData(8192) As Byte
        Dim SendByte(19) As Byte

        SendByte(0) = &H43  'C
        SendByte(1) = &H48  'H
        SendByte(2) = &H49  'I
        SendByte(3) = &H59  'Y
        SendByte(4) = &H55  'U
        SendByte(5) = &H20
        SendByte(6) = &H54  'T
        SendByte(7) = &H45  'E
        SendByte(8) = &H43  'C
        SendByte(9) = &H48  'H
        SendByte(10) = &H20
        SendByte(11) = &H49 'I
        SendByte(12) = &H4E 'N
        SendByte(13) = &H43 'C
        SendByte(14) = &H2E '.
        SendByte(15) = &H0
        SendByte(16) = &H4
        SendByte(17) = &H0
        SendByte(18) = &H0
        SendByte(19) = &H0

        Dim Client As New UdpClient
        Try
            Dim myRemoteEndPoint As New IPEndPoint(System.Net.IPAddress.Parse(__IPAddress), 5050)
            Client.Connect(myRemoteEndPoint)
            Client.Send(SendByte, 20)
            System.Threading.Thread.Sleep(nReceTimeOut)
            '// ¶ÁÈ¡·µ»ØÊý¾Ý
            If Client.Available > 0 Then
                ReceiveData = Client.Receive(myRemoteEndPoint)

                Dim sTmp As String = ""
                Dim sTmp1 As String = ""
                Dim sBuf1 As String = ""
                Dim sBuf2 As String = ""
                Dim sBuf3 As String = ""
                Dim sBuf4 As String = ""
                Dim sBuf5 As String = ""
                Dim sBuf6 As String = ""
                Dim sBuf As String = ""
                Dim sBuf8 As String = ""
                Dim I As Integer

                ' Bytes 20 to 35 become strInfo(0). A byte above 127 is joined with the next byte
                ' as hex text, the pair becomes one Chr code, and the loop skips the second byte.
                ' Zero bytes are dropped, so 41 42 00 00 yields "AB".
                I = 20
                Do Until I > 35
                    If ReceiveData(I) > 127 Then
                        sTmp = sTmp & Hex(ReceiveData(I)) & Hex(ReceiveData(I + 1))
                        sBuf1 = sBuf1 & CStr(Chr(Convert.ToInt32(sTmp, 16)))
                        sTmp = ""
                        I = I + 1
                    Else
                        sBuf1 = sBuf1 + IIf(ReceiveData(I) = 0, "", Chr(ReceiveData(I)))
                    End If
                    If I = 35 Then strInfo(0) = sBuf1
                    I = I + 1
                Loop

                ' Bytes 36 to 51 are decoded the same way into strInfo(1).
                I = 36
                Do Until I > 51
                    If ReceiveData(I) > 127 Then
                        sTmp1 = sTmp1 & Hex(ReceiveData(I)) & Hex(ReceiveData(I + 1))
                        sBuf2 = sBuf2 & CStr(Chr(Convert.ToInt32(sTmp1, 16)))
                        sTmp1 = ""
                        I = I + 1
                    Else
                        sBuf2 = sBuf2 + IIf(ReceiveData(I) = 0, "", Chr(ReceiveData(I)))
                    End If
                    If I = 51 Then strInfo(1) = sBuf2
                    I = I + 1
                Loop

                ' Bytes 52 to 83 are taken as single-byte characters with zeros removed and no
                ' pair handling.
                I = 52
                Do Until I > 83
                    sBuf3 = sBuf3 + IIf(ReceiveData(I) = 0, "", Chr(ReceiveData(I)))
                    If I = 83 Then strInfo(2) = sBuf3
                    I = I + 1
                Loop

                I = 84
                Do Until I > 87
                    sBuf4 = sBuf4 & ReceiveData(I).ToString.Trim & "."
                    If I = 87 Then strInfo(3) = sBuf4.Substring(0, sBuf4.Length - 1)
                    I = I + 1
                Loop

                I = 88
                Do Until I > 91
                    sBuf8 = sBuf8 & ReceiveData(I).ToString.Trim & "."
                    If I = 91 Then strInfo(4) = sBuf8.Substring(0, sBuf8.Length - 1)
                    I = I + 1
                Loop

                I = 92
                Do Until I > 95
                    sBuf5 = sBuf5 & ReceiveData(I).ToString.Trim & "."
                    If I = 95 Then strInfo(5) = sBuf5.Substring(0, sBuf5.Length - 1)
                    I = I + 1
                Loop

                ' Bytes 96 to 101 become two-digit uppercase hex, each followed by a space, with
                ' the trailing space kept, such as "0A 1B 2C 3D 4E 5F ".
                I = 96
                Do Until I > 101
                    sBuf6 = sBuf6 & Hex(ReceiveData(I)).PadLeft(2, "0") + " "
                    If I = 101 Then strInfo(6) = sBuf6
                    I = I + 1
                Loop

                ' Bytes 102 to 105 become strInfo(7) in the same dotted decimal form as the
                ' earlier four-byte fields.
                I = 102
                Do Until I > 105
                    sBuf = sBuf & ReceiveData(I).ToString.Trim & "."
                    If I = 105 Then strInfo(7) = sBuf.Substring(0, sBuf.Length - 1)
                    I = I + 1
                Loop
                ' Str puts a leading space before non-negative numbers, which Trim removes; both
                ' last fields are plain decimal byte values.
                strInfo(8) = Str(ReceiveData(106)).Trim
                strInfo(9) = ReceiveData(107).ToString.Trim

                Return strInfo
            End If

        Catch ex As Exception
            ' The array is returned partly filled, with any field not yet reached still Nothing.
            Return strInfo

        Finally
            Client.Close()
        End Try

        ' Reached only when no reply was available after the wait.
        Return Nothing
    End Function

    ''<summary>
    '' Ê¹ÓÃÖ¸¶¨ÓÃ»§ºÅɾ³ýÒ»¸öÓû§
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  sUserID ÓÃ»§ºÅ
    ''</remarks>
    ''<returns></returns> bool Çë²é¿´successÊôÐÔ

    Public Function DeleteUser(ByVal UserID As String) As Boolean

        '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µçÓë¿Ø- »» "ÓÃ»§½øßø"
        Dim ReceiveData(512) As Byte
        ' Asks the terminal, with command 1, to delete the user whose numeric ID is in UserID; the
        ' ID is sent as four big-endian bytes after any key bytes. Returns True when the reply
        ' status is 0. Result then holds that status, or -9 for a key that is not 17 characters,
        ' or -5 after a socket error. Only SocketException is caught, so a non-numeric UserID
        ' makes CLng throw to the caller.
        Dim Client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try

            ' Applies to each Receive inside ReceiveReply, not to the reply as a whole.
            Client.ReceiveTimeout = __INT_ReceiveTimeOut
            Client.ReceiveBufferSize = 512

            '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µç×éäÓä»·

            Client.Connect(IPAddress, Port)
            Dim SendData() As Byte

            ' The unkeyed frame is 14 bytes, so its length field is &HE; the keyed frame adds six
            ' key bytes, making 20 = &H14.
            If __AccessKey = "" Then
                ReDim SendData(13)
                SendData(0) = &H6
                SendData(1) = &H2
                CalcIntToNByte(&HE, SendData, 2, 5)
                SendData(6) = TerminalID
                SendData(7) = &H1
                CalcIntToNByte(CLng(UserID), SendData, 8, 11)
                ' Sums bytes 0 to 11; the user ID must already be in place because it is part of
                ' the sum.
                SendData(12) = CheckSum(SendData, UBound(SendData))
                SendData(13) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            Else

                ' The length check runs before any frame is built, so a wrong key length sends
                ' nothing over the open connection.
                If (__AccessKey.Trim().Length <> 17) Then '//È·±£³¤¶È=17£¬ÀýÈç:"31 31 31 31 31 31"
                    __Result = -9     'Í¨ÐÅÃÜÂë´íÎó
                    Return False
                End If
                ReDim SendData(19)
                SendData(0) = &H6   '0 Á½¸ö¹Ìеö;
                SendData(1) = &H2   '1
                CalcIntToNByte(&H14, SendData, 2, 5) '2 - 5 ËÔÁ½¸ö¹Ìеö­¦£· ;
                SendData(6) = TerminalID '6
                SendData(7) = &H1   '7 ý»·ÓÃË©ó;
                ' Each key byte comes from two hex characters at positions 1, 4, 7, 10, 13 and 16,
                ' so "0A 1B 2C 3D 4E 5F" yields 0A 1B 2C 3D 4E 5F; the separators are never read.
                ' A non-hex pair makes Convert throw, and that exception is not caught here.
                SendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16) '2
                SendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)  '3   12Ó×14
                CalcIntToNByte(CLng(UserID), SendData, 14, 17)
                SendData(18) = CheckSum(SendData, UBound(SendData))
                SendData(19) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)

                Client.Close()
            End If
            ' ReceiveReply throws unless at least 8 bytes arrived, so byte 7 here always comes
            ' from this reply.
            __Result = ReceiveData(7)
            If ReceiveData(7) = &H0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            Client.Close()
        End Try

    End Function

    ''<summary>
    '' Ê¹ÓÃÖ¸¶¨ÓÃ»§ºÅɾ³ý È«²¿ÓÃ»§
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  sUserID ÓÃ»§ºÅ
    ''</remarks>
    ''<returns></returns> bool Çë²é¿´successÊôÐÔ

    Public Function DeleteAllUsers() As Boolean
        '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µçÓë¿Ø- »» "ÓÃ»§½øßø"
        Dim ReceiveData(512) As Byte
        ' Sends command 2, which carries no payload, so frames are 10 bytes unkeyed or 16 keyed.
        ' The return value and Result follow the same rules as in DeleteUser.
        Dim Client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try

            Client.ReceiveTimeout = __INT_ReceiveTimeOut
            Client.ReceiveBufferSize = 512

            '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µç×éäÓä»·

            Client.Connect(IPAddress, Port)
            Dim SendData() As Byte

            If __AccessKey = "" Then

                ReDim SendData(9)
                SendData(0) = &H6       '0  Á½¸ö¹Ìеö
                SendData(1) = &H2       '1
                CalcIntToNByte(&HA, SendData, 2, 5) '2  ËÔ  4 Á½¸ö¹Ìеö­¦£· 
                SendData(6) = TerminalID        '6
                SendData(7) = &H2               '7 ÓÃð»·ÓÃË©ó
                SendData(8) = CheckSum(SendData, UBound(SendData))  '8
                SendData(9) = &H3
                Client.Send(SendData)
                ' Waits one second after sending before the first read; the receive timeout only
                ' starts counting once reading begins.
                Thread.Sleep(1000)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then '//È·±£³¤¶È=17£¬ÀýÈç:"31 31 31 31 31 31"
                    __Result = -9     'Í¨ÐÅÃÜÂë´íÎó
                    Return False
                End If
                ReDim SendData(15)
                SendData(0) = &H6
                SendData(1) = &H2
                CalcIntToNByte(&H10, SendData, 2, 5)
                SendData(6) = TerminalID
                SendData(7) = &H2
                SendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendData(14) = CheckSum(SendData, UBound(SendData))
                SendData(15) = &H3
                Client.Send(SendData)
                Thread.Sleep(1000)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            End If
            __Result = ReceiveData(7)
            If ReceiveData(7) = &H0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            Client.Close()
        End Try
    End Function

    ''<summary>
    '' ·µ»Ø¿ØÖÆÆ÷µ±Ç°×¢²áÓû§Êý
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  Îó
    ''</remarks>
    ''<returns></returns> int ×¢²áÓû§Êý

    Public Function QueryCurrentRegUsers() As Integer
        '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µçÓë¿Ø- »» "ÓÃ»§½øßø"
        Dim ReceiveData(512) As Byte
        ' Sends command 4 and, on status 0, returns reply bytes 8 and 9 read as a big-endian count
        ' through HexToDec. It returns -1 for a nonzero status or a socket error and -9 for a bad
        ' key length, so callers must check for negative values before using the count.
        Dim Client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try

            Client.ReceiveTimeout = __INT_ReceiveTimeOut
            Client.ReceiveBufferSize = 512

            '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µç×éäÓä»·

            Client.Connect(IPAddress, Port)
            Dim SendData() As Byte

            If __AccessKey = "" Then
                ReDim SendData(9)
                SendData(0) = &H6       '0  Á½¸ö¹Ìеö
                SendData(1) = &H2       '1   
                CalcIntToNByte(&HA, SendData, 2, 5) ' 2 Á½¸ö¹Ìеö  4 Àý=10 
                SendData(6) = TerminalID        '6
                SendData(7) = &H4               'ÓÃð»·ÓÃË©ó
                SendData(8) = CheckSum(SendData, UBound(SendData))  '8
                SendData(9) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then '//È·±£³¤¶È=17£¬ÀýÈç:"31 31 31 31 31 31"
                    __Result = -9     'Í¨ÐÅÃÜÂë´íÎó
                    Return -9
                End If
                ReDim SendData(15)
                SendData(0) = &H6
                SendData(1) = &H2
                CalcIntToNByte(&H10, SendData, 2, 5)
                SendData(6) = TerminalID
                SendData(7) = &H4               'ÓÃð»·ÓÃË©ó
                SendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendData(14) = CheckSum(SendData, UBound(SendData))
                SendData(15) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            End If
            __Result = ReceiveData(7)
            If ReceiveData(7) = &H0 Then
                ' Hex drops leading zeros, so each byte is padded to two digits before joining.
                ' Without padding, bytes 01 and 05 would join as "15" = 21 instead of "0105" =
                ' 261.
                Return HexToDec(Hex(ReceiveData(8)).Trim.PadLeft(2, "0") & Hex(ReceiveData(9)).Trim.PadLeft(2, "0"))
            Else
                Return -1
            End If
        Catch ex As SocketException
            __Result = -5
            Return -1
        Finally
            Client.Close()
        End Try
    End Function

    ''<summary>
    '' ·µ»Ø¿ØÖÆÆ÷¿É×¢²áÓû§×ÜÊý
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  Îó
    ''</remarks>
    ''<returns></returns> int ×ÜÊý

    Public Function QueryMaxAllowRegUsers() As Integer
        '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µçÓë¿Ø- »» "ÓÃ»§½øßø"
        Dim ReceiveData(512) As Byte
        ' Same exchange as QueryCurrentRegUsers but with command 5; the count comes from the same
        ' reply bytes 8 and 9, with the same -1 and -9 results.
        Dim Client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try

            Client.ReceiveTimeout = __INT_ReceiveTimeOut
            Client.ReceiveBufferSize = 512

            '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µç×éäÓä»·

            Client.Connect(IPAddress, Port)
            Dim SendData() As Byte

            If __AccessKey = "" Then
                ReDim SendData(9)
                SendData(0) = &H6       '0  Á½¸ö¹Ìеö
                SendData(1) = &H2       '1
                CalcIntToNByte(&HA, SendData, 2, 5) ' 2 Á½¸ö¹Ìеö  4 Àý=10 
                SendData(6) = TerminalID        '6
                SendData(7) = &H5               'ÓÃð»·ÓÃË©ó
                SendData(8) = CheckSum(SendData, UBound(SendData))  '8
                SendData(9) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then '//È·±£³¤¶È=17£¬ÀýÈç:"31 31 31 31 31 31"
                    __Result = -9     'Í¨ÐÅÃÜÂë´íÎó
                    Return -9
                End If
                ReDim SendData(15)
                SendData(0) = &H6
                SendData(1) = &H2
                CalcIntToNByte(&H10, SendData, 2, 5)
                SendData(6) = TerminalID
                SendData(7) = &H5               'ÓÃð»·ÓÃË©ó
                SendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendData(14) = CheckSum(SendData, UBound(SendData))
                SendData(15) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            End If
            __Result = ReceiveData(7)
            If ReceiveData(7) = &H0 Then
                Return HexToDec(Hex(ReceiveData(8)).Trim.PadLeft(2, "0") & Hex(ReceiveData(9)).Trim.PadLeft(2, "0"))
            Else
                Return -1
            End If
        Catch ex As SocketException
            __Result = -5
            Return -1
        Finally
            Client.Close()
        End Try


    End Function

    ''<summary>
    '' ·µ»Ø¿ØÖÆÆ÷µÄÈÕÆÚ
    ''</summary>
    ''<remarks>
    '' ²ÎÊý˵Ã÷£º
    ''  Îó
    ''</remarks>
    ''<returns></returns> string ÈÕÆÚ×Ö·û´®

    Public Function QueryDateOfTheTerminal() As String
        '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µçÓë¿Ø- »»  "Âª²ç»ÈªßÈ"
        Dim ReceiveData(512) As Byte
        ' Sends command &H10 and formats reply bytes 8, 9 and 10 as year, month and day text.
        ' Errors come back as the strings "-1" and "-9", with Result set as in the other TCP
        ' methods.
        Dim Client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try

            Client.ReceiveTimeout = __INT_ReceiveTimeOut
            Client.ReceiveBufferSize = 512

            '‰È»µåß5³1Ó×Ñû¶ÁÈª²ç- ½ºµç×èß»»µã- ³3Ö«Í¨µç×éäÓä»·

            Client.Connect(IPAddress, Port)
            Dim SendData() As Byte

            If __AccessKey = "" Then
                ReDim SendData(9)
                SendData(0) = &H6       '0  Á½¸ö¹Ìеö
                SendData(1) = &H2       '1   
                CalcIntToNByte(&HA, SendData, 2, 5) ' 2 Á½¸ö¹Ìеö  4 Àý=10 
                SendData(6) = TerminalID        '6
                SendData(7) = &H10               'ÓÃð»·ÓÃË©ó
                SendData(8) = CheckSum(SendData, UBound(SendData))  '8
                SendData(9) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            Else
                If (__AccessKey.Trim().Length <> 17) Then '//È·±£³¤¶È=17£¬ÀýÈç:"31 31 31 31 31 31"
                    __Result = -9     'Í¨ÐÅÃÜÂë´íÎó
                    Return "-9"
                End If
                ReDim SendData(15)
                SendData(0) = &H6
                SendData(1) = &H2
                CalcIntToNByte(&H10, SendData, 2, 5)
                SendData(6) = TerminalID
                SendData(7) = &H10               'ÓÃð»·ÓÃË©ó
                SendData(8) = Convert.ToInt32(Left(AccessKey, 2), 16)
                SendData(9) = Convert.ToInt32(Mid(AccessKey, 4, 2), 16)
                SendData(10) = Convert.ToInt32(Mid(AccessKey, 7, 2), 16)
                SendData(11) = Convert.ToInt32(Mid(AccessKey, 10, 2), 16)
                SendData(12) = Convert.ToInt32(Mid(AccessKey, 13, 2), 16)
                SendData(13) = Convert.ToInt32(Right(AccessKey, 2), 16)
                SendData(14) = CheckSum(SendData, UBound(SendData))
                SendData(15) = &H3
                Client.Send(SendData)
                ReceiveReply(Client, ReceiveData)
                Client.Close()
            End If
            __Result = ReceiveData(7)
            If ReceiveData(7) = &H0 Then
                ' The year byte is an offset added to 2000 and is not padded, while month and day
                ' are padded to two digits, so a month byte of 3 appears as "03".
                Return (ReceiveData(8) + 2000).ToString + "-" + ReceiveData(9).ToString.PadLeft(2, "0") + "-" + ReceiveData(10).ToString.PadLeft(2, "0")
            Else
                Return "-1"
            End If
        Catch ex As SocketException
            __Result = -5
            Return "-1"
        Finally
            Client.Close()
        End Try
    End Function

End Class
