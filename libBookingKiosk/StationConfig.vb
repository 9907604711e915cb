Imports System.Configuration

''' <summary>
''' This station's database settings, from the program's configuration file: a connection string
''' per database name ("TFSites" names the database of sites and stations, a site's DBName its own
''' database), and the appSetting DefaultDatabaseName, the name of the site to log into.
''' </summary>
Public Class StationConfig
    Private _ConnectStrings As New Dictionary(Of String, String)
    Private _DefaultDatabaseName As String = ""

    Public Sub DBFind()
        _ConnectStrings.Clear()
        For Each Setting As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
            _ConnectStrings(Setting.Name) = Setting.ConnectionString
        Next
        If Not _ConnectStrings.ContainsKey("TFSites") Then
            Throw New Exception("No database settings for this station in " & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & ".")
        End If
        _DefaultDatabaseName = If(ConfigurationManager.AppSettings("DefaultDatabaseName"), "")
    End Sub

    Public ReadOnly Property DefaultDatabaseName() As String
        Get
            Return _DefaultDatabaseName
        End Get
    End Property

    Public Function DBConnectString(ByVal Name As String) As String
        If Not _ConnectStrings.ContainsKey(Name) Then
            Throw New Exception("No connection string named " & Name & " in the configuration file.")
        End If
        Return _ConnectStrings(Name)
    End Function

    Default Public ReadOnly Property Item(ByVal Name As String) As String
        Get
            Return DBConnectString(Name)
        End Get
    End Property

End Class
