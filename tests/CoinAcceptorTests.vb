Imports System.Threading

''' <summary>
''' The in-process coin acceptors: the MEI coin mech behind its HII driver and the HW200 behind the
''' Windows HID API, each through its stand-in, in a session opened with no cap.
''' </summary>
Public Class CoinAcceptorTests

    Private Shared Function CoinType(ByVal type As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"KioskCoinEnable", "True"}, {"CoinEnable", "True"}, {"KioskCoinType", type}}
    End Function

    <Fact>
    Public Sub HiiCoinBooksAQuarter()
        Using kiosk As New KioskService(CoinType("1"))
            kiosk.Start()
            Thread.Sleep(1500)
            Assert.Equal("false", kiosk.Soap("FoundCoinAcceptor"))
            kiosk.Plug("hii")
            Assert.True(KioskService.WaitFor(Function() kiosk.Soap("FoundCoinAcceptor") = "true", 10))
            kiosk.OpenSession(0)
            kiosk.Put("hii", "6")
            kiosk.AssertBooked("qty25_cent = 1")

            kiosk.Soap("DisableKiosk")
            kiosk.Put("hii", "6")
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("Mei coin REJECT : Software Inhibit"), 10))
            Assert.Equal(1, KioskService.Loads("qty25_cent = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub Hw200CoinBooksADimeAndStopEndsItsPolling()
        Using kiosk As New KioskService(CoinType("0"))
            kiosk.Plug("hw200")
            kiosk.Start()
            kiosk.OpenSession(0)
            Thread.Sleep(1000)
            kiosk.Put("hw200", "2")
            kiosk.AssertBooked("qty10_cent = 1")

            kiosk.Soap("DisableKiosk")
            Thread.Sleep(1000)
            kiosk.Put("hw200", "2")
            Thread.Sleep(2000)
            Assert.Equal(1, KioskService.Loads("qty10_cent = 1"))
            ' A report that could not be sent is not waited for.
            File.Delete(Path.Combine(kiosk.Devices, "hw200"))
            Assert.True(KioskService.WaitFor(Function() kiosk.Log().Contains("Bad Send"), 10))
            Thread.Sleep(1000)
            Assert.DoesNotContain("Bad Receve", kiosk.Log())
            ' OnStop waits in Acceptors.Shutdown until the coin acceptor has stopped.
            Assert.True(kiosk.StopService())
            Assert.Contains("Acceptors: Shutdown", kiosk.Log())
        End Using
    End Sub

End Class
