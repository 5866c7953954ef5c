' Runs the main window's status display, tray icon, taskbar progress and menu commands, either for
' the selected client or for a fleet of networked PCs. RenderFleet pushes an aggregated
' FleetTotals into the status strips, progress bars, labels, tray icon and taskbar. HandleBalloon
' keeps running counters in form fields across refreshes and pops a tray balloon once enough work
' units have finished. Most service menu handlers go through RunCommand, which hands a command
' string to CommandAsync and logs any fault through Observe; the local-binary items go through
' RunLocalDnetc instead. _fleetView switches between single-client and fleet mode and gates
' several handlers, while CurrentClient supplies the selected client's data and settings.
Imports System.Globalization
Imports System.IO

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Assigned once in the constructor, right after InitializeComponent; almost every catch block
    ''' in this form writes through it, so no handler may run before construction finishes.
    ''' </summary>
    Public ReadOnly Logging As DebugWriter
    ''' <summary>
    ''' Base caption of the group box; RenderFleet appends "[responding/clients]" to it, and the
    ''' fleet menu sets it to "All PCs".
    ''' </summary>
    Private _frameCaption As String
    ''' <summary>
    ''' True while "All PCs" is checked; it disables the service menu and blocks the per-client
    ''' clipboard copies of the rate labels.
    ''' </summary>
    Private _fleetView As Boolean
    ''' <summary>
    ''' Refresh countdown; the settings handler clamps it to DataRefreshSeconds so that a shorter
    ''' interval takes effect without waiting out the old countdown.
    ''' </summary>
    Private _secondsUntilRefresh As Integer
    ''' <summary>
    ''' Work units finished since the last balloon; HandleBalloon compares it with BalloonEveryWus.
    ''' </summary>
    Private _alertWus As Long
    ''' <summary>
    ''' Baseline summary count from the previous refresh; HandleBalloon uses it to detect change and
    ''' to compute how many units just finished.
    ''' </summary>
    Private _lastSummaryWus As Long
    ''' <summary>
    ''' Baseline to-do count from the previous refresh, used only to detect change.
    ''' </summary>
    Private _lastTodoWus As Long
    ''' <summary>
    ''' Stats units summed over the finished work units since the last balloon, shown in the balloon
    ''' text.
    ''' </summary>
    Private _suSinceBalloon As Long
    ''' <summary>
    ''' Comma-separated names of the finished work units, capped with "[...]" once 15 or more have
    ''' accumulated.
    ''' </summary>
    Private _doneList As String = ""
    ''' <summary>
    ''' Taskbar state and percent are kept in fields so that ApplyTaskbar can push both together
    ''' after RenderFleet has decided them.
    ''' </summary>
    Private _taskbarState As TaskbarState
    Private _taskbarValue As Integer

#Region "UOM for data/multi screen"
    'update the ss/SysTray icon
    Private Sub RenderFleet(oTotals As FleetTotals)
        ' Any exception is logged and only ss3lbl1 is set to "Err...", so the labels updated
        ' before the failure keep their new text and the rest keep their old text.
        Try
            ' For example, with 3 of 4 clients answering, the caption reads "All PCs [3/4]".
            gbFrame.Text = _frameCaption & " [" & oTotals.Responding & "/" & oTotals.Clients & "]"
            ss3lbl1.Text = If(oTotals.AnyUnreachable, "Partial", "Ok")
            ss3lbl1.ToolTipText = oTotals.Responding & " of " & oTotals.Clients & " clients answered"
            '
            ss3lbl2.Text = "Multi Path"
            ss3lbl2.ToolTipText = ""
            ' One version string is shown only when all clients agree; otherwise the label reads
            ' "Multi Versions".
            ss3lbl3.Text = If(oTotals.MixedVersions, "Multi Versions", oTotals.DnetcVersion)
            ss3lbl4.Text = "Account"
            ss3lbl4.ToolTipText = "Multiple clients"
            ss3lbl5.Text = Num(oTotals.WuSummary) & " WU's (" & Num(oTotals.SuSummary) & " SU's)"
            ss3lbl5.ToolTipText = "Fleet summary"
            ss3lbl6.Text = FormatKeyRate(oTotals.SummaryRateKeysPs, "k")
            ss3lbl6.ToolTipText = "Fleet summary rate"
            '
            ss1lbl3.Text = Num(oTotals.WusFetched) & " WU's (" & Num(oTotals.SusFetched) & " SU's) in " & oTotals.WusFetchedTimes & " times"
            ss1lbl4.Text = Num(oTotals.WusFlushed) & " WU's (" & Num(oTotals.SusFlushed) & " SU's) in " & oTotals.WusFlushedTimes & " times"
            ss1lbl5.Text = oTotals.Responding & "/" & oTotals.Clients & " online"
            ss1lbl5.Visible = True
            '
            ss2lbl1.Text = "Multi Time"
            ss2lbl2.Text = "Multi Time"
            ss2lbl2.ToolTipText = ""
            ss2lbl3.Text = "Multi Key"
            ss2lbl3.ToolTipText = "Multiple clients"
            ss2lbl4.Text = FormatKeyRate(oTotals.LastRateKeysPs, "k")
            ' The tooltip adds a per-day estimate derived from the same fleet rate, converted to
            ' Long for formatting.
            ss2lbl4.ToolTipText = "Fleet last average rate" & Environment.NewLine & "SU's a day: " & Num(CLng(SusPerDay(oTotals.LastRateKeysPs)))
            '
            SetProgress(pgbTodo, oTotals.SuTodo, Math.Max(oTotals.SuMaxTodo, oTotals.SuTodo))
            ' The done bar's maximum is at least done plus to-do; with done 30, to-do 10 and a
            ' recorded max of 25, the bar shows 30 of 40.
            SetProgress(pgbDone, oTotals.SuDone, Math.Max(oTotals.SuMaxDone, oTotals.SuDone + oTotals.SuTodo))
            ' The fraction uses the same denominator as the done bar, so the bar, the percent
            ' label and the taskbar agree; 30 of 40 gives 0.75, a taskbar value of 75 and a label
            ' of "75.00%".
            Dim dFraction As Double = SafeFraction(oTotals.SuDone, Math.Max(oTotals.SuMaxDone, oTotals.SuDone + oTotals.SuTodo))
            _taskbarValue = CInt(dFraction * 100.0)
            '
            Dim sEta As String = ""
            ' An ETA is shown only for a positive remaining time; the milliseconds are computed as
            ' a Double and clamped to Long.MaxValue before CLng, because CLng throws
            ' OverflowException on a Double outside the Long range.
            If oTotals.SecondsToComplete > 0 Then
                sEta = " " & Clock(If(oTotals.SecondsToComplete * 1000.0 >= Long.MaxValue, Long.MaxValue, CLng(oTotals.SecondsToComplete * 1000.0)), False, False, True, True)
            End If
            lblTodo.Text = "Todo: " & Num(oTotals.WuTodo) & " WU's (" & Num(oTotals.SuTodo) & " SU's)" & sEta
            lblDone.Text = "Done: " & Num(oTotals.WuDone) & " WU's (" & Num(oTotals.SuDone) & " SU's) " & dFraction.ToString("0.00%", CultureInfo.CurrentCulture)
            '
            Select Case oTotals.WorstState
                Case ClientRunState.Paused
                    SetTrayIcon("pause", Function() My.Resources.dnet_cow_128_pause)
                    _taskbarState = TaskbarState.Paused
                Case ClientRunState.Stopped
                    SetTrayIcon("stopped", Function() My.Resources.dnet_cow_128_stopped)
                    _taskbarState = TaskbarState.Error
                Case Else
                    If oTotals.AnyUnreachable Then
                        SetTrayIcon("exclamation", Function() My.Resources.dnet_cow_128_exlamation)
                        _taskbarState = TaskbarState.Indeterminate
                    Else
                        TrayIcon1.Icon = Icon
                        _taskbarState = TaskbarState.Normal
                    End If
            End Select
            ' Called after both _taskbarState and _taskbarValue have been set, so the taskbar
            ' shows this render's state and value together.
            ApplyTaskbar()
            '
            SetNotifyIconText(TrayIcon1, lblDone.Text & Environment.NewLine & lblTodo.Text)
            TrayIcon1.Visible = True
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "FrmMain: RenderFleet", "")
            ss3lbl1.Text = "Err..."
        End Try
    End Sub
#End Region


#Region "tray"

    ' reuse a cached icon from a bitmap key; fallback to this form icon
    Private Sub SetTrayIcon(sKey As String, oFactory As Func(Of Bitmap))
        ' The key names the icon variant and the factory supplies the bitmap resource for it.
        Dim oIco As Icon = CtrlIcons.FromBitmap(sKey, oFactory)
        TrayIcon1.Icon = If(oIco, Icon)
    End Sub

    ''' <summary>
    ''' Applies the stored state and then the percent (out of 100) to this form's window handle; any
    ''' failure is swallowed, so taskbar progress never interrupts rendering.
    ''' </summary>
    Private Sub ApplyTaskbar()
        Try
            TaskBarProgressWrapper.SetState(Handle, _taskbarState)
            TaskBarProgressWrapper.SetValue(Handle, _taskbarValue, 100)
        Catch oEx As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Compares the current client's summary and to-do counts with the baselines from the previous
    ''' refresh, adds newly finished units to the running totals, and shows one tray balloon when
    ''' the total reaches BalloonEveryWus, then clears the totals.
    ''' </summary>
    Private Sub HandleBalloon()
        ' With balloons off, the counters are cleared and the baselines follow the live counts, so
        ' turning balloons on later does not report the whole backlog as one burst.
        If Not ShowBalloon Then
            _alertWus = 0
            _doneList = ""
            _suSinceBalloon = 0
            _lastSummaryWus = CurrentClient.Data.WusSummary
            _lastTodoWus = CurrentClient.Data.WusTodo
            Exit Sub
        End If

        Try
            Dim oCd As ServiceData = CurrentClient.Data
            ' A refresh in which neither count moved adds nothing and keeps the baselines
            ' unchanged.
            If oCd.WusSummary = _lastSummaryWus AndAlso oCd.WusTodo = _lastTodoWus Then Exit Sub
            ' A falling summary count is clamped to zero rather than subtracted; for example, 100
            ' followed by 97 adds 0, and the baseline still moves to 97.
            Dim lDelta As Long = oCd.WusSummary - _lastSummaryWus
            If lDelta < 0 Then lDelta = 0
            _alertWus += lDelta
            _lastSummaryWus = oCd.WusSummary
            _lastTodoWus = oCd.WusTodo
            ' A refresh that changed only the to-do count finished no WU, so it adds no SU's or name.
            If lDelta > 0 Then _suSinceBalloon += oCd.SusLastWuDone
            #Disable Warning BC42016 ' Conversion from ... to ... may be a narrowing conversion
            ' The cap is tested after adding this refresh's delta, so the refresh that pushes the
            ' total to 15 already appends "[...]" instead of its own name.
            If _alertWus < 15 Then
                If lDelta > 0 AndAlso Not oCd.WuInfoLast.Length = 0 Then
                    _doneList &= If(_doneList.Length > 0, ", ", "") & oCd.WuInfoLast
                End If
            Else
                If _doneList.Contains("[...]") = False Then _doneList &= "[...]"
            End If
            ' The balloon waits until enough units have accumulated; with BalloonEveryWus at 5,
            ' refreshes adding 2, 2 and 1 show it on the third.
            If _alertWus < BalloonEveryWus Then Exit Sub
            ' No balloon while the client reports neither done nor to-do units; the accumulated
            ' totals are kept for a later refresh.
            If oCd.WusDone = 0 AndAlso oCd.WusTodo = 0 Then Exit Sub
            #Enable Warning BC42016 ' Conversion from ... to ... may be a narrowing conversion
            With TrayIcon1
                .BalloonTipTitle = My.Application.Info.Title & " :: WU done"
                .BalloonTipIcon = ToolTipIcon.Info
                .BalloonTipText = "Completed " & _doneList & " (" & Num(_suSinceBalloon) & " SU's) @ " & FormatKeyRate(oCd.LastRateKeysPs, "k")
                ' ShowBalloonTip takes milliseconds, hence the conversion from seconds.
                .ShowBalloonTip(BalloonSeconds * 1000)
            End With
            ' The totals are cleared only after a balloon was actually shown.
            _alertWus = 0
            _doneList = ""
            _suSinceBalloon = 0
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "FrmMain: HandleBalloon", "")
        End Try
    End Sub

#End Region

#Region "MegaFlush extra"

    ''' <summary>
    ''' While the MegaFlush setting is on and its date lies in the future, the flush and update
    ''' menus are disabled and the info item is enabled. Once the date is reached, the user is
    ''' optionally told, the flag is cleared both locally and on the service, and the menus return
    ''' to their default state.
    ''' </summary>
    Private Sub CheckMegaFlushWindow()
        Try
            Dim oIni As ServiceSetting = CurrentClient.Setting
            ' Today is compared with the date part only, so the window ends at the start of the
            ' MegaFlush day: a date of tomorrow is still inside the window, while a date of today
            ' is already over.
            If oIni.MegaFlush AndAlso Today < oIni.MegaFlushdate.Date Then
                'we are in the mega flush window
                MnuCtrlServiceBuffersFlush.Enabled = False
                MnuCtrlServiceBuffersUpdate.Enabled = False
                MnuCtrlServiceMegaFlushInfo.Enabled = True
                Exit Sub
            End If
            If oIni.MegaFlush Then
                'window ended
                If MegaFlushWarning Then
                    With Me.TrayIcon1
                        .BalloonTipTitle = My.Application.Info.Title & " :: MegaFlush"
                        .BalloonTipIcon = ToolTipIcon.Info
                        .BalloonTipText = "The mega flush period is over. The flush menus are enabled again."
                        .ShowBalloonTip(BalloonSeconds * 1000)
                    End With
                End If
                ' Clearing the local copy makes later checks against this settings object skip the
                ' branch, so the end-of-window balloon is not repeated.
                oIni.MegaFlush = False
                ' The service call is not awaited; Observe only logs a failure, and the local flag
                ' stays cleared either way.
                Observe(DnetcServiceClient.SetSettingAsync(CurrentClient.IP, "megaflush", False, Nothing), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: clear megaflush", ""))
            End If
            'the default
            MnuCtrlServiceBuffersFlush.Enabled = True
            MnuCtrlServiceBuffersUpdate.Enabled = True
            MnuCtrlServiceMegaFlushInfo.Enabled = False
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "FrmMain: CheckMegaFlushWindow", "")
        End Try
    End Sub

#End Region

#Region "Context menu"

    ''' <summary>
    ''' Returns the first non-empty value, checking the keys in the listed order; for example, a
    ''' reply with an empty Message and a Status of "ok" yields "ok". When the reply parsed no
    ''' values at all, a non-empty body under 400 characters is returned trimmed; otherwise the
    ''' result is empty.
    ''' </summary>
    Public Shared Function ReplyText(oReply As ServiceReply) As String
        Dim sKeys() As String = ({"Message", "Result", "Status", "Info", "State", "PauseReasons", "Reasons", "Paused"})
        For Each sKey As String In sKeys
            Dim sVal As String = oReply.sValue(sKey, "")
            If sVal.Length > 0 Then
                Return sVal
            End If
        Next
        If oReply.Values.Count = 0 AndAlso oReply.Body.Length > 0 AndAlso oReply.Body.Length < 400 Then
            Return oReply.Body.Trim
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Observe logs any fault of the returned task under "FrmMain: " followed by the command text.
    ''' </summary>
    Private Sub RunCommand(sCommand As String, sTitle As String)
        Observe(CommandAsync(sCommand, sTitle, True), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: " & sCommand))
    End Sub

    Private Sub StartClientToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StartClientToolStripMenuItem.Click
        RunCommand("start", "Start client")
    End Sub

    Private Sub StopDNETClientToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StopDNETClientToolStripMenuItem.Click
        If MessageBox.Show("Stop the dnetc client on " & CurrentClient.IP & "?", "Stop client", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo Then Exit Sub
        RunCommand("stop", "Stop client")
    End Sub

    Private Sub RestartDNETClientToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestartDNETClientToolStripMenuItem.Click
        RunCommand("restart", "Restart client")
    End Sub

    Private Sub InstallDNETClientAsServiceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InstallDNETClientAsServiceToolStripMenuItem.Click
        RunCommand("install", "Install client as service")
    End Sub

    Private Sub UninstallDNETClientAsServiceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UnisntallDNETClientAsServiceToolStripMenuItem.Click
        RunCommand("uninstall", "Uninstall client service")
    End Sub

    Private Sub PauseDNETClientToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PauseDNETClientToolStripMenuItem.Click
        RunCommand("pause", "Pause client")
    End Sub

    Private Sub UnpauseDNETClientToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UnpauseDNETClientToolStripMenuItem.Click
        RunCommand("unpause", "Unpause client")
    End Sub

    Private Sub MnuCtrlServiceBuffersFetch_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceBuffersFetch.Click
        RunCommand("fetch", "Buffer fetch")
    End Sub

    Private Sub MnuCtrlServiceBuffersFlush_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceBuffersFlush.Click
        If MessageBox.Show("Flush the buffers on " & CurrentClient.IP & "?", "Buffer flush", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = vbNo Then Exit Sub
        RunCommand("flush", "Buffer flush")
    End Sub

    Private Sub MnuCtrlServiceBuffersUpdate_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceBuffersUpdate.Click
        If MessageBox.Show("Run a full update (flush and fetch) on " & CurrentClient.IP & "?", "Buffer update", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            RunCommand("update", "Buffer update")
        End If
    End Sub

    Private Sub MnuCtrlServiceShutdown_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceShutdown.Click
        If MessageBox.Show("Shut down the controller service on " & CurrentClient.IP & "?", "Controller service shutdown", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo Then Exit Sub
        ' The service menu is disabled as soon as the shutdown command is sent, without waiting
        ' for its result.
        RunCommand("unloadme", "Controller service shutdown")
        MnuCtrlService.Enabled = False
    End Sub

    Private Sub MnuCtrlServiceMegaFlushInfo_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceMegaFlushInfo.Click
        FrmMegaFlush.ShowDialog()
        ' Disposing the default instance makes the next use through My.Forms create a fresh form
        ' instead of reusing a closed one.
        FrmMegaFlush.Dispose()
    End Sub

    Private Sub SysMnuReset_Click(sender As Object, e As EventArgs) Handles sysMnuReset.Click
        RunCommand("resetpeaks", "Reset peaks")
    End Sub

    ''' <summary>
    ''' SelectedIndexChanged also fires when the selection is changed from code, and each firing
    ''' sends the setting command.
    ''' </summary>
    Private Sub CbProject_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbProject.SelectedIndexChanged
        ' The item text is the service's project value: rc5-72, ogr-ng or auto.
        RunCommand("setting s:project=" & CbProject.Text, "Project")
    End Sub

    Private Sub MnuCtrlRefresh_Click(sender As Object, e As EventArgs) Handles mnuCtrlRefresh.Click
        RefreshData()
    End Sub

    Private Sub MnuCtrlExit_Click(sender As Object, e As EventArgs) Handles mnuCtrlExit.Click, sysMnuExit.Click
        ' Closing the main form runs FrmMain_FormClosing and then ends the program.
        Close()
    End Sub

    ''' <summary>
    ''' Leaves fleet mode; the two menu checkmarks act as a radio pair and are kept in step by hand
    ''' here and in the fleet handler.
    ''' </summary>
    Private Sub MnuNetPC_Click(sender As Object, e As EventArgs) Handles mnuNetPC.Click
        _fleetView = False
        mnuNetPC.Checked = True
        mnuNetPCAll.Checked = False
        RenderSingleClient()
        RefreshData()
    End Sub

    ''' <summary>
    ''' Sets the caption base that RenderFleet decorates, and disables the service menu through
    ''' UpdateServiceMenu before the refresh starts.
    ''' </summary>
    Private Sub MnuNetPCAll_Click(sender As Object, e As EventArgs) Handles mnuNetPCAll.Click
        _fleetView = True
        _frameCaption = "All PCs"
        mnuNetPCAll.Checked = True
        mnuNetPC.Checked = False
        UpdateServiceMenu()
        RefreshData()
    End Sub

    'edits the NetPC list, one "name=host" a line
    Private Sub MnuNetworkConfig_Click(sender As Object, e As EventArgs) Handles mnuNetworkConfig.Click
        ' Using disposes the dialog and its child controls on every path, including the early Exit
        ' Sub on cancel.
        Using oDlg As New Form With {.Text = "Network PCs (name=host a line)", .Size = New Size(400, 300), .StartPosition = FormStartPosition.CenterParent}
            Dim txtList As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill,
                .Text = String.Join(Environment.NewLine, NetPcs.Select(Function(oPc) oPc.Name & "=" & oPc.Host))}
            Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            oDlg.Controls.AddRange({txtList, New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}, cmdCancel})
            ' Setting CancelButton lets Escape close the dialog with Cancel.
            oDlg.CancelButton = cmdCancel
            If oDlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Lines without a name or a host are dropped, as LoadNetPcs drops them.
            NetPcs.Clear()
            For Each sLine As String In txtList.Lines
                ' Splitting at the first "=" only keeps any later "=" in the host; "lab=pc=2"
                ' gives the name "lab" and the host "pc=2".
                Dim sParts() As String = sLine.Split({"="c}, 2)
                If sParts.Length = 2 AndAlso sParts(0).Trim.Length > 0 AndAlso sParts(1).Trim.Length > 0 Then NetPcs.Add(New NetPcEntry(sParts(0).Trim, sParts(1).Trim))
            Next
            ' The rebuilt list is persisted immediately.
            SaveNetPcs()
        End Using
    End Sub

    ''' <summary>
    ''' In fleet mode the service menu is disabled. Otherwise an empty service version means nothing
    ''' is loaded, and a known version enables the menu, with the extra items enabled only when
    ''' DataVersion is above LegacyVersion. CtrlServExtra is left as it was in the other two
    ''' branches.
    ''' </summary>
    Private Sub UpdateServiceMenu()
        If _fleetView Then
            MnuCtrlService.Text = "S&ervice [Multi]"
            MnuCtrlService.Enabled = False
            Exit Sub
        End If
        If String.IsNullOrEmpty(CurrentClient.ServiceVersion) Then
            MnuCtrlService.Text = "S&ervice [not loaded]"
            MnuCtrlService.Enabled = False
        Else
            MnuCtrlService.Text = "S&ervice [" & CurrentClient.ServiceVersion & "]"
            MnuCtrlService.Enabled = True
            If CurrentClient.DataVersion > ServiceCapabilities.LegacyVersion Then
                CtrlServExtra.Enabled = True
            Else
                CtrlServExtra.Enabled = False
            End If
        End If
    End Sub

    Private Sub MnuCtrlServiceGetLogFile_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceGetLogFile.Click
        ' The download runs unawaited; Observe logs a failure under the command name.
        Observe(DownloadAndOfferAsync("getlog", "dnetc.log", "Get dnetc log"), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: getlog", ""))
    End Sub

    Private Sub MnuCtrlServiceGetServiceLog_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceGetServiceLog.Click
        Observe(DownloadAndOfferAsync("getservicelog", "service.log", "Get service log"), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: getservicelog", ""))
    End Sub

    Private Sub MnuCtrlDnetcConfigIni_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcConfigIni.Click
        Observe(DownloadAndOfferAsync("getdnetini", "dnetc.ini", "Get dnetc ini"), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: getdnetini", ""))
    End Sub

    Private Sub MnuCtrlServiceGetBufferList_Click(sender As Object, e As EventArgs) Handles MnuCtrlServiceGetBufferList.Click
        ' The buffer list runs unawaited; Observe logs any failure.
        Observe(ShowBufferListAsync(), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: bufferlist", ""))
    End Sub

    Private Sub MnuUpdateService_Click(sender As Object, e As EventArgs) Handles MnuUpdateService.Click
        ' The service update runs unawaited; Observe logs any failure.
        Observe(UpdateServiceAsync(), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: UpdateServiceAsync", ""))
    End Sub

    'take a fast look at the local dnetc.exe binary
    Private Sub RunLocalDnetc(sArguments As String)
        ' Remote clients are refused with a message, because the executable path below refers to
        ' this machine's disk.
        If CurrentClient.IsLocal = False Then
            MessageBox.Show("This only works for the local client.", "dnetc", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The executable path is the client folder plus the configured executable name with ".exe"
        ' appended.
        Dim sExe As String = Path.Combine(CurrentClient.DNET_Path, CurrentClient.DNET_ExeName & ".exe")
        If File.Exists(sExe) = False Then
            MessageBox.Show("Cannot find the dnetc client:" & Environment.NewLine & sExe, "dnetc", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Try
            ' UseShellExecute is False, so the executable is started directly with the client
            ' folder as its working directory; start failures are both logged and shown to the
            ' user.
            Dim oPsi As New ProcessStartInfo(sExe, sArguments)
            oPsi.WorkingDirectory = CurrentClient.DNET_Path
            oPsi.UseShellExecute = False
            Process.Start(oPsi)
        Catch ex As System.Exception
            Logging.DumpStringTofile(ex, "FrmMain: RunLocalDnetc " & sArguments, "")
            MessageBox.Show("Could not start dnetc:" & Environment.NewLine & ex.Message, "dnetc", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MnuCtrlDnetcHelp_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcHelp.Click
        RunLocalDnetc("-help")
    End Sub

    Private Sub MnuCtrlDnetcConfig_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcConfig.Click
        RunLocalDnetc("-config")
    End Sub

    Private Sub MnuCtrlDnetcCGPUInfo_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcCGPUInfo.Click
        ' Two separate processes are started one after the other; Process.Start does not wait for
        ' the first to finish.
        RunLocalDnetc("-cpuinfo")
        RunLocalDnetc("-gpuinfo")
    End Sub

    Private Sub MnuCtrlDnetcStress_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcStress.Click
        ' The pause call and the benchmark call are both started without waiting, so this code
        ' does not order their effects.
        RunLocalDnetc("-pause")
        RunLocalDnetc("-bench")
    End Sub

    Private Sub MnuCtrlDnetcBenchAllAll_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcBenchAllAll.Click
        RunLocalDnetc("-pause")
        RunLocalDnetc("-benchmark2")
    End Sub

    Private Sub MnuCtrlDnetcBenchRc5All_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcBenchRc5All.Click
        RunLocalDnetc("-pause")
        RunLocalDnetc("-benchmark2 rc5-72")
    End Sub

    Private Sub MnuCtrlDnetcBenchRc5Sel_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcBenchRc5Sel.Click
        RunLocalDnetc("-pause")
        ' The core id comes from the current client's last data.
        RunLocalDnetc("-benchmark2 rc5-72 " & CurrentClient.Data.CoreId)
    End Sub

    Private Sub MnuCtrlDnetcBenchOgrAll_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcBenchOgrAll.Click
        RunLocalDnetc("-pause")
        RunLocalDnetc("-benchmark2 ogr-ng")
    End Sub

    Private Sub MnuCtrlDnetcBenchOgrSel_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcBenchOgrSel.Click
        RunLocalDnetc("-pause")
        RunLocalDnetc("-benchmark2 ogr-ng " & CurrentClient.Data.CoreId)
    End Sub

    Private Sub MnuCtrlDnetcOpen_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcOpen.Click
        ' Does nothing for a remote client or a missing folder.
        If CurrentClient.IsLocal AndAlso Directory.Exists(CurrentClient.DNET_Path) Then
            OpenFolder(CurrentClient.DNET_Path)
        End If
    End Sub

    Private Sub MnuCtrlLocalLogs_Click(sender As Object, e As EventArgs) Handles MnuCtrlLocalLogs.Click
        OpenFolder(Path.Combine(Application.StartupPath, "logs"))
    End Sub

    ''' <summary>
    ''' Creates the folder first so that Explorer opens an existing path; the path is quoted so
    ''' spaces survive as one argument.
    ''' </summary>
    Private Sub OpenFolder(sFolder As String)
        Try
            If Directory.Exists(sFolder) = False Then
                Directory.CreateDirectory(sFolder)
            End If
            Dim oPsi As New ProcessStartInfo("explorer.exe", """" & sFolder & """")
            oPsi.UseShellExecute = True
            Process.Start(oPsi)
        Catch ex As System.Exception
            Logging.DumpStringTofile(ex, "FrmMain: OpenFolder " & sFolder, "")
        End Try
    End Sub

    Private Sub MnuCtrlLocalImport_Click(sender As Object, e As EventArgs) Handles MnuCtrlLocalImport.Click
        FrmImport.Show()
        FrmImport.BringToFront()
    End Sub

    Private Sub MnuCtrlSettings2_Click(sender As Object, e As EventArgs) Handles mnuCtrlSettings2.Click
        FrmSettings.ShowDialog()
        ' Disposing the default instance means the next opening builds a fresh settings form.
        FrmSettings.Dispose()
        'in case the data refresh changed
        _secondsUntilRefresh = Math.Min(_secondsUntilRefresh, DataRefreshSeconds)
    End Sub

    Private Sub SysMnuSettings_Click(sender As Object, e As EventArgs) Handles sysMnuSettings.Click
        ' Reuses the settings handler so both menus behave the same.
        MnuCtrlSettings2_Click(Me, e)
    End Sub

    Private Sub MnuCtrlSettingsDebug_Click(sender As Object, e As EventArgs) Handles mnuCtrlSettingsDebug.Click
        FrmDebug.Show()
        FrmDebug.BringToFront()
    End Sub

    Private Sub CtrlServiceRTLV_Click(sender As Object, e As EventArgs) Handles CtrlServiceRTLV.Click
        FrmLogViewer.Show()
        FrmLogViewer.BringToFront()
    End Sub

    Private Sub CtrlServBcp_Click(sender As Object, e As EventArgs) Handles mnuCtrlDnetcCfgPanel.Click, CtrlServBcp.Click
        FrmDnetcCfg.ShowDialog()
        FrmDnetcCfg.Dispose()
    End Sub

    Private Sub MnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click
        ' The about form is hidden, switched to English and shown again, so an already open
        ' instance is reused rather than duplicated.
        With FrmInfo
            .Hide()
            .Language = FrmInfo.Lang.English
            .Show()
        End With
    End Sub

    Private Sub MnuHelpHistory_Click(sender As Object, e As EventArgs) Handles mnuHelpHistory.Click
        frmHistory.Show()
        frmHistory.BringToFront()
    End Sub

    Private Sub MnuHelpReadme_Click(sender As Object, e As EventArgs) Handles mnuHelpReadme.Click
        ' The readme name comes from the application title with spaces turned into underscores; a
        ' title of "Ctrl App" gives "readme_Ctrl_App.txt" in the startup folder.
        Dim sFile As String = Path.Combine(Application.StartupPath, "readme_" & My.Application.Info.Title.Replace(" ", "_") & ".txt")
        If Not File.Exists(sFile) Then
            Logging.WriteLine("Readme file does not exist: " & sFile)
            MessageBox.Show("Cannot find the readme file:" & Environment.NewLine & sFile, "Readme not found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Dim oPsi As New ProcessStartInfo(sFile)
            oPsi.UseShellExecute = True
            Process.Start(oPsi)
        Catch ex As System.Exception
            Logging.DumpStringTofile(ex, "FrmMain: MnuHelpReadme", "")
        End Try
    End Sub

    Private Sub MnuHelpUpdate_Click(sender As Object, e As EventArgs) Handles mnuHelpUpdate.Click
        Try
            ' Shell-executes the update page address with the program version from VersionX(True)
            ' appended, so it opens in the default handler.
            Dim oPsi As New ProcessStartInfo("http://updates.example/prg_update.php?p=20&v=" & VersionX(True))
            oPsi.UseShellExecute = True
            Process.Start(oPsi)
        Catch ex As System.Exception
            Logging.DumpStringTofile(ex, "FrmMain: MnuHelpUpdate", "")
        End Try
    End Sub

    Private Sub Ss2lbl4_Click(sender As Object, e As EventArgs) Handles ss2lbl4.Click
        ' In fleet mode the label shows fleet totals, while CurrentClient holds only one client,
        ' so copying is skipped.
        If _fleetView Then Exit Sub
        CopyWithBalloon("Last average rate: " & CurrentClient.Data.LastAvarageRate, "Last average rate copied to the clipboard")
    End Sub

    Private Sub Ss3lbl6_Click(sender As Object, e As EventArgs) Handles ss3lbl6.Click
        If _fleetView Then Exit Sub
        CopyWithBalloon("Summary rate: " & CurrentClient.Data.SummaryrateInfo, "Summary rate copied to the clipboard")
    End Sub

    Private Sub PgbDone_Click(sender As Object, e As EventArgs) Handles pgbDone.Click
        CopyWithBalloon("Stats units in buffer-out: " & CurrentClient.Data.SusDone, "Stats units done copied to the clipboard")
    End Sub

    ''' <summary>
    ''' A clipboard failure, such as the clipboard being held by another process, is logged and no
    ''' balloon is shown.
    ''' </summary>
    Private Sub CopyWithBalloon(sText As String, sNotice As String)
        Try
            Clipboard.SetText(sText)
        Catch ex As Exception
            Logging.WriteLine("FrmMain: clipboard: " & ex.Message)
            Return
        End Try
        With Me.TrayIcon1
            .BalloonTipTitle = My.Application.Info.Title & " :: Clipboard"
            .BalloonTipIcon = ToolTipIcon.Info
            .BalloonTipText = sNotice
            .ShowBalloonTip(BalloonSeconds * 1000)
        End With
    End Sub

    ''' <summary>
    ''' Runs the external HTML converter only when WriteHtml is on and the converter exists in the
    ''' startup folder. It passes -o for the output path, -s for the startup folder and -p for "ogr"
    ''' or "rc5" (any project other than ogr_ng maps to "rc5"), starts it without a window and does
    ''' not wait for it.
    ''' </summary>
    Private Sub WriteHtmlIfWanted()
        Try
            If WriteHtml = False Then Exit Sub
            Dim sExe As String = Path.Combine(Application.StartupPath, "DNETC_2_html.exe")
            If File.Exists(sExe) = False Then Exit Sub
            Dim sArgs As String = "-o:""" & HtmlPath & """" & " -s:""" & Application.StartupPath & """" & " -p:" & If(CurrentClient.Project = CrunchType.ogr_ng, "ogr", "rc5")
            Dim oPsi As New ProcessStartInfo(sExe, sArgs)
            oPsi.WorkingDirectory = Application.StartupPath
            oPsi.UseShellExecute = False
            oPsi.CreateNoWindow = True
            Process.Start(oPsi)
        Catch ex As System.Exception
            Logging.DumpStringTofile(ex, "FrmMain: WriteHtmlIfWanted", "")
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Formats with group separators in the current culture; 1234567 becomes "1,234,567" under
    ''' en-US.
    ''' </summary>
    Private Shared Function Num(lValue As Long) As String
        Return lValue.ToString("#,##0", CultureInfo.CurrentCulture)
    End Function


    '====================== Form Designer ======================
    Public Sub New()
        InitializeComponent()
        ' A ReadOnly field can be assigned only in the constructor, and it is done after
        ' InitializeComponent, before any event handler can run.
        Logging = New DebugWriter("dnetc_ser_ctrl_console")
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base Dispose runs even when disposing the component list throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ss1lbl5 As ToolStripStatusLabel
    Friend WithEvents CtrlServExtra As ToolStripMenuItem
End Class
