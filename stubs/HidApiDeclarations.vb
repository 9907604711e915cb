' Stand-in for the Windows HID API declarations (hid.dll) that clHw200Coin.vb uses. It is not the
' Windows API: the one HID device behind it is the HW200 coin acceptor stand-in (see Hid.vb).
Option Strict On

Namespace libBookingKiosk

    Public NotInheritable Class HidApiDeclarations

        ' The Windows HID device interface class.
        Friend Shared ReadOnly HidGuid As New Guid("4d1e55b2-f16f-11cf-88cb-001111000030")

        Public Structure HIDD_ATTRIBUTES
            Public Size As Integer
            Public VendorID As Short
            Public ProductID As Short
        End Structure

        Public Structure HIDP_CAPS
            Public InputReportByteLength As Short
            Public OutputReportByteLength As Short
            Public FeatureReportByteLength As Short
        End Structure

        Private Sub New()
        End Sub

        Public Shared Sub HidD_GetHidGuid(ByRef hidGuid As Guid)
            hidGuid = HidApiDeclarations.HidGuid
        End Sub

        ''' <summary>
        ''' Gives the vendor and product IDs of the device open on the handle. False when the handle
        ''' is not an open handle of the device.
        ''' </summary>
        Public Shared Function HidD_GetAttributes(ByVal hidDeviceObject As Integer, ByRef attributes As HIDD_ATTRIBUTES) As Boolean
            If Not Hw200Device.IsOpen(hidDeviceObject) Then Return False
            attributes.VendorID = Hw200Device.VendorID
            attributes.ProductID = Hw200Device.ProductID
            Return True
        End Function

    End Class

End Namespace
