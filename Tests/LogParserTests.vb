Imports System.IO
Imports Dnetc_Ctrl_Service
Imports Xunit

''' <summary>002's log parser and buffer reader on logs and buffers the tests write.</summary>
Public Class LogParserTests

    Private ReadOnly _dir As String = NewTempDir()

    ''' <summary>
    ''' Writes the log and parses it with CountMode LogOnly, so buffer files can't supply the
    ''' counts. The default exe name matches no process. A failed Parse reports the snapshot's
    ''' ErrorMessage as the assertion text.
    ''' </summary>
    Private Function Parser(log As String, Optional exeName As String = "nosuchclient") As DnetcLogParser
        File.WriteAllText(Path.Combine(_dir, "dnetc.log"), log)
        Dim p As New DnetcLogParser With {.ClientPath = _dir, .LogFileName = "dnetc.log", .ClientExeName = exeName, .Project = CrunchType.rc5_72, .CountMode = BufferCountMode.LogOnly}
        Assert.True(p.Parse(), p.Snapshot.ErrorMessage)
        Return p
    End Function

    <Fact>
    Public Sub LastAnchorWindowGivesCountsRatesAndClientLines()
        ' The processor line is reworded, yet the CPU name must still be found. The counts come
        ' only from the last block (7 and 3, not 9 and 1), and so do its rate and stamp.
        Dim log = Header("Dec 15 10:00:00").Replace("type: AMD Ryzen 7 5800X", "detection found an AMD Ryzen 7 5800X") &
            Block("Dec 15 10:30:00", todo:=9, done:=1) &
            Block("Dec 15 11:00:00", rate:="1,000,000 keys/s", todo:=7, todoUnits:="112.00", done:=3, doneUnits:="48.00")
        Dim snap = Parser(log).Snapshot

        Assert.Equal({7L, 3L}, {snap.WorkUnitsTodo, snap.WorkUnitsDone})
        Assert.Equal({112D, 48D}, {snap.StatsUnitsTodo, snap.StatsUnitsDone})
        Assert.Equal(4L, snap.WorkUnitsSummary)
        Assert.Contains("1,000,000", snap.LastRate)
        Assert.Equal("AMD Ryzen 7 5800X", snap.ProcessorInfo)
        Assert.Equal(3, snap.CoreId)
        Assert.Equal(2, snap.CrunchersRunning)
        Assert.Equal("Dec 15 11:00:00 UTC", snap.LastWorkUnitStamp)
    End Sub

    <Fact>
    Public Sub TransfersCountOnceAndStartOverOnANewDay()
        ' The fetch at 10:01 comes before the day's first unit and still counts, together with the
        ' 2 packets sent at 10:40.
        Dim fetched = "[Dec 15 10:01:00 UTC] RC5-72: Retrieved 8 packets (128.00 stats units) from server." & vbLf
        Dim p = Parser(fetched & Block("Dec 15 10:30:00") &
                       "[Dec 15 10:40:00 UTC] RC5-72: Sent 2 packets (32.00 stats units) to server." & vbLf)
        ' The fetch before the day's first unit counts.
        Assert.Equal({8L, 2L}, {p.Snapshot.WorkUnitsFetched, p.Snapshot.WorkUnitsFlushed})

        File.AppendAllText(Path.Combine(_dir, "dnetc.log"), "[Dec 15 10:50:00 UTC] RC5-72: Sent 1 packets (16.00 stats units) to server." & vbLf)
        ' Each re-parse follows a later write time (one minute ahead, then two), so the parser
        ' sees a changed file every time.
        File.SetLastWriteTimeUtc(Path.Combine(_dir, "dnetc.log"), DateTime.UtcNow.AddMinutes(1))
        Assert.True(p.Parse())
        ' The 10:50 Sent line adds one packet: flushed goes from 2 to 3 in 2 transfers, and
        ' fetched stays at 8.
        Assert.Equal({8L, 3L, 2L}, {p.Snapshot.WorkUnitsFetched, p.Snapshot.WorkUnitsFlushed, CLng(p.Snapshot.FlushedTimes)})

        File.AppendAllText(Path.Combine(_dir, "dnetc.log"), Block("Dec 16 00:10:00"))
        File.SetLastWriteTimeUtc(Path.Combine(_dir, "dnetc.log"), DateTime.UtcNow.AddMinutes(2))
        Assert.True(p.Parse())
        ' The Dec 16 block starts a new day, so the fetched and flushed counts drop back to 0.
        Assert.Equal({0L, 0L}, {p.Snapshot.WorkUnitsFetched, p.Snapshot.WorkUnitsFlushed})
    End Sub

    <Fact>
    Public Sub LastStateLineGivesTheRunState()
        ' Passing the test process's own name makes the client count as running, while the default
        ' name matches no process.
        Dim alive = Process.GetCurrentProcess().ProcessName
        Dim paused = Block("Dec 15 10:30:00") & "[Dec 15 10:31:00 UTC] Paused." & vbLf
        ' The last state line decides the state, so a Running line after Paused wins.
        Assert.Equal(ClientRunState.Paused, Parser(paused, alive).Snapshot.RunState)
        Assert.Equal(ClientRunState.Running, Parser(paused & "[Dec 15 10:32:00 UTC] Running." & vbLf, alive).Snapshot.RunState)
        Dim shutdown = Block("Dec 15 10:30:00") & "[Dec 15 10:33:00 UTC] *Break* Shutdown requested." & vbLf
        Assert.Equal(ClientRunState.Shutdown, Parser(shutdown).Snapshot.RunState)
        ' A Shutdown line while the client still runs was a restart.
        Assert.Equal(ClientRunState.Running, Parser(shutdown, alive).Snapshot.RunState)
    End Sub

    <Fact>
    Public Sub BufferFilesGiveTheCountsWhenPreferred()
        WriteBuffer(Path.Combine(_dir, "buff-in.r72"), 42)
        WriteBuffer(Path.Combine(_dir, "buff-out.r72"), 5)
        File.WriteAllText(Path.Combine(_dir, "dnetc.log"), Block("Dec 15 10:30:00"))
        ' CountMode is left at its default here, and the counts must come from the buffers: 42 and
        ' 5, with 42 × 16 = 672 stats units.
        Dim p As New DnetcLogParser With {.ClientPath = _dir, .LogFileName = "dnetc.log", .ClientExeName = "nosuchclient", .Project = CrunchType.rc5_72}
        Assert.True(p.Parse())
        Assert.Equal({42L, 5L}, {p.Snapshot.WorkUnitsTodo, p.Snapshot.WorkUnitsDone})
        Assert.Equal(672D, p.Snapshot.StatsUnitsTodo)
    End Sub

    <Fact>
    Public Sub BufferHeaderIsCheckedBeforeItIsTrusted()
        Dim good = Path.Combine(_dir, "good.r72")
        WriteBuffer(good, 3)
        ' Three packets give 48 units. A file written with "XXXX" as WriteBuffer's extra argument
        ' makes LoadSummaryFast throw InvalidDataException, while DnetcBufferSource.Read reports
        ' that file as not usable.
        Dim summary = DnetcBufferFile.LoadSummaryFast(good)
        Assert.Equal({3UL, 48UL}, {CULng(summary.PacketCount), summary.TotalStatsUnits})

        Dim bad = Path.Combine(_dir, "bad.r72")
        WriteBuffer(bad, 3, "XXXX")
        Assert.Throws(Of InvalidDataException)(Function() DnetcBufferFile.LoadSummaryFast(bad))
        Assert.False(New DnetcBufferSource().Read(bad).IsUsable)

        ' The header promises more records than the file holds: still being written.
        Dim cut = Path.Combine(_dir, "cut.r72")
        ' Keeps only the first 32 + 176 bytes, so the file ends before the three records its
        ' header counts. Read reports it as mid-write, while the whole file still reads as 3
        ' packets.
        File.WriteAllBytes(cut, File.ReadAllBytes(good).Take(32 + 176).ToArray())
        Assert.Contains("mid-write", New DnetcBufferSource().Read(cut).ErrorMessage)
        Assert.Equal(3L, New DnetcBufferSource().Read(good).Packets)
    End Sub
End Class
