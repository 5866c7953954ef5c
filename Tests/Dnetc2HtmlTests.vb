Imports System.IO
Imports Xunit

''' <summary>001_dnetc2html: DNETC_2_html.exe run as 003 runs it, on folders the tests lay.</summary>
Public Class Dnetc2HtmlTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own temp root for the
    ''' ini, the client folders and any template.
    ''' </summary>
    Private ReadOnly _root As String = NewTempDir()

    ''' <summary>Writes dnetc_ctrl.ini with a default pc that is offline and the given NetPCs.</summary>
    Private Function WriteCtrlIni(defaultInfo As String, ParamArray netPcs As String()) As String
        ' The default machine's Dnet_Path points at a "nowhere" folder that is never created, so
        ' that machine is always offline and only shows defaultInfo.
        Dim ini = "[Default]" & vbLf & "Dnet_Path=" & Path.Combine(_root, "nowhere") & vbLf & "Dnet_Log=dnetc.log" & vbLf & "Dnet_Exe=dnetc" & vbLf & "Info=" & defaultInfo & vbLf &
            "[NetPC]" & vbLf & "MaxNetPc=" & netPcs.Length & vbLf
        ' NetPC entries are numbered from 0, and each one's client folder is the folder of the
        ' same name under the root. MaxNetPc is set to their count.
        For i = 0 To netPcs.Length - 1
            ini &= "Name" & i & "=" & netPcs(i) & vbLf & "Path" & i & "=" & Path.Combine(_root, netPcs(i)) & vbLf & "Log" & i & "=dnetc.log" & vbLf & "Exe" & i & "=dnetc" & vbLf
        Next
        File.WriteAllText(Path.Combine(_root, "dnetc_ctrl.ini"), ini)
        Return Path.Combine(_root, "dnetc_ctrl.ini")
    End Function

    ''' <summary>The parsed fields that the run saved for NetPC n.</summary>
    Private Function SavedInfo(n As Integer) As String()
        ' Info<n> holds the run's parsed fields joined by "=="; the tests read them by position
        ' from this array.
        Return dnetc_2_html.MyINI.INIRead(Path.Combine(_root, "dnetc_ctrl.ini"), "NetPC", "Info" & n).Split(New String() {"=="}, StringSplitOptions.None)
    End Function

    Private Function Page(appDir As String, Optional project As String = "rc5", Optional outDir As String = Nothing) As String
        ' The output file is dnetc_stats_<project>.html, in outDir when one is given and otherwise
        ' in the program's folder.
        Return File.ReadAllText(Path.Combine(If(outDir, appDir), "dnetc_stats_" & project & ".html"))
    End Function

    <Fact>
    Public Sub Rc5PageShowsEachMachineAndTheTotals()
        MakeClient(_root, "alpha", Header("Dec 15 10:00:00") & Block("Dec 15 10:30:00") & Block("Dec 15 11:00:00", todo:=6, todoUnits:="96.00", done:=2, doneUnits:="32.00"))
        MakeClient(_root, "beta", Header("Dec 15 10:00:00") & Block("Dec 15 10:40:00", rate:="1,000,000 keys/s", todo:=3, todoUnits:="48.00", done:=5, doneUnits:="80.00", bufferIn:="in-b", bufferOut:="out-b"), "in-b", "out-b")
        ' Both logs carry the same write time: the second must still be parsed.
        Dim stamp = New DateTime(2026, 12, 15, 11, 0, 0)
        File.SetLastWriteTime(Path.Combine(_root, "alpha", "dnetc.log"), stamp)
        File.SetLastWriteTime(Path.Combine(_root, "beta", "dnetc.log"), stamp)
        WriteCtrlIni("", "alpha", "beta")

        ' The expected totals add both machines. To-do is 6 + 3 = 9 WUs and 96 + 48 = 144 units,
        ' and done is 2 + 5 = 7 WUs and 32 + 80 = 112 units. The rate 2,351,811,431 is beta's
        ' 1,000,000 plus the 2,350,811,431 keys/s that the parser test expects from a default
        ' Block.
        Dim html = Page(RunProgram("DNETC_2_html.exe", "-s:" & _root))

        Assert.Contains(">alpha/2<", html)
        Assert.Contains(">beta/2<", html)
        Assert.Contains(">6 (96 stats units)<", html)
        Assert.Contains(">3 (48 stats units)<", html)
        Assert.Contains("Totaly of 9WU's (144 stats units) todo and 7 WU's (112 stats units) done @ a rate of <b> 2,351,811,431keys/sec</b>", html)
        Assert.Contains("No old values present", html)
    End Sub

    <Fact>
    Public Sub OgrPageReadsOgrLogs()
        ' The Block gets the OGR-NG name, the .og2 extension and its own rate and counts. The
        ' -p:ogr switch makes the run read it as OGR and write dnetc_stats_ogr.html.
        MakeClient(_root, "alpha", Block("Dec 15 10:30:00", "OGR-NG", ".og2", "123,456,789 nodes/s", 5, "80.00", 2, "32.00"))
        WriteCtrlIni("", "alpha")

        Dim html = Page(RunProgram("DNETC_2_html.exe", "-s:" & _root & " -p:ogr"), "ogr")

        Assert.Contains("DNetC 2 HTML ogr Output", html)
        Assert.Contains(">5 (80 stats units)<", html)
        Assert.Contains("Totaly of 5WU's (80 stats units) todo and 2 WU's (32 stats units) done @ a rate of <b> 123,456,789keys/sec</b>", html)
    End Sub

    <Fact>
    Public Sub TemplateFillsItsPlaceholders()
        MakeClient(_root, "alpha", Header("Dec 15 10:00:00") & Block("Dec 15 10:30:00"))
        WriteCtrlIni("", "alpha")
        Dim template = Path.Combine(_root, "mine.tpl")
        ' Each bracketed name is a placeholder. The expected line shows the machine name, 7 WUs,
        ' 112 units and the core. The absence of "What</td>" shows the default table layout was
        ' not used.
        File.WriteAllText(template, "<div>[pcname] [wutodo] [sutodo] [core] of [wutodototal]</div>")

        Dim html = Page(RunProgram("DNETC_2_html.exe", "-s:" & _root & " -t:" & template))

        Assert.Contains("<div>alpha 7 112 GO 2-pipe d of 7</div>", html)
        Assert.DoesNotContain("What</td>", html)
    End Sub

    <Fact>
    Public Sub OfflineMachinesShowTheirSavedInfo()
        ' No client folder exists for either machine, so every number comes from saved Info
        ' values. The default pc has a to-do of 2 and the NetPC has 9, giving 11. The NetPC's
        ' "1.000 keys/s" shows as a rate of 1,000.
        WriteCtrlIni("3==2==1==0 keys/s", "gone")
        dnetc_2_html.MyINI.INIWrite(Path.Combine(_root, "dnetc_ctrl.ini"), "NetPC", "Info0", "4==9==8==1.000 keys/s==0==N/A==0==N/A")

        Dim html = Page(RunProgram("DNETC_2_html.exe", "-s:" & _root))

        Assert.Contains("<b>gone</b> is offline", html)
        Assert.Contains(">9 (0 stats units)<", html)
        Assert.Contains(">2 (0 stats units)<", html)
        Assert.Contains("Totaly of 11WU's", html)
        Assert.Contains("rate of <b> 1,000keys/sec</b>", html)
    End Sub

    <Fact>
    Public Sub MissingIniAndUnwritableOutputAreLogged()
        ' With no dnetc_ctrl.ini at all, the run is expected to log "Cannot find dnetc_ctrl.ini"
        ' in logs/dnetc_2_html_console.log under the program's folder.
        Dim appDir = RunProgram("DNETC_2_html.exe", "-s:" & _root)
        Assert.Contains("Cannot find dnetc_ctrl.ini", File.ReadAllText(Path.Combine(appDir, "logs", "dnetc_2_html_console.log")))

        WriteCtrlIni("")
        ' Uses an ini with no NetPCs and an output folder that doesn't exist, so the failed write
        ' is logged as "Save file err#".
        appDir = RunProgram("DNETC_2_html.exe", "-s:" & _root & " -o:" & Path.Combine(_root, "no", "such"))
        Assert.Contains("Save file err#", File.ReadAllText(Path.Combine(appDir, "logs", "dnetc_2_html_console.log")))
    End Sub

    <Fact>
    Public Sub ParserReadsTheLastWholeBlockAndTheClientLines()
        ' The newest block is cut short: the one before it is read.
        Dim cut = String.Join(vbLf, Block("Dec 15 11:00:00", todo:=1).Split(CChar(vbLf)).Take(5)) & vbLf
        ' A line the parser can't read is skipped, not the end of the parse.
        MakeClient(_root, "alpha", "[Dec 15 09:59:00 UTC] Automatic processor type: Intel Xeon E5-2680" & vbLf & Header("Dec 15 10:00:00") & Block("Dec 15 10:30:00", todo:=7, done:=3) & cut)
        WriteCtrlIni("", "alpha")

        RunProgram("DNETC_2_html.exe", "-s:" & _root)
        Dim info = SavedInfo(0)

        ' The counts 7 and 3 come from the last whole block, at 10:30. The last-WU stamp in
        ' info(10) is 11:00, taken from the cut block. The processor comes from the header, not
        ' from the Intel line above it.
        Assert.Equal({"4", "7", "3"}, info.Take(3))
        Assert.Equal("2.350.811.431 keys/s", info(3))
        Assert.Equal("AMD Ryzen 7 5800X", info(7))
        Assert.Equal("GO 2-pipe d", info(13))
        Assert.Equal("2", info(16))
        Assert.Equal("Dec 15 11:00:00 UTC", info(10))
    End Sub

    <Fact>
    Public Sub ParserGivesUpAtOnceWithoutAWholeBlock()
        Dim cut = String.Join(vbLf, Block("Dec 15 10:30:00").Split(CChar(vbLf)).Take(5)) & vbLf
        MakeClient(_root, "alpha", Header("Dec 15 10:00:00") & cut)
        WriteCtrlIni("", "alpha")

        ' Only a cut block follows the header. The 30 s limit makes a run that keeps waiting for a
        ' whole block fail instead of hanging, and the processor from the header must still be
        ' saved.
        RunProgram("DNETC_2_html.exe", "-s:" & _root, 30000)

        Assert.Equal("AMD Ryzen 7 5800X", SavedInfo(0)(7))
    End Sub

    <Fact>
    Public Sub CleanupRewritesTheLogAndReturns()
        Dim dir = MakeClient(_root, "alpha", Header("Dec 15 10:00:00") & "[Dec 15 10:01:00 UTC] Connected to keyserver." & vbLf & Block("Dec 15 10:30:00"))

        ' Calls the parser in-process on a task, so the 20 s Wait turns a hang into a failure.
        ' Afterwards the rewritten log must no longer hold the "Connected to keyserver." line.
        Dim parse = Threading.Tasks.Task.Run(Sub() dnetc_2_html.modLogParser.DnetLogParser(dir, "dnetc.log", "dnetc", dnetc_2_html.CrunchType.rc5_72))

        Assert.True(parse.Wait(20000))
        Assert.DoesNotContain("Connected", File.ReadAllText(Path.Combine(dir, "dnetc.log")))
    End Sub

    <Fact>
    Public Sub FetchAndFlushCountsAddEachTransferOnce()
        ' The same Sent line appears twice with one timestamp and must count once. Flushed is 3 +
        ' 1 = 4 packets in 2 transfers and 48 + 16 = 64 units. Fetched is 8 + 2 = 10 packets in 2
        ' transfers and 128 + 32 = 160 units.
        Dim sent = "[Dec 15 10:05:00 UTC] RC5-72: Sent 3 packets (48.00 stats units) to server." & vbLf
        Dim log = Header("Dec 15 10:00:00") &
            "[Dec 15 10:01:00 UTC] RC5-72: Retrieved 8 packets (128.00 stats units) from server." & vbLf &
            Block("Dec 15 10:30:00") & sent & sent &
            "[Dec 15 10:40:00 UTC] RC5-72: Retrieved 2 packets (32.00 stats units) from server." & vbLf &
            "[Dec 15 10:45:00 UTC] RC5-72: Sent 1 packets (16.00 stats units) to server." & vbLf &
            Block("Dec 15 11:00:00")
        MakeClient(_root, "alpha", log)
        WriteCtrlIni("", "alpha")

        RunProgram("DNETC_2_html.exe", "-s:" & _root)
        Dim info = SavedInfo(0)

        ' flushed packets/times/units, fetched packets/times/units
        Assert.Equal({"4", "2", "64"}, {info(14), info(15), info(23)})
        Assert.Equal({"10", "2", "160"}, {info(18), info(19), info(24)})
    End Sub

    <Fact>
    Public Sub StatsUnitsKeepTheirDecimalMark()
        ' Units are saved as whole numbers: 1.37 becomes 1 and 1,234.00 becomes 1234. The period
        ' is therefore read as the decimal mark and the comma as a group separator.
        MakeClient(_root, "alpha", Block("Dec 15 10:30:00", todoUnits:="1.37", doneUnits:="1,234.00"))
        WriteCtrlIni("", "alpha")

        RunProgram("DNETC_2_html.exe", "-s:" & _root)
        Dim info = SavedInfo(0)

        Assert.Equal("1", info(21))
        Assert.Equal("1234", info(22))
    End Sub

    <Fact>
    Public Sub LanPathGivesTheHostName()
        ' The host is the part between the leading \\ and the next backslash.
        Assert.Equal("server", dnetc_2_html.modLogParser.DNet_Path_LAN("\\server\dnetc"))
    End Sub

    <Fact>
    Public Sub ClockFormatsDurations()
        ' The default call reads milliseconds: 90,061,000 ms is 1 day plus 3,661,000 ms, which is
        ' shown as 1:01:01.0.
        Assert.Equal(" 1D 1:01:01.0", dnetc_2_html.modInfo.Clock(90061000))
        ' Here the value is in seconds. 63 days and 5 s come out as 2 months and 1 week, so a
        ' month counts as 28 days.
        Assert.Equal("2 Months 1W 0:00:05", dnetc_2_html.modInfo.Clock(9 * 7 * 86400 + 5, True, True, False, False))
        ' With every flag off, 176,400 s stays as 49 hours instead of rolling over into days.
        Assert.Equal(" 49:00:00", dnetc_2_html.modInfo.Clock(49 * 3600, False, False, False, False))
    End Sub
End Class
