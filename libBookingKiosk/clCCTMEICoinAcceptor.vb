Imports System.IO.Ports
Imports System.Timers

''' <summary>
''' Driver for the MEI coin acceptor spoken to over ccTalk (9600 8N1, one wire).
''' The host is address 1 and the acceptor address 2. A frame is: destination, data length N, source,
''' header, N data bytes, checksum (the byte that makes the sum of all bytes 0 mod 256). Because the
''' bus is a single wire, every byte the host sends is read back before the reply.
''' The acceptor is polled with header 229 (read buffered credit or error codes); each new coin event
''' raises Stacked once.
''' </summary>
Public Class clCCTMEICoinAcceptor
    Private Const HOST_ADDRESS As Byte = 1
    Private Const ACCEPTOR_ADDRESS As Byte = 2

    Private Const HEADER_REPLY As Byte = 0
    Private Const HEADER_MODIFY_MASTER_INHIBIT As Byte = 228
    Private Const HEADER_READ_BUFFERED_CREDIT As Byte = 229
    Private Const HEADER_MODIFY_INHIBIT_STATUS As Byte = 231

    ''' <summary>Data bytes of a header 229 reply: the event counter and five result pairs.</summary>
    Private Const CREDIT_REPLY_LENGTH As Integer = 11
    ''' <summary>Result pairs a header 229 reply holds, newest first.</summary>
    Private Const EVENT_SLOTS As Integer = 5

    Private Const POLL_INTERVAL As Integer = 250
    Private Const SERIAL_READ_TIMEOUT As Integer = 100
    Private Const SERIAL_WRITE_TIMEOUT As Integer = 500
    ''' <summary>Polls in a row without a reply before polling stops and Failed is raised.</summary>
    Private Const MAX_TIMEOUTS As Integer = 25

    Private _Log As BookingLog
    Private SerialPort As SerialPort
    Private _PollTimer As New Timer

    ''' <summary>Held around each exchange (frame out, echo and reply in), so polls and commands
    ''' never interleave on the line.</summary>
    Private _LineLock As New Object

    Private _Running As Boolean = False
    Private _Enabled As Boolean = False
    Private _Timeouts As Integer = 0
    ''' <summary>The event counter of the last good reply; -1 until the first reply since Init.</summary>
    Private _LastEventCount As Integer = -1

    ''' <summary>
    ''' One coin credited by the acceptor. EventCount is the event counter of the reply that carried it,
    ''' CoinNumber its place among that reply's five results (1 = newest). Raised oldest first.
    ''' </summary>
    Public Event Stacked(ByVal coin As clCCTData.CCTMEICoins, ByVal EventCount As Int32, ByVal CoinNumber As Int32)
    ''' <summary>A poll got no reply in time.</summary>
    Public Event ReadTimeout()
    ''' <summary>Polling stopped: too many polls in a row got no reply, or the port failed.</summary>
    Public Event Failed()

    Public Sub New(ByVal log As BookingLog)
        _Log = log
        _PollTimer.Interval = POLL_INTERVAL
        _PollTimer.AutoReset = False
        AddHandler _PollTimer.Elapsed, AddressOf PollTimerTick
    End Sub

    ''' <summary>
    ''' Takes the port the detection probe left open and starts polling. The probe's reply may still be
    ''' waiting in the port, so it is dropped first.
    ''' </summary>
    Public Sub Init(ByVal port As SerialPort)
        If port Is Nothing Then Throw New ArgumentNullException("port")
        SyncLock _LineLock
            _PollTimer.Stop()
            SerialPort = port
            SerialPort.ReadTimeout = SERIAL_READ_TIMEOUT
            SerialPort.WriteTimeout = SERIAL_WRITE_TIMEOUT
            If Not SerialPort.IsOpen Then SerialPort.Open()
            ' Let the tail of the probe's reply arrive, then drop it.
            System.Threading.Thread.Sleep(50)
            SerialPort.DiscardInBuffer()
            _Timeouts = 0
            _LastEventCount = -1
            _Running = True
        End SyncLock
        AddLog("Init on " & port.PortName)
        ' The first poll, at once, takes the event counter's starting value, so a coin put in as
        ' soon as the acceptor is enabled counts.
        PollTimerTick(Nothing, Nothing)
    End Sub

    ''' <summary>True from Init while polling; False after Close or a failure.</summary>
    Public ReadOnly Property CoinRunning() As Boolean
        Get
            Return _Running
        End Get
    End Property

    ''' <summary>How many handlers are attached to Stacked.</summary>
    Public ReadOnly Property NumberofStackedEventHandlers() As Integer
        Get
            Dim handlers As StackedEventHandler = StackedEvent
            If handlers Is Nothing Then Return 0
            Return handlers.GetInvocationList().Length
        End Get
    End Property

    ''' <summary>
    ''' True enables every coin id (header 231, FF FF) and lifts the master inhibit (header 228, 01);
    ''' False sets the master inhibit (228, 00). Throws while no port is open, or when the acceptor does
    ''' not acknowledge. Get gives the last value set.
    ''' </summary>
    Public Property enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            SyncLock _LineLock
                If SerialPort Is Nothing OrElse Not SerialPort.IsOpen Then
                    Throw New InvalidOperationException("Coin acceptor port is not open.")
                End If
                _Enabled = value
                AddLog("enabled = " & value.ToString)
                If value Then
                    SendCommand(HEADER_MODIFY_INHIBIT_STATUS, New Byte() {&HFF, &HFF})
                    SendCommand(HEADER_MODIFY_MASTER_INHIBIT, New Byte() {1})
                Else
                    SendCommand(HEADER_MODIFY_MASTER_INHIBIT, New Byte() {0})
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>Stops polling and closes the port.</summary>
    Public Sub Close()
        _Running = False
        _PollTimer.Stop()
        SyncLock _LineLock
            Try
                If SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then SerialPort.Close()
            Catch ex As Exception
                AddLog("Close: " & ex.Message)
            End Try
        End SyncLock
        AddLog("Closed")
    End Sub

    Private Sub PollTimerTick(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        _PollTimer.Stop()
        If Not _Running Then Exit Sub

        Dim GiveUp As Boolean = False
        Try
            Poll()
        Catch ex As Exception
            ' Closed while polling: not a failure.
            If _Running Then
                AddLog("Coin Acceptor Failed! " & ex.Message)
                GiveUp = True
            End If
        End Try

        If GiveUp Then
            _Running = False
            RaiseEvent Failed()
        ElseIf _Running Then
            _PollTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' One header 229 exchange. Events are raised after the line is free again, so handlers may call
    ''' back into this object.
    ''' </summary>
    Private Sub Poll()
        Dim Reply As Byte() = Nothing
        Dim TimedOut As Boolean = False

        SyncLock _LineLock
            If Not _Running OrElse SerialPort Is Nothing OrElse Not SerialPort.IsOpen Then Exit Sub
            Try
                Reply = Exchange(HEADER_READ_BUFFERED_CREDIT, New Byte() {})
            Catch ex As TimeoutException
                TimedOut = True
            End Try
        End SyncLock

        If TimedOut Then
            _Timeouts = _Timeouts + 1
            AddLog("Coin Acceptor busy Timeout# " & _Timeouts)
            Try
                RaiseEvent ReadTimeout()
            Catch ex As Exception
                AddLog("ReadTimeout handler: " & ex.Message)
            End Try
            If _Timeouts >= MAX_TIMEOUTS Then
                Throw New TimeoutException("No reply to " & _Timeouts & " polls in a row")
            End If
            Exit Sub
        End If

        ' A garbled frame was already logged; the next poll asks again.
        If Reply Is Nothing Then Exit Sub
        _Timeouts = 0
        ProcessCredit(Reply)
    End Sub

    ''' <summary>
    ''' Works out the new events of a header 229 reply from its event counter.
    ''' The counter is 0 after power-up or reset, then runs 1 to 255 and wraps from 255 to 1.
    ''' </summary>
    Private Sub ProcessCredit(ByVal Data As Byte())
        If Data.Length <> CREDIT_REPLY_LENGTH Then
            AddLog("Bad credit reply length " & Data.Length & ": " & ToHex(Data))
            Exit Sub
        End If

        Dim Counter As Integer = Data(0)

        If _LastEventCount < 0 Then
            ' The first reply only sets where counting starts.
            _LastEventCount = Counter
            AddLog("Event counter starts at " & Counter & If(Counter = 0, " (power-up)", ""))
            Exit Sub
        End If

        If Counter = _LastEventCount Then Exit Sub

        AddLog("Credit: " & ToHex(Data))

        If Counter = 0 Then
            AddLog("Coin acceptor was reset (event counter 0 after " & _LastEventCount & ")")
            _LastEventCount = 0
            Exit Sub
        End If

        Dim NewEvents As Integer
        If _LastEventCount = 0 Then
            ' Counting restarts at 1 after power-up.
            NewEvents = Counter
        ElseIf Counter > _LastEventCount Then
            NewEvents = Counter - _LastEventCount
        Else
            ' Wrapped from 255 to 1; 0 is skipped.
            NewEvents = Counter + 255 - _LastEventCount
        End If
        _LastEventCount = Counter

        If NewEvents > EVENT_SLOTS Then
            AddLog("ERROR: " & (NewEvents - EVENT_SLOTS) & " coin acceptor event(s) lost (counter " & Counter & ")")
            NewEvents = EVENT_SLOTS
        End If

        ' Results are newest first: pair i is Data(2i - 1), Data(2i). Oldest first here.
        For i As Integer = NewEvents To 1 Step -1
            Dim ResultA As Byte = Data(2 * i - 1)
            Dim ResultB As Byte = Data(2 * i)
            If ResultA <> 0 Then
                Dim Coin As clCCTData.CCTMEICoins = CType(ResultA, clCCTData.CCTMEICoins)
                AddLog("STACKED " & Coin.ToString & " (id " & ResultA & ", path " & ResultB & ", counter " & Counter & ", result " & i & ")")
                Try
                    RaiseEvent Stacked(Coin, Counter, i)
                Catch ex As Exception
                    AddLog("Stacked handler: " & ex.Message)
                End Try
            ElseIf ResultB <> 0 Then
                AddLog("Coin acceptor error " & ResultB & " (counter " & Counter & ", result " & i & ")")
            End If
        Next
    End Sub

    ''' <summary>Sends a command and wants its acknowledge, or throws.</summary>
    Private Sub SendCommand(ByVal Header As Byte, ByVal Data As Byte())
        If Exchange(Header, Data) Is Nothing Then Throw New Exception("Coin acceptor did not acknowledge header " & Header)
    End Sub

    ''' <summary>
    ''' Sends one frame to the acceptor, reads its echo and the reply, and returns the reply's data bytes.
    ''' Returns Nothing for a garbled echo or reply; throws TimeoutException when bytes stop coming.
    ''' The caller holds _LineLock.
    ''' </summary>
    Private Function Exchange(ByVal Header As Byte, ByVal Data As Byte()) As Byte()
        Dim Frame As Byte() = BuildFrame(ACCEPTOR_ADDRESS, HOST_ADDRESS, Header, Data)

        SerialPort.DiscardInBuffer()
        SerialPort.Write(Frame, 0, Frame.Length)

        ' Our own bytes come back first.
        Dim Echo(Frame.Length - 1) As Byte
        ReadExact(Echo, 0, Echo.Length)
        For i As Integer = 0 To Frame.Length - 1
            If Echo(i) <> Frame(i) Then
                AddLog("BAD echo: sent " & ToHex(Frame) & " read " & ToHex(Echo))
                SerialPort.DiscardInBuffer()
                Return Nothing
            End If
        Next

        Dim Head(3) As Byte
        ReadExact(Head, 0, 4)
        Dim Length As Integer = Head(1)
        Dim Reply(4 + Length) As Byte
        Array.Copy(Head, Reply, 4)
        ReadExact(Reply, 4, Length + 1)

        Dim Sum As Integer = 0
        For Each b As Byte In Reply
            Sum = Sum + b
        Next
        If (Sum And &HFF) <> 0 Then
            AddLog("BAD checksum: " & ToHex(Reply))
            SerialPort.DiscardInBuffer()
            Return Nothing
        End If
        If Reply(0) <> HOST_ADDRESS OrElse Reply(2) <> ACCEPTOR_ADDRESS OrElse Reply(3) <> HEADER_REPLY Then
            AddLog("BAD reply: " & ToHex(Reply))
            SerialPort.DiscardInBuffer()
            Return Nothing
        End If

        Dim Result(Length - 1) As Byte
        Array.Copy(Reply, 4, Result, 0, Length)
        Return Result
    End Function

    ''' <summary>Reads exactly Count bytes; Read may return fewer, and throws TimeoutException when
    ''' nothing comes within the port's ReadTimeout.</summary>
    Private Sub ReadExact(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
        Dim Got As Integer = 0
        While Got < Count
            Dim n As Integer = SerialPort.Read(Buffer, Offset + Got, Count - Got)
            If n <= 0 Then Throw New TimeoutException("Coin acceptor read returned nothing")
            Got = Got + n
        End While
    End Sub

    Private Shared Function BuildFrame(ByVal Destination As Byte, ByVal Source As Byte, ByVal Header As Byte, ByVal Data As Byte()) As Byte()
        Dim Frame(4 + Data.Length) As Byte
        Frame(0) = Destination
        Frame(1) = CByte(Data.Length)
        Frame(2) = Source
        Frame(3) = Header
        Array.Copy(Data, 0, Frame, 4, Data.Length)
        Dim Sum As Integer = 0
        For i As Integer = 0 To Frame.Length - 2
            Sum = Sum + Frame(i)
        Next
        Frame(Frame.Length - 1) = CByte((256 - (Sum And &HFF)) And &HFF)
        Return Frame
    End Function

    Private Shared Function ToHex(ByVal Bytes As Byte()) As String
        Return BitConverter.ToString(Bytes).Replace("-", " ")
    End Function

    Private Sub AddLog(ByVal Message As String)
        If _Log IsNot Nothing Then _Log.AddEntry(BookingLog.LogSource.CoinAcceptor, Message)
    End Sub
End Class
