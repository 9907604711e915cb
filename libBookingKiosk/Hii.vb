' Wraps the coin acceptor calls from modHiiAccess in a class that turns the library's callbacks
' into .NET events. Call init first, then open with a port. open connects, installs the four
' callbacks and leaves the acceptor disabled. Setting Enabled switches the device between
' operating modes, and Term closes the connection if needed and then terminates the library. Every
' failure goes through DisplayHiiError, which always throws.
Option Strict On
Option Explicit On

Imports System
Imports System.Threading
Imports libBookingKiosk.modHiiAccess

Public Class hii

    ''' <summary>
    ''' When the coin type is 0, the acceptor's coin number is cast straight to this enum. The cast
    ''' does not validate, so an unlisted number such as 5 becomes an unnamed enum value.
    ''' </summary>
    Public Enum CoinDenominationsEnum As Integer
        OneCent = 19
        FiveCent = 3
        TenCent = 4
        TwentyFiveCent = 6
        FiftyCent = 7
        HundredCent = 8
        Token1 = 1
        Token2 = 2
        BadCoin = -1
    End Enum

    ''' <summary>
    ''' Set only after HII_Open succeeds and cleared only after HII_Close succeeds. It stops open
    ''' from reconnecting and tells Term whether to call close.
    ''' </summary>
    Private _HII_open As Boolean = False

    Private nPort As Integer = 1
    ''' <summary>
    ''' bSrcNode is passed to HII_Open, while bDestNode addresses every operating mode, inhibit and
    ''' reinitialise call.
    ''' </summary>
    Private bSrcNode As Byte = 34
    Private bDestNode As Byte = 1

    Private _Enabled As Boolean = False

    ''' <summary>
    ''' The delegates are held in fields, so the callbacks stay referenced for as long as this
    ''' object lives.
    ''' </summary>
    Dim PaymentPointer As modHiiAccess.HII_PaymentAcceptedProc
    Dim RejectPointer As modHiiAccess.HII_PaymentRejectedProc
    Dim FraudPointer As modHiiAccess.HII_FraudAttemptProc
    Dim FlightDeckPointer As modHiiAccess.HII_FlightDeckStatusProc

    Public Event Stacked(ByVal Denomination As CoinDenominationsEnum)
    Public Event Rejected(ByVal Reason As String)
    Public Event FlightDeck(ByVal Reason As String)
    Public Event Fraud(ByVal Reason As Byte)
    Public Event ConnectionLost()

    Public Sub New()
        'Attach Procedures
        PaymentPointer = AddressOf PaymentAcceptedProc
        RejectPointer = AddressOf PaymentRejectedProc
        FraudPointer = AddressOf FraudAttemptProc
        FlightDeckPointer = AddressOf FlightDeckStatusProc
    End Sub

    Public Function init() As UInteger
        Return HII_Init()
    End Function

    Public Sub open(ByVal port As Integer)
        Dim nError As UInteger

        ' The port is stored even when already open, so a second open with another port changes
        ' nPort but not the live connection.
        nPort = port

        If _HII_open Then Exit Sub

        nError = HII_Open(nPort, bSrcNode, 4)
        If (nError = 0) Then
            _HII_open = True

            'Install the Address of the Payment Procedure
            nError = HII_InstallPaymentAcceptedProc(PaymentPointer)

            ' Runs only if installing the payment callback succeeded. Whatever error remains is
            ' still thrown at the end of open, after the acceptor is disabled and the remaining
            ' callbacks are installed.
            If nError = 0 Then nError = HII_OperatingMode(bDestNode, 142)

            ' This disables the acceptor, and it throws on failure. The connection is already marked
            ' open, so close and Term still close it.
            Enabled = False

            HII_InstallPaymentRejectedProc(RejectPointer)
            HII_InstallFraudAttemptProc(FraudPointer)
            HII_InstallFlightDeckStatusProc(FlightDeckPointer)
        End If

        If nError <> 0 Then
            DisplayHiiError(nError, "Unable to open HII")
        End If
    End Sub

    Public Sub close()

        ' The result of this mode call is not checked. Only HII_Close decides whether the
        ' connection counts as closed.
        HII_OperatingMode(bDestNode, 14)
        Dim nError As UInteger = HII_Close()

        If (nError <> 0) Then
            DisplayHiiError(nError, "Unable to close HII")
        Else
            ' On failure the flag stays True, so a later Term tries close again.
            _HII_open = False
        End If

    End Sub

    Public Function Term() As UInteger
        ' HII_Terminate is reached even when close throws.
        Try
            If _HII_open Then close()
        Finally
            ' Assigning to Term sets the return value. If close threw, the exception still
            ' propagates after termination.
            Term = HII_Terminate()
        End Try
    End Function

    Private Sub DisplayHiiError(ByVal uError As UInteger, ByVal lpszFormat As String)
        Dim szBuf As String = Nothing

        ' szBuf receives the library's text for the code, with 1024 given as its size. Both
        ' branches throw.
        HII_GetHIIFErrorText(uError, szBuf, 1024)
        If szBuf IsNot Nothing Then
            szBuf = lpszFormat & " " & szBuf & " " & uError.ToString
            Throw New Exception(szBuf)
        Else
            Throw New Exception(lpszFormat & " " & uError.ToString)
        End If

    End Sub


    Function PaymentAcceptedProc(ByVal bSrcNode As Byte, ByVal bNumber As Byte, ByVal bType As Byte, ByVal wValue As UInt16) As Boolean

        ' A type of 0 maps the coin number to the enum; for example, bNumber 6 raises
        ' TwentyFiveCent. Any other type raises BadCoin. Handlers run before True is returned.
        If bType = 0 Then
            RaiseEvent Stacked(CType(bNumber, CoinDenominationsEnum))
        Else
            RaiseEvent Stacked(CoinDenominationsEnum.BadCoin)
        End If

        Return True
    End Function


    Function PaymentRejectedProc(ByVal bSrcNode As Byte, ByVal bReason As Byte, ByVal bSlugID As Byte) As Boolean

        Dim szReason As String
        ' For example, bReason 11 gives "Software Inhibit". Codes above 13 give "Unknown".
        Select Case bReason
            Case 0
                szReason = "Known Slug"
            Case 1
                szReason = "Unknown Payment"
            Case 2
                szReason = "Fraud Attempt"
            Case 3
                szReason = "Strobe Error"
            Case 4
                szReason = "Master Inhibit"
            Case 5
                szReason = "Reserved"
            Case 6
                szReason = "Reserved"
            Case 7
                szReason = "Reserved"
            Case 8
                szReason = "Reserved"
            Case 9
                szReason = "Reserved"
            Case 10
                szReason = "Power Fail"
            Case 11
                szReason = "Software Inhibit"
            Case 12
                szReason = "Hardware Inhibit"
            Case 13
                szReason = "Commital Timeout"
            Case Else
                szReason = "Unknown"
        End Select

        RaiseEvent Rejected(szReason)

        Return True

    End Function


    Function FraudAttemptProc(ByVal bSrcNode As Byte, ByVal bCode As Byte) As Boolean

        ' The raw code is passed on without translation.
        RaiseEvent Fraud(bCode)
        Return True

    End Function


    Function FlightDeckStatusProc(ByVal bSrcNode As Byte, ByVal bStatus As Byte) As Boolean

        Dim szReason As String
        ' Only 0, 1 and 2 have names; every other status becomes "Unknown".
        Select Case bStatus
            Case 0
                szReason = "Closed"
            Case 1
                szReason = "Open"
            Case 2
                szReason = "Coin Jam"
            Case Else
                szReason = "Unknown"
        End Select

        RaiseEvent FlightDeck(szReason)
        Return True

    End Function


    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            Dim nError As UInteger
            Dim wStatus As UInt16

            ' nError keeps the result of the last call tried, so a fallback that succeeds clears
            ' the error. For example, if mode 15 fails but the inhibit update returns 0, no event
            ' fires and _Enabled becomes True.
            If value = True Then
                'Put the VM2 into event mode
                System.Threading.Thread.Sleep(500)
                nError = HII_OperatingMode(bDestNode, 15)
                If nError <> 0 Then
                    wStatus = 3
                    nError = HII_UpdateInhibitStatus(bDestNode, 0, wStatus)
                    If nError <> 0 Then
                        nError = HII_ReInitialise(bDestNode, 0)
                    End If
                End If
            Else
                'Disable the coin acceptor by switching to polling mode
                nError = HII_OperatingMode(bDestNode, 143)
                If nError <> 0 Then
                    nError = HII_ReInitialise(bDestNode, 0)
                End If
            End If
            ' ConnectionLost is raised before the throw. The throw skips the assignment below, so
            ' _Enabled keeps its old value.
            If nError <> 0 Then
                RaiseEvent ConnectionLost()
                DisplayHiiError(nError, "Unable to enable/disable HII")
            End If

            _Enabled = value
        End Set
    End Property

End Class
