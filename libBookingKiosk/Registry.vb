''' <summary>
''' Named settings kept in a database under a site, an application, a station and a user. While
''' CacheEnabled, a value once read is kept in memory; otherwise each read asks the database.
''' </summary>
Public Class Registry
    Private _Database As Database
    Private _SiteID As Integer
    Private _AppID As Integer
    Private _StationID As Integer
    Private _UserID As Integer
    Private _Cache As New Dictionary(Of String, String)
    Private _CacheEnabled As Boolean = True

    Public Sub New(ByVal Database As Database, ByVal SiteID As Integer, ByVal AppID As Integer, ByVal StationID As Integer, ByVal UserID As Integer)
        _Database = Database
        _SiteID = SiteID
        _AppID = AppID
        _StationID = StationID
        _UserID = UserID
    End Sub

    Public Property CacheEnabled() As Boolean
        Get
            Return _CacheEnabled
        End Get
        Set(ByVal value As Boolean)
            _CacheEnabled = value
            SyncLock _Cache
                _Cache.Clear()
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Reading a setting that is not there throws, naming it.
    ''' </summary>
    Default Public Property Item(ByVal Name As String) As String
        Get
            SyncLock _Cache
                If _CacheEnabled AndAlso _Cache.ContainsKey(Name) Then Return _Cache(Name)
            End SyncLock
            Dim Value As String = _Database.DBReadRegistry(_SiteID, _AppID, _StationID, _UserID, Name)
            If Value Is Nothing Then Throw New Exception("The registry has no setting " & Name & ".")
            SyncLock _Cache
                If _CacheEnabled Then _Cache(Name) = Value
            End SyncLock
            Return Value
        End Get
        Set(ByVal value As String)
            _Database.DBWriteRegistry(_SiteID, _AppID, _StationID, _UserID, Name, value)
            SyncLock _Cache
                If _CacheEnabled Then _Cache(Name) = value
            End SyncLock
        End Set
    End Property

End Class
