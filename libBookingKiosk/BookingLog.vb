' Writes the kiosk's text log, one file per calendar day named "Kiosk", then the yyyy-MM-dd date,
' then ".log", in the folder given to the constructor. At construction, and on the first AddEntry
' after the date changes, log files created on earlier days are moved into per-file zip archives
' before today's file is opened for appending. A rollover also prunes Kiosk .log and .zip files
' created over 21 days earlier. Problems with the log itself go to the Windows event log under the
' source "BookingKiosk".
Option Strict On
Imports System.IO
Imports Xceed.Zip
Imports Xceed.FileSystem

Public Class BookingLog
    Private _LogFile As FileStream
    Private _CurrentDay As Date
    Private _path As String
    ''' <summary>
    ''' Per instance. It guards both the rollover and the write, so _LogFile is never swapped while
    ''' a line is being written.
    ''' </summary>
    Private _Lock As New Object

    Public Sub New(ByVal path As String)

        Try
            ' Set before any zip work. A failure is only reported and construction continues.
            Licenser.LicenseKey = "<XCEED_ZIP_LICENSE_KEY>"
        Catch ex As Exception
            WindowsEventLog("Error initializing zip: " & ex.ToString)
        End Try

        Try
            _CurrentDay = Date.Now
            _path = path
            ' Runs before today's file is opened. Today's file is left unzipped because its
            ' creation date is today.
            ZipExistingLogFiles()
            'open log file
            _LogFile = New FileStream(IO.Path.Combine(path, "Kiosk" & DateTime.Now.ToString("yyyy-MM-dd") + ".log"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)

        Catch ex As Exception
            WindowsEventLog("Error creating/opening log file: " & ex.ToString)
        End Try
    End Sub

    Private Sub WindowsEventLog(ByVal message As String)
        Try
            ' Failures here are swallowed, so event log problems never reach callers.
            EventLog.WriteEntry("BookingKiosk", message)
        Catch
        End Try
    End Sub

    Public Sub BackupLog()
        Try
            Dim LogDir As New DirectoryInfo(_path)
            ' CopyTo does not overwrite, so once a .bak for today exists, later backups that day
            ' fail and are reported to the event log.
            LogDir.GetFiles("Kiosk" & DateTime.Now.ToString("yyyy-MM-dd") + ".log")(0).CopyTo(IO.Path.Combine(_path, "Kiosk" & DateTime.Now.ToString("yyyy-MM-dd") + ".bak"))
        Catch ex As Exception
            WindowsEventLog("Error backing up log file: " & ex.ToString)
        End Try

    End Sub

    Public Sub AddEntry(ByVal source As LogSource, ByVal message As String)

        Try
            'rolled to another day?
            SyncLock _Lock
                ' Compares the year, month and day of now with _CurrentDay. The first entry after
                ' midnight takes this branch.
                If Not (Date.Now.Month = _CurrentDay.Month And Date.Now.Day = _CurrentDay.Day And Date.Now.Year = _CurrentDay.Year) Then
                    ' Closed first so that the zip step can move yesterday's file into its
                    ' archive.
                    _LogFile.Close()
                    ZipExistingLogFiles()
                    _CurrentDay = Date.Now
                    _LogFile = New FileStream(IO.Path.Combine(_path, "Kiosk" & DateTime.Now.ToString("yyyy-MM-dd") + ".log"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    ' Pruning runs only on a rollover, not at construction.
                    DeleteOldLogFiles(_path)
                End If

            End SyncLock

        Catch ex As Exception
            WindowsEventLog("Error creating/opening log file: " & ex.ToString)
        End Try

        Try
            ' One entry is written at a time, on the stream of the day.
            SyncLock _Lock
                ' A fresh writer wraps the shared stream each time and is never closed, because
                ' closing it would close _LogFile. Flushing both empties the writer's buffer.
                Dim LF As New StreamWriter(_LogFile)
                ' "HH" is the 24-hour hour.
                Dim Text As String = Date.Now.ToString("HH:mm:ss.fff") & " | " & source.ToString & ": " & message
                Debug.WriteLine(Text)
                LF.WriteLine(Text)
                LF.Flush()
                _LogFile.Flush()
            End SyncLock
        Catch ex As Exception
            WindowsEventLog("Error writing to log file: " & ex.Message)
        End Try
    End Sub

    Public Sub DeleteOldLogFiles(ByVal LogLocation As String)

        Try
            Dim LogDir As New DirectoryInfo(LogLocation)
            Dim LogFiles As FileInfo() = LogDir.GetFiles
            For Each FileToDelete As FileInfo In LogFiles
                ' Guards Substring(0, 5) against names shorter than five characters, which would
                ' throw.
                If FileToDelete.Name.Length >= 5 Then
                    ' Age is measured from CreationTime. Files of other extensions, such as .bak,
                    ' are kept.
                    If FileToDelete.Name.Substring(0, 5) = "Kiosk" AndAlso ((FileToDelete.CreationTime.AddDays(21) < Date.Now) And (FileToDelete.Extension = ".log" Or FileToDelete.Extension = ".zip")) Then
                        Try
                            FileToDelete.Delete()
                        Catch ex As Exception
                            WindowsEventLog("Could not delete file " & FileToDelete.Name & ": " & ex.Message)
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            WindowsEventLog("Error clearing old log files: " & ex.Message)
        End Try

    End Sub

    Private Sub ZipExistingLogFiles()
        '  Find  all .log files not of the current date and zip them
        Try
            Dim LogDir As New DirectoryInfo(_path)
            Dim LogFiles As FileInfo() = LogDir.GetFiles("Kiosk*.log")
            For Each Log As FileInfo In LogFiles
                ' For example, a log created on an earlier day becomes "Kiosk" plus that date plus
                ' ".zip", because the extension is stripped from the name.
                If Log.CreationTime.Date <> Date.Today.Date Then
                    Dim ZipFile As New ZipArchive(New DiskFile(IO.Path.Combine(_path, Log.Name.Replace(Log.Extension, "") & ".zip")))
                    If Not ZipFile.Exists Then
                        ZipFile.Create()
                    End If
                    Dim LogF As New DiskFile(Log.FullName)

                    ZipFile.BeginUpdate()
                    ' The log is moved into the archive, overwriting an entry of the same name,
                    ' and leaves the folder. BeginUpdate and EndUpdate enclose the change.
                    LogF.MoveTo(ZipFile, True)
                    ZipFile.EndUpdate()
                End If
            Next

        Catch ex As Exception
            WindowsEventLog("Error archiving old log files: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The value's name is written into each log line to show its source.
    ''' </summary>
    Public Enum LogSource
        CoinAcceptor
        BillAcceptor
        Acceptors
        BookingService
        Database
    End Enum
End Class
