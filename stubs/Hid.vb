' Stand-in for the Windows HID API wrapper class (hid.dll reports) that clHw200Coin.vb uses, with
' the one HW200 USB coin acceptor behind it. It is not the Windows API and not the real device.
' The coin acceptor is the "hw200" device file of shared/DEVICES.md: it is present while the file
' exists, and each line appended to it is one coin put in, as its coin code (1 to 6).
Option Strict On

Imports System.Threading

Namespace libBookingKiosk

    Public Class Hid

        Public DeviceAttributes As HidApiDeclarations.HIDD_ATTRIBUTES
        Public Capabilities As HidApiDeclarations.HIDP_CAPS

        ''' <summary>
        ''' The HW200's report lengths: 8-byte input and output reports, no feature reports.
        ''' </summary>
        Public Function GetDeviceCapabilities(ByVal hidHandle As Integer) As HidApiDeclarations.HIDP_CAPS
            Dim caps As HidApiDeclarations.HIDP_CAPS
            caps.InputReportByteLength = Hw200Device.ReportLength
            caps.OutputReportByteLength = Hw200Device.ReportLength
            caps.FeatureReportByteLength = 0
            Return caps
        End Function

        Public Function GetHIDUsage(ByVal myCapabilities As HidApiDeclarations.HIDP_CAPS) As String
            Return "Vendor-defined"
        End Function

        ''' <summary>
        ''' Drops the input reports waiting to be read.
        ''' </summary>
        Public Sub FlushQueue(ByVal hidHandle As Integer)
            Hw200Device.Flush(hidHandle)
        End Sub

        Public Class InputReport
            ''' <summary>
            ''' Reads the next input report into readBuffer. It waits up to 100 ms for one, then
            ''' fails. When the device is gone, it fails and clears myDeviceDetected.
            ''' </summary>
            Public Sub Read(ByVal readHandle As Integer, ByVal hidHandle As Integer, ByVal writeHandle As Integer, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
                success = Hw200Device.ReadReport(readHandle, readBuffer)
                If Not Hw200Device.Present Then myDeviceDetected = False
            End Sub
        End Class

        Public Class OutputReport
            Public Function Write(ByVal reportBuffer() As Byte, ByVal writeHandle As Integer) As Boolean
                Return Hw200Device.WriteReport(reportBuffer, writeHandle)
            End Function
        End Class

        ' The HW200 has no feature reports, so these always fail.

        Public Class InFeatureReport
            Public Sub Read(ByVal readHandle As Integer, ByVal hidHandle As Integer, ByVal writeHandle As Integer, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
                success = False
            End Sub
        End Class

        Public Class OutFeatureReport
            Public Function Write(ByVal reportBuffer() As Byte, ByVal hidHandle As Integer) As Boolean
                Return False
            End Function
        End Class

    End Class

    ''' <summary>
    ''' The HW200 coin acceptor itself, shared by the stand-in API classes. Each output report sets
    ''' the command (byte 1, bit 0 enables) and asks for one input report that echoes its sequence
    ''' number (byte 5). A coin put in while enabled is reported once, in an input report with 8 in
    ''' byte 1 and the coin code in byte 4; a coin put in while disabled is dropped. Coins are read
    ''' from the device file when an input report is made. While the device is absent its handles
    ''' are dead and it forgets its state.
    ''' </summary>
    Friend NotInheritable Class Hw200Device
        Friend Const DevicePath As String = "\\?\hid#vid_0ce5&pid_0001#hw200#{4d1e55b2-f16f-11cf-88cb-001111000030}"
        Friend Const VendorID As Short = &HCE5
        Friend Const ProductID As Short = 1
        Friend Const ReportLength As Short = 8

        Private Const CoinEvent As Byte = 8

        Private Shared ReadOnly Input As New KioskDevices.DeviceFile("hw200")
        Private Shared ReadOnly Lock As New Object
        Private Shared ReadOnly OpenHandles As New List(Of Integer)
        Private Shared LastHandle As Integer = 0
        Private Shared Enabled As Boolean = False
        ' The sequence numbers of the output reports whose input reports are not read yet.
        Private Shared ReadOnly Replies As New Queue(Of Byte)
        ' Coins taken in while enabled and not reported yet.
        Private Shared ReadOnly Coins As New Queue(Of Byte)

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property Present() As Boolean
            Get
                Return Input.Present
            End Get
        End Property

        Friend Shared Function Open(ByVal path As String) As Integer
            SyncLock Lock
                If path <> DevicePath OrElse Not CheckPresent() Then Return -1
                LastHandle += 1
                OpenHandles.Add(LastHandle)
                Return LastHandle
            End SyncLock
        End Function

        Friend Shared Function Close(ByVal handle As Integer) As Boolean
            SyncLock Lock
                Return OpenHandles.Remove(handle)
            End SyncLock
        End Function

        Friend Shared Function IsOpen(ByVal handle As Integer) As Boolean
            SyncLock Lock
                Return CheckPresent() AndAlso OpenHandles.Contains(handle)
            End SyncLock
        End Function

        Friend Shared Sub Flush(ByVal handle As Integer)
            SyncLock Lock
                If IsOpen(handle) Then Replies.Clear()
            End SyncLock
        End Sub

        Friend Shared Function WriteReport(ByVal buffer() As Byte, ByVal handle As Integer) As Boolean
            SyncLock Lock
                If Not IsOpen(handle) Then Return False
                Enabled = (buffer(1) And 1) <> 0
                Replies.Enqueue(buffer(5))
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Makes the next input report in buffer. Waits up to 100 ms for an output report to answer.
        ''' </summary>
        Friend Shared Function ReadReport(ByVal handle As Integer, ByVal buffer() As Byte) As Boolean
            For wait As Integer = 0 To 10
                SyncLock Lock
                    If Not IsOpen(handle) Then Return False
                    If Replies.Count > 0 Then
                        For Each item As String In Input.NewItems()
                            Dim coin As Byte
                            If Enabled AndAlso Byte.TryParse(item, coin) Then Coins.Enqueue(coin)
                        Next
                        Array.Clear(buffer, 0, buffer.Length)
                        buffer(5) = Replies.Dequeue()
                        If Coins.Count > 0 Then
                            buffer(1) = CoinEvent
                            buffer(4) = Coins.Dequeue()
                        End If
                        Return True
                    End If
                End SyncLock
                If wait < 10 Then Thread.Sleep(10)
            Next
            Return False
        End Function

        ''' <summary>
        ''' While the device file is missing the device is unplugged: its handles die, it forgets
        ''' its reports and coins, and its file is read from the start when it comes back.
        ''' </summary>
        Private Shared Function CheckPresent() As Boolean
            If Input.Present Then Return True
            OpenHandles.Clear()
            Replies.Clear()
            Coins.Clear()
            Enabled = False
            Input.NewItems()
            Return False
        End Function
    End Class

End Namespace
