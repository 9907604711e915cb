Imports System.Threading
Imports libBookingKiosk

''' <summary>
''' The bill acceptor and the ccTalk coin acceptor, on the serial device stand-ins.
''' </summary>
Public Class SerialDeviceTests

    Private Shared ReadOnly Bills As New Dictionary(Of String, String) From {{"KioskBillAcceptorEnable", "True"}, {"ATMBillAcceptorEnable", "True"}}

    Private Shared Function StartWith(ByVal settings As Dictionary(Of String, String), ByVal device As String) As KioskService
        Dim kiosk As New KioskService(settings)
        kiosk.StartSerialDevices()
        kiosk.Plug(device)
        kiosk.Start()
        Return kiosk
    End Function

    Private Shared Sub OpenSession(ByVal kiosk As KioskService, ByVal maxDeposit As Integer)
        kiosk.Soap("EnableKiosk", "EntityID", CStr(KioskService.Entity), "EntityName", "Alex Example", "MaxDeposit", CStr(maxDeposit))
        Assert.Equal("true", kiosk.Soap("IsNewCredit"))
    End Sub

    Private Shared Function Booked(ByVal condition As String, ByVal count As Integer) As Boolean
        Return KioskService.WaitFor(Function() KioskService.Loads(condition) = count, 15)
    End Function

    <Fact>
    Public Sub BillDepositBooksATwenty()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            OpenSession(kiosk, 0)
            kiosk.Put("bill", "20")
            Assert.True(Booked("qty20 = 1", 1))
            Assert.True(KioskService.WaitFor(Function() kiosk.Journals().Length = 0, 5))
            Assert.Equal("true", kiosk.Soap("IsNewCredit"))
        End Using
    End Sub

    <Fact>
    Public Sub DepositCapRefusesBillsPastIt()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            OpenSession(kiosk, 2500)
            kiosk.Put("bill", "10")
            Assert.True(Booked("qty10 = 1", 1))
            kiosk.Put("bill", "5")
            Assert.True(Booked("qty5 = 1", 1))
            kiosk.Put("bill", "20")
            kiosk.Put("bill", "10")
            Assert.True(Booked("qty10 = 1", 2))
            Assert.Equal(0, KioskService.Loads("qty20 = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub CcTalkCoinBooksAQuarter()
        Dim settings As New Dictionary(Of String, String) From {{"KioskCoinEnable", "True"}, {"CoinEnable", "True"}, {"KioskCoinType", "2"}}
        Dim quarter As String = CStr(CInt(clCCTData.CCTMEICoins.Quarter))
        Using kiosk As KioskService = StartWith(settings, "cctalk")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundCoinAcceptor") = "true", 15))
            OpenSession(kiosk, 0)
            kiosk.Put("cctalk", quarter)
            Assert.True(Booked("qty25_cent = 1", 1))

            kiosk.Soap("DisableKiosk")
            kiosk.Put("cctalk", quarter)
            Thread.Sleep(2000)
            Assert.Equal(1, KioskService.Loads("qty25_cent = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub BillAcceptorIsFoundAgainAfterItWasLost()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            File.Delete(Path.Combine(kiosk.Devices, "bill"))
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "false", 30))
            Assert.Contains("Bill Acceptor Failed!", kiosk.Log())
            kiosk.Plug("bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            OpenSession(kiosk, 0)
            kiosk.Put("bill", "5")
            Assert.True(Booked("qty5 = 1", 1))
        End Using
    End Sub

    <Fact>
    Public Sub StopDisablesTheBillAcceptorAndClosesItsPort()
        Using kiosk As KioskService = StartWith(Bills, "bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            OpenSession(kiosk, 0)
            Assert.True(kiosk.StopService())
            Dim log As String = kiosk.Log()
            Dim lastHostMessage As String = log.Split(ControlChars.Lf).Last(Function(l) l.Contains("BillAcceptor: host: "))
            ' D0, the bills it takes, is the fourth byte: none.
            Assert.Equal("0", lastHostMessage.Substring(lastHostMessage.IndexOf("host: ") + 6).Split(" "c)(3))
            Assert.Contains("BillAcceptor: Disable", log)
            Assert.Contains("Finish = true", log)
        End Using
    End Sub

End Class
