Imports System.IO
Imports DnetC_Ser_Ctrl
Imports Xunit

''' <summary>003_DnetCSerCtrl: its poll, config schema, fleet totals, settings file and reply readers.</summary>
<Collection("controller")>
Public Class SerCtrlTests

    ''' <summary>
    ''' Blocks on FetchAsync so the tests can check the outcome and the filled ServiceClient in
    ''' order.
    ''' </summary>
    Private Shared Function Poll(client As ServiceClient, Optional workLines As Boolean = False) As FetchOutcome
        Return DnetcClientFetcher.FetchAsync(client, workLines).GetAwaiter().GetResult()
    End Function

    ''' <summary>A client folder with a log and buffers, but no client running.</summary>
    Private Shared Function LayClient() As String
        ' Puts nine packets in buff-in and two in buff-out, which is 9 × 16 = 144 stats units. The
        ' log holds one default block, and no client runs.
        Dim client = MakeClient(NewTempDir(), "client", Block("Dec 15 10:30:00"), iniExtra:="[parameters]" & vbLf & "id=me@x.y" & vbLf & "[logging]" & vbLf & "log-file=dnetc.log" & vbLf)
        WriteBuffer(Path.Combine(client, "buff-in.r72"), 9)
        WriteBuffer(Path.Combine(client, "buff-out.r72"), 2)
        Return client
    End Function

    <Fact>
    Public Sub PollFillsTheClientFromTheController()
        Dim client = LayClient()
        Using c = Controller.ForClient(client, "FetchLvl=7" & vbLf)
            ' Waits until the controller reports the buffer's 9 to-do packets, so the poll below
            ' can't catch it before its first parse.
            Controller.WaitFor(Function() Controller.Send("getdata").Json()("Parsed(1)").ToString() = "9")
            Dim local As New ServiceClient()
            Dim outcome = Poll(local, True)

            ' Expected values: the rate 2,350,811,431 comes from the log, FetchLvl 7 from the
            ' controller's ini, and the path and id from the client folder and its dnetc.ini.
            Assert.True(outcome.Ok, outcome.Failure)
            Assert.Equal(ServiceResponse.ok, local.Response)
            Assert.Equal({9, 2}, {local.Data.WusTodo, local.Data.WusDone})
            Assert.Equal(144L, local.Data.SusTodo)
            Assert.Equal(2350811431.0, local.Data.LastRateKeysPs)
            Assert.Equal(7, local.Setting.FetchLevel)
            Assert.Equal(client, local.DNET_Path)
            Assert.Equal("me@x.y", local.DNET_Id)
            Assert.Contains(local.WorkLines, Function(l) l.Contains("Completed RC5-72"))
        End Using
    End Sub

    <Fact>
    Public Sub WarningsAndABusyParserDoNotFailThePoll()
        ' A log that never opens keeps the parser busy: getdata answers after its wait, with a warning.
        Dim client = LayClient()
        ' mkfifo replaces the log with a named pipe. Opening a named pipe for reading blocks until
        ' a writer appears, so the parser stays busy, yet the poll must still succeed and deliver
        ' 10 work lines.
        File.Delete(Path.Combine(client, "dnetc.log"))
        Process.Start("mkfifo", Path.Combine(client, "dnetc.log")).WaitForExit()
        Using c = Controller.ForClient(client)
            Dim local As New ServiceClient()
            Dim outcome = Poll(local, True)

            Assert.True(outcome.Ok, outcome.Failure)
            Assert.True(local.IsLocal)
            Assert.Equal(10, local.WorkLines.Count)
            Assert.Contains("Parser still running", Controller.Send("getdata").Body)
        End Using
    End Sub

    <Fact>
    Public Sub RefusalsShowTheControllersOwnMessage()
        Dim client = LayClient()
        Using c = Controller.ForClient(client)
            ' 500 is outside 3..100. The Failure text is expected to carry the controller's own
            ' range message.
            Dim refused = DnetcServiceClient.SetSettingAsync("", "fetchlvl", 500).GetAwaiter().GetResult()
            Assert.False(refused.Ok)
            Assert.Contains("between 3 and 100", refused.Failure)

            Dim save = DnetcServiceClient.SaveConfigAsync("", New Dictionary(Of String, String) From {{"id", "not-an-email"}}).GetAwaiter().GetResult()
            ' A rejected config save must not come back as an HTTP transport error. Its body still
            ' reaches ConfigSaveResult, which lists id under Rejected.
            Assert.NotEqual(TransportStatus.HttpError, save.Transport)
            Assert.True(ConfigSaveResult.Parse(save.Body).Rejected.ContainsKey("id"))
        End Using
    End Sub

    <Fact>
    Public Sub MegaFlushDateKeepsDayAndMonthThroughSettings()
        Using c As New Controller()
            ' The date goes in as 05/03/2030, and the poll must read it as 5 March. Sending that
            ' Date back must store the same string, so day and month never swap on the round trip.
            Controller.Send("setting?s:megaflushdate=05/03/2030")
            Dim local As New ServiceClient()
            Assert.True(Poll(local).Ok)
            Assert.Equal(New Date(2030, 3, 5), local.Setting.MegaFlushdate)

            Assert.True(DnetcServiceClient.SetSettingAsync("", "megaflushdate", local.Setting.MegaFlushdate).GetAwaiter().GetResult().Ok)
            Assert.Equal("05/03/2030", Controller.Send("setting?g:megaflushdate").Json()("MegaFlushdate").ToString())
        End Using
    End Sub

    ''' <summary>
    ''' No Controller is started here, and the shared "controller" collection keeps other port tests
    ''' from running alongside. The poll finds nothing, the client is marked unreachable and the
    ''' outcome stops at the Info stage.
    ''' </summary>
    <Fact>
    Public Sub NoControllerMeansUnreachableNotAFailure()
        Dim local As New ServiceClient()
        Dim outcome = Poll(local)
        Assert.False(outcome.Ok)
        Assert.Equal(ServiceResponse.unreachable, local.Response)
        Assert.Equal(FetchStage.Info, outcome.Stage)
    End Sub

    <Fact>
    Public Sub ConfigSchemaReadsTheControllersConfigReply()
        Dim client = LayClient()
        Using c = Controller.ForClient(client)
            ' Find takes a field name and a group: id is found with "" but not under Display.
            ' rc5_blocksize reads 128 and accepts 512 but not 513. id has no Minimum.
            Dim schema = ClientConfigSchema.Parse(Controller.Send("config").Body)

            Assert.True(schema.Ok, schema.ParseError & schema.ErrorText)
            Assert.Equal("me@x.y", schema.Find("id", "").Value)
            Assert.Null(schema.Find("id", "Display"))
            Assert.Contains(schema.Find("progress", "Display").Choices, Function(ch) ch.Value = "off")
            Dim blocksize = schema.Find("rc5_blocksize", "")
            Assert.Equal(128, blocksize.IntValue(0))
            Assert.True(blocksize.InRange(512))
            Assert.False(blocksize.InRange(513))
            Assert.False(schema.Find("id", "").Minimum.HasValue)
        End Using

        ' An Error field makes Ok false and is copied as ErrorText, while text that isn't JSON
        ' sets ParseError instead.
        Dim refused = ClientConfigSchema.Parse("{""fields"":[],""Error"":""Client ini not found: ""}")
        Assert.False(refused.Ok)
        Assert.Equal("Client ini not found: ", refused.ErrorText)
        Assert.NotEqual("", ClientConfigSchema.Parse("not json").ParseError)
    End Sub

    <Fact>
    Public Sub ProjectChosenInTheMainWindowIsSentToTheController()
        ' Choosing the second project in the main window must reach the controller, which writes
        ' Project=ogr-ng to its ini. WaitFor allows that write to land after the selection change
        ' returns.
        Using c As New Controller(), form As New FrmMain()
            form.CbProject.SelectedIndex = 1
            Controller.WaitFor(Function() File.Exists(c.IniPath) AndAlso File.ReadAllText(c.IniPath).Contains("Project=ogr-ng"))
            Assert.Equal("ogr-ng", Controller.Send("setting?g:project").Json()("Project").ToString())
        End Using
    End Sub

    Private Shared Function CallPrivate(target As Object, name As String, args As Object()) As Object
        ' Uses reflection on non-public instance members. A wrong name gets Nothing from GetMethod
        ' or GetField, and the call then fails with NullReferenceException.
        Return target.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, args)
    End Function

    Private Shared Sub SetPrivate(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(target, value)
    End Sub

    <Fact>
    Public Sub BalloonCountsEachWuOnceAndAFleetEtaPastTheLargestLongShows()
        Using form As New FrmMain()
            ' CtrlSettings is shared state, so ShowBalloon is switched back off once the refreshes
            ' are done.
            CtrlSettings.ShowBalloon = True : CtrlSettings.BalloonEveryWus = 2
            Dim data = ModServiceFunctions.CurrentClient.Data
            ' Summary WUs, to-do WUs, last WU: the third refresh only fetched.
            For Each refresh In {(10, 5, "A"), (11, 5, "B"), (11, 9, "B"), (12, 9, "C")}
                data.WusSummary = refresh.Item1 : data.WusTodo = refresh.Item2 : data.WuInfoLast = refresh.Item3 : data.SusLastWuDone = 16
                CallPrivate(form, "HandleBalloon", {})
            Next
            CtrlSettings.ShowBalloon = False
            Assert.StartsWith("Completed B, C (32 SU's)", form.TrayIcon1.BalloonTipText)

            Dim slow As New ServiceClient With {.DataLoaded = True, .Response = ServiceResponse.ok}
            ' 80 SU at 0.000001 keys/s gives an ETA too large for a Long, yet the fleet must still
            ' render and show "Ok".
            slow.Data.SusTodo = 80 : slow.Data.LastRateKeysPs = 0.000001
            CallPrivate(form, "RenderFleet", {FleetTotals.FromClients({slow})})
            Assert.Equal("Ok", form.ss3lbl1.Text)
            ' Out of the tray while the display is there, as the form's closing does.
            form.TrayIcon1.Visible = False
        End Using
    End Sub

    <Fact>
    Public Sub LogViewerFollowsTheEndAsTheLogGrows()
        Using viewer As New FrmLogViewer()
            ' The first ShowLines fills the list, and the next two run with _busy set. The
            ' selection must land on index 3, the last of four lines.
            CallPrivate(viewer, "ShowLines", {New String() {"a", "b"}})
            ' Refreshes fill the list while busy, as RefreshLogAsync does.
            SetPrivate(viewer, "_busy", True)
            CallPrivate(viewer, "ShowLines", {New String() {"a", "b", "c"}})
            CallPrivate(viewer, "ShowLines", {New String() {"a", "b", "c", "d"}})
            Assert.Equal(3, viewer.lstLog.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ClampedSliderIsLeftOutOfTheSave()
        Using cfg As New FrmDnetcCfg()
            ' The schema gives rc5_threshold a value of 20000, which BindScroll has to clamp into
            ' the slider. CollectChanges must not report that clamped value as a change.
            SetPrivate(cfg, "_schema", ClientConfigSchema.Parse("{""fields"":[{""Name"":""rc5_threshold"",""Group"":""RC5-72"",""kind"":""number"",""value"":""20000""}]}"))
            CallPrivate(cfg, "BindScroll", {cfg.hsbRc5Wus, cfg.lblRc5Wus, "Wu's ", "rc5_threshold", "RC5-72"})
            Assert.Empty(DirectCast(CallPrivate(cfg, "CollectChanges", {}), Dictionary(Of String, String)))
        End Using
    End Sub

    <Fact>
    Public Sub ObserveReportsAPlainFault()
        Dim seen As New TaskCompletionSource(Of Exception)
        ' The callback must receive the InvalidOperationException itself, not a wrapping
        ' AggregateException. The 5 s wait keeps a missed callback from hanging the test.
        UiHelpers.Observe(Task.Run(Sub() Throw New InvalidOperationException("x")), Sub(ex) seen.SetResult(ex))
        Assert.True(seen.Task.Wait(5000))
        Assert.IsType(Of InvalidOperationException)(seen.Task.Result)
    End Sub

    <Fact>
    Public Sub LogKeepsEveryLineThroughReopensAndTakesANewNameWhenHeld()
        Dim name = "t" & Guid.NewGuid().ToString("N")
        ' Two writers use one name, and the second is expected to take name.1.log because the
        ' first holds the file.
        Dim first As New DebugWriter(name), second As New DebugWriter(name)
        second.WriteLine("second")
        ' One thread reopens the first log 200 times while this thread keeps writing. The Do loop
        ' writes at least once, and every line written must be in the file afterwards.
        Dim reopens = Task.Run(Sub()
                                   For i = 1 To 200 : first.ReOpen() : Next
                               End Sub)
        Dim written = 0
        Do
            first.WriteLine("line") : written += 1
        Loop Until reopens.IsCompleted
        first.Close() : second.Close()
        Assert.Equal(written, File.ReadAllLines(first.Filename).Count(Function(l) l.EndsWith("] line")))
        Assert.Contains("second", File.ReadAllText(first.Filename.Replace(".log", ".1.log")))
    End Sub

    <Fact>
    Public Sub FleetTotalsAddTheAnsweringClients()
        Dim a As New ServiceClient With {.DataLoaded = True, .Response = ServiceResponse.ok, .DNET_Version = "2.9"}
        ' Two answering clients run at 4,294,967,296 keys/s each, and a third is unreachable.
        ' To-do is 5 + 3 = 8 WUs. 128 SU at a combined 8,589,934,592 keys/s take 64 s when each SU
        ' counts 4,294,967,296 keys. Versions 2.9 and 2.8 make MixedVersions true.
        a.Data.WusTodo = 5 : a.Data.SusTodo = 80 : a.Data.LastRateKeysPs = 4294967296.0 : a.Data.ClientState = 1
        Dim b As New ServiceClient With {.DataLoaded = True, .Response = ServiceResponse.ok, .DNET_Version = "2.8"}
        b.Data.WusTodo = 3 : b.Data.SusTodo = 48 : b.Data.LastRateKeysPs = 4294967296.0
        Dim gone As New ServiceClient With {.Response = ServiceResponse.unreachable}

        Dim totals = FleetTotals.FromClients({a, b, gone})

        Assert.Equal({3, 2}, {totals.Clients, totals.Responding})
        Assert.Equal(8L, totals.WuTodo)
        Assert.Equal(64.0, totals.SecondsToComplete)
        Assert.True(totals.AnyUnreachable)
        Assert.True(totals.MixedVersions)
        Assert.Equal(ClientRunState.Paused, totals.WorstState)
    End Sub

    <Fact>
    Public Sub CtrlSettingsLoadClampAndSaveThroughTheIniFile()
        Dim ini = Path.Combine(NewTempDir(), "dnetc_ctrl.ini")
        ' DataRefresh=5 is expected to be raised to 30 and FetchLvl 9 to be kept. The NetPC with
        ' an empty Name1 is skipped, leaving a and c.
        File.WriteAllText(ini, "[Setting]" & vbLf & "DataRefresh=5" & vbLf & "FetchLvl=9" & vbLf & "[NetPC]" & vbLf & "MaxNetPc=3" & vbLf &
                          "Name0=a" & vbLf & "Path0=hosta" & vbLf & "Name1=" & vbLf & "Path1=x" & vbLf & "Name2=c" & vbLf & "Path2=hostc" & vbLf)
        CtrlSettings.Load(ini)
        Assert.Equal(30, CtrlSettings.DataRefreshSeconds)
        Assert.Equal(9, CtrlSettings.FetchLevel)
        Assert.Equal({"a", "c"}, CtrlSettings.NetPcs.Select(Function(n) n.Name))

        ' Removing c and saving rewrites the NetPC list without Name2, and BumpUseCount's 1 must
        ' survive the reload.
        CtrlSettings.NetPcs.RemoveAt(1)
        CtrlSettings.SaveNetPcs()
        CtrlSettings.BumpUseCount()
        CtrlSettings.Load(ini)
        Assert.Equal({"hosta"}, CtrlSettings.NetPcs.Select(Function(n) n.Host))
        Assert.Equal(1, CtrlSettings.UseCount)
        Assert.DoesNotContain("Name2", File.ReadAllText(ini))
    End Sub

    <Fact>
    Public Sub ServiceReplyReadsNumbersAndFlagsLeniently()
        Dim reply As New ServiceReply()
        ' Numbers are read leniently: "1,234" gives 1234, "12.5 SU" gives 12, and "99999999999"
        ' clamps to Integer.MaxValue. A missing key returns the given default. "on" reads as true,
        ' and an unreadable flag returns its default.
        reply.Values("n") = "1,234"
        reply.Values("su") = "12.5 SU"
        reply.Values("big") = "99999999999"
        reply.Values("flag") = "on"
        reply.Values("odd") = "maybe"
        Assert.Equal(1234L, reply.lValue("n"))
        Assert.Equal(12, reply.iValue("su"))
        Assert.Equal(Integer.MaxValue, reply.iValue("big"))
        Assert.Equal(-1, reply.iValue("missing", -1))
        Assert.True(reply.bValue("flag"))
        Assert.True(reply.bValue("odd", True))
    End Sub
End Class
