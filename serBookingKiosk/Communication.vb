' Exposes a BookingKiosk over WCF, with each contract operation except KillService forwarding to
' the kiosk object handed in through Init. The service behavior keeps a single instance for all
' clients and lets only one call run at a time, so calls never overlap on the kiosk. Init must run
' before calls arrive, since the forwarding methods dereference _Kiosk.
Imports System.ServiceModel
Imports libBookingKiosk

<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Single, _
                 InstanceContextMode:=InstanceContextMode.Single)> _
    Public Class Communication
        Implements ICommunication

        Private _Kiosk As BookingKiosk
        Private GlobalSettings As libBookingKiosk.GlobalSettings

        ''' <summary>
        ''' Globals is assigned before the Try so the Catch block can log through it.
        ''' </summary>
        Public Sub Init(ByRef ParrentService As BookingKiosk, ByRef Globals As libBookingKiosk.GlobalSettings)
            GlobalSettings = Globals

            Try
                _Kiosk = ParrentService
            Catch ex As Exception
                GlobalSettings.Log.AddEntry("Exception in Booking Communication Init: " & ex.Message, 1)
            End Try
        End Sub

        Public Sub DisableKiosk() Implements ICommunication.DisableKiosk
            _Kiosk.DisableKiosk()
        End Sub

        Public Sub EnableKiosk(ByVal EntityID As String, ByVal EntityName As String, ByVal MaxDeposit As Integer) _
                Implements ICommunication.EnableKiosk
            _Kiosk.EnableKiosk(EntityID, EntityName, MaxDeposit)
        End Sub

        Public Function KioskRunning() As Boolean Implements ICommunication.KioskRunning
            Return _Kiosk.KioskRunning
        End Function

        Public Function FoundBillAcceptor() As Boolean Implements ICommunication.FoundBillAcceptor
            Return _Kiosk.FoundbillAcceptor
        End Function

        Public Function FoundCoinAcceptor() As Boolean Implements ICommunication.FoundCoinAcceptor
            Return _Kiosk.FoundCoinAcceptor
        End Function

        Public Function IsNewCredit() As Boolean Implements ICommunication.IsNewCredit
            Return _Kiosk.IsNewCredit
        End Function

        Public Function KioskServiceName() As String Implements ICommunication.KioskServiceName
            Return _Kiosk.KioskServiceName
        End Function

        Public Sub KillService() Implements ICommunication.KillService
            ' The service is matched by exact name; if none is installed, FirstOrDefault yields
            ' Nothing and only the process exit below happens.
            Dim service = ServiceProcess.ServiceController.GetServices().Where(Function(S) S.ServiceName = "LockdownBookingMonitor").FirstOrDefault()
            If (service IsNot Nothing) Then
                service.Stop()
            End If
            ' Ends the hosting process with exit code 1 whether or not the monitor was found, so
            ' the caller may get no reply.
            Environment.Exit(1)
        End Sub
    End Class
