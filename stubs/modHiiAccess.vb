' Stand-in for the MEI coin mech maker's HII driver DLL and the coin mech behind it, as the
' library's Hii.vb calls it. It is not the real driver. The coin mech is the "hii" device file of
' shared/DEVICES.md: it is present while the file exists, and each line appended to it is the
' coin number of one coin put in (the value of hii.CoinDenominationsEnum).
Option Strict On

Imports System.Timers

Namespace libBookingKiosk

    Public Module modHiiAccess

        Public Delegate Function HII_PaymentAcceptedProc(ByVal bSrcNode As Byte, ByVal bNumber As Byte, ByVal bType As Byte, ByVal wValue As UInt16) As Boolean
        Public Delegate Function HII_PaymentRejectedProc(ByVal bSrcNode As Byte, ByVal bReason As Byte, ByVal bSlugID As Byte) As Boolean
        Public Delegate Function HII_FraudAttemptProc(ByVal bSrcNode As Byte, ByVal bCode As Byte) As Boolean
        Public Delegate Function HII_FlightDeckStatusProc(ByVal bSrcNode As Byte, ByVal bStatus As Byte) As Boolean

        ' The error codes this stand-in returns. HII_GetHIIFErrorText has a text for each.
        Private Const ErrorNoDevice As UInteger = 1
        Private Const ErrorNotOpen As UInteger = 2
        Private Const ErrorUnknownCode As UInteger = 3

        ' Operating modes: event mode accepts coins, any other mode does not.
        Private Const EventMode As Integer = 15

        ' Payment rejected reason for a coin put in while the mech does not accept.
        Private Const SoftwareInhibit As Byte = 11

        Private PaymentAcceptedProc As HII_PaymentAcceptedProc
        Private PaymentRejectedProc As HII_PaymentRejectedProc
        Private FraudAttemptProc As HII_FraudAttemptProc
        Private FlightDeckStatusProc As HII_FlightDeckStatusProc

        Private ReadOnly Input As New KioskDevices.DeviceFile("hii")
        Private ReadOnly Lock As New Object
        Private IsOpen As Boolean = False
        Private Accepting As Boolean = False
        ' The coin mech's node, as last addressed by an operating mode call. Events come from it.
        Private MechNode As Byte = 0
        Private WithEvents PollTimer As Timer

        Public Function HII_Init() As UInteger
            Return 0
        End Function

        ''' <summary>
        ''' Opens the connection while the coin mech is present. It starts out not accepting, and
        ''' coins are read every 100 ms until HII_Close.
        ''' </summary>
        Public Function HII_Open(ByVal nPort As Integer, ByVal bSrcNode As Byte, ByVal nNodes As Integer) As UInteger
            SyncLock Lock
                If Not Input.Present Then Return ErrorNoDevice
                IsOpen = True
                Accepting = False
                If PollTimer Is Nothing Then
                    PollTimer = New Timer(100)
                    PollTimer.AutoReset = False
                End If
                PollTimer.Start()
                Return 0
            End SyncLock
        End Function

        Public Function HII_Close() As UInteger
            SyncLock Lock
                IsOpen = False
                Accepting = False
                If PollTimer IsNot Nothing Then PollTimer.Stop()
                Return 0
            End SyncLock
        End Function

        Public Function HII_Terminate() As UInteger
            Return HII_Close()
        End Function

        ''' <summary>
        ''' Mode 15 (event mode) makes the coin mech accept coins; any other mode stops it.
        ''' </summary>
        Public Function HII_OperatingMode(ByVal bDestNode As Byte, ByVal nMode As Integer) As UInteger
            SyncLock Lock
                Dim nError As UInteger = CheckMech()
                If nError <> 0 Then Return nError
                MechNode = bDestNode
                Accepting = (nMode = EventMode)
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Succeeds while the coin mech can be reached. Whether coins are accepted is set by the
        ''' operating mode only.
        ''' </summary>
        Public Function HII_UpdateInhibitStatus(ByVal bDestNode As Byte, ByVal nIndex As Integer, ByVal wStatus As UInt16) As UInteger
            SyncLock Lock
                Return CheckMech()
            End SyncLock
        End Function

        ''' <summary>
        ''' Succeeds while the coin mech can be reached, and leaves its mode as it is.
        ''' </summary>
        Public Function HII_ReInitialise(ByVal bDestNode As Byte, ByVal nFlags As Integer) As UInteger
            SyncLock Lock
                Return CheckMech()
            End SyncLock
        End Function

        ''' <summary>
        ''' Gives the text of an error code this stand-in returns. The texts are short, so the
        ''' buffer size is not needed.
        ''' </summary>
        Public Function HII_GetHIIFErrorText(ByVal uError As UInteger, ByRef szText As String, ByVal nSize As Integer) As UInteger
            Select Case uError
                Case ErrorNoDevice
                    szText = "Coin mech not found"
                Case ErrorNotOpen
                    szText = "HII is not open"
                Case ErrorUnknownCode
                    szText = "Unknown error code"
                Case Else
                    Return ErrorUnknownCode
            End Select
            Return 0
        End Function

        Public Function HII_InstallPaymentAcceptedProc(ByVal proc As HII_PaymentAcceptedProc) As UInteger
            PaymentAcceptedProc = proc
            Return 0
        End Function

        Public Function HII_InstallPaymentRejectedProc(ByVal proc As HII_PaymentRejectedProc) As UInteger
            PaymentRejectedProc = proc
            Return 0
        End Function

        Public Function HII_InstallFraudAttemptProc(ByVal proc As HII_FraudAttemptProc) As UInteger
            FraudAttemptProc = proc
            Return 0
        End Function

        Public Function HII_InstallFlightDeckStatusProc(ByVal proc As HII_FlightDeckStatusProc) As UInteger
            FlightDeckStatusProc = proc
            Return 0
        End Function

        ''' <summary>
        ''' 0 while the connection is open and the coin mech is present, otherwise the error code.
        ''' </summary>
        Private Function CheckMech() As UInteger
            If Not IsOpen Then Return ErrorNotOpen
            If Not Input.Present Then Return ErrorNoDevice
            Return 0
        End Function

        ''' <summary>
        ''' Each new line is one coin: accepted while in event mode, otherwise rejected by the
        ''' software inhibit. Lines that are not a coin number are skipped. The procedures are
        ''' called outside the lock, so they may call back into the driver.
        ''' </summary>
        Private Sub PollTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles PollTimer.Elapsed
            Dim coins As New List(Of Byte)
            Dim accept As Boolean
            Dim node As Byte
            Try
                SyncLock Lock
                    If Not IsOpen Then Return
                    For Each item As String In Input.NewItems()
                        Dim coin As Byte
                        If Byte.TryParse(item, coin) Then coins.Add(coin)
                    Next
                    accept = Accepting
                    node = MechNode
                End SyncLock
                For Each coin As Byte In coins
                    If accept Then
                        If PaymentAcceptedProc IsNot Nothing Then PaymentAcceptedProc(node, coin, 0, 0)
                    Else
                        If PaymentRejectedProc IsNot Nothing Then PaymentRejectedProc(node, SoftwareInhibit, 0)
                    End If
                Next
            Finally
                SyncLock Lock
                    If IsOpen Then PollTimer.Start()
                End SyncLock
            End Try
        End Sub

    End Module

End Namespace
