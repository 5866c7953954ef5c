Imports System.IO
Imports Xunit

''' <summary>
''' 002 driving the dnetc stand-in (bin/dnetc.exe) through its HTTP commands, as ControllerHost,
''' ClientController and ParseScheduler join them.
''' </summary>
<Collection("controller")>
Public Class ClientJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own "client" folder under
    ''' a fresh directory from NewTempDir.
    ''' </summary>
    Private ReadOnly _client As String = Path.Combine(NewTempDir(), "client")

    ''' <summary>
    ''' Builds the client folder before any controller starts: the executable from BinDir, a
    ''' dnetc.ini that sends the log to dnetc.log, and an input buffer of 8 packets.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_client)
        File.Copy(Path.Combine(BinDir, "dnetc.exe"), Path.Combine(_client, "dnetc.exe"))
        ' Log() reads dnetc.log by this name, and the backup test checks that this log-file line
        ' comes back from getdnetini.
        File.WriteAllText(Path.Combine(_client, "dnetc.ini"), "[logging]" & vbLf & "log-file=dnetc.log" & vbLf)
        WriteBuffer(Path.Combine(_client, "buff-in.r72"), 8)
    End Sub

    ''' <summary>A controller pointed at the client folder, with extra [Setting] lines.</summary>
    Private Function StartController(Optional settings As String = "") As Controller
        ' The defaults end with vbLf, so extra settings land as lines of their own; callers end
        ' each extra line with vbLf too.
        Return Controller.ForClient(_client, "FetchLvl=3" & vbLf & "LowBuffer=0" & vbLf & "SitePing=127.0.0.1" & vbLf & settings)
    End Function

    ''' <summary>
    ''' Tests compare the string form, so Data(19) = "1" means field Parsed(19) of the getdata JSON
    ''' holds 1.
    ''' </summary>
    Private Function Data(index As Integer) As String
        Return Controller.Send("getdata").Json()("Parsed(" & index & ")").ToString()
    End Function

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(_client, "dnetc.log"))
    End Function

    ''' <summary>
    ''' The packet count is the 32-bit integer at byte offset 4 of the .r72 file, and a missing
    ''' buffer counts as 0 packets.
    ''' </summary>
    Private Function Packets(buffer As String) As Integer
        Dim file = Path.Combine(_client, buffer & ".r72")
        Return If(IO.File.Exists(file), BitConverter.ToInt32(IO.File.ReadAllBytes(file), 4), 0)
    End Function

    ''' <summary>
    ''' Gives the state text the controller reports, such as "Running" or "Paused".
    ''' </summary>
    Private Function State() As String
        Return Controller.Send("info").Json()("DNET_State").ToString()
    End Function

    ''' <summary>
    ''' Every client test calls this first, so later checks see a started client with a nonzero
    ''' Parsed(2).
    ''' </summary>
    Private Sub StartClient()
        Assert.Equal(200, Controller.Send("start").Status)
        ' One unit takes the stand-in 5 s; the controller parses the block it writes.
        Controller.WaitFor(Function() Data(2) <> "0")
    End Sub

    ''' <summary>
    ''' The -shutdown run waits at most 10 s and disposal goes on even if it has not exited; output
    ''' is redirected and never read.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A client a test left running is shut down by the stand-in's own switch.
        Using p = Process.Start(New ProcessStartInfo(Path.Combine(_client, "dnetc.exe"), "-shutdown") With {.WorkingDirectory = _client, .UseShellExecute = False, .RedirectStandardOutput = True})
            p.WaitForExit(10000)
        End Using
    End Sub

    <Fact>
    Public Sub StartedClientKeepsRunningAndItsFiguresAreRead()
        ' The controller is disposed at the end of the Using block, before the class Dispose shuts
        ' the client down.
        Using c = StartController()
            StartClient()
            ' Past the 10 s the controller gives its helpers.
            Threading.Thread.Sleep(11000)
            ' At least one client entry in getdebug must report Status "0".
            Assert.Contains(Controller.Send("getdebug").Json()("Clients"), Function(x) x("Status").ToString() = "0")

            Dim data = Controller.Send("getdata").Json()
            Assert.True(CInt(data("Parsed(1)")) >= 5 AndAlso CInt(data("Parsed(2)")) >= 2)
            ' Parsed(21) must be exactly sixteen times Parsed(1), so a count of 5 must show 80.
            Assert.Equal(CInt(data("Parsed(1)")) * 16, CInt(data("Parsed(21)")))
            Assert.EndsWith(" keys/s", data("Parsed(3)").ToString())
            Assert.Equal("GO 2-pipe d", data("Parsed(13)").ToString())
            Assert.NotEqual("N/A", data("Parsed(7)").ToString())
            Assert.NotEqual("0", data("Parsed(16)").ToString())
            Assert.Equal("Running", State())
            ' The ninth work line must name the output buffer file.
            Assert.Contains("buff-out.r72", Controller.Send("getworklines").Json()("Workline(9)").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PauseUnpauseAndAPauseMadeAtTheClient()
        Using c = StartController()
            StartClient()
            Controller.Send("pause")
            Controller.WaitFor(Function() State() = "Paused")
            Controller.Send("unpause")
            Controller.WaitFor(Function() State() = "Running")

            ' Paused at the client itself: the controller keeps it paused.
            Using p = Process.Start(New ProcessStartInfo(Path.Combine(_client, "dnetc.exe"), "-pause") With {.WorkingDirectory = _client, .UseShellExecute = False, .RedirectStandardOutput = True})
                p.WaitForExit(10000)
            End Using
            ' The pause sent to the executable directly must show up in the state the controller
            ' reports.
            Controller.WaitFor(Function() State() = "Paused")
            ' Once the settle time after the controller's own unpause has passed, the next
            ' reconcile either keeps the pause or undoes it.
            Controller.WaitFor(Function() Controller.Send("getservicelog").Body.Contains("paused externally") OrElse
                                   Log().LastIndexOf("Running.") > Log().LastIndexOf("Paused."), 60)
            ' Whichever way the reconcile went, the test expects the client to be paused in the
            ' end.
            Assert.Equal("Paused", State())
        End Using
    End Sub

    <Fact>
    Public Sub FetchFlushAndUpdateMoveTheBuffersAndAreCounted()
        Using c = StartController()
            StartClient()
            ' Paused, the client moves no packet while the buffers are checked.
            Controller.Send("pause")
            Controller.WaitFor(Function() State() = "Paused")
            ' Both counts are taken while paused, so only fetch and flush change them below.
            Dim before = Packets("buff-in")
            Dim done = Packets("buff-out")

            Controller.Send("fetch")
            Controller.WaitFor(Function() Data(19) = "1")
            Assert.Equal("8", Data(18))
            ' A fetch adds exactly 8 packets, so 7 before gives 15 after.
            Assert.Equal(before + 8, Packets("buff-in"))

            Controller.Send("flush")
            Controller.WaitFor(Function() Data(15) = "1")
            Assert.Equal(0, Packets("buff-out"))
            ' Parsed(14) must equal the output count read before the flush, since the flush
            ' empties the file.
            Assert.Equal(done.ToString(), Data(14))

            Controller.Send("unpause")
            ' The test waits for new output so that the update has packets to send.
            Controller.WaitFor(Function() Packets("buff-out") > 0)
            Controller.Send("update")
            ' An update counts once as a fetch and once as a flush, taking both counters to 2.
            Controller.WaitFor(Function() Data(19) = "2" AndAlso Data(15) = "2")
            Threading.Thread.Sleep(2000)
            ' Two Retrieved and two Sent lines: one each from fetch and flush, and one each from
            ' update.
            Assert.Equal(2, Log().Split(CChar(vbLf)).Count(Function(l) l.Contains("Retrieved")))
            Assert.Equal(2, Log().Split(CChar(vbLf)).Count(Function(l) l.Contains("Sent")))
        End Using
    End Sub

    <Fact>
    Public Sub BackupCopiesTheBuffersAndTheLogStaysTheLog()
        Using c = StartController()
            StartClient()
            Assert.Equal(200, Controller.Send("backup").Status)
            Assert.Contains("buff-in_backup_", Controller.Send("bufferlist").Body)
            Threading.Thread.Sleep(1000)
            ' The log body must start with "[" and contain a completed-unit line.
            Assert.StartsWith("[", Controller.Send("getlog").Body)
            Assert.Contains("Completed RC5-72", Controller.Send("getlog").Body)
            Assert.Contains("log-file=dnetc.log", Controller.Send("getdnetini").Body)
        End Using
    End Sub

    <Fact>
    Public Sub RestartAndStop()
        Using c = StartController()
            StartClient()
            Controller.Send("restart")
            Controller.WaitFor(Function() Log().Contains("Restarting"))
            Assert.Equal("Running", State())

            ' Stop is sent first; the message may appear in its reply or in the service log.
            Assert.Contains("shut down cleanly", Controller.Send("stop").Body & Controller.Send("getservicelog").Body)
            Assert.Contains("Shutdown", Log())
            ' After a clean stop, the client's pid file must be gone.
            Assert.False(File.Exists(Path.Combine(_client, "dnetc.pid")))
        End Using
    End Sub

    <Fact>
    Public Sub AutomaticRulesActAfterAParse()
        ' The 100 output packets are present before the controller starts, so the first parse
        ' reaches AutoFlushVal=100.
        WriteBuffer(Path.Combine(_client, "buff-out.r72"), 100)
        Using c = StartController("AutoFlush=1" & vbLf & "AutoFlushVal=100" & vbLf & "BackUp=1" & vbLf)
            StartClient()
            Controller.WaitFor(Function() Log().Contains("Sent 100 packets"))
            ' BackUp=1 must leave a backup copy of the output buffer.
            Controller.WaitFor(Function() Directory.GetFiles(_client, "buff-out_backup_*").Length > 0)
        End Using
    End Sub

    <Fact>
    Public Sub LowBufferPauseUnderTheFetchLevelEndsInAFetch()
        WriteBuffer(Path.Combine(_client, "buff-in.r72"), 5)
        ' LowBuffer=0 is left out here so that the low-buffer rule is active.
        Using c = Controller.ForClient(_client, "FetchLvl=3" & vbLf & "SitePing=127.0.0.1" & vbLf)
            StartClient()
            ' Held at 4 packets, low enough for the low-buffer pause but above the fetch level.
            Controller.Send("pause")
            ' The controller's own pause keeps the buffer low, and the rule ends in a fetch.
            Controller.WaitFor(Function() Log().Contains("Retrieved"))
        End Using
    End Sub

    <Fact>
    Public Sub RotatedLogIsFoundByItsPrefix()
        ' The dated file is set a day old, and the ini names only the prefix "dnetc" with rotating
        ' logs.
        File.WriteAllText(Path.Combine(_client, "dnetc20261215.log"), "")
        File.SetLastWriteTimeUtc(Path.Combine(_client, "dnetc20261215.log"), DateTime.UtcNow.AddDays(-1))
        File.WriteAllText(Path.Combine(_client, "dnetc.ini"), "[logging]" & vbLf & "log-file=dnetc" & vbLf & "log-file-type=rotate" & vbLf)
        Using c = StartController()
            Assert.Equal(Path.Combine(_client, "dnetc20261215.log"), Controller.Send("getdebug").Json()("DiscoveryLogPath").ToString())
        End Using
    End Sub
End Class
