' Runs as a Windows service that takes bill and coin deposits from the acceptor hardware and
' records each one as a pending cash load in the database. OnStart restarts a companion service
' and arms a one-shot startup timer, whose handler builds the log, journal, database, credit
' queue, a SOAP host over Communication and the Acceptors object. A client opens a session with
' EnableKiosk and closes it with DisableKiosk. While a session is open, each stacked item runs on
' a pooled thread under a shared lock, is saved, is removed from the journal, and queues a True
' that IsNewCredit hands back to the client. Other timers watch for the front-end process and for
' missing acceptors, and replay journal entries that were never saved while no session runs.
Imports System.Timers

Public Class BookingKiosk
    Inherits System.ServiceProcess.ServiceBase

    Public ReadOnly Property KioskServiceName() As String
        Get
            Return Me.ServiceName
        End Get
    End Property

#Region " Component Designer generated code "

    ''' <summary>
    ''' Only the designer components are built here; all hardware, database and host setup waits for
    ''' the startup timer so that a failure can be retried.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BookingKiosk}

        ' Run blocks for the life of the process and hands control to the service control manager,
        ' which then calls OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents timFinishTransaction As System.Timers.Timer
    ''' <summary>
    ''' The designer's 500 ms interval for this timer is replaced by OnStart, which sets it to a
    ''' one-shot 1000 ms.
    ''' </summary>
    Friend WithEvents timStartup As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.timFinishTransaction = New System.Timers.Timer
        Me.timPoll = New System.Timers.Timer
        Me.timStartup = New System.Timers.Timer
        Me.timRecovery = New System.Timers.Timer
        CType(Me.timFinishTransaction, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timPoll, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timStartup, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'timFinishTransaction
        '
        Me.timFinishTransaction.Interval = 200
        '
        'timPoll
        '
        Me.timPoll.Interval = 200
        '
        'timStartup
        '
        Me.timStartup.Interval = 500
        Me.timStartup.AutoReset = False
        '
        'timRecovery
        '
        Me.timRecovery.Enabled = True
        Me.timRecovery.Interval = 60000
        '
        'BookingKiosk
        '
        Me.ServiceName = "BookingKiosk"
        CType(Me.timFinishTransaction, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timPoll, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timStartup, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

#Region " Send To Cash Acceptor "
    ''' <summary>
    ''' Values 0 to 6 are notes and 7 to 12 are coins. RecoverPendingCashLoad turns a journal Amount
    ''' back into this enum with CInt, so renumbering would change how replayed entries are read.
    ''' none (-1) matches no Case in StartDeposit, so it sets no count.
    ''' </summary>
    Public Enum DepositAmountEnum
        none = -1
        OneDollar = 0
        TwoDollar = 1
        FiveDollar = 2
        TenDollar = 3
        TwentyDollar = 4
        FiftyDollar = 5
        HundredDollar = 6
        OneCent = 7
        FiveCent = 8
        TenCent = 9
        TwentyFiveCent = 10
        FiftyCent = 11
        HundredCent = 12
    End Enum
    Private GlobalSettings As libBookingKiosk.GlobalSettings
    Dim _KioskEnabled As Boolean = False
    Dim _EntityID As Long
    Dim _Enabled As Boolean = False
    ''' <summary>
    ''' True from EnableKiosk until DisableKiosk. The poll timer only disables a running kiosk, and
    ''' recovery only runs when this is False.
    ''' </summary>
    Dim _Running As Boolean = False
    Dim _KioskInmateName As String = "Temp Name"
    ''' <summary>
    ''' Written only at the end of StartDeposit, even when the save failed.
    ''' </summary>
    Dim _LastDepositAmount As DepositAmountEnum = DepositAmountEnum.none
    ''' <summary>
    ''' Read from site options at startup and stamped on every record written, including the session
    ''' record from EnableKiosk.
    ''' </summary>
    Dim _CashDrawerID As Integer
    Private WithEvents _Acceptors As Acceptors
    ''' <summary>
    ''' Fires every 30 seconds, so six consecutive missing ticks in AcceptorMonitorElapsed make the
    ''' 3 minutes that its log message reports.
    ''' </summary>
    Private _timAcceptorMonitor As New Timers.Timer(30000)
    Private _AcceptorMonitorDatabase As libBookingKiosk.Database

    Private _Communication As New Communication
    ''' <summary>
    ''' Created and opened in timStartup_Elapsed, and aborted there if a later startup step fails.
    ''' </summary>
    Private _CommunicationServ As ServiceModel.ServiceHost

    ''' <summary>
    ''' This is the backing store only. All access goes through _CreditQueue, which is the
    ''' synchronized wrapper over it.
    ''' </summary>
    Private _ParrentQueue As New Queue
    ''' <summary>
    ''' Stays Nothing until startup reaches Queue.Synchronized. Before then, every method that uses
    ''' it fails into its own Catch.
    ''' </summary>
    Private _CreditQueue As Queue

    ''' <summary>
    ''' Matches StartDeposit so that BeginInvoke can run a deposit on a thread-pool thread.
    ''' </summary>
    Private Delegate Sub NewDeposit(ByVal Deposit As DepositAmountEnum, ByVal ItemGuid As Guid, ByVal tmpEntityID As String)

    ''' <summary>
    ''' Startup only logs whether this timer is enabled, and its Elapsed handler has no body.
    ''' </summary>
    Private WithEvents timTest As New Timers.Timer(2000)
    Private testlist As New Generic.List(Of DepositAmountEnum)
    Private Sub BuildTestList()
        testlist.Add(DepositAmountEnum.TenDollar)
        testlist.Add(DepositAmountEnum.TwentyDollar)
        testlist.Add(DepositAmountEnum.TwentyFiveCent)
        testlist.Add(DepositAmountEnum.OneCent)
    End Sub

    ''' <summary>
    ''' The acceptor event carries no entity, so the current session's _EntityID is attached when
    ''' the event fires and converted to String for the shared overload.
    ''' </summary>
    Private Sub Stacked(ByVal item As DepositAmountEnum, ByVal ID As Guid) Handles _Acceptors.Stacked
        Stacked(item, ID, _EntityID)
    End Sub
    ''' <summary>
    ''' BeginInvoke returns at once, so the acceptor's event thread never waits on database work.
    ''' The delegate itself is passed as the async state so that EndDeposit can call EndInvoke on
    ''' it. Recovery calls this overload directly with the entity stored in the journal.
    ''' </summary>
    Private Sub Stacked(ByVal item As DepositAmountEnum, ByVal ID As Guid, ByVal tmpEntityID As String)
        Try
            Dim tmpHandler As New NewDeposit(AddressOf StartDeposit)
            tmpHandler.BeginInvoke(item, ID, tmpEntityID, AddressOf EndDeposit, tmpHandler)
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' EndInvoke completes the pooled call and frees its resources. StartDeposit catches its own
    ''' errors, so this Catch covers only EndInvoke itself.
    ''' </summary>
    Private Sub EndDeposit(ByVal Result As IAsyncResult)
        Try
            Dim tmpHandler As NewDeposit = CType(Result.AsyncState, NewDeposit)
            tmpHandler.EndInvoke(Result)
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Shared, so every deposit in the process goes through this one lock, whether it comes from
    ''' the acceptors or from recovery.
    ''' </summary>
    Shared ReadOnly _DepositLock As Object = New Object
    ''' <summary>
    ''' Each call records exactly one item. For example, TwentyDollar (4) sets Qty20 = 1 and leaves
    ''' every other count at its default.
    ''' </summary>
    Private Sub StartDeposit(ByVal Deposit As DepositAmountEnum, ByVal ItemGuid As Guid, ByVal tmpEntityID As String)
        SyncLock _DepositLock
            'Dont let depositstarts start in parralel
            Try
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "AddDeposit: " & Deposit.ToString)
                Dim credit As New libBookingKiosk.PendingCashLoad

                Select Case Deposit
                    Case DepositAmountEnum.OneCent
                        credit.Qty1Cent = 1
                    Case DepositAmountEnum.FiveCent
                        credit.Qty5Cent = 1
                    Case DepositAmountEnum.TenCent
                        credit.Qty10Cent = 1
                    Case DepositAmountEnum.TwentyFiveCent
                        credit.Qty25Cent = 1
                    Case DepositAmountEnum.FiftyCent
                        credit.Qty50Cent = 1
                    Case DepositAmountEnum.HundredCent
                        credit.Qty100Cent = 1
                    Case DepositAmountEnum.OneDollar
                        credit.Qty1 = 1
                    Case DepositAmountEnum.TwoDollar
                        credit.Qty2 = 1
                    Case DepositAmountEnum.FiveDollar
                        credit.Qty5 = 1
                    Case DepositAmountEnum.TenDollar
                        credit.Qty10 = 1
                    Case DepositAmountEnum.TwentyDollar
                        credit.Qty20 = 1
                    Case DepositAmountEnum.FiftyDollar
                        credit.Qty50 = 1
                    Case DepositAmountEnum.HundredDollar
                        credit.Qty100 = 1
                End Select

                credit.StationID = libBookingKiosk.GlobalSettings.Station.StationID
                credit.EntityID = tmpEntityID
                credit.CashDrawerID = _CashDrawerID
                credit.AddDate = Date.Now
                credit.ItemGuid = ItemGuid

                ' The missing database is only logged. The next call then fails into the Catch
                ' below, so nothing is queued and the journal entry stays for recovery.
                If libBookingKiosk.GlobalSettings.Database Is Nothing Then
                    libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "NO DATABASE")
                End If

                ' An item is saved once, even when recovery hands it on again while it is being saved.
                If Not libBookingKiosk.GlobalSettings.Database.DBPendingCashLoadSaved(ItemGuid) Then
                    libBookingKiosk.GlobalSettings.Database.DBSavePendingCashLoad(credit)

                    ' One True is queued per newly saved item. An item already saved adds no
                    ' signal, so IsNewCredit sees each deposit once.
                    _CreditQueue.Enqueue(True)
                End If

                ' The journal entry is removed only after the save check succeeds. If the save
                ' throws, the entry remains and timRecovery can hand it on again.
                libBookingKiosk.GlobalSettings.Journal.DeleteEntry(ItemGuid)
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "stacked " & Deposit.ToString)

            Catch ex As Exception
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error: " & ex.Message & " ; " & ex.ToString)
            End Try
            _LastDepositAmount = Deposit
        End SyncLock
    End Sub

    ''' <summary>
    ''' The setter also gives the ID to the journal, so later journal entries carry this entity.
    ''' EnableKiosk sets _KioskInmateName before this setter, so the logged name is the new one.
    ''' </summary>
    Private Property EntityID() As Integer
        Get
            Return _EntityID
        End Get
        Set(ByVal Value As Integer)
            Try
                _EntityID = Value
                libBookingKiosk.GlobalSettings.Journal.EntityId = _EntityID
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Inmate: " & _KioskInmateName)

            Catch ex As Exception
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error: " & ex.Message & " ; " & ex.ToString)
            End Try
        End Set
    End Property
#End Region

#Region " Start / Stop "
    ''' <summary>
    ''' Kept short so that the service control manager does not time out. The real setup runs when
    ''' timStartup fires.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try

            Systemlog("Booking Kiosk starting up", EventLogEntryType.Information)
            'Start/restart the sync service
            Try
                ' Any process whose name equals the service name is killed, and its stop is waited
                ' for. The service is then started if it reports Stopped.
                Dim tmpService As ServiceProcess.ServiceController = System.ServiceProcess.ServiceController.GetServices.Where(Function(S) S.ServiceName = "LockdownBookingMonitor").FirstOrDefault()
                ' Any process named like the service is killed, and the code waits up to 30
                ' seconds each time for Stopped. If the wait times out, it throws, the restart
                ' below is skipped, and the error goes to the event log.
                If tmpService IsNot Nothing Then
                    Dim services() As Process = Process.GetProcessesByName(tmpService.ServiceName)
                    Dim Service As Process
                    For Each Service In services
                        Service.Kill()
                        tmpService.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                    Next
                End If
                If Not tmpService Is Nothing AndAlso tmpService.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    tmpService.Start()
                End If
            Catch ex As Exception
                Systemlog(ex.Message, EventLogEntryType.Error)
            End Try

            ' Startup begins one second after OnStart. AutoReset is False so that the handler runs
            ' once unless its Catch re-arms it.
            timStartup.Interval = 1000
            timStartup.AutoReset = False
            timStartup.Enabled = True

            ' The handler is attached here because this timer is not declared WithEvents.
            AddHandler _timAcceptorMonitor.Elapsed, AddressOf AcceptorMonitorElapsed
            _timAcceptorMonitor.Enabled = True

        Catch ex As Exception
            Systemlog(ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Try

            ' _Acceptors is Nothing if startup never completed. The empty Catch absorbs that case
            ' so that polling is still turned off.
            _Acceptors.Shutdown()

        Catch ex As Exception

        End Try
        timPoll.Enabled = False
    End Sub

#End Region

#Region " Acceptor Auto Disable "
    ''' <summary>
    ''' These count consecutive 30-second ticks with an acceptor enabled but not found. Either
    ''' counter reaching 6 stops the service.
    ''' </summary>
    Dim _BillAcceptorMissingTicks As Integer
    Dim _CoinAcceptorMissingTicks As Integer
    Private Sub AcceptorMonitorElapsed(ByVal sender As Object, ByVal e As EventArgs)
        Try

            ' The first tick comes 30 seconds after OnStart, so if startup is still retrying by
            ' then, the service stops here.
            If _Acceptors Is Nothing Then
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Acceptors are null in acceptor monitor.  Stopping service.")
                Me.Stop()
            Else

                ' A found acceptor resets its counter, so only an unbroken run of misses can reach
                ' 6.
                If _Acceptors.BillAcceptorMasterEnable And _Acceptors.FoundBillAcceptor Then
                    _BillAcceptorMissingTicks = 0
                End If
                ' Coin acceptors of one type are left out of this check entirely.
                If _Acceptors.CoinAcceptorMasterEnable And _Acceptors.FoundCoinAcceptor And _Acceptors.CoinType <> Acceptors.CoinAcceptorType.MunzPrufer Then
                    _CoinAcceptorMissingTicks = 0
                End If

                ' Because of ElseIf, at most one counter advances per tick, and the coin counter
                ' advances only on ticks where the bill acceptor is not missing.
                If _Acceptors.BillAcceptorMasterEnable And Not _Acceptors.FoundBillAcceptor Then
                    _BillAcceptorMissingTicks += 1
                ElseIf _Acceptors.CoinAcceptorMasterEnable And Not _Acceptors.FoundCoinAcceptor And _Acceptors.CoinType <> Acceptors.CoinAcceptorType.MunzPrufer Then
                    _CoinAcceptorMissingTicks += 1
                End If

            End If

            ' Equality means the stop is requested once. For example, a bill acceptor enabled but
            ' absent gives 6 × 30 s = 180 s, and the stop comes on the sixth tick.
            If _BillAcceptorMissingTicks = 6 Or _CoinAcceptorMissingTicks = 6 Then
                libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Acceptor monitor detected no acceptors for 3 minutes.  Shutting down service.")
                Me.Stop()
            End If

        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Acceptor Monitor failed with error: " & ex.ToString())
        End Try
    End Sub

#End Region

#Region " Web Interface "
    ''' <summary>
    ''' Returns the default False if _Acceptors is not yet built; the error is logged.
    ''' </summary>
    Public Function FoundbillAcceptor() As Boolean
        Try
            FoundbillAcceptor = _Acceptors.FoundBillAcceptor
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error getting bill acceptor state: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Function
    Public Function FoundCoinAcceptor() As Boolean
        Try
            FoundCoinAcceptor = _Acceptors.FoundCoinAcceptor
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error getting coin acceptor state: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Each call consumes one signal. If the queue empties between Count and Dequeue, or does not
    ''' exist yet, the Catch returns False.
    ''' </summary>
    Public Function IsNewCredit() As Boolean
        Try
            If _CreditQueue.Count > 0 Then
                Return CBool(_CreditQueue.Dequeue)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the acceptors are disabled, so a repeat call during a session leaves the
    ''' entity and the limit unchanged. NewEntityID is converted on assignment to the Integer
    ''' property. If that conversion fails, the Catch runs before anything is saved or enabled.
    ''' </summary>
    Public Sub EnableKiosk(ByVal NewEntityID As String, ByVal EntityName As String, ByVal MaxDeposit As Integer)
        Try
            Debug.Write("Enabling Kiosk Entry")
            If _Acceptors.Enabled = False Then
                _KioskInmateName = EntityName
                EntityID = NewEntityID
                'Set up a new deposit record
                Dim newDeposit As New libBookingKiosk.PendingCashLoad
                newDeposit.EntityID = EntityID
                newDeposit.CashDrawerID = _CashDrawerID
                newDeposit.StationID = libBookingKiosk.GlobalSettings.Station.StationID
                ' The session record uses a fixed AddDate and a fixed ItemGuid instead of the
                ' current time and the item's own Guid that StartDeposit writes.
                newDeposit.AddDate = New Date(1900, 1, 1)
                newDeposit.ItemGuid = New Guid("aaaaaaaa-aaaa-aaaa-aaaa-aaaaaaaaaaaa")
                libBookingKiosk.GlobalSettings.Database.DBSavePendingCashLoad(newDeposit)
                _Acceptors.MaxDepositAmount = MaxDeposit

                _Acceptors.Enabled = True
                _Running = True
                ' Queues a signal so that the client's next IsNewCredit call reports True right
                ' after the session opens.
                _CreditQueue.Enqueue(True)
            End If

        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error Enabling Kiosk: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The deposit limit is zeroed before the acceptors are disabled. Calls made while they are
    ''' already disabled do nothing.
    ''' </summary>
    Public Sub DisableKiosk()
        Try
            Debug.Write("Disabling kiosk, acceptors are... " & _Acceptors.Enabled)
            If _Acceptors.Enabled = True Then
                _Acceptors.MaxDepositAmount = 0
                _Acceptors.Enabled = False
                _Running = False
            End If
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error Disabling Kiosk: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Sub

    Public Function KioskRunning() As Boolean
        Try
            KioskRunning = _Running
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error getting running state: " & ex.Message & " ; " & ex.ToString)
        End Try
    End Function

#End Region

#Region " Poll Buttons "
    Friend WithEvents timPoll As System.Timers.Timer
    ''' <summary>
    ''' The timer switches itself off while it works, so 200 ms ticks cannot overlap. The Finally
    ''' re-arms it even after an error.
    ''' </summary>
    Private Sub timPoll_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timPoll.Elapsed
        timPoll.Enabled = False
        Try
            Dim lockdown As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("Lockdown")
            ' If no front-end process with that name is found, a running session is closed through
            ' DisableKiosk.
            If lockdown.Length < 1 Then
                If _Running = True Then DisableKiosk()
            End If
        Catch ex As Exception
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Error: " & ex.Message & " ; " & ex.ToString)
        Finally
            timPoll.Enabled = True
        End Try
    End Sub
#End Region

#Region " Kiosk Shutdown "

    ''' <summary>
    ''' Stops button polling and starts timFinishTransaction at 100 ms to drive the acceptors to
    ''' shutdown.
    ''' </summary>
    Private Sub shutdown()
        'turns off the kiosks polling
        timPoll.Enabled = False
        timFinishTransaction.Interval = 100
        timFinishTransaction.Enabled = True
    End Sub


    Private Sub timFinishTransaction_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timFinishTransaction.Elapsed
        timFinishTransaction.Enabled = False
        ' Calls Shutdown again every 100 ms until IsShutdown reports True. Then it clears the
        ' site's KioskRunning flag and stops this service by its registered name.
        If _Acceptors.IsShutdown = False Then
            _Acceptors.Shutdown()
            timFinishTransaction.Enabled = True
        Else
            libBookingKiosk.GlobalSettings.SiteOptions.KioskRunning = False
            Dim s As New ServiceProcess.ServiceController("BookingKiosk")
            s.Stop()
        End If

    End Sub

#End Region

#Region " Startup "

    ''' <summary>
    ''' This one-shot timer keeps startup work out of OnStart. Any failure undoes the database setup
    ''' and the SOAP host and re-arms the timer, so startup is retried every second until it completes.
    ''' </summary>
    Private Sub timStartup_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timStartup.Elapsed
        Try

            'Turn off the timer until initialization is complete
            timStartup.Enabled = False

            'Setup logging
            libBookingKiosk.GlobalSettings.Log = New libBookingKiosk.BookingLog(System.AppDomain.CurrentDomain.BaseDirectory)
            ' The log is built before any other step so that the Catch below can write to it.
            libBookingKiosk.GlobalSettings.Log.DeleteOldLogFiles(System.AppDomain.CurrentDomain.BaseDirectory)

            libBookingKiosk.GlobalSettings.Journal = New libBookingKiosk.BookingJournal(System.AppDomain.CurrentDomain.BaseDirectory)

            libBookingKiosk.GlobalSettings.InitializeDatabase()

            ' Until this line runs, IsNewCredit, EnableKiosk and StartDeposit have no queue to
            ' use.
            _CreditQueue = Queue.Synchronized(_ParrentQueue)

            _AcceptorMonitorDatabase = New libBookingKiosk.Database(libBookingKiosk.GlobalSettings.StationConfig.DBConnectString(libBookingKiosk.GlobalSettings.Site.DBName))


            _CashDrawerID = libBookingKiosk.GlobalSettings.SiteOptions.KioskCashDrawer

            ' The port comes from site options. The endpoint is added under the relative address
            ' BookingKiosk, and HTTP GET metadata is served at the base URI.
            Dim URI As New System.Uri("http://localhost:" & libBookingKiosk.GlobalSettings.SiteOptions.KioskPort)
            _Communication.Init(Me, GlobalSettings)
            ' Hosting an existing instance sends every SOAP call to this single Communication
            ' object, which Init has just tied to this service.
            _CommunicationServ = New System.ServiceModel.ServiceHost(_Communication, URI)
            _CommunicationServ.AddServiceEndpoint(GetType(ICommunication), New System.ServiceModel.BasicHttpBinding, "BookingKiosk")
            Dim smd As New ServiceModel.Description.ServiceMetadataBehavior
            smd.HttpGetEnabled = True
            smd.HttpGetUrl = URI
            _CommunicationServ.Description.Behaviors.Add(smd)
            _CommunicationServ.Open()


            ' The acceptors are built only after the host is open, and polling starts only after
            ' they exist, because timPoll's handler may call DisableKiosk, which reads them.
            _Acceptors = New Acceptors(libBookingKiosk.GlobalSettings.Log, libBookingKiosk.GlobalSettings.SiteOptions.KioskBillAcceptorEnable, libBookingKiosk.GlobalSettings.SiteOptions.KioskCoinEnable)
            timPoll.Enabled = True

            'Initialize any components here, as a fatal error will restart this service

            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "timTest status: " & timTest.Enabled)

        Catch ex As Exception
            Systemlog(ex.Message, EventLogEntryType.Error)
            libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, ex.Message)

            libBookingKiosk.GlobalSettings.UnInitializeDatabase()
            ' The host is let go, so the next try can open its port again.
            If _CommunicationServ IsNot Nothing Then _CommunicationServ.Abort()
            timStartup.Interval = 1000
            timStartup.AutoReset = False
            timStartup.Enabled = True
        End Try
    End Sub

#End Region

#Region " Recover Pending Cash Loads "
    ''' <summary>
    ''' Shared, so overlapping recovery ticks cannot replay the journal at the same time.
    ''' </summary>
    Private Shared ReadOnly _RecoverLock As Object = New Object
    Friend WithEvents timRecovery As System.Timers.Timer
    'Check the journal for deposits that were never posted to the database
    Public Function RecoverPendingCashLoad() As Integer
        Dim RecoverQty As Integer = 0
        Dim journalFiles As IO.FileInfo() = libBookingKiosk.GlobalSettings.Journal.GetFiles
        If Not journalFiles Is Nothing Then
            For Each file As IO.FileInfo In journalFiles
                Dim entry As libBookingKiosk.BookingJournal.Entry = libBookingKiosk.GlobalSettings.Journal.ReadEntry(file)
                If Not String.IsNullOrEmpty(entry.EntityID) Then
                    ' Amount is converted to an Integer and read as a DepositAmountEnum value, so
                    ' the enum numbering above decides which denomination is credited.
                    Stacked(CInt(entry.Amount), New Guid(entry.Guid), entry.EntityID)
                    libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "Recovered item " & entry.Guid & " from journal.")
                    RecoverQty += 1
                Else
                    libBookingKiosk.GlobalSettings.Log.AddEntry(libBookingKiosk.BookingLog.LogSource.BookingService, "EntityID is null or empty.  Not attempting recovery. " & entry.Guid)
                End If
            Next
        End If

        Return RecoverQty
    End Function

#End Region

    Private Sub timTest_elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timTest.Elapsed

    End Sub

    ''' <summary>
    ''' Writes to the service's own event log. Any failure is swallowed, so a logging error cannot
    ''' break OnStart or the startup retry.
    ''' </summary>
    Private Sub Systemlog(ByVal message As String, Optional ByVal type As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)
        Try
            EventLog.WriteEntry(message, type)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fires every 60 seconds from construction onward, and replays the journal only while no kiosk
    ''' session is running.
    ''' </summary>
    Private Sub timRecovery_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timRecovery.Elapsed
        SyncLock _RecoverLock
            If Me._Running = False Then
                RecoverPendingCashLoad()
            End If
        End SyncLock
    End Sub
End Class
