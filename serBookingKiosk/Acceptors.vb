' Collects deposits from a kiosk's bill acceptor and from one of three coin acceptor kinds, chosen
' by _CoinType, and re-raises each as a single Stacked event carrying a journal ID. The
' constructor reads site options and calls Initialize, which creates the device objects and starts
' the detection timer. On each tick, under a shared lock, the timer probes serial ports for any
' device not yet found. The Failed and ConnectionLost handlers clear the found flags so that
' probing resumes. The Enabled property switches the devices on and off, and a positive
' MaxDepositAmount limits which bills are accepted after each enable and each bill. Shutdown
' closes the coin devices, blocks in Shutdown_Tick until the bill acceptor stops, then sets
' IsShutdown and stops detection.
Imports libBookingKiosk
Imports BookingKiosk
Imports System.IO.Ports
Imports System.Threading
Public Class Acceptors

    ''' <summary>
    ''' The constructor assigns the KioskCoinType site option straight into _CoinType, so
    ''' MunzPrufer, being 0, is also the value _CoinType keeps when the booking kiosk option is off.
    ''' </summary>
    Public Enum CoinAcceptorType As Integer
        MunzPrufer = 0
        MEI = 1
        MEICCT = 2
    End Enum

    ''' <summary>
    ''' Fixed at construction. Enabled copies these into the devices, so a device whose master flag
    ''' is False stays off when the acceptors are enabled, and detection never probes for it.
    ''' </summary>
    Private _BillAcceptorMasterEnable As Boolean = False
    Private _CoinAcceptorMasterEnable As Boolean = False

    ''' <summary>
    ''' Replaced with a fresh instance whenever initialisation fails or a Failed event arrives;
    ''' _BillAcceptorPort is the port MEI_Bill_Init left open after a matching reply.
    ''' </summary>
    Private _BillAcceptor As libBookingKiosk.MEIBillAcceptor
    Private _BillAcceptorPort As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Initialize creates only the object matching _CoinType; the others stay Nothing, which
    ''' Shutdown and Enabled check before use.
    ''' </summary>
    Private _CoinAcceptor As libBookingKiosk.clHw200Coin
    Private _MeiCoinAcceptor As libBookingKiosk.hii
    Private _MeiCCTCoinAcceptor As libBookingKiosk.clCCTMEICoinAcceptor
    ''' <summary>
    ''' Port number from site options, read only for the MEI type and passed to open on every probe
    ''' rather than scanning port names.
    ''' </summary>
    Private _MEICoinAcceptorPort As Integer
    Private _CoinType As CoinAcceptorType
    Private _CoinAcceptorPort As System.IO.Ports.SerialPort

    Private GlobalSettings As libBookingKiosk.GlobalSettings

    ''' <summary>
    ''' For the MunzPrufer type, the disable path of Enabled waits until this reads none again.
    ''' </summary>
    Private _Stacked As BookingKiosk.DepositAmountEnum = BookingKiosk.DepositAmountEnum.none

    ''' <summary>
    ''' Becomes True once the bill acceptor is stopped or none was found; after that
    ''' DetectionTimer_Elapsed no longer restarts its timer.
    ''' </summary>
    Private _Shutdown As Boolean = False

    Private _ShutdownTimer As New System.Timers.Timer
    Private _Enabled As Boolean = False

    Private _FoundBillAcceptor As Boolean = False
    Private _FoundCoinAcceptor As Boolean = False

    ''' <summary>
    ''' WithEvents lets the Handles clauses below follow whatever Timer is assigned to these fields,
    ''' and _CoinTimeoutTimer is replaced by new timers at run time.
    ''' </summary>
    Private WithEvents _DetectionTimer As New System.Timers.Timer
    Private WithEvents _CoinTimeoutTimer As New System.Timers.Timer

    Private _Log As libBookingKiosk.BookingLog

    Public ReadOnly Property CoinType() As CoinAcceptorType
        Get
            Return _CoinType
        End Get
    End Property

    ''' <summary>
    ''' Set by detection and cleared again by the Failed and ConnectionLost handlers, so these
    ''' report whether a device is currently connected.
    ''' </summary>
    Public ReadOnly Property FoundBillAcceptor() As Boolean
        Get
            Return _FoundBillAcceptor
        End Get
    End Property

    Public ReadOnly Property FoundCoinAcceptor() As Boolean
        Get
            Return _FoundCoinAcceptor
        End Get
    End Property

    Public ReadOnly Property BillAcceptorMasterEnable() As Boolean
        Get
            Return _BillAcceptorMasterEnable
        End Get
    End Property
    Public ReadOnly Property CoinAcceptorMasterEnable() As Boolean
        Get
            Return _CoinAcceptorMasterEnable
        End Get
    End Property

    ''' <summary>
    ''' Kept together with the time of the last call, so BillAcceptorStacked can drop a repeat of
    ''' the same bill that arrives too soon.
    ''' </summary>
    Private _LastDepositBill As libBookingKiosk.MEIBillAcceptor.MEI_Denominations = libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_UNKNOWN_DENOM
    Private _MaxDepositAmount As Integer = 0
    Private _MaxDepositEnabled As Boolean = False
    ''' <summary>
    ''' Bill total cap, in the units BillAcceptorStacked adds (100 for MARS_1_DOLLAR). Any value
    ''' above zero turns the cap on; zero or less turns it off. Setting it restarts the running
    ''' total at zero, so each set begins a new transaction. Only bill deposits add to that total,
    ''' so coins are not counted against the cap.
    ''' </summary>
    Public Property MaxDepositAmount() As Integer
        Get
            Return _MaxDepositAmount
        End Get
        Set(ByVal value As Integer)
            _MaxDepositAmount = value
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "MaxDepositAmountChanged: " & value)
            If _MaxDepositAmount > 0 Then
                _MaxDepositEnabled = True
            Else
                _MaxDepositEnabled = False
            End If
            _TotalTransaction = 0
        End Set
    End Property

    ''' <summary>
    ''' Per-denomination flags passed to GetBillsToAccept. The field starts as Nothing, so every
    ''' flag begins False, and DisableDenominations rebuilds all of them on each call.
    ''' </summary>
    Private Structure PriorBillAcceptance
        Public Accept1 As Boolean
        Public Accept2 As Boolean
        Public Accept5 As Boolean
        Public Accept10 As Boolean
        Public Accept20 As Boolean
        Public Accept50 As Boolean
        Public Accept100 As Boolean
    End Structure
    ''' <summary>
    ''' Shared, so detection ticks from every Acceptors instance in the process are serialised, not
    ''' only those of this instance.
    ''' </summary>
    Private Shared objLock As New Object
    Private _DenominationAcceptance As PriorBillAcceptance = Nothing
    ''' <summary>
    ''' Running bill total since MaxDepositAmount was last set, in the same units as the cap.
    ''' </summary>
    Private _TotalTransaction As Integer = 0
    ''' <summary>
    ''' Shared across instances. These hold the event count and coin number of the last MEICCT coin
    ''' event, start at -1, and are reset to -1 by a read timeout.
    ''' </summary>
    Dim Shared _LastEventCount As Int32 = -1
    Dim Shared _LastCoinNumber As Int32 = -1

    ''' <summary>
    ''' Nothing is created and detection never starts unless the EnableBookingKiosk site option is
    ''' on. In that case the interval is set before Initialize can enable the timer, so the first
    ''' probe comes 250 ms later. The coin port number is read only when coins are enabled and the
    ''' type is MEI.
    ''' </summary>
    Public Sub New(ByRef Log As libBookingKiosk.BookingLog, ByVal billEnable As Boolean, ByVal coinEnable As Boolean)
        _Log = Log
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "New Acceptor Instantiated")
        GlobalSettings = New libBookingKiosk.GlobalSettings
        _FoundBillAcceptor = False
        _FoundCoinAcceptor = False
        _CoinAcceptorMasterEnable = coinEnable
        _BillAcceptorMasterEnable = billEnable
        If libBookingKiosk.GlobalSettings.SiteOptions.EnableBookingKiosk Then
            _DetectionTimer.Interval = 250
            _CoinType = libBookingKiosk.GlobalSettings.SiteOptions.KioskCoinType
            If coinEnable And _CoinType = CoinAcceptorType.MEI Then
                _MEICoinAcceptorPort = libBookingKiosk.GlobalSettings.SiteOptions.KioskCoinPort
            End If

            Initialize()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. A device is probed only while it is not found and while both
    ''' its master flag and its site option are on. A failed probe slows later ticks to 500 ms, and
    ''' the Failed and ConnectionLost handlers set 250 ms back, so a lost device is sought again
    ''' quickly.
    ''' </summary>
    Private Sub DetectionTimer_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _DetectionTimer.Elapsed
        Try
            ' The timer is stopped inside the lock so a slow serial probe cannot overlap the next
            ' tick. Finally restarts it on every path until Shutdown has finished, so detection
            ' keeps running until then.
            SyncLock objLock
                _DetectionTimer.Stop()
                If Not _FoundBillAcceptor Then
                    If _BillAcceptorMasterEnable AndAlso libBookingKiosk.GlobalSettings.SiteOptions.ATMBillAcceptorEnable Then
                        MEI_Bill_Init()
                        If _FoundBillAcceptor = False Then _DetectionTimer.Interval = 500
                    End If
                End If

                ' The empty branch skips coin probing for the MunzPrufer type, which Initialize
                ' sets up directly, and for any coin device already found.
                If (_CoinType = CoinAcceptorType.MunzPrufer) OrElse (_FoundCoinAcceptor) Then

                ElseIf _CoinAcceptorMasterEnable AndAlso libBookingKiosk.GlobalSettings.SiteOptions.CoinEnable Then
                    If _CoinType = CoinAcceptorType.MEI Then
                        MEI_HII_Coin_Init()
                        If _FoundCoinAcceptor = False Then _DetectionTimer.Interval = 500
                    ElseIf _CoinType = CoinAcceptorType.MEICCT Then
                        MEI_CCT_Coin_Init()
                        If _FoundCoinAcceptor = False Then _DetectionTimer.Interval = 500
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Error during detection: " & ex.ToString)
        Finally
            If Not _Shutdown Then _DetectionTimer.Start()
        End Try
    End Sub
    ''' <summary>
    ''' Tries every serial port name in turn with a fixed request at 9600 baud, 8 data bits, no
    ''' parity. It keeps the first port that still has more than one byte waiting after a five-byte
    ''' read. On a hit, Exit For skips ReadExisting and Close, so the port stays open and is handed
    ''' to Init. The outcome is reported through _FoundCoinAcceptor.
    ''' </summary>
    Private Function MEI_CCT_Coin_Init() As Boolean
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "CCCoinInitTick ")
        Dim sp As SerialPort = New SerialPort()
        sp.ReadTimeout = 35
        sp.BaudRate = 9600
        sp.DataBits = 8
        sp.StopBits = StopBits.One
        sp.Parity = Parity.None

        ' Receive buffer. Only the first five bytes are read into it, and the match test looks at
        ' BytesToRead, not at these contents.
        Dim buffer(16) As Byte
        Dim ReadCreditBuff(4) As Byte

        buffer(0) = 0
        buffer(1) = 0
        buffer(2) = 0
        buffer(3) = 0
        buffer(4) = 0
        buffer(5) = 0
        buffer(6) = 0
        buffer(7) = 0
        buffer(8) = 0
        buffer(9) = 0
        buffer(10) = 0
        buffer(11) = 0
        buffer(12) = 0
        buffer(13) = 0
        buffer(14) = 0
        buffer(15) = 0
        buffer(16) = 0
        Dim Found As Boolean = False

        ' Fixed request written unchanged to each candidate port.
        ReadCreditBuff(0) = 2
        ReadCreditBuff(1) = 0
        ReadCreditBuff(2) = 1
        ReadCreditBuff(3) = &HE5
        ReadCreditBuff(4) = &H18

        For Each s As String In System.IO.Ports.SerialPort.GetPortNames
            ' SerialPort allows PortName to change only while the port is closed, so each pass
            ' ends with Close before the next name is set.
            sp.PortName = s
            Try
                sp.Open()
                sp.Write(ReadCreditBuff, 0, ReadCreditBuff.Length)
                ' Gives the device time to answer before Read starts its 35 ms timeout.
                Thread.Sleep(35)
                Try
                    ' A silent port makes Read throw a TimeoutException after 35 ms, which the
                    ' inner Catch logs as not found on that port.
                    sp.Read(buffer, 0, 5)

                    If sp.BytesToRead > 1 Then
                        _CoinAcceptorPort = sp
                        Found = True
                        Exit For
                    End If
                Catch
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "Failed to find coin acceptor on " & sp.PortName)
                End Try
                ' Drains any leftover reply before the port is closed and the next name is tried.
                sp.ReadExisting()
            Catch
            End Try
            Try
                sp.Close()
            Catch
            End Try
        Next
        Try
            ' An object already running is only marked found. Otherwise a found port goes to Init
            ' and the handlers are attached. Stacked is added only while the object has no Stacked
            ' handler, so repeated probes do not count one coin twice. MEICCTCoinAcceptorFailed
            ' removes all three handlers again.
            If _MeiCCTCoinAcceptor Is Nothing OrElse (_MeiCCTCoinAcceptor.CoinRunning = False) Then
                If Found = True Then
                    _MeiCCTCoinAcceptor.Init(_CoinAcceptorPort)
                    _FoundCoinAcceptor = True
                    If _MeiCCTCoinAcceptor.NumberofStackedEventHandlers < 1 Then
                        AddHandler _MeiCCTCoinAcceptor.Stacked, AddressOf MEICCTCoinAcceptorStacked
                    End If
                    AddHandler _MeiCCTCoinAcceptor.Failed, AddressOf MEICCTCoinAcceptorFailed
                    AddHandler _MeiCCTCoinAcceptor.ReadTimeout, AddressOf MEICCTCoinAcceptorTimedOut
                Else
                    ' Caught just below and logged; the next detection tick tries again at the 500
                    ' ms interval.
                    Throw New Exception("Failed to find coin acceptor!")
                End If
            Else
                _FoundCoinAcceptor = True
            End If

        Catch ex As Exception
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Probes each serial port at 9600 baud, 7 data bits, even parity with a fixed eight-byte
    ''' request. It accepts the first port whose first two reply bytes equal &amp;H2 and &amp;HB. As
    ''' in the coin probe, Exit For leaves the matched port open for _BillAcceptor.Initialize, while
    ''' other ports are closed. Every failure ends as a logged exception, so the detection tick sees
    ''' only _FoundBillAcceptor.
    ''' </summary>
    Private Sub MEI_Bill_Init()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "BillInit_Tick ")

        Dim sp As SerialPort = New SerialPort()
        sp.ReadTimeout = 35
        sp.BaudRate = 9600
        sp.DataBits = 7
        sp.StopBits = StopBits.One
        sp.Parity = Parity.Even

        Dim StatusGoodBuff(7) As Byte
        Dim statusbuff(1) As Byte
        'status good
        StatusGoodBuff(0) = 2
        StatusGoodBuff(1) = 8
        StatusGoodBuff(2) = 16
        StatusGoodBuff(3) = 0
        StatusGoodBuff(4) = 12
        StatusGoodBuff(5) = 0
        StatusGoodBuff(6) = 3
        StatusGoodBuff(7) = &H14

        For Each s As String In System.IO.Ports.SerialPort.GetPortNames
            sp.PortName = s
            Try
                sp.Open()
                sp.Write(StatusGoodBuff, 0, StatusGoodBuff.Length)
                sp.ReadTimeout = 35
                Try
                    Thread.Sleep(35)
                    sp.Read(statusbuff, 0, 2)
                    If statusbuff(0) = &H2 And statusbuff(1) = &HB Then
                        _BillAcceptorPort = sp
                        _FoundBillAcceptor = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                sp.ReadExisting()
            Catch
            End Try
            Try
                sp.Close()
            Catch
            End Try
        Next
        Try
            If _FoundBillAcceptor Then
                ' _BillAcceptor has to exist here; Initialize creates it when bills are enabled,
                ' and the failure paths replace it with a new instance.
                If Not _BillAcceptor.Initialize(_BillAcceptorPort) Then
                    ' The port is closed and a fresh acceptor made, so the next detection tick
                    ' probes again.
                    _BillAcceptorPort.Close()
                    _BillAcceptor = New libBookingKiosk.MEIBillAcceptor(_Log)
                    _FoundBillAcceptor = False
                    Throw New Exception("billAcceptor failed to Initialize on port " & _BillAcceptorPort.ToString)
                End If
                ' Attached after each successful initialisation; BillAcceptorFailed removes both
                ' before the object is replaced, so none stay on an old instance.
                AddHandler _BillAcceptor.Stacked, AddressOf BillAcceptorStacked
                AddHandler _BillAcceptor.Failed, AddressOf BillAcceptorFailed
            Else
                Throw New Exception("Failed to find Bill acceptor!")
            End If


        Catch ex As Exception
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The handlers are removed from the failing instance before the field is overwritten, because
    ''' RemoveHandler acts on whatever object the field holds at that moment. A fresh, unopened
    ''' instance then takes its place. With the found flag cleared and the interval back at 250 ms,
    ''' the next detection tick probes the ports again.
    ''' </summary>
    Private Sub BillAcceptorFailed()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "BillAcceptorFailed ")
        _BillAcceptor.Disable()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Bill Acceptor Failed!")

        Try
            RemoveHandler _BillAcceptor.Stacked, AddressOf BillAcceptorStacked
        Catch
        End Try

        Try
            RemoveHandler _BillAcceptor.Failed, AddressOf BillAcceptorFailed
        Catch
        End Try
        _BillAcceptor = Nothing
        _BillAcceptor = New libBookingKiosk.MEIBillAcceptor(_Log)
        _FoundBillAcceptor = False
        _DetectionTimer.Interval = 250

    End Sub
    ''' <summary>
    ''' Same pattern for the MEICCT coin object: close it, detach its three handlers from the old
    ''' instance, replace it, and let detection find it again at 250 ms. The new object has no
    ''' Stacked handler, so MEI_CCT_Coin_Init attaches one on the next successful probe.
    ''' </summary>
    Private Sub MEICCTCoinAcceptorFailed()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "MEICCTCoinAcceptorFailed ")
        _MeiCCTCoinAcceptor.Close()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Coin Acceptor Failed!")
        Try
            RemoveHandler _MeiCCTCoinAcceptor.Stacked, AddressOf MEICCTCoinAcceptorStacked
        Catch
        End Try
        Try
            RemoveHandler _MeiCCTCoinAcceptor.Failed, AddressOf MEICCTCoinAcceptorFailed
        Catch
        End Try
        Try
            RemoveHandler _MeiCCTCoinAcceptor.ReadTimeout, AddressOf MEICCTCoinAcceptorTimedOut
        Catch ex As Exception

        End Try

        _MeiCCTCoinAcceptor = Nothing
        _MeiCCTCoinAcceptor = New libBookingKiosk.clCCTMEICoinAcceptor(_Log)
        _FoundCoinAcceptor = False
        _DetectionTimer.Interval = 250

    End Sub

    ''' <summary>
    ''' Resetting the shared counters stops the first coin after a read timeout from being taken as
    ''' a duplicate of the coin before it. Assigning a new timer to the WithEvents field moves the
    ''' Handles wiring onto that timer, so after 250 ms _CoinTimeoutTimer_Elapsed tries to disable
    ''' the device.
    ''' </summary>
    Private Sub MEICCTCoinAcceptorTimedOut()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "MEICCTCoinAcceptor Timed Out ")
        _LastCoinNumber = -1
        _LastEventCount = -1
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Last coin counters have been reset.")
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Attempting to make the acceptor disabled")
        Try
            _CoinTimeoutTimer = New System.Timers.Timer(250)
            _CoinTimeoutTimer.Start()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Order matters here. The coin devices are closed first, with a spin until the MunzPrufer
    ''' object's Running clears. The call then blocks in Shutdown_Tick until the bill acceptor
    ''' stops, and only then is the detection timer stopped. _Shutdown is set either by
    ''' Shutdown_Tick or at once when no bill acceptor was found. Each step has its own Try, so one
    ''' failing device does not skip the later steps.
    ''' </summary>
    Public Sub Shutdown()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Shutdown")
        Try
            If _CoinAcceptor IsNot Nothing Then
                _CoinAcceptor.close()
                While _CoinAcceptor.Running
                    ' Do NOTHING, busy
                End While
            End If
        Catch
        End Try
        Try
            ' The MEICCT object exists from Initialize even when no port was found, so it is
            ' closed only when detection found it.
            If (_MeiCCTCoinAcceptor IsNot Nothing) And (_FoundCoinAcceptor) Then
                _MeiCCTCoinAcceptor.enabled = False
                _MeiCCTCoinAcceptor.Close()
            End If
        Catch
        End Try
        Try
            If _MeiCoinAcceptor IsNot Nothing Then _MeiCoinAcceptor.Term()
        Catch
        End Try
        Try
            If (_BillAcceptor IsNot Nothing) And (_FoundBillAcceptor) Then
                Shutdown_Tick()
            Else
                _Shutdown = True 'NO ACCEPTOR
            End If
        Catch

        End Try
        _DetectionTimer.Stop()


    End Sub

    ''' <summary>
    ''' Opens the hii object on the configured port number instead of scanning names. Any failure
    ''' closes it and leaves the found flag False, so the next tick, 500 ms later, retries.
    ''' </summary>
    Private Sub MEI_HII_Coin_Init()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "CoinInit_Tick ")
        Try
            _MeiCoinAcceptor.open(_MEICoinAcceptorPort)
            _FoundCoinAcceptor = True
        Catch ex As Exception
            _FoundCoinAcceptor = False
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
            _MeiCoinAcceptor.close()
        End Try
    End Sub
    ''' <summary>
    ''' A blocking loop, sleeping 100 ms between passes, that stops the bill acceptor in two stages.
    ''' In the first stage it waits for a safe status, then clears Enable. In the second, each pass
    ''' counts up, and a STACKING status sends it back to the first stage. Once the count passes 20,
    ''' Disable is called and _Shutdown is set. The Static locals keep this state across calls on
    ''' the same instance.
    ''' </summary>
    Private Sub Shutdown_Tick()
        Static BillStoped As Boolean = False
        Static TimeoutCounter As Integer = 0
        Static WaitStop As Boolean = False
        Static TimeoutStopAttempts As Integer = 0
        While _Shutdown = False
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Shutdown_Tick ")

            If BillStoped = False Then
                If WaitStop Then

                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "BillAcceptorStoping = true")
                    ' More than 20 means 21 passes in this stage, at least about 2.1 s with the
                    ' 100 ms sleep, before Disable is forced.
                    If TimeoutStopAttempts > 20 Then
                        _BillAcceptor.Disable()
                        BillStoped = True
                        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Finish = true")
                    Else
                        TimeoutStopAttempts = TimeoutStopAttempts + 1
                        ' A bill still being stacked restarts the wait by returning the loop to
                        ' the first stage.
                        If _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_STACKING) Then
                            TimeoutStopAttempts = 0
                            WaitStop = False
                        End If
                    End If
                Else
                    ' The brackets group this as: more than 24 timeouts, or zero timeouts with no
                    ' bill stacking or stacked and the device idling or returning. For example,
                    ' Timeouts 3 with IDLING set fails both halves, so only the diagnostic line is
                    ' logged and the loop sleeps.
                    If (_BillAcceptor.Timeouts > 24) Or ((_BillAcceptor.Timeouts = 0) And _
                                                         Not _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_STACKING) And _
                                                         Not _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_STACKED) And _
                                                         (_BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_IDLING) Or _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_RETURNING))) Then
                        Try
                            _Log.AddEntry(BookingLog.LogSource.Acceptors, "BillAcceptorStoping = False")
                            _BillAcceptor.Enable = False
                            WaitStop = True
                        Catch ex As Exception
                        End Try
                    Else
                        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Can't stop bill acceptor:::Timeouts: " & _BillAcceptor.Timeouts & " : STACKING = " & _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_STACKING) & " : STACKED = " & _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_STACKED) & " : IDLING = " & _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_IDLING) & " : RETURNING = " & _BillAcceptor.AcceptorResponse.Status(MEIBillAcceptor.MEIStatusDecoder.MEI_Status_Type.MARS_RETURNING))
                    End If
                End If
            End If

            If BillStoped Then
                _Shutdown = True
                TimeoutStopAttempts = 0
            Else
                Thread.Sleep(100)
            End If
        End While

    End Sub
    ''' <summary>
    ''' Creates the object for each enabled device type and starts detection if any branch set
    ''' foundAcceptor. The MunzPrufer and bill branches create an object only when the field is
    ''' Nothing; a call made while one exists sets the field to Nothing instead. The MunzPrufer
    ''' branch leaves foundAcceptor unchanged, so that coin type alone does not start the timer. The
    ''' MEICCT branch only creates the object, and its port is found later by MEI_CCT_Coin_Init.
    ''' </summary>
    Private Sub Initialize()
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Initialize ")
        Dim foundAcceptor As Boolean = False
        Try
            If _CoinAcceptorMasterEnable Then
                Try
                    If _CoinType = CoinAcceptorType.MunzPrufer Then
                        If _CoinAcceptor Is Nothing Then
                            _CoinAcceptor = New libBookingKiosk.clHw200Coin(_Log)
                            AddHandler _CoinAcceptor.Stacked, AddressOf CoinAcceptorStacked
                        Else
                            _CoinAcceptor = Nothing
                        End If
                    ElseIf _CoinType = CoinAcceptorType.MEI Then
                        _MeiCoinAcceptor = New libBookingKiosk.hii
                        AddHandler _MeiCoinAcceptor.Stacked, AddressOf MEICoinAcceptorStacked
                        AddHandler _MeiCoinAcceptor.Rejected, AddressOf MEIPaymentRejected
                        AddHandler _MeiCoinAcceptor.Fraud, AddressOf MEIFraudAttempt
                        AddHandler _MeiCoinAcceptor.FlightDeck, AddressOf MEIFlightDeckStatus
                        AddHandler _MeiCoinAcceptor.ConnectionLost, AddressOf MEIConnectionLost
                        ' The hii object is created, wired and initialised here, but
                        ' MEI_HII_Coin_Init opens it on its port during detection.
                        _MeiCoinAcceptor.init()
                        foundAcceptor = True
                    ElseIf _CoinType = CoinAcceptorType.MEICCT Then
                        _MeiCCTCoinAcceptor = New libBookingKiosk.clCCTMEICoinAcceptor(_Log)

                        foundAcceptor = True
                    End If
                Catch ex As Exception
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
                End Try
            End If
            If _BillAcceptorMasterEnable Then
                If _BillAcceptor Is Nothing Then
                    _BillAcceptor = New libBookingKiosk.MEIBillAcceptor(_Log)

                    foundAcceptor = True
                Else
                    _BillAcceptor = Nothing
                End If

            End If
            If foundAcceptor Then
                _DetectionTimer.Enabled = True
            End If
        Catch ex As Exception
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turning on sets each present device's enable to its master flag, so a device that is off by
    ''' master flag stays off. When the bill acceptor ends up enabled, DisableDenominations narrows
    ''' its accepted bills to fit the cap. Coin devices are touched only while no cap is set, so
    ''' with a positive MaxDepositAmount they keep whatever state they already had.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            System.Diagnostics.Debug.Write("Enabling Acceptors")
            If value Then
                If _BillAcceptor IsNot Nothing Then
                    Try
                        _BillAcceptor.Enable = _BillAcceptorMasterEnable
                        System.Diagnostics.Debug.Write("BillAcceptor.Enable = " & _BillAcceptor.Enable)
                        If _BillAcceptor.Enable Then
                            DisableDenominations()
                        End If
                    Catch ex As Exception
                        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
                    End Try
                End If

                Try
                    System.Diagnostics.Debug.Write("MaxDepositEnabled = " & _MaxDepositEnabled)
                    If Not _MaxDepositEnabled Then
                        System.Diagnostics.Debug.Write("Coin Type = " & _CoinType.ToString)
                        System.Diagnostics.Debug.Write("Coin MasterEnable = " & _CoinAcceptorMasterEnable)
                        Select Case _CoinType
                            Case CoinAcceptorType.MunzPrufer
                                If _CoinAcceptor IsNot Nothing Then
                                    _CoinAcceptor.EnableCoinAcceptor = _CoinAcceptorMasterEnable
                                End If
                            Case CoinAcceptorType.MEI
                                If _MeiCoinAcceptor IsNot Nothing Then
                                    _MeiCoinAcceptor.Enabled = _CoinAcceptorMasterEnable
                                End If
                            Case CoinAcceptorType.MEICCT
                                If _MeiCCTCoinAcceptor IsNot Nothing Then
                                    _MeiCCTCoinAcceptor.enabled = _CoinAcceptorMasterEnable
                                End If
                        End Select
                    End If
                Catch ex As Exception
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
                End Try
                _Enabled = True
                _Log.AddEntry(BookingLog.LogSource.Acceptors, "Acceptors Enabled")
            Else
                ' Turning off disables the bill acceptor first, then the coin device matching
                ' _CoinType.
                If _BillAcceptor IsNot Nothing Then
                    Try
                        _BillAcceptor.Enable = False
                    Catch ex As Exception
                        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
                    End Try
                End If

                Try

                    If _CoinType = CoinAcceptorType.MunzPrufer Then
                        If _CoinAcceptor IsNot Nothing Then
                            ' For MunzPrufer the disable is repeated while the device still
                            ' reports running, then the loop below spins until _Stacked reads
                            ' none, so this setter blocks until both conditions hold.
                            While _CoinAcceptor.CoinAcceptorRunning
                                _CoinAcceptor.EnableCoinAcceptor = False
                            End While
                            While _Stacked <> DepositAmountEnum.none
                                ' Do Nothing
                            End While
                        End If
                    ElseIf _CoinType = CoinAcceptorType.MEI Then
                        If _MeiCoinAcceptor IsNot Nothing Then
                            If _MeiCoinAcceptor.Enabled Then
                                _MeiCoinAcceptor.Enabled = False
                            End If
                        End If
                    ElseIf _CoinType = CoinAcceptorType.MEICCT Then
                        If _MeiCCTCoinAcceptor IsNot Nothing Then
                            If _MeiCCTCoinAcceptor.enabled Then
                                _MeiCCTCoinAcceptor.enabled = False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "Exception: " & ex.ToString)
                End Try
                _Enabled = False
                If _Log IsNot Nothing Then _Log.AddEntry(BookingLog.LogSource.Acceptors, "Acceptors Disabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps a clHw200Coin denomination onto DepositAmountEnum and writes a journal entry under a
    ''' new Guid. It then raises Stacked with that same Guid, so a listener can match the deposit to
    ''' the journal. Unmapped values are only logged and raise no event, and coins never add to
    ''' _TotalTransaction.
    ''' </summary>
    Private Sub CoinAcceptorStacked(ByVal Denomination As libBookingKiosk.clHw200Coin.CoinDenominationsEnum)
        Dim Reject As Boolean = False
        Dim depAmount As DepositAmountEnum
        Try
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "CoinAcceptorStackedHWI: " & Denomination.ToString)
            Select Case Denomination
                Case libBookingKiosk.clHw200Coin.CoinDenominationsEnum.OneCent
                    depAmount = DepositAmountEnum.OneCent
                Case libBookingKiosk.clHw200Coin.CoinDenominationsEnum.FiveCent
                    depAmount = DepositAmountEnum.FiveCent
                Case libBookingKiosk.clHw200Coin.CoinDenominationsEnum.TenCent
                    depAmount = DepositAmountEnum.TenCent
                Case libBookingKiosk.clHw200Coin.CoinDenominationsEnum.TwentyFiveCent
                    depAmount = DepositAmountEnum.TwentyFiveCent
                Case libBookingKiosk.clHw200Coin.CoinDenominationsEnum.HundredCent
                    depAmount = DepositAmountEnum.HundredCent
                Case Else
                    Reject = True
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR CoinAcceptorStacked REJECT UNKNOWN COIN")
            End Select

            If Reject = False Then
                Dim ID As Guid
                ID = Guid.NewGuid
                GlobalSettings.Journal.AddEntry(depAmount, ID.ToString)
                RaiseEvent Stacked(depAmount, ID)

            End If

        Catch ex As Exception
            Reject = True
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR CoinAcceptorStacked REJECT : " & ex.Message)

        End Try
        If Reject Then
        End If
    End Sub

    ''' <summary>
    ''' Same flow as CoinAcceptorStacked for the hii device, whose mapping also includes FiftyCent;
    ''' the journal entry and Stacked share one new Guid.
    ''' </summary>
    Private Sub MEICoinAcceptorStacked(ByVal Denomination As libBookingKiosk.hii.CoinDenominationsEnum)
        Dim Reject As Boolean = False
        Dim depAmount As DepositAmountEnum
        Try
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "CoinAcceptorStackedMEI: " & Denomination.ToString)
            Select Case Denomination
                Case libBookingKiosk.hii.CoinDenominationsEnum.OneCent
                    depAmount = DepositAmountEnum.OneCent
                Case libBookingKiosk.hii.CoinDenominationsEnum.FiveCent
                    depAmount = DepositAmountEnum.FiveCent
                Case libBookingKiosk.hii.CoinDenominationsEnum.TenCent
                    depAmount = DepositAmountEnum.TenCent
                Case libBookingKiosk.hii.CoinDenominationsEnum.TwentyFiveCent
                    depAmount = DepositAmountEnum.TwentyFiveCent
                Case libBookingKiosk.hii.CoinDenominationsEnum.FiftyCent
                    depAmount = DepositAmountEnum.FiftyCent
                Case libBookingKiosk.hii.CoinDenominationsEnum.HundredCent
                    depAmount = DepositAmountEnum.HundredCent
                Case Else
                    Reject = True
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR CoinAcceptorStacked REJECT UNKNOWN COIN")
            End Select

            If Reject = False Then
                Dim ID As Guid
                ID = Guid.NewGuid
                GlobalSettings.Journal.AddEntry(depAmount, ID.ToString)
                RaiseEvent Stacked(depAmount, ID)
            End If

        Catch ex As Exception
            Reject = True
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR CoinAcceptorStacked REJECT : " & ex.Message)
        End Try
        If Reject Then
        End If
    End Sub
    ''' <summary>
    ''' An event whose event count and coin number both equal the previous event's is logged and
    ''' dropped before any mapping. For example, events (7, 3) then (7, 3) count one coin, while (7,
    ''' 3) then (8, 3) count two. The pair is recorded before the mapping, so an unknown coin still
    ''' updates it.
    ''' </summary>
    Private Sub MEICCTCoinAcceptorStacked(ByVal Denomination As libBookingKiosk.clCCTData.CCTMEICoins, ByVal EventCount As Int32, ByVal CoinNumber As Int32)
        Dim Reject As Boolean = False
        Dim depAmount As DepositAmountEnum
        Try
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "CoinAcceptorStackedMEICCT: " & Denomination.ToString)
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "CoinAcceptorStackedHandlers: " & _MeiCCTCoinAcceptor.NumberofStackedEventHandlers)

            If (_LastEventCount = EventCount And _LastCoinNumber = CoinNumber) Then
                _Log.AddEntry(BookingLog.LogSource.Acceptors, "Duplicate event CoinAcceptorStackedMEICCT fired.  IGNORING: ")
                Exit Sub
            Else
                _LastEventCount = EventCount
                _LastCoinNumber = CoinNumber
            End If

            Select Case Denomination
                Case libBookingKiosk.clCCTData.CCTMEICoins.One_Cent
                    depAmount = DepositAmountEnum.OneCent
                Case libBookingKiosk.clCCTData.CCTMEICoins.Five_Cent
                    depAmount = DepositAmountEnum.FiveCent
                Case libBookingKiosk.clCCTData.CCTMEICoins.Ten_Cent
                    depAmount = DepositAmountEnum.TenCent
                Case libBookingKiosk.clCCTData.CCTMEICoins.Quarter
                    depAmount = DepositAmountEnum.TwentyFiveCent
                Case libBookingKiosk.clCCTData.CCTMEICoins.Fifty_Cent
                    depAmount = DepositAmountEnum.FiftyCent
                Case libBookingKiosk.clCCTData.CCTMEICoins.Dollar
                    depAmount = DepositAmountEnum.HundredCent
                Case Else
                    Reject = True
                    _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR CoinAcceptorStacked REJECT UNKNOWN COIN")
            End Select

            If Reject = False Then
                Dim ID As Guid
                ID = Guid.NewGuid
                GlobalSettings.Journal.AddEntry(depAmount, ID.ToString)
                RaiseEvent Stacked(depAmount, ID)
            End If

        Catch ex As Exception
            Reject = True
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR CoinAcceptorStacked REJECT : " & ex.Message)
        End Try
        If Reject Then
        End If
    End Sub

    ''' <summary>
    ''' Counts a stacked bill unless it repeats the last denomination within 2,000,000 ticks, which
    ''' is 0.2 s since DateTime ticks are 100 ns. Reject starts True, so that case, an unknown bill
    ''' and an exception all end in the may-not-be-counted log line. A counted bill adds its value
    ''' to _TotalTransaction and is journaled. DisableDenominations then recomputes the allowed
    ''' bills before Stacked is raised.
    ''' </summary>
    Private Sub BillAcceptorStacked(ByVal Denomination As libBookingKiosk.MEIBillAcceptor.MEI_Denominations)
        Dim Reject As Boolean = True
        ' A start date long past makes the first bill pass the time test, and being Static the
        ' value lasts across calls on this instance.
        Static _LastDepositTick As Long = CDate("1/1/2000").Ticks
        Dim depositAmount As DepositAmountEnum
        Try
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "BillAcceptorStacked ")
            ' For example, a 5-dollar bill 0.1 s after another 5-dollar bill is refused. A
            ' 10-dollar bill at the same moment, or a 5 after 0.3 s, is counted.
            If (Date.Now.Ticks - _LastDepositTick > 2000000) Or (_LastDepositBill <> Denomination) Then
                _Log.AddEntry(BookingLog.LogSource.Acceptors, "BillAcceptorStacked: " & Denomination.ToString)
                _LastDepositBill = Denomination
                Select Case Denomination
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_1_DOLLAR
                        _TotalTransaction = _TotalTransaction + 100
                        depositAmount = DepositAmountEnum.OneDollar
                        Reject = False
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_2_DOLLARS
                        _TotalTransaction = _TotalTransaction + 200
                        depositAmount = DepositAmountEnum.TwoDollar
                        Reject = False
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_5_DOLLARS
                        _TotalTransaction = _TotalTransaction + 500
                        depositAmount = DepositAmountEnum.FiveDollar
                        Reject = False
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_10_DOLLARS
                        _TotalTransaction = _TotalTransaction + 1000
                        depositAmount = DepositAmountEnum.TenDollar
                        Reject = False
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_20_DOLLARS
                        _TotalTransaction = _TotalTransaction + 2000
                        depositAmount = DepositAmountEnum.TwentyDollar
                        Reject = False
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_50_DOLLARS
                        _TotalTransaction = _TotalTransaction + 5000
                        depositAmount = DepositAmountEnum.FiftyDollar
                        Reject = False
                    Case libBookingKiosk.MEIBillAcceptor.MEI_Denominations.MARS_100_DOLLARS
                        _TotalTransaction = _TotalTransaction + 10000
                        depositAmount = DepositAmountEnum.HundredDollar
                        Reject = False
                    Case Else
                        Reject = True
                        _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR BillAcceptorStacked REJECT UNKNOWN BILL")
                End Select
            Else
                _Log.AddEntry(BookingLog.LogSource.Acceptors, "AddDeposit ERROR : Bills Too Close")
            End If
            If Reject = False Then
                Dim ID As Guid
                ID = Guid.NewGuid
                GlobalSettings.Journal.AddEntry(depositAmount, ID.ToString)

                DisableDenominations()
                RaiseEvent Stacked(depositAmount, ID)
            End If
        Catch ex As Exception
            Reject = True
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR BillAcceptorStacked REJECT : " & ex.Message)
        End Try
        ' Updated on every call, refused ones included, so repeats of the same bill arriving less
        ' than 0.2 s apart keep being refused.
        _LastDepositTick = Date.Now.Ticks()
        If Reject Then
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "ERROR: " & Denomination.ToString & " May have been stacked and not counted!")
        End If
    End Sub
    Private Sub MEIPaymentRejected(ByVal Reason As String)
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Mei coin REJECT : " & Reason)
    End Sub

    Private Sub MEIFraudAttempt(ByVal Reason As Byte)
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Mei coin Fraud : " & Reason.ToString)
    End Sub
    Private Sub MEIFlightDeckStatus(ByVal Reason As String)
        _Log.AddEntry(BookingLog.LogSource.Acceptors, "Mei coin Flight Deck : " & Reason)
    End Sub
    ''' <summary>
    ''' Clearing the flag makes the next detection tick, now 250 ms away, call MEI_HII_Coin_Init
    ''' again.
    ''' </summary>
    Private Sub MEIConnectionLost()
        _FoundCoinAcceptor = False
        _DetectionTimer.Interval = 250

    End Sub
    ''' <summary>
    ''' Raised by all four stacked handlers after the deposit has been journaled; ID is the Guid
    ''' written with that journal entry.
    ''' </summary>
    Public Event Stacked(ByVal item As DepositAmountEnum, ByVal ID As Guid)
    ''' <summary>
    ''' True once Shutdown has stopped the bill acceptor or found none to stop.
    ''' </summary>
    Public ReadOnly Property IsShutdown() As Boolean
        Get
            Return _Shutdown
        End Get
    End Property

    ''' <summary>
    ''' With a positive cap, turns off every bill whose value would take the running total above the
    ''' cap, then sends all seven flags to the bill acceptor. With no cap it does nothing, so the
    ''' device keeps its prior setting. The test is strictly greater, so a bill that lands exactly
    ''' on the cap is still taken. For example, cap 1500 with total 1000 leaves 1, 2 and 5 on, since
    ''' 1000 + 500 = 1500, and turns 10, 20, 50 and 100 off.
    ''' </summary>
    Private Sub DisableDenominations()
        If _MaxDepositEnabled Then
            _DenominationAcceptance.Accept1 = True
            _DenominationAcceptance.Accept2 = True
            _DenominationAcceptance.Accept5 = True
            _DenominationAcceptance.Accept10 = True
            _DenominationAcceptance.Accept20 = True
            _DenominationAcceptance.Accept50 = True
            _DenominationAcceptance.Accept100 = True

            If (_TotalTransaction + 100) > _MaxDepositAmount Then _DenominationAcceptance.Accept1 = False
            If (_TotalTransaction + 200) > _MaxDepositAmount Then _DenominationAcceptance.Accept2 = False
            If (_TotalTransaction + 500) > _MaxDepositAmount Then _DenominationAcceptance.Accept5 = False
            If (_TotalTransaction + 1000) > _MaxDepositAmount Then _DenominationAcceptance.Accept10 = False
            If (_TotalTransaction + 2000) > _MaxDepositAmount Then _DenominationAcceptance.Accept20 = False
            If (_TotalTransaction + 5000) > _MaxDepositAmount Then _DenominationAcceptance.Accept50 = False
            If (_TotalTransaction + 10000) > _MaxDepositAmount Then _DenominationAcceptance.Accept100 = False

            _BillAcceptor.GetBillsToAccept(True, _DenominationAcceptance.Accept1, _DenominationAcceptance.Accept2, _DenominationAcceptance.Accept5, _DenominationAcceptance.Accept10, _DenominationAcceptance.Accept20, _DenominationAcceptance.Accept50, _DenominationAcceptance.Accept100)

        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped first so it fires once. If disabling throws, a new 250 ms timer is
    ''' assigned, and because the field is WithEvents it calls this handler again, repeating until
    ''' the disable succeeds.
    ''' </summary>
    Private Sub _CoinTimeoutTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _CoinTimeoutTimer.Elapsed
        _CoinTimeoutTimer.Stop()
        Try
            _MeiCCTCoinAcceptor.enabled = False
        Catch ex As Exception
            _Log.AddEntry(BookingLog.LogSource.Acceptors, "Coin acceptor not up yet.")
            _CoinTimeoutTimer = New System.Timers.Timer(250)
            _CoinTimeoutTimer.Start()
        End Try
    End Sub
End Class
