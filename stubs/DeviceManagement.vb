' Stand-in for the Windows device management wrapper (setupapi.dll and device notifications) that
' clHw200Coin.vb uses. It is not the Windows API: the only device it lists is the HW200 coin
' acceptor stand-in (see Hid.vb), and it registers for no device notifications.
Option Strict On

Namespace libBookingKiosk

    Public Class DeviceManagement

        ''' <summary>
        ''' Lists the paths of the devices of the interface class: the HW200 while it is present and
        ''' the class is the HID class. False when there is none.
        ''' </summary>
        Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
            If myGuid <> HidApiDeclarations.HidGuid OrElse Not Hw200Device.Present Then Return False
            devicePathName = New String() {Hw200Device.DevicePath}
            Return True
        End Function

        ''' <summary>
        ''' The stand-in device sends no device change messages, so none names it.
        ''' </summary>
        Public Function DeviceNameMatch(ByVal m As System.Windows.Forms.Message, ByVal mydevicePathName As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Nothing to stop: the stand-in registers for no notifications.
        ''' </summary>
        Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        End Sub

    End Class

End Namespace
