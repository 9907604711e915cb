''' <summary>
''' A row of the sites table: a site and the name of its own database.
''' </summary>
Public Class Site

    Public Sub New(ByVal SiteID As Integer, ByVal Name As String, ByVal DBName As String)
        _SiteID = SiteID
        _Name = Name
        _DBName = DBName
    End Sub

    Private _SiteID As Integer
    Public ReadOnly Property SiteID() As Integer
        Get
            Return _SiteID
        End Get
    End Property

    Private _Name As String
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Private _DBName As String
    Public ReadOnly Property DBName() As String
        Get
            Return _DBName
        End Get
    End Property

End Class
