' Stand-in, not the real devices: a console program that acts as the MEI bill acceptor and the ccTalk
' coin acceptor, each on its own serial line, as shared/DEVICES.md describes, so the service's own
' MEIBillAcceptor, ccTalk driver and port probing (Acceptors.MEI_Bill_Init, MEI_CCT_Coin_Init) run
' unchanged against it. Each line is the far end of a socat pty pair whose near end the service finds
' as /dev/ttyUSB*; stubs/serial-devices.sh sets this up.
' Items come from the folder KIOSK_DEVICES: the file "bill" (dollar values) and the file "cctalk"
' (ccTalk coin ids). A device answers only while its file exists.
' While the host talks to a device (a well-formed host message within the last 3 seconds), the line's
' near-end link is renamed aside, so no other open finds it: an open serial port cannot be opened
' again on Windows, and the service's probes rely on that.
' Usage: mono SerialDevices.exe BILL_PORT CCTALK_PORT BILL_LINK CCTALK_LINK   (runs until killed)
Imports System.Diagnostics
Imports System.IO.Ports
Imports System.Threading
Imports KioskDevices

Namespace SerialDevices

    Module Program
        Private ReadOnly _LogLock As New Object

        Sub Main(ByVal args As String())
            If args.Length <> 4 Then
                Console.Error.WriteLine("usage: mono SerialDevices.exe BILL_PORT CCTALK_PORT BILL_LINK CCTALK_LINK")
                Environment.Exit(2)
            End If
            Dim bill As New MeiBillAcceptor(args(0), args(2))
            Dim coin As New CcTalkCoinAcceptor(args(1), args(3))
            bill.Start()
            coin.Start()
            Thread.Sleep(Timeout.Infinite)
        End Sub

        Friend Sub Log(ByVal device As String, ByVal text As String)
            SyncLock _LogLock
                Console.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & device & ": " & text)
                Console.Out.Flush()
            End SyncLock
        End Sub
    End Module

    ''' <summary>
    ''' One serial line with its own reader thread: reads with a tiny time-out so a host message is
    ''' answered at once, drops partial input after a short gap, and polls the device file.
    ''' </summary>
    Friend MustInherit Class SerialDevice
        Private Const ReadTimeoutMs As Integer = 10
        Private Const GapMs As Long = 40
        Private Const FilePollMs As Long = 50
        Private Const HeldMs As Long = 3000

        Protected ReadOnly Name As String
        Protected ReadOnly Input As New List(Of Byte)
        Private ReadOnly _PortName As String
        Private ReadOnly _Link As String
        Private ReadOnly _HeldLink As String
        Private _Held As Boolean = False
        Private _LastHostMessage As Long
        Private ReadOnly _File As DeviceFile
        Private _Port As SerialPort
        Private _Present As Boolean = False
        Private ReadOnly _Clock As Stopwatch = Stopwatch.StartNew()

        Protected Sub New(ByVal name As String, ByVal fileName As String, ByVal portName As String, ByVal link As String)
            Me.Name = name
            _PortName = portName
            _Link = link
            _HeldLink = IO.Path.Combine(IO.Path.GetDirectoryName(link), "held-" & IO.Path.GetFileName(link))
            _File = New DeviceFile(fileName)
        End Sub

        Public Sub Start()
            Dim t As New Thread(AddressOf Run)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>Whole input bytes have been added to Input: take out what forms messages.</summary>
        Protected MustOverride Sub Received()
        ''' <summary>One line appended to the device file.</summary>
        Protected MustOverride Sub ItemIn(ByVal item As String)
        ''' <summary>The device file appeared: the device powers up.</summary>
        Protected MustOverride Sub PowerUp()

        Protected ReadOnly Property Present() As Boolean
            Get
                Return _File.Present
            End Get
        End Property

        Protected Sub Send(ByVal bytes As Byte())
            _Port.Write(bytes, 0, bytes.Length)
        End Sub

        Protected Sub Log(ByVal text As String)
            Program.Log(Name, text)
        End Sub

        ''' <summary>
        ''' A well-formed host message came while the device is present: the host holds the line, so
        ''' its link is withdrawn before the answer, and comes back once the host has been silent.
        ''' </summary>
        Protected Sub HostSpoke()
            _LastHostMessage = _Clock.ElapsedMilliseconds
            If Not _Held Then MoveLink(_Link, _HeldLink, True)
        End Sub

        Private Sub MoveLink(ByVal source As String, ByVal destination As String, ByVal held As Boolean)
            Try
                IO.File.Move(source, destination)
                Log(If(held, "held by the host: " & _Link & " withdrawn", "host silent: " & _Link & " back"))
            Catch ex As Exception
                Log("link " & source & ": " & ex.Message)
            End Try
            _Held = held
        End Sub

        Private Sub Run()
            Dim chunk(255) As Byte
            Dim lastByte As Long = 0
            Dim lastPoll As Long = -FilePollMs
            Do
                Try
                    If _Port Is Nothing Then
                        Dim port As New SerialPort(_PortName, 9600, Parity.None, 8, StopBits.One)
                        port.ReadTimeout = ReadTimeoutMs
                        port.WriteTimeout = 500
                        port.Open()
                        _Port = port
                        Log("listening on " & _PortName)
                    End If
                    Dim count As Integer = 0
                    Try
                        count = _Port.Read(chunk, 0, chunk.Length)
                    Catch ex As TimeoutException
                    End Try
                    Dim now As Long = _Clock.ElapsedMilliseconds
                    If Input.Count > 0 AndAlso now - lastByte > GapMs Then
                        If _Present Then Log("dropped " & Input.Count & " byte(s) that form no message: " & Hex(Input.ToArray()))
                        Input.Clear()
                    End If
                    If count > 0 Then
                        lastByte = now
                        For i As Integer = 0 To count - 1
                            Input.Add(chunk(i))
                        Next
                        Received()
                    End If
                    If _Held AndAlso now - _LastHostMessage > HeldMs Then MoveLink(_HeldLink, _Link, False)
                    If now - lastPoll >= FilePollMs Then
                        lastPoll = now
                        PollFile()
                    End If
                Catch ex As Exception
                    Log("error: " & ex.Message)
                    Try
                        If _Port IsNot Nothing Then _Port.Close()
                    Catch
                    End Try
                    _Port = Nothing
                    Input.Clear()
                    Thread.Sleep(500)
                End Try
            Loop
        End Sub

        Private Sub PollFile()
            Dim nowPresent As Boolean = _File.Present
            If nowPresent <> _Present Then
                _Present = nowPresent
                If nowPresent Then
                    Log("present (power up)")
                    PowerUp()
                Else
                    Log("absent")
                End If
            End If
            For Each item As String In _File.NewItems()
                ItemIn(item)
            Next
        End Sub

        Protected Shared Function Hex(ByVal bytes As Byte()) As String
            Return BitConverter.ToString(bytes).Replace("-", " ")
        End Function
    End Class

    ''' <summary>
    ''' MEI bill acceptor: answers each host message 02 08 CTL D0 D1 D2 03 CHK with
    ''' 02 0B CTL S0 S1 S2 S3 S4 S5 03 CHK; a bill goes accepting, then stacking, then stacked with its
    ''' value (one reply), then idling; a bill not enabled in D0 is rejected and returned.
    ''' </summary>
    Friend Class MeiBillAcceptor
        Inherits SerialDevice

        Private Enum BillState
            Idling
            Accepting
            Stacking
            Stacked
            Returned
        End Enum

        Private Shared ReadOnly BillValues As Integer() = {1, 2, 5, 10, 20, 50, 100}
        ''' <summary>
        ''' A byte takes about a millisecond on a 9600 baud line, so the reply is sent once the host's
        ''' message and the reply (19 bytes) would have crossed it; a pty has no such delay.
        ''' </summary>
        Private Const WireMs As Integer = 20
        Private ReadOnly _Bills As New Queue(Of Integer)
        Private _State As BillState = BillState.Idling
        Private _Bill As Integer
        Private _EnableBits As Integer = -1

        Public Sub New(ByVal portName As String, ByVal link As String)
            MyBase.New("bill", "bill", portName, link)
        End Sub

        Protected Overrides Sub PowerUp()
            _Bills.Clear()
            _State = BillState.Idling
            _EnableBits = -1
        End Sub

        Protected Overrides Sub ItemIn(ByVal item As String)
            Dim value As Integer
            If Not Integer.TryParse(item, value) Then value = 0
            Log("bill $" & item & " in" & If(Array.IndexOf(BillValues, value) < 0, " (not a known bill)", ""))
            _Bills.Enqueue(value)
        End Sub

        Protected Overrides Sub Received()
            Do While Input.Count > 0
                If Input(0) <> &H2 OrElse (Input.Count >= 2 AndAlso Input(1) <> &H8) Then
                    Input.RemoveAt(0)
                    Continue Do
                End If
                If Input.Count < 8 Then Exit Do
                Dim msg As Byte() = Input.GetRange(0, 8).ToArray()
                If msg(6) <> &H3 OrElse msg(7) <> (msg(1) Xor msg(2) Xor msg(3) Xor msg(4) Xor msg(5)) Then
                    Input.RemoveAt(0)
                    Continue Do
                End If
                Input.RemoveRange(0, 8)
                If Present Then
                    HostSpoke()
                    Answer(msg)
                End If
            Loop
        End Sub

        Private Sub Answer(ByVal msg As Byte())
            Dim enableBits As Integer = msg(3)
            If enableBits <> _EnableBits Then
                _EnableBits = enableBits
                Log("enable bits D0 = " & enableBits.ToString("X2"))
            End If
            Dim s0 As Integer = &H1, s1 As Integer = 0, s2 As Integer = 0
            Dim bit As Integer = Array.IndexOf(BillValues, _Bill)
            Select Case _State
                Case BillState.Idling
                    If _Bills.Count > 0 Then
                        _Bill = _Bills.Dequeue()
                        SetState(BillState.Accepting)
                    End If
                Case BillState.Accepting
                    If bit >= 0 AndAlso (enableBits And (1 << bit)) <> 0 Then
                        SetState(BillState.Stacking)
                    Else
                        SetState(BillState.Returned)
                    End If
                Case BillState.Stacking
                    SetState(BillState.Stacked)
                Case Else
                    SetState(BillState.Idling)
            End Select
            Select Case _State
                Case BillState.Accepting : s0 = &H2
                Case BillState.Stacking : s0 = &H8
                Case BillState.Stacked
                    s0 = &H10
                    s2 = (bit + 1) << 3
                Case BillState.Returned
                    s0 = &H40
                    s1 = &H2
            End Select
            Dim reply As Byte() = {&H2, &HB, CByte(&H20 Or (msg(2) And &H1)), CByte(s0), CByte(s1), CByte(s2), 0, 0, 0, &H3, 0}
            For i As Integer = 1 To 8
                reply(10) = reply(10) Xor reply(i)
            Next
            Thread.Sleep(WireMs)
            Send(reply)
        End Sub

        Private Sub SetState(ByVal state As BillState)
            _State = state
            Select Case state
                Case BillState.Idling : Log("idling")
                Case BillState.Accepting : Log("$" & _Bill & " accepting")
                Case BillState.Stacking : Log("$" & _Bill & " stacking")
                Case BillState.Stacked : Log("$" & _Bill & " stacked")
                Case BillState.Returned : Log("$" & _Bill & " rejected and returned (not enabled)")
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' ccTalk coin acceptor at address 2: writes each received frame back (the single-wire echo),
    ''' then its reply to a good frame addressed to it.
    ''' </summary>
    Friend Class CcTalkCoinAcceptor
        Inherits SerialDevice

        Private Const MyAddress As Byte = 2
        Private _Counter As Integer
        Private ReadOnly _Results(9) As Byte
        Private _Accepting As Boolean
        Private _InhibitBits As Integer

        Public Sub New(ByVal portName As String, ByVal link As String)
            MyBase.New("cctalk", "cctalk", portName, link)
            PowerUp()
        End Sub

        Protected Overrides Sub PowerUp()
            _Counter = 0
            Array.Clear(_Results, 0, _Results.Length)
            _Accepting = False
            _InhibitBits = 0
        End Sub

        Protected Overrides Sub ItemIn(ByVal item As String)
            Dim id As Integer
            If Not Integer.TryParse(item, id) Then id = 0
            If id < 1 OrElse id > 16 Then
                Log("coin " & item & " rejected (no such coin id)")
            ElseIf Not _Accepting Then
                Log("coin " & id & " rejected (master inhibit)")
            ElseIf (_InhibitBits And (1 << (id - 1))) = 0 Then
                Log("coin " & id & " rejected (coin inhibited)")
            Else
                _Counter = If(_Counter >= 255, 1, _Counter + 1)
                Array.Copy(_Results, 0, _Results, 2, 8)
                _Results(0) = CByte(id)
                _Results(1) = 1
                Log("coin " & id & " credited, event " & _Counter)
            End If
        End Sub

        Private Function IsGoodFrame(ByVal start As Integer, ByVal length As Integer) As Boolean
            If length < 5 OrElse Input(start + 1) + 5 <> length Then Return False
            Dim sum As Integer = 0
            For i As Integer = start To start + length - 1
                sum += Input(i)
            Next
            Return (sum And &HFF) = 0
        End Function

        Protected Overrides Sub Received()
            Do While Input.Count >= 2
                Dim need As Integer = Input(1) + 5
                If Input.Count >= need AndAlso IsGoodFrame(0, need) Then
                    TakeFrame(need)
                    Continue Do
                End If
                ' Leading bytes that are no good frame: a good frame to us at the end of the input wins.
                Dim found As Boolean = False
                For k As Integer = 1 To Input.Count - 5
                    If Input(k) = MyAddress AndAlso IsGoodFrame(k, Input.Count - k) Then
                        Input.RemoveRange(0, k)
                        found = True
                        Exit For
                    End If
                Next
                If found Then Continue Do
                If Input.Count < need Then Exit Do
                TakeFrame(need)
            Loop
        End Sub

        Private Sub TakeFrame(ByVal length As Integer)
            Dim good As Boolean = IsGoodFrame(0, length)
            Dim frame As Byte() = Input.GetRange(0, length).ToArray()
            Input.RemoveRange(0, length)
            If Not Present Then Return
            Dim output As New List(Of Byte)(frame)
            If good AndAlso frame(0) = MyAddress Then
                HostSpoke()
                output.AddRange(Reply(frame))
            End If
            Send(output.ToArray())
        End Sub

        Private Function Reply(ByVal frame As Byte()) As Byte()
            Dim data As New List(Of Byte)
            Dim n As Integer = frame(1)
            Select Case frame(3)
                Case 229
                    data.Add(CByte(_Counter))
                    data.AddRange(_Results)
                Case 231
                    If n >= 2 Then
                        Dim bits As Integer = frame(4) Or (CInt(frame(5)) << 8)
                        If bits <> _InhibitBits Then Log("inhibit bits = " & bits.ToString("X4"))
                        _InhibitBits = bits
                    End If
                Case 228
                    If n >= 1 Then
                        Dim accepting As Boolean = (frame(4) And &H1) <> 0
                        If accepting <> _Accepting Then Log("master inhibit: " & If(accepting, "accepting", "rejecting"))
                        _Accepting = accepting
                    End If
            End Select
            Dim answer As New List(Of Byte) From {frame(2), CByte(data.Count), MyAddress, 0}
            answer.AddRange(data)
            Dim sum As Integer = 0
            For Each b As Byte In answer
                sum += b
            Next
            answer.Add(CByte((256 - (sum And &HFF)) And &HFF))
            Return answer.ToArray()
        End Function
    End Class

End Namespace
