Imports System.IO.Ports
Imports System.Timers


''' <summary>
''' Drives a serial bill acceptor by polling it. A timer calls SendHostMessage every _PollInterval
''' ms; that method writes the 8-byte _HostMessage, reads an 11-byte reply into _IncomingMessage
''' and, when the checksum matches, hands it to ProcessAcceptorMessage, which raises Escrowed or
''' Stacked. A caller answers an escrow by setting StackRequest or ReturnRequest, and that request
''' rides on the next poll. Once Failed is raised from a timer poll, polling has stopped.
''' </summary>
Public Class MEIBillAcceptor
    ''' <summary>
    ''' This is a System.Timers.Timer, so Elapsed runs on a thread-pool thread rather than on the
    ''' caller's thread, while the public setters change _HostMessage from whatever thread calls
    ''' them.
    ''' </summary>
    Private _PollTimer As New Timer
    Private SerialPort As SerialPort
    ''' <summary>
    ''' Set when Escrowed has been raised for the current escrow and cleared by the first reply
    ''' without the escrowed bit, so one escrowed bill raises Escrowed once however many polls
    ''' report it.
    ''' </summary>
    Private _EscrowMode As Boolean = False
    Private GlobalSettings As New GlobalSettings
    ''' <summary>
    ''' True while consecutive replies carry the stacked bit; together with the checksum comparison
    ''' against LastAcceptorResponse, it stops a repeated stacked report from raising Stacked twice.
    ''' </summary>
    Private _StackInProgress As Boolean = False
    ''' <summary>
    ''' Set by StopTakingCurrency. While it is True, SendHostMessage drops unexpected first bytes
    ''' and bad checksums without asking for a resend.
    ''' </summary>
    Private _ShutingDown As Boolean = False
    ''' <summary>
    ''' Site-configured denomination mask from GetBillsToAccept(); StartTakingCurrency copies it
    ''' into _HostMessage(3).
    ''' </summary>
    Private _BillsToAccept As Byte
    Private _Enabled As Boolean = False

    Private _Log As BookingLog
    ''' <summary>
    ''' When True, the next SendHostMessage leaves the toggle bit in _HostMessage(2) unchanged, so
    ''' the acceptor receives the same frame number again. It is set after a timeout, a bad first
    ''' byte or a bad checksum, and cleared by a good reply.
    ''' </summary>
    Private _resend As Boolean = False
    Private _Port As Integer
    Private _PollInterval As Integer
    ''' <summary>
    ''' Number of consecutive read timeouts since the last reply with a good checksum;
    ''' SendHostMessage throws once this has reached 25 and another timeout occurs.
    ''' </summary>
    Public ReadOnly Property Timeouts() As Integer
        Get
            Return _Timeouts
        End Get
    End Property

    ''' <summary>
    ''' Bit &amp;H20 of the flag byte _HostMessage(4). SendHostMessage sends one frame with it and
    ''' then clears it, so reading this back after a poll gives False.
    ''' </summary>
    Public Property StackRequest() As Boolean
        Get
            Return ((_HostMessage(4) And MARS_STACK_REQUEST) <> 0)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                _HostMessage(4) = _HostMessage(4) Or MARS_STACK_REQUEST
            Else
                _HostMessage(4) = _HostMessage(4) And Not MARS_STACK_REQUEST
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works like StackRequest but on bit &amp;H40. ProcessAcceptorMessage also sets it itself when
    ''' an escrowed bill reports denomination 0.
    ''' </summary>
    Public Property ReturnRequest() As Boolean
        Get
            Return ((_HostMessage(4) And MARS_RETURN_REQUEST) <> 0)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                _HostMessage(4) = _HostMessage(4) Or MARS_RETURN_REQUEST
            Else
                _HostMessage(4) = _HostMessage(4) And Not MARS_RETURN_REQUEST
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values match the 3-bit field that BillDenomination extracts, so MARS_5_DOLLARS is 3 and
    ''' lines up with the third accept bit, MARS_ACCEPT_5 (&amp;H4).
    ''' </summary>
    Enum MEI_Denominations As Integer
        MARS_UNKNOWN_DENOM = 0
        MARS_1_DOLLAR = 1
        MARS_2_DOLLARS = 2
        MARS_5_DOLLARS = 3
        MARS_10_DOLLARS = 4
        MARS_20_DOLLARS = 5
        MARS_50_DOLLARS = 6
        MARS_100_DOLLARS = 7
    End Enum

    ''' <summary>
    ''' Wraps a 32-bit status built from reply bytes 3 to 6 (byte 3 in the top bits) plus the
    ''' reply's checksum byte. ProcessAcceptorMessage fills AcceptorResponse and copies it into
    ''' LastAcceptorResponse afterwards.
    ''' </summary>
    Public Class MEIStatusDecoder
        Private _Status As Integer
        Private _CheckSum As Integer

        'put status and subsequent checksum
        Public Property CheckSum() As Integer
            Get
                Return _CheckSum
            End Get
            Set(ByVal Value As Integer)
                _CheckSum = Value
            End Set
        End Property


        Public Property StatusBits() As Integer
            Get
                Return _Status
            End Get
            Set(ByVal Value As Integer)
                _Status = Value
            End Set
        End Property

        ''' <summary>
        ''' True when any bit of Type is set, so for the multi-bit MARS_BILLVALUE it means the
        ''' denomination field is nonzero.
        ''' </summary>
        Default Public ReadOnly Property Status(ByVal Type As MEI_Status_Type) As Boolean
            Get
                If (_Status And Type) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Function BillDenomination() As MEI_Denominations
            Dim Denom As Integer
            ' Masks bits 11 to 13 and divides by &H800 to shift them down. For example, status
            ' &H04001800 gives &H1800 / &H800 = 3, which is MARS_5_DOLLARS. The "/" is a floating
            ' division converted back to Integer, and it is exact here because the masked value is
            ' always a multiple of &H800.
            Denom = (_Status And MEI_Status_Type.MARS_BILLVALUE) / &H800
            ' The mask leaves only the values 0 to 7, so only 0 falls through to
            ' MARS_UNKNOWN_DENOM.
            If Denom >= MEI_Denominations.MARS_1_DOLLAR And Denom <= MEI_Denominations.MARS_100_DOLLARS Then
                Return Denom
            End If
            Return MEI_Denominations.MARS_UNKNOWN_DENOM
        End Function

        ''' <summary>
        ''' Layout of StatusBits: the top byte (reply byte 3) holds the idling, accepting, escrowed,
        ''' stacking, stacked, returning and returned states. The next byte holds the cassette,
        ''' pause, calibration, cheated, rejected, jammed and full flags. The third holds power-up,
        ''' invalid, failed and the denomination field, and the lowest holds stalled and flash mode.
        ''' </summary>
        Enum MEI_Status_Type As Integer
            MARS_STACKED = &H10000000
            MARS_RETURNING = &H20000000
            MARS_RETURNED = &H40000000
            MARS_IDLING = &H1000000
            MARS_ACCEPTING = &H2000000
            MARS_ESCROWED = &H4000000
            MARS_STACKING = &H8000000
            MARS_CASSETTEREMOVED = &H100000
            MARS_PAUSED = &H200000
            MARS_CALIBRATION = &H400000

            MARS_CHEATED = &H10000
            MARS_REJECTED = &H20000
            MARS_JAMMED = &H40000
            MARS_FULL = &H80000

            MARS_POWERUP = &H100
            MARS_INVALID = &H200
            MARS_FAILED = &H400

            MARS_STALLED = &H1
            MARS_FLASHMODE = &H2
            MARS_BILLVALUE = &H3800
        End Enum

    End Class

    ''' <summary>
    ''' Host frame: 0 STX, 1 length 8, 2 type &amp;H10 with toggle bit 0, 3 denomination enable
    ''' mask, 4 flag byte, 5 stays 0, 6 ETX, 7 XOR checksum of bytes 1 to 5. The constructor fills
    ''' the fixed bytes.
    ''' </summary>
    Private _HostMessage(7) As Byte

    ''' <summary>
    ''' Holds the last reply passed to decoding. Once ProcessAcceptorMessage assigns
    ''' _IncomingMessage to it, both names refer to one array.
    ''' </summary>
    Private _AcceptorMessage(10) As Byte
    ''' <summary>
    ''' The 11-byte reply as assembled by SendHostMessage: 0 STX, 1 length, 2 type, 3 to 6 status, 7
    ''' and 8 covered by the checksum but not decoded, 9 neither summed nor decoded, 10 the XOR
    ''' checksum.
    ''' </summary>
    Private _IncomingMessage(10) As Byte
    Private _IncomingMsgIndex As Integer
    Private _Timeouts As Integer = 0
    Private Const MSG_ENQ As Byte = &H5
    Private Const MSG_STX As Byte = &H2
    Private Const MSG_ETX As Byte = &H3
    Private Const MSG_HOST_LENGTH As Byte = &H8
    Private Const MSG_ACCEPTOR_LENGTH As Byte = &HB
    Private Const MSG_TYPE_HOSTTOACCEPTOR As Short = &H10
    Private Const MSG_TYPE_ACCEPTORTOHOST As Short = &H20
    Private Const MSG_TYPE_BOOKMARK As Short = &H30
    Private Const MSG_TYPE_CALIBRATE As Short = &H40
    Private Const MSG_TYPE_FLASH As Short = &H50
    Private Const MSG_TYPE_REQUEST As Short = &H60
    Private Const MSG_TYPE_EXTENDED As Short = &H70
    ''' <summary>
    ''' The timer is stopped for the whole exchange and restarted after it, so the interval runs
    ''' from the end of one poll to the next. Any exception, including the one thrown after too many
    ''' timeouts, raises Failed and leaves the timer stopped.
    ''' </summary>
    Private Sub PollTimerTick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        'Catch errors from I/O

        _PollTimer.Stop()

        Try

            SendHostMessage()
            _PollTimer.Start()

        Catch ex As Exception
            RaiseEvent Failed()
        End Try

    End Sub

    ''' <summary>
    ''' Performs one poll: it sends the host frame, waits briefly for the reply, rebuilds it in
    ''' _IncomingMessage and passes a checksum-valid reply to ProcessAcceptorMessage. Timeouts and
    ''' unexpected bytes set _resend so the same frame number goes out next time. The 26th timeout
    ''' in a row throws to the caller.
    ''' </summary>
    Private Sub SendHostMessage()
        Dim TimeStarted As Integer
        Dim AcceptorByte(1) As Byte
        Dim AcceptorMsgBody(10) As Byte
        Dim CheckSum As Short

        ' Bit 0 of the type byte alternates &H10, &H11, &H10 and so on for each new frame; a
        ' resend keeps the previous value.
        If Not _resend Then _HostMessage(2) = _HostMessage(2) Xor &H1

        ' XOR of bytes 1 to 5; for example &H08, &H11, &H7F, &H0C, &H00 give &H6A. It must be
        ' recomputed after any change to bytes 2 to 5.
        _HostMessage(7) = _HostMessage(1) Xor _HostMessage(2) Xor _HostMessage(3) Xor _HostMessage(4) Xor _HostMessage(5)

        ' Drops any bytes still waiting to go out, so the acceptor receives only this frame,
        ' whole.
        SerialPort.DiscardOutBuffer()
        SerialPort.Write(_HostMessage, 0, _HostMessage.Length)

        _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "host: " & HostMessage)

        ' MSG_TYPE_REQUEST is &H60, so this tests the stack (&H20) and return (&H40) bits of the
        ' flag byte. A request therefore travels in exactly one frame, followed at once by a
        ' second frame without it that carries the same toggle bit.
        If (_HostMessage(4) And (MSG_TYPE_REQUEST)) > 0 Then

            'clear status and RJ so message to change bill acceptor states can get through
            _HostMessage(4) = _HostMessage(4) And Not MARS_STACK_REQUEST 'stack out JIC
            _HostMessage(4) = _HostMessage(4) And Not MARS_RETURN_REQUEST 'return out JIC
            _HostMessage(7) = _HostMessage(1) Xor _HostMessage(2) Xor _HostMessage(3) Xor _HostMessage(4) Xor _HostMessage(5)

            SerialPort.Write(_HostMessage, 0, _HostMessage.Length)
            _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "host: " & HostMessage)
        End If

        ' Each Read waits up to 35 ms; a silent line throws TimeoutException into the handler
        ' below.
        SerialPort.ReadTimeout = 35
        Try
            SerialPort.Read(AcceptorByte, 0, 1)

            ' A leading ENQ is logged and skipped, and the byte after it is treated as the frame
            ' start.
            If AcceptorByte(0) = MSG_ENQ Then
                _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "missed event! ")

                SerialPort.Read(AcceptorByte, 0, 1)
            End If

            If AcceptorByte(0) = MSG_STX Then
                'wait for message body
                TimeStarted = Environment.TickCount
                ' The reply is STX plus 10 bytes. The loop spins until 10 bytes are buffered or 50
                ' ms pass, and Read still waits up to ReadTimeout for anything missing.
                While SerialPort.BytesToRead < 10 And Environment.TickCount - TimeStarted < 50
                End While

                SerialPort.Read(AcceptorMsgBody, 0, 10)
                _IncomingMessage(0) = AcceptorByte(0)
                _IncomingMessage(1) = AcceptorMsgBody(0)
                _IncomingMessage(2) = AcceptorMsgBody(1)
                _IncomingMessage(3) = AcceptorMsgBody(2)
                _IncomingMessage(4) = AcceptorMsgBody(3)
                _IncomingMessage(5) = AcceptorMsgBody(4)
                _IncomingMessage(6) = AcceptorMsgBody(5)
                _IncomingMessage(7) = AcceptorMsgBody(6)
                _IncomingMessage(8) = AcceptorMsgBody(7)
                _IncomingMessage(9) = AcceptorMsgBody(8)
                _IncomingMessage(10) = AcceptorMsgBody(9)
                _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "Acceptor: " & AcceptorMessage)
            ElseIf AcceptorByte(0) = MSG_ACCEPTOR_LENGTH Then
                'missing header?
                TimeStarted = Environment.TickCount
                ' Reached when the first byte was &HB, the reply length, meaning the STX was lost.
                ' Nine more bytes are read and STX is put back at index 0, giving the same 11-byte
                ' layout.
                While SerialPort.BytesToRead < 9 And Environment.TickCount - TimeStarted < 50
                End While

                SerialPort.Read(AcceptorMsgBody, 0, 9)
                _IncomingMessage(0) = MSG_STX
                _IncomingMessage(1) = AcceptorByte(0)
                _IncomingMessage(2) = AcceptorMsgBody(0)
                _IncomingMessage(3) = AcceptorMsgBody(1)
                _IncomingMessage(4) = AcceptorMsgBody(2)
                _IncomingMessage(5) = AcceptorMsgBody(3)
                _IncomingMessage(6) = AcceptorMsgBody(4)
                _IncomingMessage(7) = AcceptorMsgBody(5)
                _IncomingMessage(8) = AcceptorMsgBody(6)
                _IncomingMessage(9) = AcceptorMsgBody(7)
                _IncomingMessage(10) = AcceptorMsgBody(8)
                _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "Missing Header! Acceptor: " & AcceptorMessage)

            Else
                ' Any other first byte flushes the input and ends the poll without decoding;
                ' outside shutdown, _resend is also set.
                If _ShutingDown Then
                    ' I just sent a disable command and this messes with us.... dont do ANYTHING
                    SerialPort.DiscardInBuffer()
                    Exit Sub
                Else
                    _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "BAD Message:" & AcceptorByte(0).ToString())
                    SerialPort.DiscardInBuffer()
                    _resend = True 'assume this message is not destined for us
                    Exit Sub
                End If
            End If

            ' Always true at this point, since both branches above store STX at index 0 and the
            ' others exit.
            If (_IncomingMessage(0) = MSG_STX) Then
                ' XOR of bytes 1 to 8, compared with byte 10; byte 9 takes no part in the check.
                CheckSum = _IncomingMessage(1) Xor _IncomingMessage(2) Xor _IncomingMessage(3) Xor _IncomingMessage(4) Xor _IncomingMessage(5) Xor _IncomingMessage(6) Xor _IncomingMessage(7) Xor _IncomingMessage(8)

                ' A match resets the timeout count and the resend flag before decoding, so even a
                ' reply that ProcessAcceptorMessage ignores counts as contact.
                If CheckSum = _IncomingMessage(10) Then
                    _resend = False
                    _Timeouts = 0
                    ProcessAcceptorMessage()
                Else
                    If Not _ShutingDown Then
                        _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "BAD checksum")
                        _resend = True 'assume this message is not destined for us
                    End If
                End If
            End If

        Catch ex As TimeoutException
            _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "Bill Acceptor busy Timeout# " & _Timeouts)
            ' _Timeouts runs from 0 up to 25, so the 26th consecutive timeout lands in the Else.
            ' The wrapped exception reaches PollTimerTick, which raises Failed; CommEventHandler
            ' discards it instead.
            If _Timeouts < 25 Then
                _Timeouts = _Timeouts + 1
                _resend = True
            Else
                _PollTimer.Stop()
                Throw New Exception("Bill Acceptor Failed!", ex)
            End If
        End Try
        ' Runs after every exchange that gets here, including counted timeouts, so leftover bytes
        ' never mix into the next poll's reply. The early Exit Sub paths have already flushed.
        SerialPort.DiscardInBuffer() 'This shouldnt be necessary but debugging crap somtimes goes nuts
    End Sub

    ''' <summary>
    ''' Decimal byte values separated by spaces, used for log entries.
    ''' </summary>
    Public ReadOnly Property HostMessage() As String
        Get
            Return (_HostMessage(0).ToString() & " " & _HostMessage(1).ToString() & " " & _HostMessage(2).ToString() & " " & _HostMessage(3).ToString() & " " & _HostMessage(4).ToString() & " " & _HostMessage(5).ToString() & " " & _HostMessage(6).ToString() & " " & _HostMessage(7).ToString())
        End Get
    End Property

    ''' <summary>
    ''' Reads _AcceptorMessage, which shares its array with _IncomingMessage once a reply has been
    ''' decoded.
    ''' </summary>
    Public ReadOnly Property AcceptorMessage() As String
        Get
            Return (_AcceptorMessage(0).ToString() & " " & _AcceptorMessage(1).ToString() & " " & _AcceptorMessage(2).ToString() & " " & _AcceptorMessage(3).ToString() & " " & _AcceptorMessage(4).ToString() & " " & _AcceptorMessage(5).ToString() & " " & _AcceptorMessage(6).ToString() & " " & _AcceptorMessage(7).ToString() & " " & _AcceptorMessage(8).ToString() & " " & _AcceptorMessage(9).ToString() & " " & _AcceptorMessage(10).ToString())
        End Get
    End Property

    ''' <summary>
    ''' Reads buffered bytes one at a time. Each STX or ENQ triggers an immediate exchange outside
    ''' the timer schedule, with the timer stopped for its length.
    ''' </summary>
    Private Sub CommEventHandler(ByVal source As SerialPort, ByVal e As SerialDataReceivedEventArgs)
        Dim lsByte As Integer
        If source.IsOpen Then
            If source.BytesToRead > 0 Then
                While source.BytesToRead > 0
                    lsByte = source.ReadByte()
                    If lsByte = MSG_STX Or lsByte = MSG_ENQ Then
                        _PollTimer.Stop()
                        Try
                            SendHostMessage()

                            If Not (_AcceptorMessage(3) And &H10) = 0 Then
                                'device has just escrowed a bill, accept the bill
                                _HostMessage(4) = _HostMessage(4) Or MARS_STACK_REQUEST
                                ' The second exchange carries MARS_STACK_REQUEST, which
                                ' SendHostMessage clears after sending.
                                SendHostMessage()
                            End If
                        Catch ex As Exception
                        End Try
                        ' Exceptions from either exchange are discarded here, and the timer is
                        ' restarted in every case, unlike in PollTimerTick.
                        _PollTimer.Start()

                    End If
                End While
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes a checksum-valid reply: it builds StatusBits from bytes 3 to 6 and raises Escrowed
    ''' once per escrow and Stacked once per stack. It then records the response in
    ''' LastAcceptorResponse for the next duplicate check.
    ''' </summary>
    Private Sub ProcessAcceptorMessage()

        Dim Value As Integer

        'only process Extended messages
        If (_IncomingMessage(2) And MSG_TYPE_EXTENDED) > 0 Then
            ' The test passes when the type byte has any of the bits &H10, &H20 or &H40 set.
            ' Arrays are reference types, so after this assignment _AcceptorMessage and
            ' _IncomingMessage are the same array.
            _AcceptorMessage = _IncomingMessage

            ' Big-endian assembly; for example, bytes &H04, &H00, &H18, &H00 give &H04001800,
            ' which is escrowed with denomination 3.
            Value = _AcceptorMessage(3)
            Value = Value << 8
            Value = Value Or _AcceptorMessage(4)
            Value = Value << 8
            Value = Value Or _AcceptorMessage(5)
            Value = Value << 8
            Value = Value Or _AcceptorMessage(6)

            AcceptorResponse.StatusBits = Value
            AcceptorResponse.CheckSum = _AcceptorMessage(10)

            If AcceptorResponse.Status(MEIStatusDecoder.MEI_Status_Type.MARS_ESCROWED) Then
                _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "ESCROWED " & AcceptorResponse.BillDenomination().ToString)
                ' An escrowed bill with denomination 0 is sent back by setting the return bit,
                ' which goes out on the next poll.
                If AcceptorResponse.BillDenomination() = MEI_Denominations.MARS_UNKNOWN_DENOM Then
                    'reject
                    ReturnRequest() = True
                Else

                    ' Raised only on the first escrowed reply; later polls that still show the
                    ' bill escrowed are ignored until a reply without the bit clears _EscrowMode.
                    If Not _EscrowMode Then
                        RaiseEvent Escrowed(AcceptorResponse.BillDenomination())
                        _EscrowMode = True
                    End If
                End If
            Else
                _EscrowMode = False
            End If

            If AcceptorResponse.Status(MEIStatusDecoder.MEI_Status_Type.MARS_STACKED) Then
                ' A stacked report counts as new when no stack was in progress, or when its
                ' checksum byte differs from the previous reply's. An identical checksum while a
                ' stack is in progress is logged as a duplicate and raises nothing.
                If Not _StackInProgress Or Not (AcceptorResponse.CheckSum = LastAcceptorResponse.CheckSum) Then
                    _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "STACKED " & AcceptorResponse.BillDenomination().ToString)
                    _StackInProgress = True
                    If AcceptorResponse.BillDenomination() = MEI_Denominations.MARS_UNKNOWN_DENOM Then
                        'BAD LOGIC....THIS SHOULDNT BE THE CASE???
                    Else
                        RaiseEvent Stacked(AcceptorResponse.BillDenomination())
                    End If
                Else
                    _Log.AddEntry(BookingLog.LogSource.BillAcceptor, "DUPLICATE STACK MSG RECV " & AcceptorResponse.BillDenomination().ToString)
                End If
            Else
                ' Any reply without the stacked bit rearms the duplicate check.
                _StackInProgress = False
            End If

        Else

        End If
        ' Also runs for ignored message types; AcceptorResponse then still holds the previous
        ' values, so the copy changes nothing.
        LastAcceptorResponse.StatusBits = AcceptorResponse.StatusBits
        LastAcceptorResponse.CheckSum = AcceptorResponse.CheckSum

    End Sub

    ''' <summary>
    ''' Current and previous decoded status; the stacked duplicate test compares their CheckSum
    ''' values.
    ''' </summary>
    Public AcceptorResponse As New MEIStatusDecoder
    Public LastAcceptorResponse As New MEIStatusDecoder
    ''' <summary>
    ''' ComPort must already be open, since nothing here opens it and Write on a closed SerialPort
    ''' throws. Unless Enable or the public GetBillsToAccept overload has written byte 3, polling
    ''' starts with it at the constructor's 0, so no denomination is enabled. Each call attaches
    ''' another Elapsed handler. Returns False only if setup throws, after writing to the Windows
    ''' event log.
    ''' </summary>
    Public Function Initialize(ByRef ComPort As SerialPort) As Boolean
        Dim RetVal As Boolean = False
        _ShutingDown = False
        Try

            SerialPort = ComPort
            _PollTimer.Interval = _PollInterval
            AddHandler _PollTimer.Elapsed, AddressOf PollTimerTick
            _PollTimer.Stop()

            ' Only stored here; it reaches the wire when Enable is set to True.
            _BillsToAccept = GetBillsToAccept()
            _PollTimer.Start()

            RetVal = True
        Catch ex As Exception
            EventLog.WriteEntry("Booking Kiosk", "Bill Acceptor Init Error" & ControlChars.NewLine & ex.Message, EventLogEntryType.Error)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' One bit per denomination for _HostMessage(3), in MEI_Denominations order: enum value n uses
    ''' bit 2^(n-1), so MARS_5_DOLLARS (3) maps to &amp;H4.
    ''' </summary>
    Public Const MARS_ACCEPT_1 As Short = &H1
    Public Const MARS_ACCEPT_2 As Short = &H2
    Public Const MARS_ACCEPT_5 As Short = &H4
    Public Const MARS_ACCEPT_10 As Short = &H8
    Public Const MARS_ACCEPT_20 As Short = &H10
    Public Const MARS_ACCEPT_50 As Short = &H20
    Public Const MARS_ACCEPT_100 As Short = &H40

    ''' <summary>
    ''' Bits of the flag byte _HostMessage(4); the constructor's &amp;HC equals
    ''' MARS_ORIENTATION_2_WAY Or MARS_ORIENTATION_4_WAY.
    ''' </summary>
    Public Const MARS_INTERRUPT_MODE As Short = &H1
    Public Const MARS_SECURITY As Short = &H2
    Public Const MARS_ORIENTATION_1_WAY As Short = &H0
    Public Const MARS_ORIENTATION_2_WAY As Short = &H4
    Public Const MARS_ORIENTATION_4_WAY As Short = &H8
    Public Const MARS_ESCROW_ENABLE As Short = &H10
    Public Const MARS_STACK_REQUEST As Short = &H20
    Public Const MARS_RETURN_REQUEST As Short = &H40

    ''' <summary>
    ''' Raised on the thread performing the exchange, which for timer polls is a thread-pool thread.
    ''' </summary>
    Public Event Escrowed(ByVal Denomination As MEI_Denominations)
    Public Event Stacked(ByVal Denomination As MEI_Denominations)
    Public Event Failed()

    Public Const MARS_EVT_CONNECTED As Short = &H1
    Public Const MARS_EVT_DISCONNECTED As Short = &H2
    Public Const MARS_EVT_POWERUP As Short = &H3
    Public Const MARS_EVT_CHEATED As Short = &H4
    Public Const MARS_EVT_ESCROWED As Short = &H5
    Public Const MARS_EVT_STACKED As Short = &H6
    Public Const MARS_EVT_FAILED As Short = &H7
    Public Const MARS_EVT_JAMMED As Short = &H8
    Public Const MARS_EVT_CLEARED As Short = &H9
    Public Const MARS_EVT_RETURNED As Short = &HA
    Public Const MARS_EVT_REJECTED As Short = &HB
    Public Const MARS_EVT_INVALID_COMMAND As Short = &HD
    Public Const MARS_EVT_RESUMED As Short = &HE
    Public Const MARS_EVT_PAUSED As Short = &HF
    Public Const MARS_EVT_RETURNING As Short = &H10
    Public Const MARS_EVT_STACKING As Short = &H11
    Public Const MARS_EVT_ACCEPTING As Short = &H12
    Public Const MARS_EVT_LRC_ATTACHED As Short = &H13
    Public Const MARS_EVT_LRC_REMOVED As Short = &H14
    Public Const MARS_EVT_ENTER_IDLING As Short = &H15
    Public Const MARS_EVT_STALLED As Short = &H16
    Public Const MARS_EVT_FLASHMODE As Short = &H17
    Public Const MARS_EVT_EXTENDED_MSG As Short = &H18
    Public Const MARS_EVT_I_O_ERROR As Short = &H19

    ''' <summary>
    ''' Fills the fixed frame bytes. Byte 2 starts at &amp;H10, so the first SendHostMessage sends
    ''' &amp;H11. The 250 ms interval takes effect in Initialize.
    ''' </summary>
    Public Sub New(ByVal log As BookingLog)
        _Log = log
        _HostMessage(0) = MSG_STX
        _HostMessage(1) = MSG_HOST_LENGTH
        _HostMessage(2) = MSG_TYPE_HOSTTOACCEPTOR
        _HostMessage(3) = 0
        _HostMessage(4) = &HC
        _HostMessage(5) = 0
        _HostMessage(6) = MSG_ETX
        _Port = 1
        _PollInterval = 250
    End Sub

    ''' <summary>
    ''' Builds the mask from site options; for example, Accept1, Accept5 and Accept20 switched on
    ''' give &amp;H1 Or &amp;H4 Or &amp;H10 = &amp;H15.
    ''' </summary>
    Private Function GetBillsToAccept() As Byte
        Dim BillsToAccept As Byte
        If GlobalSettings.SiteOptions.Accept1 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_1
        End If
        If GlobalSettings.SiteOptions.Accept2 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_2
        End If
        If GlobalSettings.SiteOptions.Accept5 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_5
        End If
        If GlobalSettings.SiteOptions.Accept10 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_10
        End If
        If GlobalSettings.SiteOptions.Accept20 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_20
        End If
        If GlobalSettings.SiteOptions.Accept50 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_50
        End If
        If GlobalSettings.SiteOptions.Accept100 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_100
        End If
        Return BillsToAccept
    End Function

    ''' <summary>
    ''' Writes a mask straight into _HostMessage(3) for the next poll. Each bit needs
    ''' CreateTemporaryRejection, the site option and its argument all to be True; with
    ''' CreateTemporaryRejection False the mask is 0. _BillsToAccept is untouched, so a later Enable
    ''' = True restores the site mask. For example, a site allowing $1, $5 and $20, called with
    ''' Accept5 and Accept20, gives &amp;H14.
    ''' </summary>
    Public Sub GetBillsToAccept(ByVal CreateTemporaryRejection As Boolean, ByVal Accept1 As Boolean, ByVal Accept2 As Boolean, ByVal Accept5 As Boolean, ByVal Accept10 As Boolean, ByVal Accept20 As Boolean, ByVal Accept50 As Boolean, ByVal Accept100 As Boolean)
        Dim BillsToAccept As Byte

        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept1 AndAlso Accept1 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_1
        End If
        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept2 AndAlso Accept2 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_2
        End If
        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept5 AndAlso Accept5 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_5
        End If
        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept10 AndAlso Accept10 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_10
        End If
        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept20 AndAlso Accept20 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_20
        End If
        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept50 AndAlso Accept50 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_50
        End If
        If CreateTemporaryRejection AndAlso GlobalSettings.SiteOptions.Accept100 AndAlso Accept100 Then
            BillsToAccept = BillsToAccept Or MARS_ACCEPT_100
        End If

        _HostMessage(3) = BillsToAccept
    End Sub

    ''' <summary>
    ''' Only edits the outgoing frame; the acceptor sees the new byte 3 on the next poll.
    ''' </summary>
    Public Property Enable() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
            If value Then
                StartTakingCurrency()
            Else
                StopTakingCurrency()
            End If
        End Set
    End Property

    Private Sub StartTakingCurrency()
        GlobalSettings.Log.AddEntry(BookingLog.LogSource.BillAcceptor, "StartTakingCurrency")
        _HostMessage(3) = _BillsToAccept
        _ShutingDown = False
    End Sub
    ''' <summary>
    ''' Zeroes the mask and sets _ShutingDown, so unexpected bytes and bad checksums in the
    ''' following replies are discarded without a resend.
    ''' </summary>
    Private Sub StopTakingCurrency()
        'Turn off the bill acceptor
        GlobalSettings.Log.AddEntry(BookingLog.LogSource.BillAcceptor, "StopTakingCurrency")
        _HostMessage(3) = 0
        _ShutingDown = True
    End Sub

    ''' <summary>
    ''' Stops polling before changing the frame, then closes the port; if anything before that
    ''' throws, the handler closes the port instead.
    ''' </summary>
    Public Sub Disable()
        Try
            GlobalSettings.Log.AddEntry(BookingLog.LogSource.BillAcceptor, "Disable")
            _PollTimer.Stop()
            StopTakingCurrency()
            SerialPort.Close()
        Catch ex As Exception
            SerialPort.Close()
        End Try
    End Sub

    Public Const MARS_PUSHMODE As Short = &H1
    Public Const MARS_BARCODE As Short = &H2
    Public Const MARS_POWERUPB As Short = &H4
    Public Const MARS_POWERUPC As Short = &H8

End Class
