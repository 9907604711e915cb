Imports Npgsql

''' <summary>
''' One PostgreSQL database: the sites database, or a site's own. The timers, the web calls and the
''' deposits run on threads of their own, so each call takes the one connection in turn. A failed
''' query throws.
''' </summary>
Public Class Database
    Private _Connection As NpgsqlConnection
    Private _Lock As New Object

    Public Sub New(ByVal ConnectString As String)
        _Connection = New NpgsqlConnection(ConnectString)
    End Sub

    Public Sub CloseConnection()
        SyncLock _Lock
            _Connection.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A command with the values as parameters @p0, @p1 and on. A connection that is closed or
    ''' broken is opened again first.
    ''' </summary>
    Private Function Command(ByVal Sql As String, ByVal ParamArray Values() As Object) As NpgsqlCommand
        If _Connection.State <> ConnectionState.Open Then
            _Connection.Close()
            _Connection.Open()
        End If
        Dim cmd As New NpgsqlCommand(Sql, _Connection)
        For i As Integer = 0 To Values.Length - 1
            cmd.Parameters.AddWithValue("p" & i, Values(i))
        Next
        Return cmd
    End Function

    Public Function DBLoadSites() As List(Of Site)
        Dim Sites As New List(Of Site)
        SyncLock _Lock
            Using Reader As NpgsqlDataReader = Command("SELECT site_id, name, db_name FROM sites ORDER BY site_id").ExecuteReader()
                While Reader.Read()
                    Sites.Add(New Site(Reader.GetInt32(0), Reader.GetString(1), Reader.GetString(2)))
                End While
            End Using
        End SyncLock
        Return Sites
    End Function

    Public Function DBLoadStations() As List(Of Station)
        Dim Stations As New List(Of Station)
        SyncLock _Lock
            Using Reader As NpgsqlDataReader = Command("SELECT station_id, name FROM stations ORDER BY station_id").ExecuteReader()
                While Reader.Read()
                    Stations.Add(New Station(Reader.GetInt32(0), Reader.GetString(1)))
                End While
            End Using
        End SyncLock
        Return Stations
    End Function

    ''' <summary>
    ''' Whether the person a deposit is booked to is in the database. An id that is not a number is
    ''' no one's.
    ''' </summary>
    Public Function DBValidEntityID(ByVal EntityID As String) As Boolean
        Dim ID As Integer
        If Not Integer.TryParse(EntityID, ID) Then Return False
        SyncLock _Lock
            Return CLng(Command("SELECT count(*) FROM entities WHERE entity_id = @p0", ID).ExecuteScalar()) > 0
        End SyncLock
    End Function

    Public Sub DBSavePendingCashLoad(ByVal Load As PendingCashLoad)
        SyncLock _Lock
            Command("INSERT INTO pending_cash_loads (entity_id, station_id, qty1, qty2, qty5, qty10, qty20, qty50, qty100, " &
                    "qty1_cent, qty5_cent, qty10_cent, qty25_cent, qty50_cent, qty100_cent, cash_drawer_id, add_date, processed, item_guid) " &
                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, false, @p17)",
                    Load.EntityID, Load.StationID, Load.Qty1, Load.Qty2, Load.Qty5, Load.Qty10, Load.Qty20, Load.Qty50, Load.Qty100,
                    Load.Qty1Cent, Load.Qty5Cent, Load.Qty10Cent, Load.Qty25Cent, Load.Qty50Cent, Load.Qty100Cent,
                    Load.CashDrawerID, Load.AddDate, Load.ItemGuid).ExecuteNonQuery()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Whether a pending cash load with the item's guid is saved.
    ''' </summary>
    Public Function DBPendingCashLoadSaved(ByVal ItemGuid As Guid) As Boolean
        SyncLock _Lock
            Return CLng(Command("SELECT count(*) FROM pending_cash_loads WHERE item_guid = @p0", ItemGuid).ExecuteScalar()) > 0
        End SyncLock
    End Function

    ''' <summary>
    ''' The value of a registry setting, or Nothing when it is not set.
    ''' </summary>
    Public Function DBReadRegistry(ByVal SiteID As Integer, ByVal AppID As Integer, ByVal StationID As Integer, ByVal UserID As Integer, ByVal Name As String) As String
        SyncLock _Lock
            Return CType(Command("SELECT value FROM registry WHERE site_id = @p0 AND app_id = @p1 AND station_id = @p2 AND user_id = @p3 AND name = @p4",
                                 SiteID, AppID, StationID, UserID, Name).ExecuteScalar(), String)
        End SyncLock
    End Function

    Public Sub DBWriteRegistry(ByVal SiteID As Integer, ByVal AppID As Integer, ByVal StationID As Integer, ByVal UserID As Integer, ByVal Name As String, ByVal Value As String)
        SyncLock _Lock
            Command("INSERT INTO registry (site_id, app_id, station_id, user_id, name, value) VALUES (@p0, @p1, @p2, @p3, @p4, @p5) " &
                    "ON CONFLICT (site_id, app_id, station_id, user_id, name) DO UPDATE SET value = EXCLUDED.value",
                    SiteID, AppID, StationID, UserID, Name, Value).ExecuteNonQuery()
        End SyncLock
    End Sub

End Class
