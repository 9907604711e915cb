''' <summary>
''' The site's kiosk settings, read from GlobalSettings.Registry each time they are asked for.
''' DefaultSiteID is read from GlobalSettings.SiteRegistry, the only registry there before a site
''' is chosen.
''' </summary>
Public Class SiteOptions

    Public ReadOnly Property DefaultSiteID() As Integer
        Get
            ' A missing DefaultSiteID makes the registry throw an exception naming the setting. A
            ' value that is not a number makes CInt throw InvalidCastException.
            Return CInt(GlobalSettings.SiteRegistry("DefaultSiteID"))
        End Get
    End Property

    Public ReadOnly Property EnableBookingKiosk() As Boolean
        Get
            ' Each read goes through the Registry indexer. While its CacheEnabled is on, a value
            ' comes from memory after its first read, so a later change made straight in the
            ' database is not seen until the cache is cleared. CBool accepts True/False text and
            ' numbers, and any nonzero number counts as True.
            Return CBool(GlobalSettings.Registry("EnableBookingKiosk"))
        End Get
    End Property

    Public ReadOnly Property KioskBillAcceptorEnable() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("KioskBillAcceptorEnable"))
        End Get
    End Property

    Public ReadOnly Property KioskCoinEnable() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("KioskCoinEnable"))
        End Get
    End Property

    Public ReadOnly Property ATMBillAcceptorEnable() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("ATMBillAcceptorEnable"))
        End Get
    End Property

    Public ReadOnly Property CoinEnable() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("CoinEnable"))
        End Get
    End Property

    Public ReadOnly Property KioskCoinType() As Integer
        Get
            Return CInt(GlobalSettings.Registry("KioskCoinType"))
        End Get
    End Property

    Public ReadOnly Property KioskCoinPort() As Integer
        Get
            Return CInt(GlobalSettings.Registry("KioskCoinPort"))
        End Get
    End Property

    Public ReadOnly Property KioskPort() As Integer
        Get
            Return CInt(GlobalSettings.Registry("KioskPort"))
        End Get
    End Property

    Public ReadOnly Property KioskCashDrawer() As Integer
        Get
            Return CInt(GlobalSettings.Registry("KioskCashDrawer"))
        End Get
    End Property

    ''' <summary>
    ''' Each Accept property reads its own named setting. An absent setting throws rather than
    ''' counting as False.
    ''' </summary>
    Public ReadOnly Property Accept1() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept1"))
        End Get
    End Property

    Public ReadOnly Property Accept2() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept2"))
        End Get
    End Property

    Public ReadOnly Property Accept5() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept5"))
        End Get
    End Property

    Public ReadOnly Property Accept10() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept10"))
        End Get
    End Property

    Public ReadOnly Property Accept20() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept20"))
        End Get
    End Property

    Public ReadOnly Property Accept50() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept50"))
        End Get
    End Property

    Public ReadOnly Property Accept100() As Boolean
        Get
            Return CBool(GlobalSettings.Registry("Accept100"))
        End Get
    End Property

    Public WriteOnly Property KioskRunning() As Boolean
        Set(ByVal value As Boolean)
            ' Boolean.ToString writes "True" or "False", which CBool reads back. The write goes to
            ' the database as an insert-or-update and, while caching is on, also replaces the
            ' cached value.
            GlobalSettings.Registry("KioskRunning") = value.ToString
        End Set
    End Property

End Class
