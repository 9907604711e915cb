Imports libBookingKiosk

''' <summary>
''' The service's start, a session and the recovery of journalled deposits, on the test database.
''' </summary>
Public Class StationDatabaseTests

    <Fact>
    Public Sub StartsOnceThisMachinesStationRowIsThere()
        ' Without a station row for this machine, the service cannot get past its start. SOAP
        ' never answers, so Start is told not to wait for it.
        Using kiosk As New KioskService(withStation:=False)
            ' Removing this setting gives the start a second failure to hit once the station row
            ' exists, which shows the start is retried.
            KioskService.Execute("DELETE FROM registry WHERE name = 'KioskBillAcceptorEnable'")
            kiosk.Start(waitForSoap:=False)
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("Could not find station entry in stations table."), 30))
            KioskService.AddStation()
            ' The start now fails after the SOAP host has opened, and is tried again.
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("The registry has no setting KioskBillAcceptorEnable."), 30))
            KioskService.Execute("INSERT INTO registry VALUES (1, 1, 1, 0, 'KioskBillAcceptorEnable', 'False')")
            ' With both gaps filled, the retried start goes through to creating the acceptors and
            ' then answers over SOAP.
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("New Acceptor Instantiated"), 30))
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("KioskServiceName") = "BookingKiosk", 30))
            ' No session has been opened yet, so the kiosk is not running.
            Assert.Equal("false", kiosk.Soap("KioskRunning"))
        End Using
    End Sub

    <Fact>
    Public Sub SessionOpensAndClosesWithTheFrontEnd()
        Using kiosk As New KioskService()
            kiosk.Start()
            ' An EntityID that is not a number cannot open a session. The error is only logged,
            ' and the kiosk stays off.
            kiosk.Soap("EnableKiosk", "EntityID", "A1001", "EntityName", "Alex Example", "MaxDeposit", "0")
            Assert.Equal("false", kiosk.Soap("KioskRunning"))
            Assert.Contains("Error Enabling Kiosk", kiosk.Log())

            kiosk.Soap("EnableKiosk", "EntityID", CStr(KioskService.Entity), "EntityName", "Alex Example", "MaxDeposit", "0")
            Assert.Equal("true", kiosk.Soap("KioskRunning"))
            ' Opening a session books one placeholder row. It has the fixed add_date and
            ' item_guid, the cash drawer from KioskCashDrawer (7 by default), station 1, and is
            ' unprocessed.
            Assert.Equal(1, KioskService.Loads("add_date = '1900-01-01' AND item_guid = 'aaaaaaaa-aaaa-aaaa-aaaa-aaaaaaaaaaaa' AND cash_drawer_id = 7 AND station_id = 1 AND NOT processed"))
            ' IsNewCredit answers true once per new credit and false on the next call.
            Assert.Equal("true", kiosk.Soap("IsNewCredit"))
            Assert.Equal("false", kiosk.Soap("IsNewCredit"))
            kiosk.Soap("DisableKiosk")
            Assert.Equal("false", kiosk.Soap("KioskRunning"))

            kiosk.Soap("EnableKiosk", "EntityID", CStr(KioskService.Entity), "EntityName", "Alex Example", "MaxDeposit", "0")
            Assert.Equal("true", kiosk.Soap("KioskRunning"))
            kiosk.StopFrontEnd()
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("KioskRunning") = "false", 10))
        End Using
    End Sub

    ''' <summary>
    ''' The acceptor monitor ticks every 30 seconds; six in a row with an enabled acceptor not found
    ''' stop the service.
    ''' </summary>
    <Fact>
    Public Sub AcceptorMonitorStopsTheServiceAfterThreeMinutesWithoutAcceptors()
        ' Both bill acceptors are enabled but no device is plugged in, so none can be found.
        Using kiosk As New KioskService(New Dictionary(Of String, String) From {{"KioskBillAcceptorEnable", "True"}, {"ATMBillAcceptorEnable", "True"}})
            kiosk.Start()
            ' Six 30-second ticks take 180 seconds, and 240 leaves room for the start. The
            ' shutdown must be logged after the monitor's message, not merely somewhere in the
            ' log.
            Assert.True(KioskService.WaitFor(Function()
                                                 Dim log As String = kiosk.Log()
                                                 Dim monitor As Integer = log.IndexOf("Acceptor monitor detected no acceptors for 3 minutes.  Shutting down service.")
                                                 Return monitor >= 0 AndAlso log.IndexOf("Acceptors: Shutdown", monitor) > 0
                                             End Function, 240))
        End Using
    End Sub

    ''' <summary>
    ''' The recovery timer runs a minute after the start.
    ''' </summary>
    <Fact>
    Public Sub RecoveryBooksJournalsOfKnownPeopleOnly()
        Using kiosk As New KioskService()
            ' The journal is written into the service's folder before it starts, so recovery finds
            ' both entries waiting.
            Dim journal As New BookingJournal(kiosk.Folder)
            journal.EntityId = CStr(KioskService.Entity)
            journal.AddEntry(serBookingKiosk.BookingKiosk.DepositAmountEnum.TwentyDollar, Guid.NewGuid.ToString)
            ' Only the known person has a row in entities; 999 does not.
            journal.EntityId = "999"
            Dim unknown As String = Guid.NewGuid.ToString
            journal.AddEntry(serBookingKiosk.BookingKiosk.DepositAmountEnum.FiveDollar, unknown)
            kiosk.Start()

            ' The wait of 90 seconds covers the recovery timer's one-minute delay.
            Assert.True(KioskService.WaitFor(Function() KioskService.Loads("qty20 = 1") = 1, 90))
            Assert.True(KioskService.WaitFor(Function() kiosk.Journals().Length = 1, 10))
            ' The known person's journal is deleted once booked. The unknown one is renamed to its
            ' item Guid with .jrn.bad and is not booked.
            Assert.EndsWith(unknown & ".jrn.bad", kiosk.Journals()(0))
            Assert.Equal(0L, CLng(KioskService.Execute("SELECT count(*) FROM pending_cash_loads WHERE entity_id = 999")))
        End Using
    End Sub

    ''' <summary>
    ''' A coin whose booking waits on a slow database when the recovery timer runs, a minute after the
    ''' start, is booked once.
    ''' </summary>
    <Fact>
    Public Sub RecoveryDoesNotBookAgainAnItemBeingBooked()
        Using kiosk As New KioskService(New Dictionary(Of String, String) From {{"KioskCoinEnable", "True"}, {"CoinEnable", "True"}, {"KioskCoinType", "1"}})
            kiosk.Plug("hii")
            kiosk.Start()
            Dim started As Date = Date.Now
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundCoinAcceptor") = "true", 10))
            kiosk.OpenSession(0)
            ' The timeline is measured from the start. The lock is taken 45 seconds in, before the
            ' recovery run at about 60.
            Threading.Thread.Sleep(started.AddSeconds(45) - Date.Now)
            Using connection As New Npgsql.NpgsqlConnection(KioskService.ConnectString)
                connection.Open()
                Dim slow As Npgsql.NpgsqlTransaction = connection.BeginTransaction()
                ' The exclusive lock blocks the service's insert into pending_cash_loads, so the
                ' coin's booking hangs until the rollback.
                Call New Npgsql.NpgsqlCommand("LOCK TABLE pending_cash_loads IN EXCLUSIVE MODE", connection, slow).ExecuteNonQuery()
                kiosk.Put("hii", "6")
                ' AddDeposit being logged shows the booking is under way and stuck on the lock.
                Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("AddDeposit: TwentyFiveCent"), 10))
                kiosk.Soap("DisableKiosk")
                ' The lock is held until 68 seconds, past the recovery run, which therefore meets
                ' a journal whose item is still being booked.
                Threading.Thread.Sleep(started.AddSeconds(68) - Date.Now)
                ' Rolling back releases the lock, so the waiting insert can finish.
                slow.Rollback()
            End Using
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("Recovered item"), 20))
            Threading.Thread.Sleep(2000)
            ' The two-second pause leaves room for a second booking to show. Exactly one row means
            ' recovery did not book the item again.
            Assert.Equal(1, KioskService.Loads("qty25_cent = 1"))
        End Using
    End Sub

    ''' <summary>
    ''' A journal that cannot be checked because the database is down stays for a later try.
    ''' </summary>
    <Fact>
    Public Sub JournalStaysWhileTheDatabaseIsDown()
        ' The folder path ends with a directory separator.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "kiosk-journal-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        GlobalSettings.Log = New BookingLog(folder)
        ' Port 1 and a two-second timeout make every connection attempt fail quickly instead of
        ' hanging.
        GlobalSettings.Database = New Database("Host=localhost;Port=1;Username=kiosk;Password=kiosk;Database=none;Timeout=2")
        Dim journal As New BookingJournal(folder)
        journal.EntityId = CStr(KioskService.Entity)
        journal.AddEntry(serBookingKiosk.BookingKiosk.DepositAmountEnum.TenDollar, Guid.NewGuid.ToString)

        Dim entry As BookingJournal.Entry = journal.ReadEntry(journal.GetFiles()(0))
        ' An entry that could not be checked against the database comes back with no EntityID.
        Assert.Null(entry.EntityID)
        ' The journal file is neither deleted nor renamed, so a later run can try it again.
        Assert.Single(journal.GetFiles())
    End Sub

    <Fact>
    Public Sub StationConfigWithoutSettingsSaysSo()
        ' The tests' own configuration file holds no database settings.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Call New StationConfig().DBFind())
        ' The message must start with this text for the test to pass.
        Assert.StartsWith("No database settings for this station", ex.Message)
    End Sub

    ''' <summary>
    ''' While cached a value read stays; with the cache off, as GlobalSettings sets it, a changed
    ''' setting is read at once; a missing one throws, naming it.
    ''' </summary>
    <Fact>
    Public Sub RegistryReadsChangesUnlessCached()
        Using New KioskService()
            ' The four numbers match the first four columns of the setting rows the constructor
            ' inserts, so this instance sees KioskCashDrawer as 7.
            Dim registry As New Registry(New Database(KioskService.ConnectString), 1, 1, 1, 0)
            Assert.Equal("7", registry("KioskCashDrawer"))
            ' Writing through the indexer leaves 8 in this instance's cache. The UPDATE below then
            ' changes only the database.
            registry("KioskCashDrawer") = "8"
            KioskService.Execute("UPDATE registry SET value = '9' WHERE name = 'KioskCashDrawer'")
            ' While the cache is on, the cached 8 is returned even though the database now holds
            ' 9.
            Assert.Equal("8", registry("KioskCashDrawer"))
            registry.CacheEnabled = False
            Assert.Equal("9", registry("KioskCashDrawer"))
            ' Reading a missing name throws an exception whose message names the setting.
            Assert.Contains("NoSuchSetting", Assert.Throws(Of Exception)(Function() registry("NoSuchSetting")).Message)
        End Using
    End Sub

End Class
