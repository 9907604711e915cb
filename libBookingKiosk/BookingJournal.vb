' Keeps each pending booking as its own small text file, named after the booking's GUID, in a
' KioskJournal folder so that it survives until it is processed. AddEntry writes one
' "amount;guid;entityId" line using the entity id set earlier through EntityId. GetFiles lists the
' pending .jrn files, ReadEntry parses one and checks its entity id against the database, and
' DeleteEntry removes one by GUID. The public operations share one lock and pass file text to and
' from ReadFile and WriteFile through the _Buffer field. Most failures are logged through
' GlobalSettings.Log rather than raised to the caller.
Imports System.IO
Imports System.Text

Public Class BookingJournal
    Private _Path As String
    Private _Items As Integer
    Private _JournalFileOut As FileStream
    Private _JournalFileIn As FileStream
    Private _Buffer As String
    Private _EntityId As String
    Private Const _CountLine As Integer = 0
    ''' <summary>
    ''' Shared, so every BookingJournal instance in the process waits on the same lock, not just
    ''' calls on one object.
    ''' </summary>
    Private Shared _Lock As New Object

    Public Structure Entry
        Public Amount As String
        Public Guid As String
        Public EntityID As String
    End Structure

    ''' <summary>
    ''' Indexes of the semicolon-separated parts (Amount = 0, Guid = 1, EntityID = 2), in the order
    ''' AddEntry writes them.
    ''' </summary>
    Private Enum Fields
        Amount
        Guid
        EntityID
    End Enum

    Public Sub New(ByVal Path As String)
        Try
            ' "C:\Kiosk\" and "C:\Kiosk" both give "C:\Kiosk\KioskJournal".
            _Path = IO.Path.Combine(Path, "KioskJournal")
            CheckPath()
        Catch ex As Exception
            GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error creating/opening Journal file: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the folder on demand, so every read, write or listing recreates it if it was
    ''' removed. Its FullName is used to build file paths.
    ''' </summary>
    Private Function CheckPath() As DirectoryInfo
        Dim Dir As New DirectoryInfo(_Path)
        If Not Dir.Exists Then
            Dir.Create()
        End If
        Return Dir
    End Function

    Public WriteOnly Property EntityId As String
        Set(ByVal value As String)
            _EntityId = value
        End Set
    End Property

    Private Sub ReadFile(ByVal File As String)
        ' FileMode.Open throws if the file is missing; ReadEntry's outer catch handles that.
        _JournalFileIn = New FileStream(IO.Path.Combine(CheckPath.FullName, File), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim SR As New StreamReader(_JournalFileIn)
        Try
            _Buffer = SR.ReadToEnd
        Finally
            SR.Close()
        End Try
    End Sub

    Private Sub WriteFile(ByVal File As String)
        ' FileMode.Create truncates an existing file, so a second AddEntry with the same guid
        ' replaces the earlier entry instead of appending to it.
        _JournalFileOut = New FileStream(IO.Path.Combine(CheckPath.FullName, File), FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
        Dim SW As New StreamWriter(_JournalFileOut)
        Try
            SW.Write(_Buffer)
        Finally
            SW.Flush()
            SW.Close()
        End Try

    End Sub
    Public Sub AddEntry(ByVal Amount As Integer, ByVal guid As String)
        'lock out other access to the file
        SyncLock _Lock
            Try
                Dim Line As New StringBuilder
                ' For example, Amount 250, guid "abc" and entity "E7" give "250;abc;E7". If
                ' EntityId was never set, the third field is empty.
                Line.Append(Amount & ";" & guid & ";" & _EntityId)
                _Buffer = Line.ToString
                WriteFile(guid & ".jrn")
            Catch ex As Exception
                GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error writing to Journal file: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Public Function GetFiles() As FileInfo()
        'lock out other access to the file
        SyncLock _Lock
            Dim Files() As FileInfo
            Try
                ' The pattern matches only .jrn files, so the .bad copies made by ReadEntry are
                ' not listed again.
                Files = CheckPath().GetFiles("*.jrn")
            Catch ex As Exception
                GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error Reading from Journal folder: " & ex.Message)
            End Try
            ' If the listing threw, Files was never assigned and Nothing is returned.
            Return Files
        End SyncLock
    End Function

    Public Function ReadEntry(ByVal File As IO.FileInfo) As Entry
        'lock out other access to the file
        SyncLock _Lock
            Dim RetEntry As New Entry
            Try
                ReadFile(File.Name)
                ' A line with fewer than three fields throws here, which sends the file to the
                ' outer catch and into quarantine.
                RetEntry.Amount = _Buffer.Split(";")(Fields.Amount)
                RetEntry.Guid = _Buffer.Split(";")(Fields.Guid)
                ' Used only as a format check: a malformed GUID throws and the file is
                ' quarantined.
                Dim TestGuid As New Guid(RetEntry.Guid)
                RetEntry.EntityID = _Buffer.Split(";")(Fields.EntityID)
                'make sure the entity id is valid in the DB
                Try
                    If Not GlobalSettings.Database.DBValidEntityID(RetEntry.EntityID) Then
                        RetEntry.EntityID = Nothing
                        ' The message text is the marker the inner catch checks to tell an invalid
                        ' id apart from other failures.
                        Throw New Exception("Bad EntityID")
                    End If
                Catch ex As Exception
                    If ex.Message = "Bad EntityID" Then
                        ' Rethrown to the outer catch, so a file with an unknown entity id is
                        ' quarantined.
                        Throw ex
                    Else
                        'Network prob dont remove retry later
                        GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error Networn not restored will retry!")
                        ' Any other failure in the check is treated as a connectivity problem. The
                        ' entry is returned with every field Nothing and the file is kept, so a
                        ' caller can detect a retry by the Nothing Guid.
                        RetEntry.Amount = Nothing
                        RetEntry.Guid = Nothing
                        RetEntry.EntityID = Nothing
                    End If
                End Try
            Catch ex As Exception
                GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error Reading from Journal file: " & ex.Message)
                'create a backup of the problem file (will probably have to handle manually, not always an error)
                File.CopyTo(File.FullName & ".bad", True)
                File.Delete()
                GlobalSettings.Log.BackupLog()
            End Try
            ' On the quarantine path, whatever fields were parsed before the failure stay set; for
            ' a bad entity id, that means Amount and Guid with EntityID Nothing.
            Return RetEntry
        End SyncLock
    End Function

    Public Sub DeleteEntry(ByVal ItemGuid As Guid)
        'lock out other access to the file
        SyncLock _Lock
            Try
                ' An exact-name pattern, so at most one file matches. A missing file is logged,
                ' not thrown.
                Dim Files As FileInfo() = CheckPath().GetFiles(ItemGuid.ToString & ".jrn")
                If Files.Length < 1 Then
                    GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error Journal file " & ItemGuid.ToString & ".jrn Does not exist!")
                Else
                    Files(0).Delete()
                End If

            Catch ex As Exception
                GlobalSettings.Log.AddEntry(BookingLog.LogSource.BookingService, "Error writing to Journal file: " & ex.Message)
            End Try
        End SyncLock
    End Sub

End Class
