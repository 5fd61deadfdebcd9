' Sends department, designation and log commands to a terminal over TCP and reads back its reply.
' Every method follows the same path: it opens a new socket to IPAddress and Port and builds a
' frame. The frame holds &H6 and &H2, a length field in bytes 2 to 5, TerminalID and a command
' byte, then six access-key bytes when a key is set, then any parameters, a CheckSum byte and &H3.
' ReceiveReply fills a reply buffer whose byte 7 is the status copied into __Result, while -9
' marks input refused before sending and -5 a SocketException. The two list getters and RetOneLog
' also copy record bytes out of the reply.
#Region "Imports"
Imports System.Text
Imports System.Net.Sockets
#End Region

Partial Public Class oTerminal

    ''' <summary>
    ''' Sends command &amp;HBD with one department code and returns True only when the reply status
    ''' is 0; __Result then holds that status, or -9 or -5.
    ''' </summary>
    Public Function DeleteOneDepartment(ByVal idxDepartment As Integer) As Boolean
        ' rep holds 513 bytes (indices 0 to 512), far more than the single status byte at index 7
        ' that this method reads.
        Dim rep(512) As Byte
        ' Each call opens its own connection, so calls share no socket state; the only state they
        ' share is __Result, which every call overwrites.
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        If idxDepartment < 0 Or idxDepartment > 255 Then
            DeleteOneDepartment = False
            Me.__Result = -9
            Exit Function
        End If
        Try
            ' Set before Connect so the timeout applies to every read ReceiveReply makes on this
            ' socket.
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            ' This sizes the socket's own buffer. ReceiveReply reads the whole reply into rep.
            s.ReceiveBufferSize = 512
            s.Connect(Me.IPAddress, Me.Port)
            ' An empty __AccessKey selects the short frame with no key bytes; any other value must
            ' trim to exactly 17 characters and selects the longer frame with six key bytes.
            If Me.__AccessKey = "" Then
                Dim D(10) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                ' Given the total frame length, 11 here for indices 0 to 10, and the index pair 2
                ' and 5, so bytes 2 to 5 are left to this call before byte 6 is written.
                Me.CalcIntToNByte(D.Length, D, 2, 5)


                ' CByte throws OverflowException when TerminalID is outside 0 to 255; only
                ' SocketException is caught below, so that exception reaches the caller.
                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HBD        'код команды
                ' CByte raises OverflowException outside 0 to 255, so such an index is refused
                ' with -9 before connecting.
                D(8) = CByte(idxDepartment) ' код отдела
                ' Computed after every payload byte is set and before the end marker is written;
                ' the result lands in the byte just before the marker at UBound(D).
                D(9) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(10) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ' rep starts zero-filled, so index 7 reads 0, the success value, unless
                ' ReceiveReply writes something there.
                ReceiveReply(s, rep)

                s.Close()


            Else
                ' Only the length of the trimmed key is checked here; a pair that is not
                ' hexadecimal makes Convert.ToInt32 throw FormatException, which is not caught.
                ' Exit Function inside Try still runs the Finally block.
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteOneDepartment = False
                    Me.__Result = -9
                    Exit Function
                End If
                ' Keyed frame of 17 bytes: header 0 to 7, key 8 to 13, department code 14,
                ' checksum 15, end marker 16.
                Dim D(16) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                ' Same length field as the short frame, now 17.
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HBD        'код команды
                ' Hex pairs are read at 1-based positions 1, 4, 7, 10 and 13 plus the last two
                ' characters, skipping one character between pairs; for a 17-character key the
                ' last pair starts at position 16. Each pair gives one byte from 00 to FF.
                D(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                D(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                D(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                D(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                D(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                D(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))

                D(14) = CByte(idxDepartment) 'параметр код отдела
                D(15) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(16) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            End If

            ' Byte 7 of the reply is the status: 0 means done, and any other value is kept in
            ' __Result for the caller. After a SocketException __Result is -5.
            Me.__Result = rep(7)
            If rep(7) = 0 Then
                DeleteOneDepartment = True
            Else
                DeleteOneDepartment = False
            End If
        Catch SE As SocketException
            Me.__Result = -5

            DeleteOneDepartment = False

            System.Diagnostics.Debug.WriteLine(SE.Message)

        Finally
            ' Runs on every path, including the early Exit Function and the SocketException, so
            ' the socket is closed even when the branch's own Close was never reached.
            s.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command &amp;HCD with no parameter and uses the same status handling as
    ''' DeleteOneDepartment.
    ''' </summary>
    Public Function DeleteAllDepartment() As Boolean
        Dim rep(512) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                ' Short frame of 10 bytes: header 0 to 7, checksum 8, end 9. With a key, the key
                ' takes bytes 8 to 13 and the frame grows to 16 bytes.
                Dim D(9) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HCD        'код команды

                D(8) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(9) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            Else
                ' A key that does not trim to 17 characters is refused with -9 after the
                ' connection is already open; Finally closes it.
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteAllDepartment = False
                    Me.__Result = -9
                    Exit Function
                End If
                Dim D(15) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HCD        'код команды
                D(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                D(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                D(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                D(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                D(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                D(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                D(14) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(15) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            End If


            ' rep(7) is a byte from 0 to 255, so a terminal status can never collide with the
            ' local codes -9 and -5.
            Me.__Result = rep(7)
            If rep(7) = 0 Then
                DeleteAllDepartment = True
            Else
                DeleteAllDepartment = False
            End If
        Catch SE As SocketException
            Me.__Result = -5
            DeleteAllDepartment = False
            System.Diagnostics.Debug.WriteLine(SE.Message)

        Finally
            s.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command &amp;HDD and returns the department records as a byte array. It returns
    ''' Nothing when the key is refused, the status is non-zero or a SocketException occurs. Having
    ''' no As clause, it returns Object.
    ''' </summary>
    Public Function GetAllDepartment()
        Dim D() As Byte
        ' 6145 bytes are enough: with at most 255 records of 16 bytes, the highest index read is
        ' 10 + 4080 - 1 = 4089.
        Dim rep(6144) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 6144
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                Dim A(9) As Byte
                A(0) = &H6        'заголовок
                A(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(A.Length, A, 2, 5)

                A(6) = CByte(Me.TerminalID)   'номер автомата
                A(7) = &HDD        'код команды

                A(8) = CByte(Me.CheckSum(A, UBound(A)))   'контрольная сумма
                A(9) = &H3                         'конец заголовка
                s.Send(A)                           'отправка сообщения
                ReceiveReply(s, rep)
                s.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    ' D has not been assigned yet, so this returns Nothing.
                    GetAllDepartment = D
                    Me.__Result = -9
                    Exit Function
                End If
                Dim A(15) As Byte
                A(0) = &H6        'заголовок
                A(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(A.Length, A, 2, 5)

                A(6) = CByte(Me.TerminalID)   'номер автомата
                A(7) = &HDD        'код команды
                A(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                A(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                A(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                A(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                A(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                A(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                A(14) = CByte(Me.CheckSum(A, UBound(A)))   'контрольная сумма
                A(15) = &H3                         'конец заголовка
                s.Send(A)                           'отправка сообщения
                ReceiveReply(s, rep)
                s.Close()
            End If

            Me.__Result = rep(7)
            If rep(7) = 0 Then
                ' rep(9) is the record count and each record takes 16 bytes from rep(10) on.
                ' Example: rep(9) = 3 gives a 48-byte D copied from rep(10) to rep(57). With
                ' rep(9) = 0, ReDim D(-1) yields an empty array rather than Nothing.
                If D Is Nothing OrElse D.Length < rep(9) * 16 Then
                    ReDim D(rep(9) * 16 - 1)
                End If
                For i As Integer = 0 To rep(9) * 16 - 1
                    D(i) = rep(i + 10)
                Next
            End If
        Catch SE As SocketException
            Me.__Result = -5

            System.Diagnostics.Debug.WriteLine(SE.Message)
        Finally
            s.Close()
        End Try
        GetAllDepartment = D
    End Function


    ''' <summary>
    ''' Sends command &amp;HAC with a designation index and a fixed 15-byte name field; returns True
    ''' only on status 0.
    ''' </summary>
    Public Function AddDesignation(ByVal idxDesignation As Integer, ByVal Designation As String) As Boolean
        Dim rep(512) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim resByte(14) As Byte
        ' On .NET Framework Encoding.Default is the system ANSI code page; on .NET Core and later
        ' it is UTF-8, so the byte count per character depends on the runtime.
        Dim en As Encoding = Encoding.Default
        ' Or does not short-circuit, so a Nothing Designation throws here even when the index is
        ' out of range. The index must fit the CByte below.
        If idxDesignation < 0 Or idxDesignation > 255 Or Designation.Trim.Length > 15 Then
            AddDesignation = False
            Me.__Result = -9
            Exit Function
        Else
            ' ReDim Preserve fixes the result at 15 bytes, padding with zeros or cutting the tail
            ' when a multi-byte encoding produced more. Example: "Clerk" in a single-byte code
            ' page gives 5 bytes plus 10 zero bytes.
            resByte = Encoding.GetEncoding(en.HeaderName).GetBytes(Left(Designation, 15).ToCharArray())
            ReDim Preserve resByte(14)
        End If
        Try
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                ' Short frame of 26 bytes: header 0 to 7, index 8, name 9 to 23, checksum 24, end
                ' 25.
                Dim D(25) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HAC        'код команды

                D(8) = CByte(idxDesignation) 'должность

                ' Copies resByte(0) to resByte(14) into the name field, so the full 15-byte padded
                ' name is always sent.
                For i As Integer = 9 To 23
                    D(i) = resByte(i - 9) 'Название должности
                Next
                D(24) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(25) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    AddDesignation = False
                    Me.__Result = -9
                    Exit Function
                End If
                ' Keyed frame of 32 bytes: key 8 to 13, index 14, name 15 to 29, checksum 30, end
                ' 31.
                Dim D(31) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HAC        'код команды
                D(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                D(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                D(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                D(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                D(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                D(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))

                D(14) = CByte(idxDesignation) 'должность
                For i As Integer = 15 To 29
                    D(i) = resByte(i - 15) 'Название должности
                Next
                D(30) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(31) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            End If


            Me.__Result = rep(7)
            If rep(7) = 0 Then
                AddDesignation = True
            Else
                AddDesignation = False
            End If
        Catch SE As SocketException
            Me.__Result = -5
            AddDesignation = False
            System.Diagnostics.Debug.WriteLine(SE.Message)
        Finally
            s.Close()
        End Try

    End Function

    'Удалить одну должность
    Public Function DeleteOneDesignation(ByVal idxDesignation As Integer) As Boolean
        ' Mirrors DeleteOneDepartment with command &HBC and a designation code; the range check,
        ' frame layout and status handling are the same.
        Dim rep(512) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' Refused before Try, so no connection is opened for an out-of-range index.
        If idxDesignation < 0 Or idxDesignation > 255 Then
            DeleteOneDesignation = False
            Me.__Result = -9
            Exit Function
        End If
        Try
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                Dim D(10) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)


                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HBC        'код команды
                D(8) = CByte(idxDesignation) 'код должности
                D(9) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(10) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()


            Else

                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteOneDesignation = False
                    Me.__Result = -9
                    Exit Function
                End If
                Dim D(16) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HBC        'код команды
                D(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                D(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                D(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                D(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                D(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                D(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                D(14) = CByte(idxDesignation) 'код должности
                D(15) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(16) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()


            End If

            Me.__Result = rep(7)
            If rep(7) = 0 Then
                DeleteOneDesignation = True
            Else
                DeleteOneDesignation = False
            End If
        Catch SE As SocketException
            Me.__Result = -5
            DeleteOneDesignation = False
            System.Diagnostics.Debug.WriteLine(SE.Message)

        Finally
            s.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command &amp;HCC with no parameter; the frame sizes are 10 bytes without a key and 16
    ''' with one.
    ''' </summary>
    Public Function DeleteAllDesignation() As Boolean
        Dim rep(512) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                Dim D(9) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HCC        'код команды

                D(8) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(9) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    DeleteAllDesignation = False
                    Me.__Result = -9
                    Exit Function
                End If
                Dim D(15) As Byte
                D(0) = &H6        'заголовок
                D(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(D.Length, D, 2, 5)

                D(6) = CByte(Me.TerminalID)   'номер автомата
                D(7) = &HCC        'код команды
                D(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                D(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                D(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                D(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                D(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                D(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                D(14) = CByte(Me.CheckSum(D, UBound(D)))   'контрольная сумма
                D(15) = &H3                         'конец заголовка
                s.Send(D)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            End If


            ' A non-zero status is passed through unchanged in __Result for the caller to inspect.
            Me.__Result = rep(7)
            If rep(7) = 0 Then
                DeleteAllDesignation = True
            Else
                DeleteAllDesignation = False
            End If
        Catch SE As SocketException
            Me.__Result = -5
            DeleteAllDesignation = False
            System.Diagnostics.Debug.WriteLine(SE.Message)

        Finally
            s.Close()
        End Try

    End Function


    ''' <summary>
    ''' Sends command &amp;HDC and returns the designation records. The reply layout and Nothing
    ''' cases match GetAllDepartment: a count at rep(9) and 16-byte records from rep(10).
    ''' </summary>
    Public Function GetAllDesignation()

        Dim D() As Byte
        Dim rep(6144) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try

            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 6144
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                Dim A(9) As Byte
                A(0) = &H6        'заголовок
                A(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(A.Length, A, 2, 5)

                A(6) = CByte(Me.TerminalID)   'номер автомата
                A(7) = &HDC        'код команды

                A(8) = CByte(Me.CheckSum(A, UBound(A)))   'контрольная сумма
                A(9) = &H3                         'конец заголовка
                s.Send(A)                           'отправка сообщения
                ReceiveReply(s, rep)
                s.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    GetAllDesignation = D
                    Me.__Result = -9
                    Exit Function
                End If
                Dim A(15) As Byte
                A(0) = &H6        'заголовок
                A(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(A.Length, A, 2, 5)

                A(6) = CByte(Me.TerminalID)   'номер автомата
                A(7) = &HDC        'код команды
                A(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                A(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                A(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                A(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                A(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                A(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                A(14) = CByte(Me.CheckSum(A, UBound(A)))   'контрольная сумма
                A(15) = &H3                         'конец заголовка
                s.Send(A)                           'отправка сообщения
                ReceiveReply(s, rep)
                s.Close()
            End If

            Me.__Result = rep(7)
            If rep(7) = 0 Then
                ' Example: rep(9) = 2 gives a 32-byte D copied from rep(10) to rep(41).
                If D Is Nothing OrElse D.Length < rep(9) * 16 Then
                    ReDim D(rep(9) * 16 - 1)
                End If
                For i As Integer = 0 To rep(9) * 16 - 1
                    D(i) = rep(i + 10)
                Next
            End If
        Catch SE As SocketException
            Me.__Result = -5

            System.Diagnostics.Debug.WriteLine(SE.Message)

        Finally
            s.Close()
        End Try
        GetAllDesignation = D
    End Function

    ''' <summary>
    ''' Sends &amp;H30 when isDelete is True and &amp;H31 otherwise, and returns one 16-byte log
    ''' record on status 0. Having no As clause, it returns Object.
    ''' </summary>
    Public Function RetOneLog(ByVal isDelete As Boolean)

        Dim rep(512) As Byte
        ' Failure result: a 9-byte array with &HFF first and zeros after. It is returned for a
        ' refused key, a non-zero status or a SocketException, so a caller can tell it from a
        ' record by its length.
        Dim D(8) As Byte
        Dim s As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        D(0) = &HFF
        Try
            s.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            s.ReceiveBufferSize = 512
            s.Connect(Me.IPAddress, Me.Port)
            If Me.__AccessKey = "" Then
                Dim A(9) As Byte
                A(0) = &H6        'заголовок
                A(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(A.Length, A, 2, 5)

                A(6) = CByte(Me.TerminalID)   'номер автомата
                ' The two command codes differ only in this byte; the rest of the frame, including
                ' the checksum position, is the same for both.
                If isDelete = True Then
                    A(7) = &H30
                Else
                    A(7) = &H31
                End If

                A(8) = CByte(Me.CheckSum(A, UBound(A)))   'контрольная сумма
                A(9) = &H3                         'конец заголовка
                s.Send(A)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()


            Else


                If Me.__AccessKey.Trim.Length <> 17 Then
                    RetOneLog = D
                    Me.__Result = -9
                    Exit Function
                End If
                Dim A(15) As Byte
                A(0) = &H6        'заголовок
                A(1) = &H2        'тип сообщения (команда выполнить)
                Me.CalcIntToNByte(A.Length, A, 2, 5)

                A(6) = CByte(Me.TerminalID)   'номер автомата
                If isDelete = True Then
                    A(7) = &H30
                Else
                    A(7) = &H31
                End If
                A(8) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16)) 'МасКлюч на точке доступа
                A(9) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                A(10) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                A(11) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                A(12) = CByte(System.Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                A(13) = CByte(System.Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                A(14) = CByte(Me.CheckSum(A, UBound(A)))   'контрольная сумма
                A(15) = &H3                         'конец заголовка
                s.Send(A)                           'отправка сообщения
                ReceiveReply(s, rep)

                s.Close()

            End If

            ' The status sits at byte 7, just before the record, which starts at byte 8.
            Me.__Result = rep(7)

            If rep(7) = 0 Then
                ' ReDim without Preserve gives a fresh zeroed 16-byte array, dropping the &HFF
                ' marker. Unlike the list getters, the record starts at rep(8) and has no count
                ' byte, so it is rep(8) to rep(23).
                If D.Length < 16 Then
                    ReDim D(15)
                End If
                For i As Integer = 0 To 15
                    D(i) = rep(i + 8)
                Next
                ' Exit Function inside Try still runs Finally, so the socket is closed on success
                ' too.
                RetOneLog = D
                Exit Function
            End If
        Catch SE As SocketException
            Me.__Result = -5
            RetOneLog = D
            System.Diagnostics.Debug.WriteLine(SE.Message)
        Finally
            s.Close()
        End Try
        ' Reached on a non-zero status, so the 9-byte &HFF array is returned with __Result holding
        ' that status.
        RetOneLog = D
    End Function


End Class
