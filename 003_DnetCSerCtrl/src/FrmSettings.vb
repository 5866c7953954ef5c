' Settings form that shows the local controller options, and the service options of the currently
' selected client, in check boxes, scroll bars and a date picker. LoadData fills the controls and
' then records a Signature string as the baseline. Every change handler afterwards compares a
' fresh Signature with that baseline to decide whether Save is enabled, and the _loading flag
' mutes this check during bulk updates. Saving writes everything to CtrlSettings and the Windows
' Run key, then sends the client options to the service one at a time. The same form also runs and
' opens the external HTML stats generator.
Imports System.IO
Imports Microsoft.Win32

Public Class FrmSettings

    ''' <summary>
    ''' Starts True so that change events raised before Load finishes cannot enable Save against the
    ''' still empty baseline.
    ''' </summary>
    Private _loading As Boolean = True
    ''' <summary>
    ''' Pipe-joined snapshot of all control values, taken after a load or a successful save; BtnSave
    ''' is enabled only while the current Signature differs from it.
    ''' </summary>
    Private _baseline As String = ""
    ''' <summary>
    ''' Cancelled when the form closes, so a remote save still in progress stops before sending its
    ''' next setting.
    ''' </summary>
    Private _cancel As New Threading.CancellationTokenSource

    Private Sub FrmSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Location = FrmMain.Location
        LoadData()
    End Sub

    Private Sub FrmSettings_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' LoadData has already taken the baseline, so this normally leaves Save disabled unless
        ' something changed the controls after it.
        _loading = False
        CheckSaveState()
    End Sub

    Private Sub FrmSettings_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Cancelling a source that is already disposed throws ObjectDisposedException, which
            ' is ignored here.
            _cancel.Cancel()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    'pours both the local settings and the active client's values into the controls
    Public Sub LoadData()
        ' Every Checked or Value assignment below raises its change handler; the flag keeps
        ' CheckSaveState from running on each of them.
        _loading = True
        Try
            'sync settings is only of value when a remote client is in the loop
            BtnLoad.Enabled = (CurrentClient.DataLoaded AndAlso Not CurrentClient.IsLocal)

            'loads the local (control-level) settings first, they apply no matter what
            chkAutoStart.Checked = CtrlSettings.AutoStart
            chkBalloon.Checked = CtrlSettings.ShowBalloon
            chkRefreshAll.Checked = CtrlSettings.RefreshAllPcs
            chkStartMin.Checked = CtrlSettings.StartMinimised
            chkMfWarning.Checked = CtrlSettings.MegaFlushWarning
            chk2html.Checked = CtrlSettings.WriteHtml
            ' An empty stored path falls back to the program folder, so the box and the Signature
            ' never hold an empty directory.
            txtHtmlDir.Text = If(CtrlSettings.HtmlPath.Length > 0, CtrlSettings.HtmlPath, Application.StartupPath)

            UiHelpers.SetValueClamped(hsBalloonTip, CtrlSettings.BalloonEveryWus)
            UiHelpers.SetValueClamped(hsToolTipTime, CtrlSettings.BalloonSeconds)
            UiHelpers.SetValueClamped(hsRefresh, CtrlSettings.DataRefreshSeconds)

            ' Without loaded client data the whole client tab is disabled, and its controls keep
            ' whatever values they already had.
            If Not CurrentClient.DataLoaded Then
                TpClientSettings.Enabled = False
            Else
                'client settings only make sense when a client is active
                TpClientSettings.Enabled = True
                Dim s As ServiceSetting = CurrentClient.Setting
                ' Order matters here: if both AutoFlush and MegaFlush are stored as on, setting
                ' chkMf afterwards fires Interlocked_CheckedChanged with sender chkMf, and that
                ' handler clears chkAutoFlush, so MegaFlush wins.
                chkAutoFlush.Checked = s.AutoFlush
                chkBackup.Checked = s.BackUp
                chkCleanLog.Checked = s.CleanLog
                CbLowBuffer.Checked = s.LowBuffer
                chkMf.Checked = s.MegaFlush
                CbMfOut.Checked = s.MegaFlushOutEnabled

                UiHelpers.SetValueClamped(hsAutoFlush, s.AutoFlushVal)
                UiHelpers.SetValueClamped(hsBackup, s.BackUpTime)
                UiHelpers.SetValueClamped(hsbFetchLevel, s.FetchLevel)
                UiHelpers.SetValueClamped(HsOutbuffer, s.MegaFlushOut)
                ' With MegaFlush off, the picker shows a default of today plus 90 days instead of
                ' the stored date; SetPickerDate keeps it inside the picker limits.
                SetPickerDate(If(s.MegaFlush, s.MegaFlushdate, DateTime.Today.AddDays(90)))
            End If

            RefreshAllCaptions()
            ApplyInterlocks()
            ' Runs after the values are loaded because it may uncheck chk2html when the generator
            ' is missing, and that unchecked state then goes into the baseline.
            ApplyHtmlModuleState()
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmSettings: LoadData", "")
            MessageBox.Show("Could not load the settings:" & Environment.NewLine & ex.Message, "Settings",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _loading = False
        End Try
        ' Taken after the Finally block even when loading failed part way, so whatever the
        ' controls show at that point counts as unchanged.
        _baseline = Signature()
        BtnSave.Enabled = False
    End Sub

    'Checks for DNETc 2 HTML next to the program. Without it writing html is pointless.
    Private Sub ApplyHtmlModuleState()
        Dim exe As String = Path.Combine(Application.StartupPath, "DNETC_2_html.exe")
        ' When the generator is missing, the HTML option and both of its buttons are disabled, and
        ' the check box is cleared, so the option cannot be saved as on.
        If Not File.Exists(exe) Then
            chk2html.Text = "DNETc 2 HTML not in folder"
            chk2html.Enabled = False
            chk2html.Checked = False
            cmdTest.Enabled = False
            cmdShow.Enabled = False
            Return
        End If
        'give back its version on the checkbox caption
        Dim ver As String = ""
        Try
            ' Any failure while reading the version only drops the version from the caption; the
            ' module stays usable.
            ver = modInfo.GetFileVersionInfo(exe)
        Catch ex As Exception
            ver = ""
        End Try
        chk2html.Text = "DNETc 2 HTML" & If(ver.Length > 0, " [" & ver & "]", "")
        chk2html.Enabled = True
        cmdTest.Enabled = True
        cmdShow.Enabled = True
    End Sub

    Private Sub SetPickerDate(dtWanted As DateTime)
        'clamp the date so it stays inside the picker its own limits
        Dim d As DateTime = dtWanted
        ' Assigning a date outside MinDate and MaxDate to a DateTimePicker throws, so the wanted
        ' date is clamped first.
        If d < DateTimePicker1.MinDate Then d = DateTimePicker1.MinDate
        If d > DateTimePicker1.MaxDate Then d = DateTimePicker1.MaxDate
        DateTimePicker1.Value = d
    End Sub

    'keeps all the live labels on the actual value of the scrollbars
    Private Sub RefreshAllCaptions()
        chkBalloon.Text = "Show balloon tip every " & hsBalloonTip.Value & " WU's"
        lblToolTipTim.Text = "Show Balloon Tip time: " & hsToolTipTime.Value & " s"
        chkAutoFlush.Text = "AutoFlush if buffer-out is greater than " & hsAutoFlush.Value.ToString("#,##0",
                            System.Globalization.CultureInfo.CurrentCulture) & " WU's"
        chkBackup.Text = "Take Backup every " & hsBackup.Value & " WU's"
        lblFetchLvl.Text = "AutoFetch level " & hsbFetchLevel.Value & " WU's"
        ' The multiplication is done in Long because an Integer result would overflow once the
        ' scroll bar passes 2147; for example, a value of 5 is shown as 5,000,000 with the current
        ' culture's grouping.
        CbMfOut.Text = "Rename outbuffer when " & (HsOutbuffer.Value * 1000000L).ToString("#,##0",
                       System.Globalization.CultureInfo.CurrentCulture) & " SU's is reached"
        Dim sRefresh As String = "Refresh Rate of data: " & hsRefresh.Value & " seconds"
        ' For example, 125 seconds gives "Refresh Rate of data: 125 seconds (2:05)"; values below
        ' 60 get no minutes suffix.
        If hsRefresh.Value >= 60 Then
            sRefresh &= " (" & (hsRefresh.Value \ 60) & ":" & (hsRefresh.Value Mod 60).ToString("00") & ")"
        End If
        lblRefresh.Text = sRefresh
    End Sub

    'enable and disable the dependent options
    Private Sub ApplyInterlocks()
        hsBackup.Enabled = chkBackup.Checked
        hsAutoFlush.Enabled = chkAutoFlush.Checked
        ' MegaFlush and AutoFlush disable each other, so at most one of the two can be switched on
        ' from the UI; with both off, both are enabled.
        chkMf.Enabled = Not chkAutoFlush.Checked
        chkAutoFlush.Enabled = Not chkMf.Checked
        chkMfWarning.Enabled = chkMf.Checked
        CbMfOut.Enabled = chkMf.Checked
        ' The outbuffer size needs MegaFlush and its own rename option to both be checked.
        HsOutbuffer.Enabled = chkMf.Checked AndAlso CbMfOut.Checked
        DateTimePicker1.Enabled = chkMf.Checked
    End Sub

    'one long string of every control value, compared against the baseline
    Private Function Signature() As String
        ' Numbers use the invariant culture and the date is cut to the day, so the text depends
        ' only on the values and not on the time of day or the culture.
        Dim parts As New List(Of String) From {
            chkAutoStart.Checked.ToString(), chkBalloon.Checked.ToString(), chkRefreshAll.Checked.ToString(),
            chkStartMin.Checked.ToString(), chkMfWarning.Checked.ToString(), chk2html.Checked.ToString(),
            txtHtmlDir.Text, hsBalloonTip.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            hsToolTipTime.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            hsRefresh.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            chkAutoFlush.Checked.ToString(), chkBackup.Checked.ToString(), chkCleanLog.Checked.ToString(),
            CbLowBuffer.Checked.ToString(), chkMf.Checked.ToString(), CbMfOut.Checked.ToString(),
            hsAutoFlush.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            hsBackup.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            hsbFetchLevel.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            HsOutbuffer.Value.ToString(Globalization.CultureInfo.InvariantCulture),
            DateTimePicker1.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        }
        Return String.Join("|", parts)
    End Function

    Private Sub CheckSaveState()
        ' While _loading is set the button is left exactly as it is; the caller must run this once
        ' after the bulk update ends.
        If Not _loading Then BtnSave.Enabled = (Signature() <> _baseline)
    End Sub

    ''' <summary>
    ''' These options have no dependent controls, so only the dirty check is needed.
    ''' </summary>
    Private Sub Toggle_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkStartMin.CheckedChanged, chkRefreshAll.CheckedChanged,
                chkBalloon.CheckedChanged, chk2html.CheckedChanged,
                chkCleanLog.CheckedChanged, CbLowBuffer.CheckedChanged,
                chkMfWarning.CheckedChanged, chkAutoStart.CheckedChanged
        CheckSaveState()
    End Sub

    Private Sub Interlocked_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkAutoFlush.CheckedChanged, chkBackup.CheckedChanged,
                chkMf.CheckedChanged, CbMfOut.CheckedChanged
        'megaflush and autoflush exclude each other, the one not clicked is turned off
        If chkMf.Checked AndAlso chkAutoFlush.Checked Then
            ' Unchecking the other box raises this handler again; by then only one box is checked,
            ' so the nested call only reapplies the interlocks.
            If sender Is chkMf Then chkAutoFlush.Checked = False Else chkMf.Checked = False
        End If
        ApplyInterlocks()
        CheckSaveState()
    End Sub

    Private Sub Slider_ValueChanged(sender As Object, e As EventArgs) _
        Handles hsBalloonTip.ValueChanged, hsToolTipTime.ValueChanged, hsBackup.ValueChanged,
                hsAutoFlush.ValueChanged, hsbFetchLevel.ValueChanged, hsRefresh.ValueChanged, HsOutbuffer.ValueChanged
        ' Captions are refreshed before the dirty check, so the labels follow the scroll bar even
        ' while loading.
        RefreshAllCaptions()
        CheckSaveState()
    End Sub

    Private Sub DateTimePicker1_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker1.ValueChanged
        CheckSaveState()
    End Sub

    Private Sub TxtHtmlDir_TextChanged(sender As Object, e As EventArgs) Handles txtHtmlDir.TextChanged
        CheckSaveState()
    End Sub

    'writes the local settings
    Private Sub SaveLocal()
        ' The client-tab values are stored locally as well; BtnLoad_Click later reads them back
        ' from here.
        CtrlSettings.AutoStart = chkAutoStart.Checked
        CtrlSettings.ShowBalloon = chkBalloon.Checked
        CtrlSettings.RefreshAllPcs = chkRefreshAll.Checked
        CtrlSettings.StartMinimised = chkStartMin.Checked
        CtrlSettings.MegaFlushWarning = chkMfWarning.Checked
        CtrlSettings.BalloonEveryWus = hsBalloonTip.Value
        CtrlSettings.BalloonSeconds = hsToolTipTime.Value
        CtrlSettings.DataRefreshSeconds = hsRefresh.Value
        CtrlSettings.HtmlPath = txtHtmlDir.Text
        CtrlSettings.WriteHtml = chk2html.Checked
        CtrlSettings.AutoFlush = chkAutoFlush.Checked
        CtrlSettings.AutoFlushVal = hsAutoFlush.Value
        CtrlSettings.BackUp = chkBackup.Checked
        CtrlSettings.BackUpTime = hsBackup.Value
        CtrlSettings.CleanLog = chkCleanLog.Checked
        CtrlSettings.FetchLevel = hsbFetchLevel.Value
        CtrlSettings.LowBuffer = CbLowBuffer.Checked
        CtrlSettings.MegaFlush = chkMf.Checked
        CtrlSettings.MegaFlushDate = DateTimePicker1.Value.Date
        CtrlSettings.MegaFlushOutEnabled = CbMfOut.Checked
        CtrlSettings.MegaFlushOut = HsOutbuffer.Value
        ' The registry update runs after CtrlSettings.Save, so a failed registry write still
        ' leaves the settings file saved and only shows a warning.
        CtrlSettings.Save()
        'registry is the Windows side of the start-with-windows option
        ApplyAutoStart(chkAutoStart.Checked)
    End Sub

    'handles the actual "Run" startup key on the current user
    Private Sub ApplyAutoStart(bEnabled As Boolean)
        Try
            Using key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(
                                        "Software\Microsoft\Windows\CurrentVersion\Run", True)
                If key Is Nothing Then
                    FrmMain.Logging.WriteLine("FrmSettings: no HKCU Run key, autostart not changed")
                    Exit Sub
                End If
                If bEnabled Then
                    ' The executable path is wrapped in quotes so that a folder with spaces still
                    ' starts the right program; the entry is named after the product name.
                    key.SetValue(Application.ProductName, """" & Application.ExecutablePath & """")
                Else
                    ' Passing False means an entry that is already missing is not treated as an
                    ' error.
                    key.DeleteValue(Application.ProductName, False)
                End If
            End Using
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmSettings: ApplyAutoStart", "")
            MessageBox.Show("Could not change the autostart entry:" & Environment.NewLine & ex.Message,
                            "Settings :: AutoStart", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub FrmSettings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'warns when there are uncommitted changes
        If BtnSave.Enabled Then
            If MessageBox.Show("Some values have changed. Close settings without saving?", "Settings changed",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Me.Close()
    End Sub

    'refreshes the panel from the local settings on this host
    Private Sub BtnLoad_Click(sender As Object, e As EventArgs) Handles BtnLoad.Click
        ' Only the client tab is filled from CtrlSettings; hsRefresh and the other local options
        ' are left as they are.
        If MessageBox.Show("This copies the settings stored on this host into the panel for " & CurrentClient.IP &
                           "." & Environment.NewLine & "Nothing is sent until you press Save.", "Sync client settings",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub
        _loading = True
        Try
            chkAutoFlush.Checked = CtrlSettings.AutoFlush
            chkBackup.Checked = CtrlSettings.BackUp
            chkCleanLog.Checked = CtrlSettings.CleanLog
            CbLowBuffer.Checked = CtrlSettings.LowBuffer
            chkMf.Checked = CtrlSettings.MegaFlush
            CbMfOut.Checked = CtrlSettings.MegaFlushOutEnabled

            UiHelpers.SetValueClamped(hsAutoFlush, CtrlSettings.AutoFlushVal)
            UiHelpers.SetValueClamped(hsBackup, CtrlSettings.BackUpTime)
            UiHelpers.SetValueClamped(hsbFetchLevel, CtrlSettings.FetchLevel)
            UiHelpers.SetValueClamped(HsOutbuffer, CtrlSettings.MegaFlushOut)
            SetPickerDate(If(CtrlSettings.MegaFlush, CtrlSettings.MegaFlushDate, DateTime.Today.AddDays(90)))
            RefreshAllCaptions()
            ApplyInterlocks()
        Finally
            _loading = False
        End Try
        ' One dirty check after the bulk copy enables Save if the copied values differ from the
        ' baseline; nothing reaches the client until Save is pressed.
        CheckSaveState()
    End Sub

    Private Sub CmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        FrmMain.FolderBrowserDialog1.Description = "Select html output folder"
        FrmMain.FolderBrowserDialog1.ShowNewFolderButton = True
        ' The dialog belongs to FrmMain and is reused; the current folder is preselected only when
        ' it exists, and any result other than Cancel is taken.
        If Directory.Exists(txtHtmlDir.Text) Then FrmMain.FolderBrowserDialog1.SelectedPath = txtHtmlDir.Text
        If FrmMain.FolderBrowserDialog1.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            txtHtmlDir.Text = FrmMain.FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    'generates the html file by running DNETC_2_html.exe once
    Private Sub CmdTest_Click(sender As Object, e As EventArgs) Handles cmdTest.Click
        Dim exe As String = Path.Combine(Application.StartupPath, "DNETC_2_html.exe")
        If Not File.Exists(exe) Then
            MessageBox.Show("DNETC_2_html.exe is not in " & Application.StartupPath, "HTML output",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            'a path never holds quotes, so they are stripped to keep the argument in one piece, and
            'trailing backslashes are doubled so they do not escape the closing quote
            Dim psi As New ProcessStartInfo(exe,
                "-o:""" & System.Text.RegularExpressions.Regex.Replace(txtHtmlDir.Text.Replace("""", ""), "\\+$", "$0$0") & """ -s:""" & Application.StartupPath & """") With {
                .WorkingDirectory = Application.StartupPath,
                .UseShellExecute = False
            }
            Using p As Process = Process.Start(psi)
                ' Process.Start can return Nothing, hence the null check; the wait stops after 20
                ' seconds, and the page is then opened whether or not the generator has finished.
                p?.WaitForExit(20000)
            End Using
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmSettings: CmdTest", "")
            MessageBox.Show("Could not run DNETC_2_html.exe:" & Environment.NewLine & ex.Message,
                            "HTML output", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' Reached only when starting the generator did not throw; a failure exits above without
        ' opening the page.
        CmdShow_Click(Me, e)
    End Sub

    'shows the generated html file
    Private Sub CmdShow_Click(sender As Object, e As EventArgs) Handles cmdShow.Click
        ' The page is looked for in the folder currently typed in the box, not in the saved one.
        Dim sHtml As String = Path.Combine(txtHtmlDir.Text, "dnetc_stats_rc5.html")
        If Not File.Exists(sHtml) Then
            MessageBox.Show("No stats page yet:" & Environment.NewLine & sHtml, "HTML output",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            ' Shell execution opens the file with the program Windows has associated with .html
            ' files.
            Process.Start(New ProcessStartInfo(sHtml) With {.UseShellExecute = True})
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmSettings: CmdShow", "")
            MessageBox.Show("Could not open the stats page:" & Environment.NewLine & ex.Message,
                            "HTML output", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' Disabling first blocks a second click while the save is awaited; the Finally block turns
        ' it back on through the dirty check if needed.
        BtnSave.Enabled = False
        Try
            SaveLocal()
            ' Remote settings are pushed only when client data is loaded; the local save above
            ' always runs first.
            If CurrentClient.DataLoaded Then
                Await SaveRemoteAsync()
                FrmMain.RefreshData()
            End If
            ' Reached when the remote sends finish, even if some were refused, since refusals only
            ' show a warning; an exception skips this, so the baseline stays and Save becomes
            ' enabled again.
            _baseline = Signature()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmSettings: Save", "")
            MessageBox.Show("Could not save the settings:" & Environment.NewLine & ex.Message, "Settings",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The form may have been closed and disposed while the await was pending, so its
            ' controls are only read when it still exists.
            If Not IsDisposed Then CheckSaveState()
        End Try
    End Sub

    'pushes the client settings to the service, it sends the settings one by one
    Private Async Function SaveRemoteAsync() As Task
        ' The address is read once, so every setting goes to the same host even if the current
        ' client changes during the awaits.
        Dim sIp As String = CurrentClient.IP
        Dim settings As New List(Of KeyValuePair(Of String, Object)) From {
            New KeyValuePair(Of String, Object)("megaflush", chkMf.Checked),
            New KeyValuePair(Of String, Object)("autoflush", chkAutoFlush.Checked),
            New KeyValuePair(Of String, Object)("megaflushdate", DateTimePicker1.Value.Date),
            New KeyValuePair(Of String, Object)("megaflushouten", CbMfOut.Checked),
            New KeyValuePair(Of String, Object)("megaflushout", HsOutbuffer.Value),
            New KeyValuePair(Of String, Object)("autoflushval", hsAutoFlush.Value),
            New KeyValuePair(Of String, Object)("backup", chkBackup.Checked),
            New KeyValuePair(Of String, Object)("backuptime", hsBackup.Value),
            New KeyValuePair(Of String, Object)("fetchlvl", hsbFetchLevel.Value),
            New KeyValuePair(Of String, Object)("lowbuffer", CbLowBuffer.Checked),
            New KeyValuePair(Of String, Object)("cleanlog", chkCleanLog.Checked),
            New KeyValuePair(Of String, Object)("datarefresh", hsRefresh.Value)
        }
        Dim errors As New List(Of String)
        ' Settings are sent one after another, each awaited; a refused setting is recorded and the
        ' loop goes on with the rest.
        For Each setting In settings
            ' A close between sends ends the function quietly with no message; the settings
            ' already sent stay applied on the service.
            If _cancel.IsCancellationRequested Then Exit Function
            Dim reply As ServiceReply = Await DnetcServiceClient.SetSettingAsync(sIp, setting.Key, setting.Value, _cancel.Token)
            If Not reply.Ok Then
                errors.Add("  " & setting.Key & ": " & reply.Failure)
            End If
        Next
        ' With no refusals nothing is logged or shown.
        If errors.Count = 0 Then Exit Function
        FrmMain.Logging.WriteLine("FrmSettings: settings refused by " & sIp & ": " & String.Join("; ", errors))
        MessageBox.Show("The service on " & sIp & " did not accept these settings:" & Environment.NewLine & Environment.NewLine &
                        String.Join(Environment.NewLine, errors), "Settings",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Function

End Class
