Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class oTerminal

    'Register User Data
    '    Input: UserData (String), FingerData (Integer Array)
    'Return Value(Success): True  (Boolean)
    'Match_Mode    0: Normal Match: Only Check Finger
    '              1: Advanced Match: Check Cardid and Finger
    '              2: Card Match: Only Check Cardid

    ''' <summary>
    ''' Đăng ký người dùng
    ''' </summary>
    ''' <param name="CardID">Mã ID thẻ của người sử dụng (tối đa 10 ký tự)</param>
    ''' <param name="FirstName">Họ (tối đa 15 ký tự)</param>
    ''' <param name="LastName">Tên (tối đa 15 ký tự)</param>
    ''' <param name="EmployeeID">Mế nhân viên (tối đa 15 ký tự)</param>
    ''' <param name="Password">Mật khẩu (tối đa 10 ký tự)</param>
    ''' <param name="idxGroup">Mã nhóm (tối đa 255; Mặc định - 01)</param>
    ''' <param name="idxDesignation">Mã chức vụ - (00: Mặc định)</param>
    ''' <param name="idxDepartment">Mã bộ phận - (00: Mặc định)</param>
    ''' <param name="Status">Trạng thái (Active: True, Inactive: False - Mặc định: True)</param>
    ''' <param name="WorkMode">Mặc định thực hiện 'Public Timezone': 0: All day, 1: Comming Time, 2: Leaving Time, 3: Blocked, 4:Group 1, 5: Group 2, 6: User Defined Work Time</param>
    ''' <param name="WorkTimeStart">Giờ bắt đầu (Area 1 &amp; 2) (hh:mm = 00:00)</param>
    ''' <param name="WorkTimeEnd">Giờ kết thúc (Area 1 &amp; 2) (hh:mm = 00:00)</param>
    ''' <param name="RegisterMode">Mặc định thực hiện theo 'Public Login Mode': 0: Normal Match, 1: Advanced Match, 2: Card Match</param>
    ''' <param name="CheckExpire">Kiểm tra thời hạn; Mặc đinh -> False</param>
    ''' <param name="ExpireDateStart">Ngày bắt đầu</param>
    ''' <param name="ExpireDateEnd">Ngày kết thúc</param>
    ''' <param name="OverWrite">Ghi đè mã ID (Nếu đã tồn tại)</param>
    ''' <param name="FingerData">Dữ liệu vân tay</param>
    ''' <param name="NF">Số mẫu vân tay (0.1.2)</param>
    ''' <param name="TemplateSize">Kích thước mẫu vân tay</param>
    ''' <returns>True | False</returns>
    ''' <remarks>Error Code
    ''' STR_ARRAY.Len = 0 (Không tồn tại mẫu vân tay) = True
    ''' &lt;0 Lỗi == &lt; False</remarks>
    Public Function RegUserData( _
                        ByVal CardID As String, _
                        ByVal FingerData As Int32(), _
                        Optional ByVal OverWrite As Boolean = True, _
                        Optional ByVal idxDesignation As Integer = 0, _
                        Optional ByVal idxDepartment As Integer = 0, _
                        Optional ByVal FirstName As String = "", _
                        Optional ByVal LastName As String = "", _
                        Optional ByVal idxGroup As Integer = 1, _
                        Optional ByVal Status As Boolean = True, _
                        Optional ByVal WorkMode As Integer = 3, _
                        Optional ByVal WorkTimeStart As String = "00:00", _
                        Optional ByVal WorkTimeEnd As String = "00:00", _
                        Optional ByVal EmployeeID As String = "", _
                        Optional ByVal RegisterMode As Integer = 1, _
                        Optional ByVal CheckExpire As Boolean = False, _
                        Optional ByVal ExpireDateStart As Date = #12:00:00 AM#, _
                        Optional ByVal ExpireDateEnd As Date = #12:00:00 AM#, _
                        Optional ByVal Password As String = "", _
                        Optional ByVal NF As Integer = 0, _
                        Optional ByVal TemplateSize As Integer = 352 _
                    ) As Boolean

        ' Builds one frame: 6, 2, a four-byte total length, the terminal ID, command &HAB, the
        ' user fields, a checksum and end byte 3. Unkeyed length is 100 + NF * TemplateSize, e.g.
        ' 452 bytes for one 352-byte template and 804 for two; keyed frames add 6.
        Dim STR_ARRAY() As Byte
        Dim STR_SEND() As Byte
        Dim intCount As Integer

        ' These rejections set __Result to -9. Every index and mode is later stored in one byte,
        ' so each must be 0 to 255.
        If CardID.Trim.Length > 10 Or _
           FirstName.Trim.Length > 15 Or _
           LastName.Trim.Length > 15 Or _
           EmployeeID.Trim.Length > 15 Or _
           idxGroup < 0 Or idxGroup > 255 Or _
           idxDesignation < 0 Or idxDesignation > 255 Or _
           idxDepartment < 0 Or idxDepartment > 255 Or _
           WorkMode < 0 Or WorkMode > 6 Or _
           RegisterMode < 0 Or RegisterMode > 4 Then
            RegUserData = False
            __Result = -9
            Exit Function
        End If

        ' Both times are split at the first colon below, so each must contain one.
        If InStr(WorkTimeStart, ":") = 0 Or InStr(WorkTimeEnd, ":") = 0 Then
            RegUserData = False
            __Result = -9
            Exit Function
        End If

        'Test CardID Neu ky tu phi so (Sai dinh dang - Exit)

        Dim tmpCardID As Long

        ' The card number is sent as four bytes, so CUInt rejects anything that is not numeric or
        ' not between 0 and 4294967295.
        Try
            tmpCardID = CUInt(CardID)
        Catch ex As Exception

            RegUserData = False

            __Result = -9
            Exit Function
        End Try

        'End Test CardID

        'Init Array
        ReDim STR_ARRAY(512)

        'Create Socket
        Dim m_clientSocket As New System.Net.Sockets.Socket( _
            AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Dim SystemPassword(9) As Byte

        'Data User
        Dim STR_FirstName(14) As Byte
        Dim STR_LastName(14) As Byte
        Dim STR_EmployeeID(14) As Byte

        Dim strEncoding As Encoding

        ' Names use the system ANSI code page and only the first 15 bytes are sent, so multi-byte
        ' characters can cut a name short of 15 characters.
        strEncoding = Encoding.Default
        STR_FirstName = System.Text.Encoding.GetEncoding(strEncoding.HeaderName).GetBytes(Left(FirstName, 15).ToCharArray)
        STR_LastName = System.Text.Encoding.GetEncoding(strEncoding.HeaderName).GetBytes(Left(LastName, 15).ToCharArray)
        ' Employee ID and password are ASCII, so characters outside it are sent as '?'.
        STR_EmployeeID = System.Text.Encoding.ASCII.GetBytes(Left(EmployeeID, 15).ToCharArray)
        SystemPassword = System.Text.Encoding.ASCII.GetBytes(Left(Password, 10).ToCharArray)

        'Connect to terminal
        Try
            m_clientSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            m_clientSocket.ReceiveBufferSize = 512
            m_clientSocket.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                'Data Send
                ReDim STR_SEND(99 + NF * TemplateSize)
                STR_SEND(0) = 6
                STR_SEND(1) = 2
                ' The length field counts the whole frame, header, checksum and end byte included,
                ' and must stay equal to the array size set above.
                CalcIntToNByte(CType(100 + NF * TemplateSize, UInt32), STR_SEND, 2, 5)

                ' TerminalID must fit one byte.
                STR_SEND(6) = Me.TerminalID
                STR_SEND(7) = &HAB

                'Card ID
                CalcIntToNByte(CType(tmpCardID, UInt32), STR_SEND, 8, 11)
                If OverWrite = True Then
                    STR_SEND(12) = 1
                Else
                    STR_SEND(12) = 0
                End If
                STR_SEND(13) = idxDesignation
                STR_SEND(14) = idxDepartment

                'Data 8 Byte
                For intCount = 15 To 22
                    STR_SEND(intCount) = 0
                Next intCount

                'Data First Name
                If STR_FirstName.Length < 15 Then ReDim Preserve STR_FirstName(14)
                ' Shorter names were zero-padded to 15 bytes, so an empty name sends 15 zero
                ' bytes.
                For intCount = 23 To 37
                    STR_SEND(intCount) = STR_FirstName(intCount - 23)
                Next intCount

                'Data Last Name
                If STR_LastName.Length < 15 Then ReDim Preserve STR_LastName(14)
                For intCount = 38 To 52
                    STR_SEND(intCount) = STR_LastName(intCount - 38)
                Next intCount

                'Data other
                STR_SEND(53) = idxGroup
                If Status = True Then
                    STR_SEND(54) = 1
                Else
                    STR_SEND(54) = 0
                End If

                'Work Mode - Default: 3
                'All Day/Comming Time/Leaving Time/Blocked/Group1/Group2/User Defined
                STR_SEND(55) = WorkMode

                'Working Time Area 1
                STR_SEND(56) = CType(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1), Integer)
                ' With "08:30" the colon is at position 3, so byte 56 gets 8 and this line takes
                ' the last 5 - 3 = 2 characters, giving 30. Each part must be numeric and 0 to
                ' 255.
                STR_SEND(57) = CType(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")), Integer)
                STR_SEND(58) = CType(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1), Integer)
                STR_SEND(59) = CType(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")), Integer)

                'Data EmployeeID
                If STR_EmployeeID.Length < 15 Then ReDim Preserve STR_EmployeeID(14)
                For intCount = 60 To 74
                    STR_SEND(intCount) = STR_EmployeeID(intCount - 60)
                Next intCount

                'Data other(2) Byte
                STR_SEND(75) = 0
                STR_SEND(76) = 0

                'Login Mode: Normal Match / Advanced Match / Card Match
                STR_SEND(77) = RegisterMode

                ' Using Check Expire Time
                ' Vân tay được điều khiển từ xa khi kiểm tra thời gian sử dụng tập tin cấu hình.
                ' Check Expire Time 'Bat - Tat
                ' Default ko kiem tra thoi han
                ' 0: Disable, 1: Enable
                If CheckExpire = False Then
                    ' With expiry off, both dates are still sent, as today's date, because the
                    ' fields are fixed in the frame.
                    STR_SEND(78) = 0

                    'Start Date
                    'Year (ko co 2000)
                    STR_SEND(79) = Now.Year - 2000
                    STR_SEND(80) = Now.Month
                    STR_SEND(81) = Now.Day

                    'End Date
                    'Year (ko co 2000)
                    STR_SEND(82) = Now.Year - 2000
                    STR_SEND(83) = Now.Month
                    STR_SEND(84) = Now.Day
                Else
                    STR_SEND(78) = 1

                    'Start Date
                    'Year (ko co 2000)
                    If ExpireDateStart.Year >= 2000 Then
                        ' A year Y from 2000 on is sent as Y - 2000, e.g. 2030 gives 30. Earlier
                        ' years go unchanged, so the default date, year 1, is sent as 1.
                        STR_SEND(79) = ExpireDateStart.Year - 2000
                    Else
                        STR_SEND(79) = ExpireDateStart.Year
                    End If
                    STR_SEND(80) = ExpireDateStart.Month
                    STR_SEND(81) = ExpireDateStart.Day

                    'End Date
                    'Year (ko co 2000)
                    If ExpireDateEnd.Year >= 2000 Then
                        STR_SEND(82) = ExpireDateEnd.Year - 2000
                    Else
                        STR_SEND(82) = ExpireDateEnd.Year
                    End If
                    STR_SEND(83) = ExpireDateEnd.Month
                    STR_SEND(84) = ExpireDateEnd.Day
                End If

                'Password
                If SystemPassword.Length < 10 Then ReDim Preserve SystemPassword(9)
                ' The password is cut to ten characters and zero-padded to ten bytes.
                For intCount = 85 To 94
                    STR_SEND(intCount) = SystemPassword(intCount - 85)
                Next intCount

                'Finger NF (Byte)
                STR_SEND(95) = NF

                'Template Size (2 Byte)
                CalcIntToNByte(CType(TemplateSize, UInt32), STR_SEND, 96, 97)

                ' The checksum is computed from the buffer as it stands, so it must follow every
                ' payload write. The end byte 3 goes last.
                Select Case NF
                    Case Is = 0
                        STR_SEND(98) = CheckSum(STR_SEND, UBound(STR_SEND))
                        STR_SEND(99) = 3
                    Case Is = 1
                        ' ReDim Preserve on the ByVal array rebinds only the local variable, so
                        ' the caller's array is unchanged. Short data is zero-padded, extra
                        ' elements are ignored, and each element must be 0 to 255.
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For intCount = 98 To 97 + TemplateSize
                            STR_SEND(intCount) = FingerData(intCount - 98)
                        Next intCount
                        STR_SEND(TemplateSize + 98) = CheckSum(STR_SEND, UBound(STR_SEND))
                        STR_SEND(TemplateSize + 99) = 3
                    Case Is = 2
                        ' Two templates are read back to back: the first TemplateSize elements,
                        ' then the next TemplateSize.
                        If FingerData.Length < TemplateSize * 2 Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        For intCount = 98 To 97 + TemplateSize * 2
                            STR_SEND(intCount) = FingerData(intCount - 98)
                        Next intCount
                        STR_SEND(TemplateSize * 2 + 98) = CheckSum(STR_SEND, UBound(STR_SEND))
                        STR_SEND(TemplateSize * 2 + 99) = 3
                End Select

                'Send Data
                m_clientSocket.Send(STR_SEND)

                'Receive Allow Data
                ReceiveReply(m_clientSocket, STR_ARRAY)

                'Disconnect
                m_clientSocket.Close()
            Else
                'Data Send
                If __AccessKey.Trim.Length <> 17 Then
                    RegUserData = False
                    __Result = -9
                    Exit Function
                End If
                '1. Get All Data Interface
                '2. Send Data
                ReDim STR_SEND(99 + NF * TemplateSize + 6)
                STR_SEND(0) = 6
                STR_SEND(1) = 2
                CalcIntToNByte(CType(100 + NF * TemplateSize + 6, UInt32), STR_SEND, 2, 5)

                STR_SEND(6) = Me.TerminalID
                STR_SEND(7) = &HAB

                '.AccessKey
                STR_SEND(8) = Convert.ToInt32(Microsoft.VisualBasic.Left$(AccessKey, 2), 16)
                ' With the line above, key bytes come from character positions 1, 4, 7, 10, 13 and
                ' 16, so the characters between pairs are ignored. For example,
                ' "0A-0B-0C-0D-0E-0F" gives bytes 10 to 15. A pair that isn't hex throws
                ' FormatException, which the SocketException handler does not catch.
                STR_SEND(9) = Convert.ToInt32(Mid$(AccessKey, 4, 2), 16)
                STR_SEND(10) = Convert.ToInt32(Mid$(AccessKey, 7, 2), 16)
                STR_SEND(11) = Convert.ToInt32(Mid$(AccessKey, 10, 2), 16)
                STR_SEND(12) = Convert.ToInt32(Mid$(AccessKey, 13, 2), 16)
                STR_SEND(13) = Convert.ToInt32(Microsoft.VisualBasic.Right$(AccessKey, 2), 16)

                'Card ID
                CalcIntToNByte(CType(tmpCardID, UInt32), STR_SEND, 14, 17)

                If OverWrite = True Then
                    STR_SEND(18) = 1
                Else
                    STR_SEND(18) = 0
                End If

                STR_SEND(19) = idxDesignation
                STR_SEND(20) = idxDepartment

                'Data 8 Byte
                For intCount = 21 To 28
                    STR_SEND(intCount) = 0
                Next intCount

                'Data First Name
                If STR_FirstName.Length < 15 Then ReDim Preserve STR_FirstName(14)
                For intCount = 29 To 43
                    STR_SEND(intCount) = STR_FirstName(intCount - 29)
                Next intCount

                'Data Last Name
                If STR_LastName.Length < 15 Then ReDim Preserve STR_LastName(14)
                For intCount = 44 To 58
                    STR_SEND(intCount) = STR_LastName(intCount - 44)
                Next intCount

                'Data other
                STR_SEND(59) = idxGroup
                If Status = True Then
                    STR_SEND(60) = 1
                Else
                    STR_SEND(60) = 0
                End If

                'Work Mode - Default: 3
                'All Day/Comming Time/Leaving Time/Blocked/Group1/Group2/User Defined
                STR_SEND(61) = WorkMode

                'Working Time Area 1
                STR_SEND(62) = CType(Left(WorkTimeStart, InStr(WorkTimeStart, ":") - 1), Integer)
                STR_SEND(63) = CType(Right(WorkTimeStart, WorkTimeStart.Trim.Length - InStr(WorkTimeStart, ":")), Integer)
                STR_SEND(64) = CType(Left(WorkTimeEnd, InStr(WorkTimeEnd, ":") - 1), Integer)
                STR_SEND(65) = CType(Right(WorkTimeEnd, WorkTimeEnd.Trim.Length - InStr(WorkTimeEnd, ":")), Integer)

                'Data EmployeeID
                If STR_EmployeeID.Length < 15 Then ReDim Preserve STR_EmployeeID(14)
                For intCount = 66 To 80
                    STR_SEND(intCount) = STR_EmployeeID(intCount - 66)
                Next intCount

                'Data other(2) Byte
                STR_SEND(81) = 0
                STR_SEND(82) = 0

                'Login Mode: Normal Match / Advanced Match / Card Match
                STR_SEND(83) = RegisterMode

                ' Using Check Expire Time
                ' Vân tay được điều khiển từ xa khi kiểm tra thời gian sử dụng tập tin cấu hình.
                ' Check Expire Time 'Bat - Tat
                ' Default ko kiem tra thoi han
                ' 0: Disable, 1: Enable
                If CheckExpire = False Then
                    STR_SEND(84) = 0

                    'Start Date
                    'Year (ko co 2000)
                    STR_SEND(85) = Now.Year - 2000
                    STR_SEND(86) = Now.Month
                    STR_SEND(87) = Now.Day

                    'End Date
                    'Year (ko co 2000)
                    STR_SEND(88) = Now.Year - 2000
                    STR_SEND(89) = Now.Month
                    STR_SEND(90) = Now.Day
                Else
                    STR_SEND(84) = 1

                    'Start Date
                    'Year (ko co 2000)
                    If ExpireDateStart.Year >= 2000 Then
                        STR_SEND(85) = ExpireDateStart.Year - 2000
                    Else
                        STR_SEND(85) = ExpireDateStart.Year
                    End If
                    STR_SEND(86) = ExpireDateStart.Month
                    STR_SEND(87) = ExpireDateStart.Day

                    'End Date
                    'Year (ko co 2000)
                    If ExpireDateEnd.Year >= 2000 Then
                        STR_SEND(88) = ExpireDateEnd.Year - 2000
                    Else
                        STR_SEND(88) = ExpireDateEnd.Year
                    End If
                    STR_SEND(89) = ExpireDateEnd.Month
                    STR_SEND(90) = ExpireDateEnd.Day
                End If

                'Password
                If SystemPassword.Length < 10 Then ReDim Preserve SystemPassword(9)
                For intCount = 91 To 100
                    STR_SEND(intCount) = SystemPassword(intCount - 91)
                Next intCount

                'Finger NF (Byte)
                STR_SEND(101) = NF

                'Template Size (2 Byte)
                CalcIntToNByte(CType(TemplateSize, UInt32), STR_SEND, 102, 103)

                ' Same layout as the unkeyed frame shifted by six: NF at 101, size at 102 and 103,
                ' templates from 104.
                Select Case NF
                    Case Is = 0
                        STR_SEND(104) = CheckSum(STR_SEND, UBound(STR_SEND))
                        STR_SEND(105) = 3
                    Case Is = 1
                        If FingerData.Length < TemplateSize Then ReDim Preserve FingerData(TemplateSize - 1)
                        For intCount = 104 To 103 + TemplateSize
                            STR_SEND(intCount) = FingerData(intCount - 104)
                        Next intCount
                        STR_SEND(TemplateSize + 104) = CheckSum(STR_SEND, UBound(STR_SEND))
                        STR_SEND(TemplateSize + 105) = 3
                    Case Is = 2
                        If FingerData.Length < TemplateSize * 2 Then ReDim Preserve FingerData(TemplateSize * 2 - 1)
                        For intCount = 104 To 103 + TemplateSize * 2
                            STR_SEND(intCount) = FingerData(intCount - 104)
                        Next intCount
                        STR_SEND(TemplateSize * 2 + 104) = CheckSum(STR_SEND, UBound(STR_SEND))
                        STR_SEND(TemplateSize * 2 + 105) = 3
                End Select

                'Send Data
                m_clientSocket.Send(STR_SEND)

                'Receive Allow Data
                ReceiveReply(m_clientSocket, STR_ARRAY)

                'Disconnect
                m_clientSocket.Close()
            End If

            'Set Result
            __Result = STR_ARRAY(7)

            ' The reply is read into the 513-byte buffer. Byte 7 holds the terminal's result code,
            ' and only 0 counts as success.
            Select Case STR_ARRAY(7)

                Case Is = 0
                    Return True
                Case Else
                    Return False

            End Select

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            m_clientSocket.Close()
        End Try

    End Function


    ' Phuong thuc: GetUserData
    ' Vai tro: Get dữ liệu của user
    ' Tham so:
    '       ByVal CardID As String (ID chu the, 10 ky tu dai dien 10 chu so)
    ' Gia tri tra ve: Du lieu user (Byte array), loi: mang 1 byte (255)
    ' Gia tri nguyen mau: GetUserData(CardID)
    ' Ngay lap: 28/11/2007
    Public Function GetUserData(ByVal CardID As String)
        ' Returns the reply from byte 9 onward, or the one-byte array {255} on any rejection or
        ' error, so callers must check the length. The return type is Object since the declaration
        ' has no As clause. The request is 14 bytes unkeyed or 20 keyed, with command &HDB and the
        ' four-byte card number.
        Dim STR_ARRAY(1024) As Byte
        Dim STR_SEND() As Byte

        Dim STR_Receive() As Byte
        Dim i As Integer
        Dim m_clientSocket As New System.Net.Sockets.Socket( _
            AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Dim err_code(0) As Byte
        err_code(0) = 255

        If CardID.Trim.Length > 10 Then
            GetUserData = err_code
            __Result = -9
            Exit Function
        End If

        'Test CardID Neu ky tu phi so (Sai dinh dang - Exit)

        Dim tmpCardID As Long


        Try
            tmpCardID = CUInt(CardID)
        Catch ex As Exception
            GetUserData = err_code
            __Result = -9
            Exit Function
        End Try

        'End Test CardID

        'Connect to terminal
        Try
            m_clientSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            m_clientSocket.ReceiveBufferSize = 1024
            m_clientSocket.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then

                ReDim STR_SEND(13)
                STR_SEND(0) = 6
                STR_SEND(1) = 2
                CalcIntToNByte(CType(14, UInt32), STR_SEND, 2, 5)
                STR_SEND(6) = TerminalID
                STR_SEND(7) = &HDB

                'Card ID
                CalcIntToNByte(CType(tmpCardID, UInt32), STR_SEND, 8, 11)
                STR_SEND(12) = CheckSum(STR_SEND, UBound(STR_SEND))
                STR_SEND(13) = 3

                'Send Data
                m_clientSocket.Send(STR_SEND)
                ' ReceiveReply reads the whole record on both paths; only this one pauses first.
                System.Threading.Thread.Sleep(500)
                'Receive Allow Data
                ReceiveReply(m_clientSocket, STR_ARRAY)

                'Disconnect
                m_clientSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    GetUserData = err_code
                    __Result = -9
                    Exit Function
                End If

                Dim STR_SendData As Byte()
                'start write them
                ReDim STR_SendData(19)
                STR_SendData(0) = 6
                STR_SendData(1) = 2
                CalcIntToNByte(CType(20, UInt32), STR_SendData, 2, 5)
                STR_SendData(6) = TerminalID
                STR_SendData(7) = &HDB

                '.AccessKey
                STR_SendData(8) = Convert.ToInt32(Microsoft.VisualBasic.Left$(AccessKey, 2), 16)
                STR_SendData(9) = Convert.ToInt32(Mid$(AccessKey, 4, 2), 16)
                STR_SendData(10) = Convert.ToInt32(Mid$(AccessKey, 7, 2), 16)
                STR_SendData(11) = Convert.ToInt32(Mid$(AccessKey, 10, 2), 16)
                STR_SendData(12) = Convert.ToInt32(Mid$(AccessKey, 13, 2), 16)
                STR_SendData(13) = Convert.ToInt32(Microsoft.VisualBasic.Right$(AccessKey, 2), 16)

                'Card ID
                CalcIntToNByte(CType(tmpCardID, UInt32), STR_SendData, 14, 17)
                STR_SendData(18) = CheckSum(STR_SendData, UBound(STR_SendData))
                STR_SendData(19) = 3

                'Send Data
                m_clientSocket.Send(STR_SendData)

                'Receive Allow Data
                ReceiveReply(m_clientSocket, STR_ARRAY)

                'Disconnect
                m_clientSocket.Close()
            End If

            ' Keyed and unkeyed replies are parsed at the same offsets.
            __Result = STR_ARRAY(7)

            Select Case STR_ARRAY(7)

                Case Is = 0
                    'Kiem tra neu co van tay
                    Dim FingerLength As Integer
                    ' The template length is big-endian in reply bytes 96 and 97. Each byte
                    ' becomes two hex digits, e.g. 01 and 60 form "0160".
                    FingerLength = CType(HexToDec(Hex(STR_ARRAY(96)).Trim.PadLeft(2, CType("0", Char)) + Hex(STR_ARRAY(97)).Trim.PadLeft(2, CType("0", Char))), Integer)
                    Dim ReceiveLength As Integer
                    ' NF is reply byte 95. With no templates the record is 86 bytes, otherwise 89
                    ' + length * NF, e.g. 89 + 352 * 2 = 793.
                    If STR_ARRAY(95) = 0 Then ReceiveLength = 86 Else ReceiveLength = 89 + FingerLength * STR_ARRAY(95)
                    ' The copy starts at reply byte 9, so at most 1025 - 9 = 1016 bytes fit. With
                    ' two templates, a length above 463 returns the error array.
                    If FingerLength < 0 Or ReceiveLength > STR_ARRAY.Length - 9 Then
                        Return (err_code)
                    End If
                    ReDim STR_Receive(ReceiveLength - 1)


                    For i = 0 To STR_Receive.Length - 1
                        STR_Receive(i) = STR_ARRAY(i + 9)
                    Next i
                    Return (STR_Receive)
                Case Else
                    Return (err_code)
            End Select

        Catch ex As SocketException
            __Result = -5
            Return (err_code)
        Finally
            m_clientSocket.Close()
        End Try

    End Function


    ' Phuong thuc: AddDepartment
    ' Vai tro: Them bo phan
    ' Tham so:
    '       ByVal idxDepartment(Integer)
    '       ByVal Department(String) 
    '           (name bo phan, gioi han 15 ky tu, phan biet ki tu hoa thuong)
    ' Gia tri tra ve: True | False (Boolean)
    ' Gia tri nguyen mau: AddDepartment(idxDepartment, Department)
    ' Ngay lap: 28/11/2007
    Public Function AddDepartment(ByVal idxDepartment As Integer, _
                           ByVal Department As String) As Boolean
        ' Command &HAD carries a one-byte department index and a 15-byte zero-padded name. Frames
        ' are 26 bytes unkeyed and 32 keyed.
        Dim STR_ARRAY(512) As Byte
        Dim m_clientSocket As New System.Net.Sockets.Socket( _
            AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        'Data Department
        Dim STR_Department(14) As Byte

        Dim strEncoding As Encoding

        strEncoding = Encoding.Default

        ' The index goes into the byte at offset 8 or 14, so it must be 0 to 255.
        If idxDepartment < 0 Or idxDepartment > 255 Or Department.Trim.Length > 15 Then
            AddDepartment = False
            __Result = -9
            Exit Function
        End If

        ' The ANSI code page is used as for user names, and only the first 15 bytes are sent.
        STR_Department = System.Text.Encoding.GetEncoding(strEncoding.HeaderName).GetBytes(Left(Department, 15).ToCharArray)
        If STR_Department.Length < 15 Then ReDim Preserve STR_Department(14)

        'Connect to terminal
        Try
            m_clientSocket.ReceiveTimeout = __INT_ReceiveTimeOut
            m_clientSocket.ReceiveBufferSize = 512
            m_clientSocket.Connect(Me.IPAddress, Me.Port)
            If __AccessKey = "" Then
                Dim STR_SendData As Byte()

                ReDim STR_SendData(25)
                STR_SendData(0) = 6
                STR_SendData(1) = 2
                CalcIntToNByte(CType(26, UInt32), STR_SendData, 2, 5)
                STR_SendData(6) = TerminalID
                STR_SendData(7) = &HAD
                STR_SendData(8) = idxDepartment
                For i As Integer = 9 To 23
                    STR_SendData(i) = STR_Department(i - 9)
                Next i
                STR_SendData(24) = CheckSum(STR_SendData, UBound(STR_SendData))
                STR_SendData(25) = 3

                'Send Data
                m_clientSocket.Send(STR_SendData)

                'Receive Allow Data
                ReceiveReply(m_clientSocket, STR_ARRAY)

                'Closed Socket
                m_clientSocket.Close()
            Else
                If __AccessKey.Trim.Length <> 17 Then
                    AddDepartment = False
                    __Result = -9
                    Exit Function
                End If
                Dim STR_SendData As Byte()
                'start write them
                ReDim STR_SendData(31)
                STR_SendData(0) = 6
                STR_SendData(1) = 2
                CalcIntToNByte(CType(32, UInt32), STR_SendData, 2, 5)
                STR_SendData(6) = TerminalID
                STR_SendData(7) = &HAD

                '.AccessKey
                STR_SendData(8) = Convert.ToInt32(Microsoft.VisualBasic.Left$(AccessKey, 2), 16)
                STR_SendData(9) = Convert.ToInt32(Mid$(AccessKey, 4, 2), 16)
                STR_SendData(10) = Convert.ToInt32(Mid$(AccessKey, 7, 2), 16)
                STR_SendData(11) = Convert.ToInt32(Mid$(AccessKey, 10, 2), 16)
                STR_SendData(12) = Convert.ToInt32(Mid$(AccessKey, 13, 2), 16)
                STR_SendData(13) = Convert.ToInt32(Microsoft.VisualBasic.Right$(AccessKey, 2), 16)


                STR_SendData(14) = idxDepartment
                For i As Integer = 15 To 29
                    STR_SendData(i) = STR_Department(i - 15)
                Next i
                STR_SendData(30) = CheckSum(STR_SendData, UBound(STR_SendData))
                STR_SendData(31) = 3

                'Send Data
                m_clientSocket.Send(STR_SendData)

                'Receive Allow Data
                ReceiveReply(m_clientSocket, STR_ARRAY)

                'Closed Socket
                m_clientSocket.Close()
            End If
            __Result = STR_ARRAY(7)

            Select Case STR_ARRAY(7)

                Case Is = 0
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As SocketException
            __Result = -5
            Return False
        Finally
            m_clientSocket.Close()
        End Try

    End Function


End Class
