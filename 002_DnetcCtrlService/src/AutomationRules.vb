Imports System.Globalization
Imports System.IO

''' <summary>
''' The scheduled automation that runs after every fresh snapshot. It applies the core name, keeps the
''' daily peaks and the controller ini up to date, and watches the key rate. While the client runs, it
''' also handles the low buffer, fetching, auto flush and backups. The order in <see cref="AfterParse"/>
''' matters: the daily peaks are updated before the snapshot is written to the ini.
''' </summary>
Public NotInheritable Class AutomationRules

    ' Low buffer-in
    '
    ' buff-in reads this many packets or less -> considered low
    Private Const LowBufferPackets As Long = 4
    ' number of consecutive low readings needed before pausing
    Private Const LowBufferConfirmations As Integer = 2

    ' A last rate this many times above the average rate is treated as a driver crash.
    Private Const DriverCrashRatio As Decimal = 3

    ' Largest stats-unit count in an out buffer that is still believed before rotating it
    Private Const MaxRotationStatsUnits As Decimal = 100000000D

    ' Wait between fetching and starting the client again after a crash
    Private Shared ReadOnly RestartPause As TimeSpan = TimeSpan.FromSeconds(30)

    Private ReadOnly _host As ControllerHost
    Private ReadOnly _context As IControllerContext
    Private ReadOnly _client As ClientController
    Private ReadOnly _backup As BufferBackup
    Private ReadOnly _versions As ClientVersionCatalog
    Private ReadOnly _pause As PauseArbiter

    ' <c>True</c> while a driver crash has been detected and the restart is pending
    Private _driverCrash As Boolean

    ' Count of consecutive low buffer-in readings.
    Private _lowReadings As Integer

    Public Sub New(host As ControllerHost, client As ClientController, backup As BufferBackup, pause As PauseArbiter)
        _host = host
        ' The host also serves as the context; _host is kept for the peak properties and
        ' SaveDailyPeaks.
        _context = host
        _client = client
        _backup = backup
        _versions = New ClientVersionCatalog(host)
        _pause = pause
    End Sub

    Private ReadOnly Property Log As IServiceLog
        Get
            Return _context.Log
        End Get
    End Property

    ''' <summary>
    ''' Runs the automation steps after a parse.
    ''' </summary>
    Public Sub AfterParse()

        ' ApplyCoreName and UpdateDailyPeaks run before PersistSnapshot, so the core description
        ' in Parsed(13) and the raised peaks are what get written and saved on this pass.
        ApplyCoreName()
        UpdateDailyPeaks()
        PersistSnapshot()

        ' A detected driver crash ends this pass
        If CheckWorkUnitSpeed() Then Exit Sub

        ' Mega flush is handled before the main-process test, so its end date is applied and the
        ' out buffer rotated even while the client is not running.
        HandleMegaFlush()

        ' The steps below run only while the main client process is running, in this order.
        If Not _context.Processes.HasStatus(DNetcStatus.main) Then Exit Sub

        ' The low-buffer pause reason is set before Reconcile runs on this snapshot.
        HandleLowBuffer()

        ' Bring the pause state in line with this snapshot before the fetch steps below
        _pause.Reconcile(_context.Parser.Snapshot.RunState)

        Dim pingDefinition = _context.Settings.Find("siteping")
        ' With no siteping setting the url is empty, and the log lines below then show it as
        ' DEFAULT.
        Dim sPingUrl = If(pingDefinition Is Nothing, "", _context.Settings.ReadValue(pingDefinition))

        HandleFetch(sPingUrl)

        HandleAutoFlush(sPingUrl)

        HandleBackup()

    End Sub

    '
    '  Core
    '
    ''' <summary>
    ''' Takes the core id from the snapshot or, if it is not known yet, from the client ini, and
    ''' stores the core description.
    ''' </summary>
    Private Sub ApplyCoreName()
        Try
            Dim snapshot = _context.Parser.Snapshot
            ' The core id is -1 until the client has logged it
            Dim coreId = snapshot.CoreId
            ' ConfiguredCore also returns -1 when there is no ini path, the project is neither
            ' rc5_72 nor ogr_ng, or the value is not a whole number, so the stored id can stay -1.
            If coreId < 0 Then coreId = ConfiguredCore()
            modLogParser.CoreId = coreId

            If snapshot.CoreUsageInfo.Length > 0 Then
                modLogParser.Parsed(13) = snapshot.CoreUsageInfo
            Else
                Dim dummy = ""
                Dim unitType = _versions.Detect(dummy)
                modLogParser.Parsed(13) = modLogParser.Get_Core(coreId, snapshot.Project, unitType)
            End If
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: get core")
        End Try
    End Sub

    ''' <summary>
    ''' The client ini section of the current project.
    ''' </summary>
    Private Function CoreSection() As String
        ' Any other project gets a name in parentheses, and a leading "(" is then read as no
        ' section.
        Return If(_context.Project = CrunchType.rc5_72, "rc5-72",
                  If(_context.Project = CrunchType.ogr_ng, "ogr-ng", "(project unresolved)"))
    End Function

    ''' <summary>
    ''' Returns a marker in parentheses instead of a value for each missing piece: no ini path, no
    ''' section or no core key.
    ''' </summary>
    Private Function RawConfiguredCore() As String
        Dim ini = _context.ClientIniPath
        If ini.Length = 0 Then Return "(no ini path)"
        Dim section = CoreSection()
        If section.StartsWith("(", StringComparison.Ordinal) Then Return "(no section)"
        Return _context.Ini.Read(ini, section, "core", "(absent)")
    End Function

    Private Function ConfiguredCore() As Integer
        Dim ini = _context.ClientIniPath
        If ini.Length = 0 Then Return -1
        Dim section As String =
            If(_context.Project = CrunchType.rc5_72, "rc5-72",
               If(_context.Project = CrunchType.ogr_ng, "ogr-ng", Nothing))
        If section Is Nothing Then Return -1
        Dim value As Integer
        If Integer.TryParse(_context.Ini.Read(ini, section, "core", "-1"),
                            NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
            Return value
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Raises the controller's to-do and done peaks to the snapshot values where these are higher.
    ''' Values are only taken when the snapshot marks them as trusted.
    ''' </summary>
    Private Sub UpdateDailyPeaks()
        Try
            Dim snapshot = _context.Parser.Snapshot
            ' The first pass of a new UTC day starts the day's peaks from zero.
            If _host.PeaksDay <> Date.UtcNow.Date Then
                _host.PeaksDay = Date.UtcNow.Date
                _host.MaxTodoWu = 0 : _host.MaxTodoSu = 0 : _host.MaxDoneWu = 0 : _host.MaxDoneSu = 0
            End If
            ' An untrusted snapshot leaves both peaks of that kind untouched for this pass.
            If snapshot.TodoTrusted Then
                Raise(Function() _host.MaxTodoWu, Sub(v) _host.MaxTodoWu = v, ParsedLong(1), "MaxTodoWu")
                Raise(Function() _host.MaxTodoSu, Sub(v) _host.MaxTodoSu = v, ParsedLong(21), "MaxTodoSu")
            End If
            If snapshot.DoneTrusted Then
                Raise(Function() _host.MaxDoneWu, Sub(v) _host.MaxDoneWu = v, ParsedLong(2), "MaxDoneWu")
                Raise(Function() _host.MaxDoneSu, Sub(v) _host.MaxDoneSu = v, ParsedLong(22), "MaxDoneSu")
            End If
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: daily peaks")
        End Try
    End Sub

    ''' <summary>
    ''' Only ever raises a peak: a candidate equal to or below it, such as 0 from an unreadable
    ''' value, leaves it unchanged.
    ''' </summary>
    Private Sub Raise(read As Func(Of Long), write As Action(Of Long), candidate As Long, name As String)
        Dim oldPeak = read()
        If candidate > oldPeak Then write(candidate)
    End Sub

    ''' <summary>
    ''' Writes the client paths and the harvested values to the controller ini and saves the daily peaks.
    ''' </summary>
    Private Sub PersistSnapshot()
        Try
            Dim ini = _context.ControllerIniPath
            _context.Ini.Write(ini, "Default", "Dnet_Log", _context.ClientLogPath)
            _context.Ini.Write(ini, "Default", "Dnet_Path", _context.ClientPath)
            _context.Ini.Write(ini, "Default", "Dnet_Exe", _context.ClientExeName)
            _context.Ini.Write(ini, "Default", "Info", String.Join("==", modLogParser.Parsed))
            _host.SaveDailyPeaks()
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: write to ini")
        End Try
    End Sub

    '
    ' Work unit speed check
    '
    ''' <summary>
    ''' Detects a driver crash: the last key rate is at least <see cref="DriverCrashRatio"/> times the
    ''' average rate. On the first detection the client is stopped, fetched and started again on a
    ''' worker thread.
    ''' </summary>
    ''' <returns><c>True</c> while a crash is detected; the rest of the pass is then skipped.</returns>
    Private Function CheckWorkUnitSpeed() As Boolean
        Try
            ' Here and in the Catch below, False is returned without clearing _driverCrash, which
            ' is why HandleFetch and HandleAutoFlush still test the flag.
            If CheatEnabled("NoWuSpeedCheck") Then Return False
            Dim snapshot = _context.Parser.Snapshot
            Dim lastRate As Decimal = DnetcLogParser.KeysPerSecond(snapshot.LastRate)
            Dim averageRate As Decimal = DnetcLogParser.KeysPerSecond(snapshot.SummaryRate)
            ' Example: a last rate of 3,000,000 against an average of 1,000,000 keys/s gives a
            ' ratio of 3 and counts as a crash; 2,900,000 does not. A zero on either side skips
            ' the check and clears the flag.
            If lastRate = 0 OrElse averageRate = 0 OrElse (lastRate / averageRate) < DriverCrashRatio Then
                _driverCrash = False
                Return False
            End If
            ' A crash already handled keeps returning True without queuing another restart until a
            ' pass sees normal rates; the restart itself never clears the flag.
            If _driverCrash Then Return True

            Log.Write($"Detected a to big key difference and restarting the client (Current: {lastRate.ToString(CultureInfo.InvariantCulture)} vs. Avg.: {averageRate.ToString(CultureInfo.InvariantCulture)})")
            modLogParser.Parsed(3) = "0"
            modLogParser.Parsed(9) = "0"
            _driverCrash = True
            ' The restart runs off the automation pass.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf RestartAfterCrash)
            Return True
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: wu time check")
            Return False
        End Try
    End Function

    Private Sub RestartAfterCrash(state As Object)
        Try
            _client.ShutdownSilently()
            _client.FetchSilently()
            ' The client is started only after the fetch has returned and RestartPause has passed,
            ' and this sleep holds a thread-pool thread for those 30 seconds.
            Threading.Thread.Sleep(RestartPause)
            _client.StartSilently()
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: restart after crash")
        End Try
    End Sub

    '
    '  Mega flush
    '
    ''' <summary>
    ''' When mega flush is on and its end date has been reached, mega flush is switched off. Before
    ''' that, and with the buffer-out option on, the out buffer is rotated into a new file once it
    ''' reaches the configured size.
    ''' </summary>
    Private Sub HandleMegaFlush()
        Try
            If Not _context.Settings.ReadBool("megaflush") Then Exit Sub
            Dim endDate As Date
            ' An end date not in dd/MM/yyyy form stops both the switch-off and the rotation for
            ' this pass.
            If Not Date.TryParseExact(_context.Settings.ReadValue(_context.Settings.Find("megaflushdate")),
                                      "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, endDate) Then
                Exit Sub
            End If

            ' Only calendar dates are compared, so mega flush is switched off on the first pass of
            ' the end day itself, and no rotation happens on that pass.
            If Date.Now.Date >= endDate.Date Then
                Dim megaflushDef = _context.Settings.Find("megaflush")
                _context.Settings.WriteValue(megaflushDef, "0")
                Log.Write("MegaFlush window ended, disabling it")
            ElseIf _context.Settings.ReadBool("megaflushouten") Then
                RotateOutBuffer()
            End If
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: MF part")
        End Try
    End Sub

    Private Sub RotateOutBuffer()
        ' megaflushout counts millions: a setting of 5 rotates once ParsedLong(22) reaches
        ' 5,000,000.
        Dim threshold As Long = _context.Settings.ReadNumber("megaflushout") * 1000000
        Dim outKeys = ParsedLong(22)
        If outKeys < threshold Then Exit Sub

        Dim extension = _context.Parser.Snapshot.ProjectExtension
        ' Without a known extension the buffer file name cannot be built, so nothing is rotated.
        If extension.Length = 0 Then Exit Sub

        Dim baseName = _context.Ini.Read(_context.ClientIniPath, "buffers",
                                         "output-file-basename", "buff-out")
        Dim buffer = Path.Combine(_context.ClientPath, baseName & extension)
        If Not File.Exists(buffer) Then Exit Sub

        Dim unitCount As Decimal
        Try
            unitCount = DnetcBufferFile.LoadSummaryFast(buffer).TotalStatsUnits
        Catch ex As Exception
            Log.Write("AutomationRules: reading " & buffer & " before rotation: " & ex.Message)
            Exit Sub
        End Try

        ' A negative count or one above 100,000,000 stats units leaves the buffer in place, and it
        ' is read again on the next pass.
        If unitCount < 0 OrElse unitCount > MaxRotationStatsUnits Then
            Log.Write("AutomationRules: " & buffer & " reads " & unitCount & " stats units, which is not credible; skipping rotation this pass")
            Exit Sub
        End If

        Dim stamp = Date.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
        ' The name is base_outKeys_stamp plus the extension; if that exists, _1, _2 and so on go
        ' before the extension until a free name is found.
        Dim destination = Path.Combine(_context.ClientPath,
                                       $"{baseName}_{outKeys.ToString(CultureInfo.InvariantCulture)}_{stamp}{extension}")
        Dim counter = 1
        While File.Exists(destination)
            destination = Path.Combine(_context.ClientPath,
                                       $"{baseName}_{outKeys.ToString(CultureInfo.InvariantCulture)}_{stamp}_{counter.ToString(CultureInfo.InvariantCulture)}{extension}")
            counter += 1
        End While

        Try
            ' If the move fails the buffer keeps its name, and the next pass tries again while the
            ' threshold is still met.
            File.Move(buffer, destination)
            Log.Write("MF + Buffer Out active: renamed out buffer to " & Path.GetFileName(destination))
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: rotating out buffer")
        End Try
    End Sub

    '
    '  Low buffer
    '
    ''' <summary>
    ''' Pauses the client when the buffer-in count drops to <see cref="LowBufferPackets"/> or less.
    ''' A single low reading is not enough: <see cref="LowBufferConfirmations"/> consecutive low
    ''' readings are needed before the pause is set.
    ''' </summary>
    Private Sub HandleLowBuffer()
        Try
            ' Switching the option off clears both the counter and any low-buffer pause at once.
            If Not _context.Settings.ReadBool("lowbuffer") Then
                _lowReadings = 0
                _pause.SetReason(PauseReason.LowBuffer, False)
                Exit Sub
            End If
            Dim snapshot = _context.Parser.Snapshot
            If Not snapshot.TodoTrusted Then
                If _lowReadings > 0 Then
                    Log.Write("Low buffer check skipped: todo count is not trustworthy" &
                              If(snapshot.BufferWarning.Length > 0, " (" & snapshot.BufferWarning & ")", ""))
                End If
                ' An untrusted count resets the counter but leaves the pause reason as it was, so
                ' an existing low-buffer pause is neither set nor lifted.
                _lowReadings = 0
                Exit Sub
            End If
            Dim todo = ParsedLong(1)
            ' Example: readings of 3 then 4 pause on the second pass; with 3, 6, 2 the 6 resets
            ' the count and one more low reading is needed after the 2.
            If todo > LowBufferPackets Then
                _lowReadings = 0
                _pause.SetReason(PauseReason.LowBuffer, False)
                Exit Sub
            End If
            _lowReadings += 1
            If _lowReadings < LowBufferConfirmations Then
                Log.Write("buff-in reads " & todo & " packets, waiting for confirmation (" &
                          _lowReadings & " of " & LowBufferConfirmations & ")")
                Exit Sub
            End If
            ' Once confirmed, further low readings keep the count growing and set the reason again
            ' on each pass.
            _pause.SetReason(PauseReason.LowBuffer, True)
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: Low buffer-in")
        End Try
    End Sub

    '
    ' Fetch
    '
    ''' <summary>
    ''' When the buffer-in count is at or below the fetch level, or low enough for the low-buffer
    ''' pause, fetches work (or updates) if no fetch is running and the internet is reachable;
    ''' otherwise the client is paused for lack of internet.
    ''' </summary>
    ''' <param name="sPingUrl">Url used to test the internet connection.</param>
    Private Sub HandleFetch(sPingUrl As String)
        Try
            If _driverCrash Then Exit Sub
            If ParsedLong(1) > Math.Max(_context.Settings.ReadNumber("fetchlvl"), LowBufferPackets) Then Exit Sub
            ' The update launched below counts as a fetch too.
            If _context.Processes.HasStatus(DNetcStatus.fetch) OrElse _context.Processes.HasStatus(DNetcStatus.update) Then Exit Sub

            If Not modLogParser.HasInternet(sPingUrl) Then
                Log.Write("Tried to ping: " & If(sPingUrl.Length = 0, "DEFAULT", sPingUrl) & " and no HttpResponse.")
                ' The no-internet pause is lifted only when this step reaches a successful check,
                ' not when the buffer refills.
                _pause.SetReason(PauseReason.NoInternet, True)
                Exit Sub
            End If
            _pause.SetReason(PauseReason.NoInternet, False)

            ' With either flush mode on only a fetch is done; otherwise UpdateSilently is used.
            If _context.Settings.ReadBool("megaflush") OrElse _context.Settings.ReadBool("autoflush") Then
                _client.FetchSilently()
            Else
                _client.UpdateSilently()
            End If
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: fetch or change")
        End Try
    End Sub

    '
    '  Auto flush
    '
    ''' <summary>
    ''' When auto flush is on and the done count has reached the auto flush value, updates the client
    ''' if no update is running and the internet is reachable. Nothing is done during a mega flush.
    ''' </summary>
    ''' <param name="sPingUrl">Url used to test the internet connection.</param>
    Private Sub HandleAutoFlush(sPingUrl As String)
        Try
            If _driverCrash Then Exit Sub
            If _context.Processes.HasStatus(DNetcStatus.update) Then Exit Sub
            If Not _context.Settings.ReadBool("autoflush") Then Exit Sub
            If _context.Settings.ReadBool("megaflush") Then Exit Sub
            ' Flushes once the done count reaches autoflushval: with 50, a count of 50 updates and
            ' 49 waits.
            If _context.Settings.ReadNumber("autoflushval") > ParsedLong(2) Then Exit Sub
            ' Unlike HandleFetch, a failed check here only logs and sets no pause reason.
            If Not modLogParser.HasInternet(sPingUrl) Then
                Log.Write("Tried to ping: " & If(sPingUrl.Length = 0, "DEFAULT", sPingUrl) & " and no HttpResponse.")
                Log.Write("Buffer full and no internet.")
                Exit Sub
            End If
            _client.UpdateSilently()
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: auto flush")
        End Try
    End Sub

    '
    '  Backup the buffer
    '
    ''' <summary>
    ''' Runs the buffer backup when backups are on and the done count has grown by more than the
    ''' configured amount since the last backup.
    ''' </summary>
    Private Sub HandleBackup()
        Try
            If Not _context.Settings.ReadBool("backup") Then Exit Sub
            ' backuptime is compared with the growth of the done count since LastDone: with 10,
            ' done 126 against LastDone 115 backs up and 125 does not.
            Dim backupTime As Long = _context.Settings.ReadNumber("backuptime")
            Dim done = ParsedLong(2)
            Dim lastDone As Long
            ' LastDone is written by BufferBackup only after a copy succeeds; a missing or
            ' unreadable value counts as 0.
            If Not Long.TryParse(_context.Ini.Read(_context.ControllerIniPath, "Default", "LastDone", "0"),
                                 NumberStyles.Integer, CultureInfo.InvariantCulture, lastDone) Then
                lastDone = 0
            End If
            ' A done count below LastDone gives a negative difference and no backup.
            If done - lastDone <= backupTime Then Exit Sub
            _backup.Run()
        Catch ex As Exception
            Log.WriteError(ex, "AutomationRules: backup")
        End Try
    End Sub

    '
    ' Harvested values
    '
    ''' <summary>
    ''' Reads a harvested value as a whole number. Missing or unreadable values read as zero.
    ''' </summary>
    Private Shared Function ParsedLong(index As Integer) As Long
        ' Example: "1,234.9" reads 1234 and "-3.7" reads -3, as Truncate rounds toward zero; an
        ' index outside Parsed reads 0.
        If index < 0 OrElse index >= modLogParser.Parsed.Length Then Return 0
        Dim value = modLogParser.Parsed(index)
        If String.IsNullOrWhiteSpace(value) Then Return 0
        ' Thousands separators are stripped before parsing.
        Dim number As Decimal
        If Decimal.TryParse(value.Replace(",", "").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
            Return CLng(Math.Truncate(number))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads a hidden switch from the controller ini.
    ''' </summary>
    Private Function CheatEnabled(name As String) As Boolean
        ' Only "1" or "true" in any casing switches it on; a missing key reads "0".
        Dim flag = _context.Ini.Read(_context.ControllerIniPath, "H4(|<", name, "0")
        Return flag = "1" OrElse String.Equals(flag, "true", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
