' Stand-in for the networked access-control terminal that oTerminal drives; it is not the device.
' It answers the 20-byte UDP probe on port 5050 and the TCP frames that both libraries send, in
' the layouts that their methods read, and keeps what the calls set in memory for one run.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Terminal
    ''' <summary>Reply status byte 7. The libraries only tell 0 from the rest.</summary>
    Public Const StatusDone As Byte = 0
    Public Const StatusBadFrame As Byte = 1
    Public Const StatusWrongTerminal As Byte = 2
    Public Const StatusWrongKey As Byte = 3
    Public Const StatusNoRecord As Byte = 4
    Public Const StatusRefused As Byte = 5
    Public Const StatusBadRequest As Byte = 6

    ' Settings.
    Public Property Address As String = "127.0.0.1"
    ''' <summary>TCP port; 0 takes a free one, which Start writes back.</summary>
    Public Property Port As Integer = 5001
    ''' <summary>Answer the probe on UDP port 5050, which the libraries fix.</summary>
    Public Property Udp As Boolean = True
    Public Property TerminalID As Integer = 1
    ''' <summary>"" for the frames without key bytes, else six hex pairs such as 01-23-45-67-89-AB.</summary>
    Public Property AccessKey As String = ""
    Public Property SerialNumber As String = "00-1A-2B-3C-4D-5E"
    Public Property Mac As String = "00-1A-2B-3C-4D-5F"
    Public Property Name As String = "Terminal"
    Public Property Model As String = "Stand-in"
    Public Property Description As String = "Access-control terminal stand-in"
    Public Property Version As String = "1.0.0.0"
    Public Property ModifiedDate As String = "26.12.15.0"
    Public Property RegisterDate As String = "26.12.15.0"
    Public Property FirmwareVersion As String = "1.0.0.0"
    Public Property MaxUsers As Integer = 3000
    Public Property MaxLogs As Integer = 50000
    ''' <summary>Event-log records read at Start: one 16-byte record a line, in hex.</summary>
    Public Property LogFile As String = ""

    ' State, kept under SyncLock State.
    Private ReadOnly State As New Object
    Private ClockOffset As TimeSpan
    Private ReadOnly Users As New SortedDictionary(Of UInteger, Byte())
    Private ReadOnly FunctionKeys As New Dictionary(Of Byte, Byte())
    Private Password(5) As Byte
    Private SecurityLevel As Byte = 3
    Private DuplicateFingerprints As Boolean = True
    Private ReadOnly Parameters As New Dictionary(Of Byte, Byte())
    Private ReadOnly WebLogOn As New Dictionary(Of Byte, Byte())
    Private AdministratorIDs As Byte() = {0}
    Private ReadOnly Groups As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly TimeZones As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly TimeZones16 As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly TimeSets As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly Holidays As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly Departments As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly Designations As New SortedDictionary(Of Byte, Byte())
    Private ReadOnly Doors As New Dictionary(Of Byte, Byte())
    Private ByPass(8) As Byte
    Private DoorStatus(8) As Byte
    Private RelayTriggers(17) As Byte
    Private AntiPassback(2) As Byte
    Private DualDoorInterlocking As Byte
    Private AntiDuress(3) As Byte
    Private ReadOnly Log As New List(Of LogRecord)

    ''' <summary>Key value, key type and start block of the last SetMifareKey.</summary>
    Public Property MifareKey As Byte()

    Private Class LogRecord
        Public Data As Byte()
        Public Acknowledged As Boolean
    End Class

    ' One connection: the record sent by ":" 1 waits there for the ACK, ":" 3.
    Private Class Exchange
        Public Pending As LogRecord
    End Class

    Private Listener As TcpListener
    Private Probe As UdpClient

    Public Sub Start()
        If LogFile <> "" Then
            For Each line In File.ReadAllLines(LogFile)
                Dim record = HexBytes(line)
                If record.Length = 16 Then Log.Add(New LogRecord With {.Data = record})
            Next
        End If
        Listener = New TcpListener(IPAddress.Parse(Address), Port)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Run(AddressOf AcceptLoop)
        If Udp Then
            Probe = New UdpClient(New IPEndPoint(IPAddress.Parse(Address), 5050))
            Run(AddressOf ProbeLoop)
        End If
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
        If Probe IsNot Nothing Then Probe.Close()
    End Sub

    Private Shared Sub Run(work As ThreadStart)
        Dim t As New Thread(work) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client = Listener.AcceptSocket()
                Run(Sub() Serve(client))
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ' Answers each frame of one connection until the caller closes it. A caller that sends nothing
    ' (a key refused before sending) is dropped after the receive timeout.
    Private Sub Serve(client As Socket)
        Dim session As New Exchange
        Try
            client.NoDelay = True
            client.ReceiveTimeout = 30000
            Do
                Dim frame = ReadFrame(client)
                If frame Is Nothing Then Exit Do
                Dim r = Answer(frame, session)
                client.Send(r)
                If r(7) = StatusBadFrame Then Exit Do
            Loop
        Catch ex As SocketException
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    ' Reads 6, 2, the four length bytes and the rest of the frame; Nothing when the caller closes.
    Private Shared Function ReadFrame(client As Socket) As Byte()
        Dim head = ReadExactly(client, 6)
        If head Is Nothing Then Return Nothing
        Dim length = BigEndian(head, 2, 4)
        If head(0) <> 6 Or head(1) <> 2 Or length < 10 Or length > 65536 Then Return head
        Dim rest = ReadExactly(client, CInt(length) - 6)
        If rest Is Nothing Then Return Nothing
        Dim frame(CInt(length) - 1) As Byte
        head.CopyTo(frame, 0)
        rest.CopyTo(frame, 6)
        Return frame
    End Function

    Private Shared Function ReadExactly(client As Socket, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = client.Receive(data, got, count - got, SocketFlags.None)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return data
    End Function

    Private Function Answer(frame As Byte(), session As Exchange) As Byte()
        Dim n = frame.Length
        If n < 10 OrElse frame(n - 1) <> 3 OrElse frame(n - 2) <> Sum(frame, n - 2) Then Return Reply(StatusBadFrame)
        SyncLock State
            If frame(6) <> TerminalID Then Return Reply(StatusWrongTerminal)
            Dim start = 8
            If AccessKey <> "" Then
                Dim key = HexBytes(AccessKey)
                For i = 0 To 5
                    If 8 + i >= n - 2 OrElse frame(8 + i) <> key(i) Then Return Reply(StatusWrongKey)
                Next
                start = 14
            End If
            Dim p(n - 3 - start) As Byte
            Array.Copy(frame, start, p, 0, p.Length)
            Try
                Return Handle(frame(7), p, session)
            Catch ex As Exception ' a payload too short for its command
                Return Reply(StatusBadRequest)
            End Try
        End SyncLock
    End Function

    ' p is the payload: the frame between the key bytes (or the command) and the checksum.
    Private Function Handle(command As Byte, p As Byte(), session As Exchange) As Byte()
        Select Case command
            Case &H20 ' TerminalInfo_TCP, __isAlive
                Dim d(91) As Byte
                PutText(Name, d, 1, 16) : PutText(Model, d, 17, 16) : PutText(Description, d, 33, 32)
                PutDotted(Version, d, 65) : PutDotted(RegisterDate, d, 69) : PutDotted(FirmwareVersion, d, 73)
                IPAddress.Parse(Address).GetAddressBytes().CopyTo(d, 77)
                HexBytes(Mac).CopyTo(d, 81)
                Put(MaxUsers, d, 87, 2) : Put(Users.Count, d, 89, 2)
                d(91) = SecurityLevel
                Return Reply(StatusDone, d)

            ' Users.
            Case &HAB : Return Register(p)
            Case &HDB : Return Found(Users, CUInt(BigEndian(p, 0, 4)), Function(u) u)
            Case &H1 : Return DoneIf(Users.Remove(CUInt(BigEndian(p, 0, 4))))
            Case &H2 : Users.Clear() : Return Reply(StatusDone)
            Case &H3 : Return DoneIf(Users.ContainsKey(CUInt(BigEndian(p, 0, 4))))
            Case &H4 : Return Reply(StatusDone, Number(Users.Count, 2))
            Case &H5 : Return Reply(StatusDone, Number(MaxUsers, 2))
            Case &H40
                Dim d As New List(Of Byte)
                For Each card In Users.Keys
                    d.AddRange(Number(card, 4))
                Next
                Return Reply(StatusDone, d.ToArray())

            ' Clock.
            Case &H10
                Dim now = Clock()
                Return Reply(StatusDone, {CByte(now.Year - 2000), CByte(now.Month), CByte(now.Day)})
            Case &H12
                Dim now = Clock()
                Return Reply(StatusDone, {CByte(now.Hour), CByte(now.Minute), CByte(now.Second)})
            Case &H11, &H13
                Dim now = Clock()
                Dim wanted As Date
                Dim valid As Boolean
                If command = &H11 Then
                    valid = p(1) >= 1 AndAlso p(1) <= 12 AndAlso p(2) >= 1 AndAlso p(2) <= Date.DaysInMonth(2000 + p(0), p(1))
                    If valid Then wanted = New Date(2000 + p(0), p(1), p(2)).Add(now.TimeOfDay)
                Else
                    valid = p(0) < 24 And p(1) < 60 And p(2) < 60
                    wanted = now.Date.Add(New TimeSpan(p(0), p(1), p(2)))
                End If
                If Not valid Then Return Reply(StatusBadRequest)
                ClockOffset = wanted - Date.Now
                Return Reply(StatusDone)

            ' Administration.
            Case &H27 : TerminalID = p(0) : Return Reply(StatusDone)
            Case &H28, &H18 : Return Reply(StatusDone)
            Case &H61 : Return Reply(StatusDone, HexBytes(SerialNumber))
            Case &H21 : MifareKey = p : Return Reply(StatusDone)

            ' Settings.
            Case &H29
                If p(0) < 1 Or p(0) > 40 Then Return Reply(StatusBadRequest)
                FunctionKeys(p(0)) = Slice(p, 1, 15)
                Return Reply(StatusDone)
            Case &H2A : Return DoneIf(FunctionKeys.Remove(p(0)))
            Case &H2B : Password = Slice(p, 0, 6) : Return Reply(StatusDone)
            Case &H2E : Return Reply(StatusDone, Password)
            Case &H25
                If p(0) < 1 Or p(0) > 5 Then Return Reply(StatusBadRequest)
                SecurityLevel = p(0)
                Return Reply(StatusDone)
            Case &H24 : Return Reply(StatusDone, {SecurityLevel})
            Case &H2C : DuplicateFingerprints = p(0) = 0 : Return Reply(StatusDone)
            Case &H26 : Parameters(p(0)) = Slice(p, 1, p.Length - 1) : Return Reply(StatusDone)
            Case &H2D : Return Found(Parameters, p(0), Function(v) Join({p(0)}, v))
            Case &H14
                If p(0) > 1 Then Return Reply(StatusBadRequest)
                WebLogOn(p(0)) = Slice(p, 1, 82)
                Return Reply(StatusDone)
            Case &H15 : Return Found(WebLogOn, p(0), Function(v) v)
            Case &H16
                If p.Length <> 1 + 4 * p(0) Then Return Reply(StatusBadRequest)
                AdministratorIDs = p
                Return Reply(StatusDone)
            Case &H17 : Return Reply(StatusDone, AdministratorIDs)

            ' Access rules: a record goes under its first byte, or the index the frame carries.
            Case &HA8 : Return Added(Groups, p, 25)
            Case &HD8 : Return Found(Groups, p(0), Function(r) Join({p(0)}, r))
            Case &HB8 : Return DoneIf(Groups.Remove(p(0)))
            Case &HC8 : Groups.Clear() : Return Reply(StatusDone)
            Case &HA7 : Return Added(TimeZones, p, 40)
            Case &HA5 : Return Added(TimeZones16, p, 144)
            Case &HD7 : Return Found(TimeZones, p(0), Function(r) Join({p(0)}, r))
            Case &HD5 : Return Found(TimeZones16, p(0), Function(r) Join({p(0)}, r))
            Case &HB7 : Return DoneIf(TimeZones.Remove(p(0)) Or TimeZones16.Remove(p(0))) ' Or, not OrElse: delete from both tables
            Case &HC7 : TimeZones.Clear() : TimeZones16.Clear() : Return Reply(StatusDone)
            Case &HA6 : Return Added(TimeSets, p, 5)
            Case &HD6 : Return Found(TimeSets, p(0), Function(r) Join({p(0)}, r))
            Case &HB6 : Return DoneIf(TimeSets.Remove(p(0)))
            Case &HC6 : TimeSets.Clear() : Return Reply(StatusDone)
            Case &HAA : Return Added(Holidays, p, 23)
            Case &HDA : Return Listed(Holidays)
            Case &HBA : Return DoneIf(Holidays.Remove(p(0)))
            Case &HCA : Holidays.Clear() : Return Reply(StatusDone)
            Case &HAD : Departments(p(0)) = p : Return Reply(StatusDone)
            Case &HDD : Return Listed(Departments)
            Case &HBD : Return DoneIf(Departments.Remove(p(0)))
            Case &HCD : Departments.Clear() : Return Reply(StatusDone)
            Case &HAC : Designations(p(0)) = p : Return Reply(StatusDone)
            Case &HDC : Return Listed(Designations)
            Case &HBC : Return DoneIf(Designations.Remove(p(0)))
            Case &HCC : Designations.Clear() : Return Reply(StatusDone)

            ' Doors: p(0) is the locale sector and p(1) the door where a frame carries both.
            Case &HA9
                If p(1) < 1 Or p(1) > 9 Then Return Reply(StatusBadRequest)
                Doors(p(1)) = p
                Return Reply(StatusDone)
            Case &HD9 : Return Found(Doors, p(1), Function(d) Join(d, {0}))
            Case &HB9
                If p(1) < 1 Or p(1) > 9 Then Return Reply(StatusBadRequest)
                ByPass(p(1) - 1) = p(2)
                Return Reply(StatusDone)
            Case &H98 : Return Reply(StatusDone, Join({0}, ByPass))
            Case &H54 : Return Reply(StatusDone, Join({0}, DoorStatus))
            Case &HBF
                If p(0) < 1 Or p(0) > 9 Or p(1) < 1 Or p(1) > 2 Then Return Reply(StatusBadRequest)
                Dim bit = CByte(p(1))
                DoorStatus(p(0) - 1) = CByte(If(p(2) = 1, DoorStatus(p(0) - 1) Or bit, DoorStatus(p(0) - 1) And Not bit))
                Return Reply(StatusDone)
            Case &H69
                If p(0) > 5 Then Return Reply(StatusBadRequest)
                RelayTriggers(3 * p(0)) = p(0) : RelayTriggers(3 * p(0) + 1) = p(1) : RelayTriggers(3 * p(0) + 2) = p(2)
                Return Reply(StatusDone)
            Case &H79 : Return Reply(StatusDone, Join({0, 0}, RelayTriggers))
            Case &HE9 : AntiPassback = Slice(p, 0, 3) : Return Reply(StatusDone)
            Case &HF9 : Return Reply(StatusDone, Join({0}, AntiPassback))
            Case &H99 : DualDoorInterlocking = p(0) : Return Reply(StatusDone)
            Case &H89 : Return Reply(StatusDone, {0, DualDoorInterlocking})
            Case &H96 : AntiDuress = Slice(p, 0, 4) : Return Reply(StatusDone)
            Case &H97 : Return Reply(StatusDone, Join({0}, AntiDuress))

            ' Event log: the oldest record first; indexes count from 0.
            Case &H31, &H30
                If Log.Count = 0 Then Return Reply(StatusNoRecord)
                Dim oldest = Log(0)
                If command = &H30 Then Log.RemoveAt(0)
                Return Reply(StatusDone, oldest.Data)
            Case &H2F
                Dim oldest = Log.Find(Function(r) Not r.Acknowledged)
                If oldest Is Nothing Then Return Reply(StatusNoRecord)
                Return Reply(StatusDone, oldest.Data)
            Case &H3A
                If p(0) = 3 Then
                    If session.Pending IsNot Nothing Then session.Pending.Acknowledged = True
                    session.Pending = Nothing
                    Return Reply(StatusDone)
                End If
                session.Pending = Log.Find(Function(r) Not r.Acknowledged)
                If session.Pending Is Nothing Then Return Reply(StatusNoRecord)
                Return Reply(StatusDone, Join({2}, session.Pending.Data))
            Case &H32, &H39
                Dim d As New List(Of Byte)
                For Each r In Log
                    If command = &H32 OrElse Not r.Acknowledged Then d.AddRange(r.Data)
                Next
                If d.Count = 0 Then Return Reply(StatusNoRecord)
                Return Reply(StatusDone, d.ToArray())
            Case &H37 : Return Reply(StatusDone, Number(Log.Count, 4))
            Case &H38 : Return Reply(StatusDone, Number(MaxLogs, 4))
            Case &H34
                Dim index = BigEndian(p, 0, 4)
                If index >= Log.Count Then Return Reply(StatusNoRecord)
                Log.RemoveAt(CInt(index))
                Return Reply(StatusDone)
            Case &H33 : Log.Clear() : Return Reply(StatusDone)
        End Select
        Return Reply(StatusBadRequest)
    End Function

    ' The user record is kept as sent, so that a read returns it at the offsets of the register
    ' frame: card at 8, names from 23, the templates after NF and TemplateSize.
    Private Function Register(p As Byte()) As Byte()
        Dim card = CUInt(BigEndian(p, 0, 4))
        If Users.ContainsKey(card) Then
            If p(4) = 0 Then Return Reply(StatusRefused)
        ElseIf Users.Count >= MaxUsers Then
            Return Reply(StatusRefused)
        End If
        If Not DuplicateFingerprints Then
            For Each other In Users
                If other.Key <> card Then
                    For Each mine In Templates(p)
                        For Each theirs In Templates(other.Value)
                            If mine.SequenceEqual(theirs) Then Return Reply(StatusRefused)
                        Next
                    Next
                End If
            Next
        End If
        Users(card) = p
        Return Reply(StatusDone)
    End Function

    ' NF and TemplateSize stand at payload 87 and 88 with 15-byte names, at 117 and 118 with 30.
    Private Shared Function Templates(p As Byte()) As List(Of Byte())
        Dim found As New List(Of Byte())
        For Each at In {87, 117}
            If p.Length < at + 3 Then Continue For
            Dim size = CInt(BigEndian(p, at + 1, 2))
            If p.Length <> at + 3 + p(at) * size Then Continue For
            For i = 0 To p(at) - 1
                found.Add(Slice(p, at + 3 + i * size, size))
            Next
            Exit For
        Next
        Return found
    End Function

    Private Function Added(table As IDictionary(Of Byte, Byte()), p As Byte(), size As Integer) As Byte()
        If p(0) < 1 Or p.Length <> 1 + p(0) * size Then Return Reply(StatusBadRequest)
        For i = 0 To p(0) - 1
            Dim record = Slice(p, 1 + i * size, size)
            table(record(0)) = record
        Next
        Return Reply(StatusDone)
    End Function

    Private Function Found(Of TKey)(table As IDictionary(Of TKey, Byte()), key As TKey, shape As Func(Of Byte(), Byte())) As Byte()
        If Not table.ContainsKey(key) Then Return Reply(StatusNoRecord)
        Return Reply(StatusDone, shape(table(key)))
    End Function

    Private Function DoneIf(found As Boolean) As Byte()
        Return Reply(If(found, StatusDone, StatusNoRecord))
    End Function

    ' Byte 8 unused, byte 9 the count, then the records back to back.
    Private Function Listed(table As IDictionary(Of Byte, Byte())) As Byte()
        Dim d As New List(Of Byte) From {0, CByte(table.Count)}
        For Each record In table.Values
            d.AddRange(record)
        Next
        Return Reply(StatusDone, d.ToArray())
    End Function

    ' 6, 2, the length, terminal ID, status, data from byte 8, checksum, 3: one write.
    Private Function Reply(status As Byte, Optional data As Byte() = Nothing) As Byte()
        If data Is Nothing Then data = {}
        Dim r(data.Length + 9) As Byte
        r(0) = 6 : r(1) = 2
        Put(r.Length, r, 2, 4)
        r(6) = CByte(TerminalID And 255)
        r(7) = status
        data.CopyTo(r, 8)
        r(r.Length - 2) = Sum(r, r.Length - 2)
        r(r.Length - 1) = 3
        Return r
    End Function

    Private Function Clock() As Date
        Return Date.Now + ClockOffset
    End Function

    ' The UDP reply: the probe's first 16 bytes, 5 at byte 16, the identity fields from byte 20.
    Private Sub ProbeLoop()
        Try
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim request = Probe.Receive(from)
                If request.Length < 20 OrElse request(16) <> 4 Then Continue Do
                Dim r(107) As Byte
                Array.Copy(request, r, 16)
                r(16) = 5
                SyncLock State
                    PutText(Name, r, 20, 16) : PutText(Model, r, 36, 16) : PutText(Description, r, 52, 32)
                    PutDotted(Version, r, 84) : PutDotted(ModifiedDate, r, 88) : PutDotted(RegisterDate, r, 92)
                    HexBytes(Mac).CopyTo(r, 96)
                    IPAddress.Parse(Address).GetAddressBytes().CopyTo(r, 102)
                    r(106) = CByte(TerminalID) : r(107) = SecurityLevel
                End SyncLock
                Probe.Send(r, r.Length, from)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Shared Function Sum(data As Byte(), count As Integer) As Byte
        Dim s = 0
        For i = 0 To count - 1
            s = (s + data(i)) Mod 256
        Next
        Return CByte(s)
    End Function

    Private Shared Function BigEndian(data As Byte(), start As Integer, count As Integer) As Long
        Dim v As Long = 0
        For i = start To start + count - 1
            v = v * 256 + data(i)
        Next
        Return v
    End Function

    Private Shared Sub Put(value As Long, target As Byte(), start As Integer, count As Integer)
        For i = start + count - 1 To start Step -1
            target(i) = CByte(value Mod 256)
            value \= 256
        Next
    End Sub

    Private Shared Function Number(value As Long, count As Integer) As Byte()
        Dim d(count - 1) As Byte
        Put(value, d, 0, count)
        Return d
    End Function

    Private Shared Function Slice(data As Byte(), start As Integer, count As Integer) As Byte()
        Dim d(count - 1) As Byte
        Array.Copy(data, start, d, 0, Math.Max(0, Math.Min(count, data.Length - start)))
        Return d
    End Function

    Private Shared Function Join(a As Byte(), b As Byte()) As Byte()
        Dim d(a.Length + b.Length - 1) As Byte
        a.CopyTo(d, 0)
        b.CopyTo(d, a.Length)
        Return d
    End Function

    Private Shared Sub PutText(value As String, target As Byte(), start As Integer, width As Integer)
        Dim bytes = Encoding.ASCII.GetBytes(value)
        Array.Copy(bytes, 0, target, start, Math.Min(width, bytes.Length))
    End Sub

    ' "1.2.3.4" into four bytes.
    Private Shared Sub PutDotted(value As String, target As Byte(), start As Integer)
        Dim parts = value.Split("."c)
        For i = 0 To 3
            target(start + i) = CByte(parts(i))
        Next
    End Sub

    ' Hex pairs with any separators, as in 01-23-45-67-89-AB or a log line.
    Public Shared Function HexBytes(value As String) As Byte()
        Dim digits As New StringBuilder
        For Each c In value
            If Uri.IsHexDigit(c) Then digits.Append(c)
        Next
        Dim d(digits.Length \ 2 - 1) As Byte
        For i = 0 To d.Length - 1
            d(i) = Convert.ToByte(digits.ToString(2 * i, 2), 16)
        Next
        Return d
    End Function
End Class
