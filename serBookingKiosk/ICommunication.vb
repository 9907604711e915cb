' Declares the WCF contract that clients use to enable, disable, query and shut down the kiosk;
' XmlSerializerFormat makes parameters and results serialize with XmlSerializer rather than the
' default DataContractSerializer.
Imports System.ServiceModel
Imports libBookingKiosk

<ServiceContract(Namespace:="http://BookingKiosk")> _
<XmlSerializerFormat()> _
    Public Interface ICommunication
        <OperationContract()> _
        Sub EnableKiosk(ByVal EntityID As String, ByVal EntityName As String, ByVal MaxDeposit As Integer)
        <OperationContract()> _
        Sub DisableKiosk()
        <OperationContract()> _
        Function KioskRunning() As Boolean
        <OperationContract()> _
        Function FoundBillAcceptor() As Boolean
        <OperationContract()> _
        Function FoundCoinAcceptor() As Boolean
        <OperationContract()> _
        Function IsNewCredit() As Boolean
        <OperationContract()> _
        Function KioskServiceName() As String
        ''' <summary>
        ''' Without IsOneWay, this Sub is still request-reply, and the client waits for a response.
        ''' </summary>
        <OperationContract()> _
        Sub KillService()
    End Interface
