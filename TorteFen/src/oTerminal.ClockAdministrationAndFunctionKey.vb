' Sends one administration command per call to a networked terminal over a new TCP connection: set
' the date, read or set the time, change the terminal ID, reboot, or define a function key. Every
' method builds a frame of the same shape. It holds &H6 &H2, then bytes 2 to 5 handed to
' CalcIntToNByte with the frame length, then the terminal ID and a command code. An optional
' six-byte access key, the payload, a CheckSum byte and a closing &H3 follow. The frame is sent,
' the socket is passed to ReceiveReply, and reply byte 7 is copied to __Result, where zero means
' success. Local failures use negative codes: -5 for a SocketException, -9 for a bad access key or
' function-key argument, -10 for a bad time string.
Option Strict On

Imports System
Imports System.IO
Imports System.Net.Sockets

Partial Public Class oTerminal

    ''' <summary>
    ''' Sends command &amp;H11 with four date bytes: the last two decimal digits of the year, the
    ''' month, the day and DayOfWeek, which runs from 0 for Sunday to 6 for Saturday. For
    ''' 2024-03-15, a Friday, the payload is 24, 3, 15, 5.
    ''' </summary>
    Public Function SetDateToTerminal(ByVal dDay As Date) As Boolean
        Dim ReadBuffer(512) As Byte
        Dim SendBuffer() As Byte
        Dim CMDBuffer() As Byte

        ' The socket is created per call. The Finally block closes it on every exit from the Try,
        ' including the -9 return that happens after Connect has succeeded.
        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' ReceiveTimeout limits how long a synchronous receive on this socket may wait before
            ' a SocketException is raised.
            tcpSocket.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(Me.IPAddress, Me.Port)

            'Send IP Command
            If Me.__AccessKey = "" Then
                ' Without an access key the frame is 14 bytes, indices 0 to 13. CalcIntToNByte is
                ' given that same count with positions 2 and 5, and those four bytes are not set
                ' anywhere else.
                ReDim CMDBuffer(13)

                CMDBuffer(0) = &H6
                CMDBuffer(1) = &H2

                Me.CalcIntToNByte(14, CMDBuffer, 2, 5)

                CMDBuffer(6) = CByte(Me.TerminalID)
                CMDBuffer(7) = &H11
                ' Right(...,2) keeps the last two digits of the year, so 2024 becomes 24, and 2007
                ' becomes "07", which CInt turns into 7.
                CMDBuffer(8) = CByte(CInt(Microsoft.VisualBasic.Right(dDay.Year.ToString, 2)))
                CMDBuffer(9) = CByte(dDay.Month)
                CMDBuffer(10) = CByte(dDay.Day)
                CMDBuffer(11) = CByte(dDay.DayOfWeek)
                ' CheckSum receives the buffer and its upper bound, 13. At this point index 13
                ' still holds zero, because the &H3 terminator is written only on the next line.
                ' Moving the terminator above this line would change what CheckSum sees.
                CMDBuffer(12) = CByte(Me.CheckSum(CMDBuffer, UBound(CMDBuffer)))
                CMDBuffer(13) = &H3

                tcpSocket.Send(CMDBuffer)
                ReceiveReply(tcpSocket, ReadBuffer)

                ' Closing here and again in Finally is allowed, since a Socket may be closed more
                ' than once.
                tcpSocket.Close()
            Else
                ' The key must be 17 characters after trimming: six two-digit hex pairs with one
                ' separator between each, such as 1A-2B-3C-4D-5E-6F. Any other length returns -9
                ' without sending anything.
                If Me.__AccessKey.Trim.Length <> 17 Then
                    Me.__Result = -9
                    Return False
                Else
                    ' With a key the frame grows by six bytes to 20, and the date payload moves
                    ' from index 8 to index 14.
                    ReDim SendBuffer(19)

                    SendBuffer(0) = &H6
                    SendBuffer(1) = &H2

                    Me.CalcIntToNByte(20, SendBuffer, 2, 5)

                    SendBuffer(6) = CByte(Me.TerminalID)
                    SendBuffer(7) = &H11
                    ' The hex pairs sit at 1-based positions 1, 4, 7, 10, 13 and 16, so the
                    ' separators are skipped. 1A-2B-3C-4D-5E-6F yields 26, 43, 60, 77, 94, 111. A
                    ' non-hex pair makes Convert.ToInt32 throw FormatException, which the
                    ' SocketException handler does not catch.
                    SendBuffer(8) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16))
                    SendBuffer(9) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                    SendBuffer(10) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                    SendBuffer(11) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                    SendBuffer(12) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                    SendBuffer(13) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                    SendBuffer(14) = CByte(CInt(Microsoft.VisualBasic.Right(dDay.Year.ToString, 2)))
                    SendBuffer(15) = CByte(dDay.Month)
                    SendBuffer(16) = CByte(dDay.Day)
                    SendBuffer(17) = CByte(dDay.DayOfWeek)
                    SendBuffer(18) = CByte(Me.CheckSum(SendBuffer, UBound(SendBuffer)))
                    SendBuffer(19) = &H3

                    tcpSocket.Send(SendBuffer)
                    ReceiveReply(tcpSocket, ReadBuffer)

                    tcpSocket.Close()
                End If
            End If

            ' Both frame branches meet here. This point is reached only after ReceiveReply has
            ' returned, because the -9 path has already left the method.
            Me.__Result = CInt(ReadBuffer(7))
            If ReadBuffer(7) = 0 Then
                Return True
            End If

            Return False
        Catch ex As SocketException
            ' Failures to connect or send surface as SocketException and are reported as -5. Other
            ' exception types propagate after Finally closes the socket.
            Me.__Result = -5
            Return False
        Finally
            tcpSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;H12 with no payload and formats reply bytes 8, 9 and 10 as hour, minute
    ''' and second. Failures return the string "-1", except a wrongly sized access key, which
    ''' returns "-9". __Result holds the detailed code in every case.
    ''' </summary>
    Public Function QueryTimeOfTheTerminal() As String
        Dim ReadBuffer(512) As Byte
        Dim SendBuffer() As Byte
        Dim CMDBuffer() As Byte

        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            tcpSocket.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(Me.IPAddress, Me.Port)

            'Send IP Command
            If Me.__AccessKey = "" Then
                ' The frame without a key is 10 bytes: header and length, ID, command, checksum at
                ' 8 and terminator at 9.
                ReDim CMDBuffer(9)

                CMDBuffer(0) = &H6
                CMDBuffer(1) = &H2

                Me.CalcIntToNByte(10, CMDBuffer, 2, 5)

                CMDBuffer(6) = CByte(Me.TerminalID)
                CMDBuffer(7) = &H12
                CMDBuffer(8) = CByte(Me.CheckSum(CMDBuffer, UBound(CMDBuffer)))
                CMDBuffer(9) = &H3

                tcpSocket.Send(CMDBuffer)
                ReceiveReply(tcpSocket, ReadBuffer)

                tcpSocket.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    Me.__Result = -9
                    Return "-9"
                Else
                    ' The keyed frame is 16 bytes, with the six key bytes at indices 8 to 13.
                    ReDim SendBuffer(15)

                    SendBuffer(0) = &H6
                    SendBuffer(1) = &H2

                    Me.CalcIntToNByte(16, SendBuffer, 2, 5)

                    SendBuffer(6) = CByte(Me.TerminalID)
                    SendBuffer(7) = &H12
                    SendBuffer(8) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16))
                    SendBuffer(9) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                    SendBuffer(10) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                    SendBuffer(11) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                    SendBuffer(12) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                    SendBuffer(13) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                    SendBuffer(14) = CByte(Me.CheckSum(SendBuffer, UBound(SendBuffer)))
                    SendBuffer(15) = &H3

                    tcpSocket.Send(SendBuffer)
                    ReceiveReply(tcpSocket, ReadBuffer)

                    tcpSocket.Close()
                End If
            End If

            Me.__Result = CInt(ReadBuffer(7))
            If ReadBuffer(7) = 0 Then
                ' Each byte is written in decimal and padded to two digits, so 9, 5, 7 becomes
                ' "09:05:07". A value above 99 would print as three digits.
                Return ReadBuffer(8).ToString.PadLeft(2, "0"c) & ":" & ReadBuffer(9).ToString.PadLeft(2, "0"c) & ":" & ReadBuffer(10).ToString.PadLeft(2, "0"c)
            Else
                Return "-1"
            End If
        Catch ex As SocketException
            Me.__Result = -5
            Return "-1"
        Finally
            tcpSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;H13 with hour, minute and second taken from characters 1-2, 4-5 and 7-8
    ''' of an HH:MM:SS style string, skipping the separators. "08:30:15" sends 8, 30, 15.
    ''' </summary>
    Public Function SetTimeToTerminal(ByVal setTime As String) As Boolean
        Dim ReadBuffer(512) As Byte
        Dim SendBuffer() As Byte
        Dim CMDBuffer() As Byte

        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' This check runs before Connect, so a wrong length returns -10 with no network
            ' traffic. Only the trimmed length is checked. Non-numeric parts make CInt throw
            ' InvalidCastException, and values above 255 make CByte throw OverflowException; the
            ' SocketException handler catches neither.
            If setTime.Trim.Length <> 8 Then
                Me.__Result = -10
                Return False
            End If

            tcpSocket.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(Me.IPAddress, Me.Port)

            'Send IP Command
            If Me.__AccessKey = "" Then
                ' The frame without a key is 13 bytes, with the time bytes at 8 to 10 and the
                ' checksum at 11.
                ReDim CMDBuffer(12)

                CMDBuffer(0) = &H6
                CMDBuffer(1) = &H2

                Me.CalcIntToNByte(13, CMDBuffer, 2, 5)

                CMDBuffer(6) = CByte(Me.TerminalID)
                CMDBuffer(7) = &H13
                CMDBuffer(8) = CByte(CInt(Microsoft.VisualBasic.Left(setTime, 2)))
                CMDBuffer(9) = CByte(CInt(Mid(setTime, 4, 2)))
                CMDBuffer(10) = CByte(CInt(Microsoft.VisualBasic.Right(setTime, 2)))
                CMDBuffer(11) = CByte(Me.CheckSum(CMDBuffer, UBound(CMDBuffer)))
                CMDBuffer(12) = &H3

                tcpSocket.Send(CMDBuffer)
                ReceiveReply(tcpSocket, ReadBuffer)

                tcpSocket.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    Me.__Result = -9
                    Return False
                Else
                    ' The keyed frame is 19 bytes, and the time bytes move to indices 14 to 16.
                    ReDim SendBuffer(18)

                    SendBuffer(0) = &H6
                    SendBuffer(1) = &H2

                    Me.CalcIntToNByte(19, SendBuffer, 2, 5)

                    SendBuffer(6) = CByte(Me.TerminalID)
                    SendBuffer(7) = &H13
                    SendBuffer(8) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16))
                    SendBuffer(9) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                    SendBuffer(10) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                    SendBuffer(11) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                    SendBuffer(12) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                    SendBuffer(13) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                    SendBuffer(14) = CByte(CInt(Microsoft.VisualBasic.Left(setTime, 2)))
                    SendBuffer(15) = CByte(CInt(Mid(setTime, 4, 2)))
                    SendBuffer(16) = CByte(CInt(Microsoft.VisualBasic.Right(setTime, 2)))
                    SendBuffer(17) = CByte(Me.CheckSum(SendBuffer, UBound(SendBuffer)))
                    SendBuffer(18) = &H3

                    tcpSocket.Send(SendBuffer)
                    ReceiveReply(tcpSocket, ReadBuffer)

                    tcpSocket.Close()
                End If
            End If

            Me.__Result = CInt(ReadBuffer(7))
            If ReadBuffer(7) = 0 Then
                Return True
            End If

            Return False
        Catch ex As SocketException
            Me.__Result = -5
            Return False
        Finally
            tcpSocket.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends command &amp;H27, addressed to the current TerminalID, with the new ID as its only
    ''' payload byte. Me.TerminalID is not updated here, so later calls still address the old ID
    ''' unless the caller changes it. NewTerminalID must fit in 0 to 255, or CByte throws
    ''' OverflowException, which this method does not catch.
    ''' </summary>
    Public Function ChangeTerminalID(ByVal NewTerminalID As Integer) As Boolean
        Dim ReadBuffer(512) As Byte
        Dim SendBuffer() As Byte
        Dim CMDBuffer() As Byte

        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            tcpSocket.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(Me.IPAddress, Me.Port)

            'Send IP Command
            If Me.__AccessKey = "" Then
                ' The frame without a key is 11 bytes, with the new ID at 8 and the checksum at 9.
                ReDim CMDBuffer(10)

                CMDBuffer(0) = &H6
                CMDBuffer(1) = &H2

                Me.CalcIntToNByte(11, CMDBuffer, 2, 5)

                CMDBuffer(6) = CByte(Me.TerminalID)
                CMDBuffer(7) = &H27
                CMDBuffer(8) = CByte(NewTerminalID)
                CMDBuffer(9) = CByte(Me.CheckSum(CMDBuffer, UBound(CMDBuffer)))
                CMDBuffer(10) = &H3

                tcpSocket.Send(CMDBuffer)
                ReceiveReply(tcpSocket, ReadBuffer)

                tcpSocket.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    Me.__Result = -9
                    Return False
                Else
                    ' The keyed frame is 17 bytes, with the new ID at index 14 and the checksum at
                    ' 15.
                    ReDim SendBuffer(16)

                    SendBuffer(0) = &H6
                    SendBuffer(1) = &H2

                    Me.CalcIntToNByte(17, SendBuffer, 2, 5)

                    SendBuffer(6) = CByte(Me.TerminalID)
                    SendBuffer(7) = &H27
                    SendBuffer(8) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16))
                    SendBuffer(9) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                    SendBuffer(10) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                    SendBuffer(11) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                    SendBuffer(12) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                    SendBuffer(13) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                    SendBuffer(14) = CByte(NewTerminalID)
                    SendBuffer(15) = CByte(Me.CheckSum(SendBuffer, UBound(SendBuffer)))
                    SendBuffer(16) = &H3

                    tcpSocket.Send(SendBuffer)
                    ReceiveReply(tcpSocket, ReadBuffer)

                    tcpSocket.Close()
                End If
            End If

            Me.__Result = CInt(ReadBuffer(7))
            If ReadBuffer(7) = 0 Then
                Return True
            End If

            Return False
        Catch ex As SocketException
            Me.__Result = -5
            Return False
        Finally
            tcpSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;H28 with no payload. Apart from the command code, its frames match those
    ''' of QueryTimeOfTheTerminal: 10 bytes without a key and 16 with one.
    ''' </summary>
    Public Function TerminalReboot() As Boolean
        Dim ReadBuffer(512) As Byte
        Dim SendBuffer() As Byte
        Dim CMDBuffer() As Byte

        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            tcpSocket.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(Me.IPAddress, Me.Port)

            'Send IP Command
            If Me.__AccessKey = "" Then
                ReDim CMDBuffer(9)

                CMDBuffer(0) = &H6
                CMDBuffer(1) = &H2

                Me.CalcIntToNByte(10, CMDBuffer, 2, 5)

                CMDBuffer(6) = CByte(Me.TerminalID)
                CMDBuffer(7) = &H28
                CMDBuffer(8) = CByte(Me.CheckSum(CMDBuffer, UBound(CMDBuffer)))
                CMDBuffer(9) = &H3

                tcpSocket.Send(CMDBuffer)
                ReceiveReply(tcpSocket, ReadBuffer)

                tcpSocket.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    Me.__Result = -9
                    Return False
                Else
                    ReDim SendBuffer(15)

                    SendBuffer(0) = &H6
                    SendBuffer(1) = &H2

                    Me.CalcIntToNByte(16, SendBuffer, 2, 5)

                    SendBuffer(6) = CByte(Me.TerminalID)
                    SendBuffer(7) = &H28
                    SendBuffer(8) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16))
                    SendBuffer(9) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                    SendBuffer(10) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                    SendBuffer(11) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                    SendBuffer(12) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                    SendBuffer(13) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                    SendBuffer(14) = CByte(Me.CheckSum(SendBuffer, UBound(SendBuffer)))
                    SendBuffer(15) = &H3

                    tcpSocket.Send(SendBuffer)
                    ReceiveReply(tcpSocket, ReadBuffer)

                    tcpSocket.Close()
                End If
            End If

            Me.__Result = CInt(ReadBuffer(7))
            If ReadBuffer(7) = 0 Then
                Return True
            End If

            Return False
        Catch ex As SocketException
            Me.__Result = -5
            Return False
        Finally
            tcpSocket.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends command &amp;H29, which assigns a 15-byte definition to one of 40 slots. The slot is
    ''' chosen from a key name F1 to F4 plus either a number 1 to 9 or the literal "None".
    ''' Validation runs before the Try, so those early exits set -9 and close the unused socket
    ''' themselves.
    ''' </summary>
    Public Function SetFunctionKeyDEF(ByVal strFKey As String, ByVal strNumber As String, ByVal bDefinition() As Byte) As Boolean
        Dim ReadBuffer(512) As Byte
        Dim SendBuffer() As Byte
        Dim CMDBuffer() As Byte
        ' The slot index is sent as one byte. With "None" it is 1 to 4 for F1 to F4; otherwise it
        ' is 4 + number + 9 × (key − 1). For example, F3 with "4" gives 4 + 4 + 18 = 26, and F4
        ' with "9" gives the top slot, 40.
        Dim FKeyIndex As Integer = 0
        Dim i As Integer

        Dim tcpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' Key names are compared case-sensitively, so "f1" is rejected.
        If strFKey <> "F1" And strFKey <> "F2" And strFKey <> "F3" And strFKey <> "F4" Then
            Me.__Result = -9
            tcpSocket.Close()
            Return False
        End If

        ' AndAlso keeps CInt from running on "None". Any other non-numeric string makes CInt throw
        ' InvalidCastException, and because this check sits outside the Try, that exception leaves
        ' the method uncaught.
        If strNumber <> "None" AndAlso (CInt(strNumber) <= 0 Or CInt(strNumber) > 9) Then
            Me.__Result = -9
            tcpSocket.Close()
            Return False
        End If

        Select Case strNumber
            Case "None"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 1
                    Case "F2"
                        FKeyIndex = 2
                    Case "F3"
                        FKeyIndex = 3
                    Case "F4"
                        FKeyIndex = 4
                End Select
            Case "1"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 5
                    Case "F2"
                        FKeyIndex = 14
                    Case "F3"
                        FKeyIndex = 23
                    Case "F4"
                        FKeyIndex = 32
                End Select
            Case "2"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 6
                    Case "F2"
                        FKeyIndex = 15
                    Case "F3"
                        FKeyIndex = 24
                    Case "F4"
                        FKeyIndex = 33
                End Select
            Case "3"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 7
                    Case "F2"
                        FKeyIndex = 16
                    Case "F3"
                        FKeyIndex = 25
                    Case "F4"
                        FKeyIndex = 34
                End Select
            Case "4"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 8
                    Case "F2"
                        FKeyIndex = 17
                    Case "F3"
                        FKeyIndex = 26
                    Case "F4"
                        FKeyIndex = 35
                End Select
            Case "5"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 9
                    Case "F2"
                        FKeyIndex = 18
                    Case "F3"
                        FKeyIndex = 27
                    Case "F4"
                        FKeyIndex = 36
                End Select
            Case "6"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 10
                    Case "F2"
                        FKeyIndex = 19
                    Case "F3"
                        FKeyIndex = 28
                    Case "F4"
                        FKeyIndex = 37
                End Select
            Case "7"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 11
                    Case "F2"
                        FKeyIndex = 20
                    Case "F3"
                        FKeyIndex = 29
                    Case "F4"
                        FKeyIndex = 38
                End Select
            Case "8"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 12
                    Case "F2"
                        FKeyIndex = 21
                    Case "F3"
                        FKeyIndex = 30
                    Case "F4"
                        FKeyIndex = 39
                End Select
            Case "9"
                Select Case strFKey
                    Case "F1"
                        FKeyIndex = 13
                    Case "F2"
                        FKeyIndex = 22
                    Case "F3"
                        FKeyIndex = 31
                    Case "F4"
                        FKeyIndex = 40
                End Select
        End Select

        Try
            tcpSocket.ReceiveTimeout = Me.__INT_ReceiveTimeOut
            tcpSocket.ReceiveBufferSize = 512
            tcpSocket.Connect(Me.IPAddress, Me.Port)

            'Send IP Command
            If Me.__AccessKey = "" Then
                ' The frame without a key is 26 bytes: the slot at 8, the definition at 9 to 23
                ' and the checksum at 24.
                ReDim CMDBuffer(25)

                CMDBuffer(0) = &H6
                CMDBuffer(1) = &H2

                Me.CalcIntToNByte(26, CMDBuffer, 2, 5)

                CMDBuffer(6) = CByte(Me.TerminalID)
                CMDBuffer(7) = &H29
                CMDBuffer(8) = CByte(FKeyIndex)
                ' Shorter definitions are zero-filled to 15 bytes by ReDim Preserve. Because
                ' bDefinition is passed ByVal, only the local reference is resized and the
                ' caller's array stays as it was. Bytes after the 15th are never sent.
                If bDefinition.Length < 15 Then
                    ReDim Preserve bDefinition(14)
                End If
                For i = 9 To 23
                    CMDBuffer(i) = bDefinition(i - 9)
                Next
                CMDBuffer(24) = CByte(Me.CheckSum(CMDBuffer, UBound(CMDBuffer)))
                CMDBuffer(25) = &H3

                tcpSocket.Send(CMDBuffer)
                ReceiveReply(tcpSocket, ReadBuffer)

                tcpSocket.Close()
            Else
                If Me.__AccessKey.Trim.Length <> 17 Then
                    Me.__Result = -9
                    Return False
                Else
                    ' The keyed frame is 32 bytes. The slot moves to index 14 and the definition
                    ' to 15 through 29, with the checksum at 30.
                    ReDim SendBuffer(31)

                    SendBuffer(0) = &H6
                    SendBuffer(1) = &H2

                    Me.CalcIntToNByte(32, SendBuffer, 2, 5)

                    SendBuffer(6) = CByte(Me.TerminalID)
                    SendBuffer(7) = &H29
                    SendBuffer(8) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Left(Me.AccessKey, 2), 16))
                    SendBuffer(9) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 4, 2), 16))
                    SendBuffer(10) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 7, 2), 16))
                    SendBuffer(11) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 10, 2), 16))
                    SendBuffer(12) = CByte(Convert.ToInt32(Mid(Me.AccessKey, 13, 2), 16))
                    SendBuffer(13) = CByte(Convert.ToInt32(Microsoft.VisualBasic.Right(Me.AccessKey, 2), 16))
                    SendBuffer(14) = CByte(FKeyIndex)
                    If bDefinition.Length < 15 Then
                        ReDim Preserve bDefinition(14)
                    End If
                    For i = 15 To 29
                        SendBuffer(i) = bDefinition(i - 15)
                    Next
                    SendBuffer(30) = CByte(Me.CheckSum(SendBuffer, UBound(SendBuffer)))
                    SendBuffer(31) = &H3

                    tcpSocket.Send(SendBuffer)
                    ReceiveReply(tcpSocket, ReadBuffer)

                    tcpSocket.Close()
                End If
            End If

            Me.__Result = CInt(ReadBuffer(7))
            If ReadBuffer(7) = 0 Then
                Return True
            End If

            Return False
        Catch ex As SocketException
            Me.__Result = -5
            Return False
        Finally
            ' Exits after validation passes all run through here, including the -9 access-key
            ' return that follows a successful Connect.
            tcpSocket.Close()
        End Try
    End Function
End Class
