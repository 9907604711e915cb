Imports System.Threading
Imports libBookingKiosk

''' <summary>
''' The bill acceptor and the ccTalk coin acceptor, on the serial device stand-ins.
''' </summary>
Public Class SerialDeviceTests

    Private Shared ReadOnly Bills As New Dictionary(Of String, String) From {{"KioskBillAcceptorEnable", "True"}, {"ATMBillAcceptorEnable", "True"}}
    Private Shared ReadOnly Coins As New Dictionary(Of String, String) From {{"KioskCoinEnable", "True"}, {"CoinEnable", "True"}, {"KioskCoinType", "2"}}
    ''' <summary>
    ''' The two settings sets share no key, so ToDictionary does not meet a duplicate and simply
    ''' merges them.
    ''' </summary>
    Private Shared ReadOnly Both As Dictionary(Of String, String) = Bills.Concat(Coins).ToDictionary(Function(s) s.Key, Function(s) s.Value)
    Private Shared ReadOnly Quarter As String = CStr(CInt(clCCTData.CCTMEICoins.Quarter))

    ''' <summary>
    ''' Starts the service with the devices present, and waits until each is found.
    ''' </summary>
    Private Shared Function StartWith(ByVal settings As Dictionary(Of String, String), ByVal ParamArray devices() As String) As KioskService
        Dim kiosk As New KioskService(settings)
        Try
            kiosk.StartSerialDevices()
            For Each device As String In devices
                kiosk.Plug(device)
            Next
            kiosk.Start()
            For Each device As String In devices
                ' "bill" maps to FoundBillAcceptor; any other device name is checked through
                ' FoundCoinAcceptor.
                Dim found As String = If(device = "bill", "FoundBillAcceptor", "FoundCoinAcceptor")
                Assert.True(KioskService.WaitFor(Function() kiosk.Soap(found) = "true", 15), found)
            Next
        Catch
            kiosk.Dispose()
            Throw
        End Try
        Return kiosk
    End Function

    ''' <summary>
    ''' Each acceptor keeps the line it holds: the coin probe never takes the bill acceptor's.
    ''' </summary>
    <Fact>
    Public Sub BillAndCoinAcceptorsOnTheirOwnLinesBookATwentyAndAQuarter()
        Using kiosk As KioskService = StartWith(Both, "bill", "cctalk")
            kiosk.OpenSession(0)
            kiosk.Put("bill", "20")
            kiosk.Put("cctalk", Quarter)
            ' AssertBooked checks only the twenty, its journal file being gone and IsNewCredit.
            ' The quarter is waited for on its own below.
            kiosk.AssertBooked("qty20 = 1")
            Assert.True(KioskService.Booked("qty25_cent = 1", 1))
            ' The coin acceptor must have been set up on the second line only, leaving the bill
            ' acceptor's line alone.
            Assert.Contains("CoinAcceptor: Init on /dev/ttyUSB1", kiosk.Log())
            Assert.DoesNotContain("CoinAcceptor: Init on /dev/ttyUSB0", kiosk.Log())
        End Using
    End Sub

    <Fact>
    Public Sub CoinsAreBookedWhileTheLostBillAcceptorIsProbedFor()
        Using kiosk As KioskService = StartWith(Both, "bill", "cctalk")
            kiosk.OpenSession(0)
            File.Delete(Path.Combine(kiosk.Devices, "bill"))
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("Bill Acceptor Failed!"), 30))
            ' The extra wait puts the coin in while the lost bill acceptor is still being probed
            ' for, so coin booking must not wait on that probing.
            Thread.Sleep(3000)
            kiosk.Put("cctalk", Quarter)
            Assert.True(KioskService.Booked("qty25_cent = 1", 1))
        End Using
    End Sub

    <Fact>
    Public Sub DepositCapRefusesBillsPastIt()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            ' The test only holds if the cap is read in cents, making 2500 worth 25 dollars. Then
            ' 10 + 5 = 15, a 20 would make 35 and is refused, and the next 10 reaches exactly 25
            ' and is taken.
            kiosk.OpenSession(2500)
            kiosk.Put("bill", "10")
            Assert.True(KioskService.Booked("qty10 = 1", 1))
            kiosk.Put("bill", "5")
            Assert.True(KioskService.Booked("qty5 = 1", 1))
            kiosk.Put("bill", "20")
            kiosk.Put("bill", "10")
            ' The second ten-dollar row shows the refused twenty did not stop the acceptor from
            ' taking later bills.
            Assert.True(KioskService.Booked("qty10 = 1", 2))
            Assert.Equal(0, KioskService.Loads("qty20 = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub CcTalkCoinBooksAQuarter()
        Using kiosk As KioskService = StartWith(Coins, "cctalk")
            kiosk.OpenSession(0)
            kiosk.Put("cctalk", Quarter)
            Assert.True(KioskService.Booked("qty25_cent = 1", 1))

            ' After DisableKiosk a second quarter must not be booked. The two-second wait gives it
            ' time to show up if it were.
            kiosk.Soap("DisableKiosk")
            kiosk.Put("cctalk", Quarter)
            Thread.Sleep(2000)
            Assert.Equal(1, KioskService.Loads("qty25_cent = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub BillAcceptorIsFoundAgainAfterItWasLost()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            File.Delete(Path.Combine(kiosk.Devices, "bill"))
            ' FoundBillAcceptor turns false once the loss is noticed, which the log records as a
            ' failure.
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "false", 30))
            Assert.Contains("Bill Acceptor Failed!", kiosk.Log())
            ' Plugging the device back in must be enough for the service to find it without a
            ' restart.
            kiosk.Plug("bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            kiosk.OpenSession(0)
            kiosk.Put("bill", "5")
            Assert.True(KioskService.Booked("qty5 = 1", 1))
        End Using
    End Sub

    ''' <summary>
    ''' A bill acceptor that answers the probe but cannot be set up, here for a missing setting, is
    ''' probed for again until it can.
    ''' </summary>
    <Fact>
    Public Sub BillAcceptorThatCannotBeSetUpIsProbedForAgain()
        ' StartWith is not used here because it would wait for FoundBillAcceptor, which this setup
        ' is meant to hold back.
        Using kiosk As New KioskService(Bills)
            ' Accept1 is removed after the constructor wrote the settings and before the service
            ' starts, so the acceptor answers the probe but cannot be set up.
            KioskService.Execute("DELETE FROM registry WHERE name = 'Accept1'")
            kiosk.StartSerialDevices()
            kiosk.Plug("bill")
            kiosk.Start()
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("billAcceptor failed to Initialize"), 30))
            ' The row goes back in the same form the constructor uses, and the next probe can then
            ' set the acceptor up.
            KioskService.Execute("INSERT INTO registry VALUES (1, 1, 1, 0, 'Accept1', 'True')")
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("BillAcceptor: host: "), 30))
            kiosk.OpenSession(0)
            kiosk.Put("bill", "5")
            Assert.True(KioskService.Booked("qty5 = 1", 1))
        End Using
    End Sub

    <Fact>
    Public Sub StopDisablesTheBillAcceptorAndClosesItsPort()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            kiosk.OpenSession(0)
            Assert.True(kiosk.StopService())
            Dim log As String = kiosk.Log()
            ' The last host message sent before the stop is the one that counts, so the log is
            ' scanned from the end.
            Dim lastHostMessage As String = log.Split(ControlChars.Lf).Last(Function(l) l.Contains("BillAcceptor: host: "))
            ' D0, the bills it takes, is the fourth byte: none.
            Assert.Equal("0", lastHostMessage.Substring(lastHostMessage.IndexOf("host: ") + 6).Split(" "c)(3))
            Assert.Contains("BillAcceptor: Disable", log)
            Assert.Contains("Finish = true", log)
        End Using
    End Sub

End Class
