Imports System.ComponentModel
Imports libSiteControlData
Imports System.Data.SqlClient

''' <summary>
''' Holds the values of one pending cash load. Each property reads or writes only its own backing
''' field; the class does no validation and no database work.
''' </summary>
Public Class PendingCashLoad

    ''' <summary>
    ''' Read-only with no setter, so the value changes only through the private field; within this
    ''' class nothing assigns it, so it keeps the Integer default of 0.
    ''' </summary>
    Private _PendingCashLoadID As Integer
    Public ReadOnly Property PendingCashLoadID() As Integer
        Get
            Return _PendingCashLoadID
        End Get
    End Property

    ''' <summary>
    ''' EntityID and StationID are unchecked Integers; nothing here ties them to any other record.
    ''' </summary>
    Private _EntityID As Integer
    Public Property EntityID() As Integer
        Get
            Return _EntityID
        End Get
        Set(ByVal Value As Integer)
            _EntityID = Value
        End Set
    End Property

    Private _StationID As Integer
    Public Property StationID() As Integer
        Get
            Return _StationID
        End Get
        Set(ByVal Value As Integer)
            _StationID = Value
        End Set
    End Property

    ''' <summary>
    ''' Qty1 through Qty100 cover the values 1, 2, 5, 10, 20, 50 and 100, the same set the bill
    ''' acceptor's accept mask covers. Each is a plain Integer, so zero or negative values are
    ''' stored as given.
    ''' </summary>
    Private _Qty1 As Integer
    Public Property Qty1() As Integer
        Get
            Return _Qty1
        End Get
        Set(ByVal Value As Integer)
            _Qty1 = Value
        End Set
    End Property

    Private _Qty2 As Integer
    Public Property Qty2() As Integer
        Get
            Return _Qty2
        End Get
        Set(ByVal Value As Integer)
            _Qty2 = Value
        End Set
    End Property

    Private _Qty5 As Integer
    Public Property Qty5() As Integer
        Get
            Return _Qty5
        End Get
        Set(ByVal Value As Integer)
            _Qty5 = Value
        End Set
    End Property

    Private _Qty10 As Integer
    Public Property Qty10() As Integer
        Get
            Return _Qty10
        End Get
        Set(ByVal Value As Integer)
            _Qty10 = Value
        End Set
    End Property

    Private _Qty20 As Integer
    Public Property Qty20() As Integer
        Get
            Return _Qty20
        End Get
        Set(ByVal Value As Integer)
            _Qty20 = Value
        End Set
    End Property

    Private _Qty50 As Integer
    Public Property Qty50() As Integer
        Get
            Return _Qty50
        End Get
        Set(ByVal Value As Integer)
            _Qty50 = Value
        End Set
    End Property

    Private _Qty100 As Integer
    Public Property Qty100() As Integer
        Get
            Return _Qty100
        End Get
        Set(ByVal Value As Integer)
            _Qty100 = Value
        End Set
    End Property

    ''' <summary>
    ''' Qty1Cent through Qty100Cent repeat the same pattern for the cent values 1, 5, 10, 25, 50 and
    ''' 100. They are separate fields from the bill quantities.
    ''' </summary>
    Private _Qty1Cent As Integer
    Public Property Qty1Cent() As Integer
        Get
            Return _Qty1Cent
        End Get
        Set(ByVal Value As Integer)
            _Qty1Cent = Value
        End Set
    End Property

    Private _Qty5Cent As Integer
    Public Property Qty5Cent() As Integer
        Get
            Return _Qty5Cent
        End Get
        Set(ByVal Value As Integer)
            _Qty5Cent = Value
        End Set
    End Property

    Private _Qty10Cent As Integer
    Public Property Qty10Cent() As Integer
        Get
            Return _Qty10Cent
        End Get
        Set(ByVal Value As Integer)
            _Qty10Cent = Value
        End Set
    End Property

    Private _Qty25Cent As Integer
    Public Property Qty25Cent() As Integer
        Get
            Return _Qty25Cent
        End Get
        Set(ByVal Value As Integer)
            _Qty25Cent = Value
        End Set
    End Property

    Private _Qty50Cent As Integer
    Public Property Qty50Cent() As Integer
        Get
            Return _Qty50Cent
        End Get
        Set(ByVal Value As Integer)
            _Qty50Cent = Value
        End Set
    End Property

    Private _Qty100Cent As Integer
    Public Property Qty100Cent() As Integer
        Get
            Return _Qty100Cent
        End Get
        Set(ByVal Value As Integer)
            _Qty100Cent = Value
        End Set
    End Property

    ''' <summary>
    ''' An unchecked Integer like the other IDs, stored exactly as set.
    ''' </summary>
    Private _CashDrawerID As Integer
    Public Property CashDrawerID() As Integer
        Get
            Return _CashDrawerID
        End Get
        Set(ByVal Value As Integer)
            _CashDrawerID = Value
        End Set
    End Property

    ''' <summary>
    ''' DateTime is a value type, so an instance whose AddDate is never set reports
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Private _AddDate As DateTime
    Public Property AddDate() As DateTime
        Get
            Return _AddDate
        End Get
        Set(ByVal Value As DateTime)
            _AddDate = Value
        End Set
    End Property

    ''' <summary>
    ''' SqlBoolean rather than Boolean, so the value can also be SQL NULL besides True and False;
    ''' with no setter it changes only through the backing field.
    ''' </summary>
    Private _Processed As SqlTypes.SqlBoolean
    Public ReadOnly Property Processed() As SqlTypes.SqlBoolean
        Get
            Return _Processed
        End Get
    End Property

    ''' <summary>
    ''' A Guid value type with a public setter, unlike the read-only PendingCashLoadID.
    ''' </summary>
    Private _ItemGuid As Guid
    Public Property ItemGuid() As Guid
        Get
            Return _ItemGuid
        End Get
        Set(ByVal value As Guid)
            _ItemGuid = value
        End Set
    End Property

End Class
