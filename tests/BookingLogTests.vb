Imports libBookingKiosk

Public Class BookingLogTests

    ''' <summary>
    ''' The daily log as the service makes it, in a folder of its own.
    ''' </summary>
    <Fact>
    Public Sub DailyLogKeepsTodayAndClearsOldFiles()
        ' Each run gets a fresh folder under the temp path, named by a hyphen-free Guid, so
        ' leftover files from other runs cannot change which files exist.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "kiosk-log-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        ' Today's log is expected at Kiosk plus the yyyy-MM-dd date plus .log; yesterday's file
        ' below follows the same pattern.
        Dim today As String = Path.Combine(folder, "Kiosk" & Date.Now.ToString("yyyy-MM-dd") & ".log")
        Dim yesterday As String = Path.Combine(folder, "Kiosk" & Date.Now.AddDays(-1).ToString("yyyy-MM-dd") & ".log")
        File.WriteAllText(yesterday, "yesterday" & vbLf)
        ' The last write times are set explicitly because the files were only just written. The
        ' assertions rely on yesterday's file being one day old and the three old files being 22
        ' days old.
        File.SetLastWriteTime(yesterday, Date.Now.AddDays(-1))
        Dim old As New List(Of String)
        ' The three old files share one age and differ only in extension. DeleteOldLogFiles must
        ' remove the .log and the .zip and leave the .bak.
        For Each name As String In {"Kiosk2026-01-01.log", "Kiosk2026-01-02.zip", "Kiosk2026-01-03.bak"}
            old.Add(Path.Combine(folder, name))
            File.WriteAllText(old.Last, "old")
            File.SetLastWriteTime(old.Last, Date.Now.AddDays(-22))
        Next

        Dim log As New BookingLog(folder)
        log.AddEntry(BookingLog.LogSource.BillAcceptor, "STACKED MARS_20_DOLLARS")
        ' The archive of earlier days stops at the zip library's licence, and the log still opens.
        Assert.True(File.Exists(yesterday))
        ' ReadShared is used rather than File.ReadAllText so that reading still works while the
        ' log may hold today's file open for writing.
        Dim line As String = ReadShared(today)
        ' The whole file must match one line: a time with milliseconds, " | ", the source's enum
        ' name, a colon and the text. So a fresh log holds only this entry.
        Assert.Matches("^\d\d:\d\d:\d\d\.\d\d\d \| BillAcceptor: STACKED MARS_20_DOLLARS\r?\n$", line)

        log.DeleteOldLogFiles(folder)
        Assert.False(File.Exists(old(0)))
        Assert.False(File.Exists(old(1)))
        Assert.True(File.Exists(old(2)))
        Assert.True(File.Exists(yesterday))

        ' BackupLog is expected to copy today's log to the same name with a .bak extension,
        ' unchanged.
        log.BackupLog()
        Assert.Equal(line, File.ReadAllText(Path.ChangeExtension(today, ".bak")))
    End Sub

    ''' <summary>
    ''' Entries logged from several threads at once each stand whole on a line of their own.
    ''' </summary>
    <Fact>
    Public Sub EntriesLoggedAtOnceStayWhole()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "kiosk-log-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim log As New BookingLog(folder)
        ' Eight parallel workers each write 500 entries, 4000 in all, to one shared BookingLog.
        Threading.Tasks.Parallel.For(0, 8, Sub(t)
                                               For i As Integer = 1 To 500
                                                   log.AddEntry(BookingLog.LogSource.Acceptors, "thread " & t & " entry " & i)
                                               Next
                                           End Sub)
        Dim lines() As String = ReadShared(Path.Combine(folder, "Kiosk" & Date.Now.ToString("yyyy-MM-dd") & ".log")).Split(ControlChars.Lf)
        ' Every entry ends with a line feed, so splitting on it gives 4000 lines plus one empty
        ' string after the last.
        Assert.Equal(4001, lines.Length)
        ' Each line must match the whole pattern. Two entries interleaved on one line, or one
        ' split over two, would fail it.
        Assert.All(lines.Take(4000), Sub(l) Assert.Matches("^\d\d:\d\d:\d\d\.\d\d\d \| Acceptors: thread \d entry \d+\r?$", l))
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' FileShare.ReadWrite lets the file be read while another handle still has it open for
    ''' writing.
    ''' </summary>
    Private Shared Function ReadShared(ByVal file As String) As String
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd
        End Using
    End Function

End Class
