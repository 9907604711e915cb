''' <summary>
''' Holds process-wide shared state for the kiosk: station configuration, the chosen site and
''' station records, and two database connections, each with a registry. InitializeDatabase must run
''' before the other fields are used. It loads the station config, opens the site database, picks
''' the site by configured name or else by default site ID, matches a station row to this machine's
''' name, then opens the chosen site's own database. UnInitializeDatabase closes both connections
''' afterwards.
''' </summary>
Public Class GlobalSettings
    Public Shared StationConfig As New StationConfig
    Public Shared SiteOptions As New SiteOptions
    Public Shared Database As Database
    Public Shared SiteDatabase As Database                  'database setup to pull the necessary sites
    Public Shared Site As Site
    Public Shared Station As Station
    Public Shared Registry As Registry
    Public Shared SiteRegistry As Registry
    Public Shared Log As BookingLog
    Public Shared Journal As BookingJournal

    Public Shared Sub UnInitializeDatabase()

        ' Any exception during teardown is swallowed, so a failed close never reaches the caller.
        Try
            If Not SiteDatabase Is Nothing Then
                SiteDatabase.CloseConnection()
                SiteDatabase = Nothing
            End If

            If Not SiteRegistry Is Nothing Then
                SiteRegistry = Nothing
            End If

            ' Database is closed but, unlike SiteDatabase, its reference and Registry are kept.
            If Not Database Is Nothing Then Database.CloseConnection()

        Catch

        End Try

    End Sub

    Public Shared Sub InitializeDatabase()
        Dim SiteList As List(Of Site)
        Dim StationList As List(Of Station)

        ' Must run first: the Item lookups below read the configuration it loads.
        StationConfig.DBFind()

        'setup site database and registry
        SiteDatabase = New Database(StationConfig.Item("TFSites"))
        ' Built with fixed arguments, whereas the per-site Registry below takes the chosen site's
        ' and station's IDs.
        SiteRegistry = New Registry(SiteDatabase, 0, 1, 0, 0)
        SiteList = SiteDatabase.DBLoadSites()

        'get the default site to log into
        For Each s As Site In SiteList
            ' Trimmed but case-sensitive comparison; the first matching site wins.
            If s.Name.Trim = StationConfig.DefaultDatabaseName.Trim Then
                Site = s
                Exit For
            End If
        Next

        'if no site log in as the default
        If Site Is Nothing Then
            For Each s As Site In SiteList
                ' With no Exit For, the last site carrying the default ID wins if several do.
                If s.SiteID = SiteOptions.DefaultSiteID Then Site = s
            Next
        End If

        If Site Is Nothing Then Throw New Exception("Could not find default site to log into.")

        StationList = SiteDatabase.DBLoadStations()

        For Each s As Station In StationList
            ' Case-insensitive and trimmed, so a row named "kiosk01 " matches machine name
            ' "KIOSK01".
            If s.Name.Trim.ToUpper = Environment.MachineName.Trim.ToUpper Then
                Station = s
                Exit For
            End If
        Next

        If Station Is Nothing Then Throw _
        New Exception("Could not find station entry in stations table.  " &
                      "Make sure this computer has logged into Lockdown to " &
                      "create the entry.")

        ' The connection string is looked up in StationConfig by the site's DBName, so the config
        ' needs an entry for each site database.
        Database = New Database(StationConfig(Site.DBName))
        Registry = New Registry(Database, Site.SiteID, 1, Station.StationID, 0)

        'set the registry caching to false
        Registry.CacheEnabled = False
        SiteRegistry.CacheEnabled = False

    End Sub

End Class
