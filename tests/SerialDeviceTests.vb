Imports System.Threading
Imports libBookingKiosk

''' <summary>
''' The bill acceptor and the ccTalk coin acceptor, on the serial device stand-ins.
''' </summary>
Public Class SerialDeviceTests

    Private Shared ReadOnly Bills As New Dictionary(Of String, String) From {{"KioskBillAcceptorEnable", "True"}, {"ATMBillAcceptorEnable", "True"}}

    ''' <summary>
    ''' Starts the service with the device present, and waits until it is found.
    ''' </summary>
    Private Shared Function StartWith(ByVal settings As Dictionary(Of String, String), ByVal device As String, ByVal found As String) As KioskService
        Dim kiosk As New KioskService(settings)
        Try
            kiosk.StartSerialDevices()
            kiosk.Plug(device)
            kiosk.Start()
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap(found) = "true", 15), found)
        Catch
            kiosk.Dispose()
            Throw
        End Try
        Return kiosk
    End Function

    <Fact>
    Public Sub BillDepositBooksATwenty()
        Using kiosk As KioskService = StartWith(Bills, "bill", "FoundBillAcceptor")
            kiosk.OpenSession(0)
            kiosk.Put("bill", "20")
            kiosk.AssertBooked("qty20 = 1")
        End Using
    End Sub

    <Fact>
    Public Sub DepositCapRefusesBillsPastIt()
        Using kiosk As KioskService = StartWith(Bills, "bill", "FoundBillAcceptor")
            kiosk.OpenSession(2500)
            kiosk.Put("bill", "10")
            Assert.True(KioskService.Booked("qty10 = 1", 1))
            kiosk.Put("bill", "5")
            Assert.True(KioskService.Booked("qty5 = 1", 1))
            kiosk.Put("bill", "20")
            kiosk.Put("bill", "10")
            Assert.True(KioskService.Booked("qty10 = 1", 2))
            Assert.Equal(0, KioskService.Loads("qty20 = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub CcTalkCoinBooksAQuarter()
        Dim settings As New Dictionary(Of String, String) From {{"KioskCoinEnable", "True"}, {"CoinEnable", "True"}, {"KioskCoinType", "2"}}
        Dim quarter As String = CStr(CInt(clCCTData.CCTMEICoins.Quarter))
        Using kiosk As KioskService = StartWith(settings, "cctalk", "FoundCoinAcceptor")
            kiosk.OpenSession(0)
            kiosk.Put("cctalk", quarter)
            Assert.True(KioskService.Booked("qty25_cent = 1", 1))

            kiosk.Soap("DisableKiosk")
            kiosk.Put("cctalk", quarter)
            Thread.Sleep(2000)
            Assert.Equal(1, KioskService.Loads("qty25_cent = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub BillAcceptorIsFoundAgainAfterItWasLost()
        Using kiosk As KioskService = StartWith(Bills, "bill", "FoundBillAcceptor")
            File.Delete(Path.Combine(kiosk.Devices, "bill"))
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "false", 30))
            Assert.Contains("Bill Acceptor Failed!", kiosk.Log())
            kiosk.Plug("bill")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundBillAcceptor") = "true", 15))
            kiosk.OpenSession(0)
            kiosk.Put("bill", "5")
            Assert.True(KioskService.Booked("qty5 = 1", 1))
        End Using
    End Sub

    <Fact>
    Public Sub StopDisablesTheBillAcceptorAndClosesItsPort()
        Using kiosk As KioskService = StartWith(Bills, "bill", "FoundBillAcceptor")
            kiosk.OpenSession(0)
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
