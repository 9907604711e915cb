' Stand-in for the Windows device management wrapper (setupapi.dll and device notifications) that
' clHw200Coin.vb uses. It is not the Windows API: the only device it lists is the HW200 coin
' acceptor stand-in (see Hid.vb), and it registers for no device notifications.
Option Strict On

Imports System.Runtime.InteropServices

Namespace libBookingKiosk

    Public Class DeviceManagement

        ' WM_DEVICECHANGE broadcast: the device type is at offset 4, and for a device interface
        ' (type 5) the device's path name follows the header and class GUID, at offset 28.
        Private Const DeviceTypeInterface As Integer = 5
        Private Const NameOffset As Integer = 28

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
        ''' True when the device change message names the device path. The stand-in device sends
        ''' no such messages itself.
        ''' </summary>
        Public Function DeviceNameMatch(ByVal m As System.Windows.Forms.Message, ByVal mydevicePathName As String) As Boolean
            If Marshal.ReadInt32(m.LParam, 4) <> DeviceTypeInterface Then Return False
            Dim name As String = Marshal.PtrToStringUni(New IntPtr(m.LParam.ToInt64 + NameOffset))
            Return String.Compare(name, mydevicePathName, True) = 0
        End Function

        ''' <summary>
        ''' Nothing to stop: the stand-in registers for no notifications.
        ''' </summary>
        Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        End Sub

    End Class

End Namespace
