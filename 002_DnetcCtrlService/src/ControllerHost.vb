' Builds the controller's services, wires them together, runs them and tears them down. Start
' creates the ini access and settings, then the process tracker and client control, then the
' query, backup, HTML, update and pause helpers. It registers the HTTP commands on the router, and
' only after that does it start the web server, the parse scheduler and a one-minute cleanup
' timer. The host is also the shared context handed to those helpers: it exposes the client
' location, the parser, the settings and today's peak counters. Shutdown runs once, stops the
' timer, the scheduler and the server in turn, and saves the peaks; Dispose calls it first.
Imports System.IO
Imports System.Net
Imports System.Threading

' The controller as a whole: it builds the pieces and owns their
' lifetime.

Public NotInheritable Class ControllerHost
    Implements IControllerContext
    Implements IDisposable

    ' Process name of this executable running without .exe extension, used to detect a second instance.
    Private Const SingleInstanceProcessName As String = "Dnetc_Ctrl_Service"

    ''' <summary>
    ''' Guards the client location fields, the last discovery result and the shutting-down flag, so
    ''' that each of them is read and changed as a unit.
    ''' </summary>
    Private ReadOnly _sync As New Object
    ''' <summary>
    ''' Starts unsignalled and is set as the last step of Shutdown, once the log file has been
    ''' closed.
    ''' </summary>
    Private ReadOnly _stopped As New ManualResetEventSlim(False)
    ''' <summary>
    ''' Begins as a trace log and is replaced by the file log at the top of Start, so anything
    ''' written before Start goes to the trace log.
    ''' </summary>
    Private _log As IServiceLog = New TraceLog()

    Private _ini As IIniFile
    Private _settings As SettingsRegistry
    Private _processes As DnetcProcessTracker
    Private _clientControl As ClientController
    Private _queries As QueryCommands
    Private _backup As BufferBackup
    Private _html As HtmlPresenter
    Private _package As UpdatePackage
    Private _pause As PauseArbiter
    Private _configPanel As ClientConfigPanel
    ''' <summary>
    ''' A lock of its own, separate from _sync, so that building the panel never waits on the client
    ''' location lock.
    ''' </summary>
    Private ReadOnly _configPanelLock As New Object
    Private _router As CommandRouter
    Private _server As HttpControlServer
    Private _scheduler As ParseScheduler
    Private _activityCleanup As System.Threading.Timer
    ''' <summary>
    ''' Set once under _sync; after that, any later Shutdown call returns at once.
    ''' </summary>
    Private _shuttingDown As Boolean

    ''' <summary>
    ''' All three start empty and are never Nothing, because SetClientLocation turns a Nothing
    ''' argument into an empty string.
    ''' </summary>
    Private _clientPath As String = ""
    Private _clientExeName As String = ""
    Private _clientLogPath As String = ""

    ''' <summary>
    ''' The panel is created lazily by the first request that needs it, not in Start, and exactly
    ''' one instance is shared after that.
    ''' </summary>
    Private Function GetConfigPanel() As ClientConfigPanel
        SyncLock Me._configPanelLock
            If Me._configPanel Is Nothing Then
                Me._configPanel = New ClientConfigPanel(Me)
            End If
            Return Me._configPanel
        End SyncLock
    End Function

    ' Client location as actually in use. Guarded by _sync, so a path
    ' and its name are always read from the same update.
    Public ReadOnly Property ClientPath As String Implements IControllerContext.ClientPath
        Get
            SyncLock Me._sync
                Return Me._clientPath
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ClientExeName As String Implements IControllerContext.ClientExeName
        Get
            SyncLock Me._sync
                Return Me._clientExeName
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Readers take _sync so that they never see a half-applied SetClientLocation.
    ''' </summary>
    Public ReadOnly Property ClientLogPath As String Implements IControllerContext.ClientLogPath
        Get
            SyncLock Me._sync
                Return Me._clientLogPath
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ClientIniPath As String Implements IControllerContext.ClientIniPath
        Get
            SyncLock Me._sync
                ' With either part missing, an empty result means no ini, instead of a path built
                ' from half a location.
                If Me._clientPath.Length = 0 OrElse Me._clientExeName.Length = 0 Then
                    Return ""
                End If
                ' For example, a path of D:\client and an exe name of dnetc give
                ' D:\client\dnetc.ini.
                Return IO.Path.Combine(Me._clientPath, Me._clientExeName & ".ini")
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ControllerIniPath As String Implements IControllerContext.ControllerIniPath
        Get
            ' Resolved from the executable's base directory rather than the client location, so it
            ' is available even before a client has been found.
            Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dnetc_ctrl.ini")
        End Get
    End Property

    ' The project the parser saw last, else the configured value. When
    ' the configured value is "all" (a pseudo-project, not a valid
    ' contest), fall back to rc5_72 rather than pass CrunchType.all on.
    Public ReadOnly Property Project As CrunchType Implements IControllerContext.Project
        Get
            ' The parser's live observation wins over configuration whenever the parser has seen a
            ' concrete project.
            Dim observed = modLogParser.SharedParser.Snapshot.Project
            If observed <> CrunchType.all Then
                Return observed
            End If
            Dim configured = Me._settings.ReadProject()
            If configured <> CrunchType.all Then
                Return configured
            End If
            ' Reached only when both the snapshot and the settings say all.
            Return CrunchType.rc5_72
        End Get
    End Property

    ' Raw configured project, for the settings panel, which writes it.
    Friend ReadOnly Property ConfiguredProject As CrunchType
        Get
            Return Me._settings.ReadProject()
        End Get
    End Property

    Public ReadOnly Property Log As IServiceLog Implements IControllerContext.Log
        Get
            Return Me._log
        End Get
    End Property

    Public ReadOnly Property Ini As IIniFile Implements IControllerContext.Ini
        Get
            Return Me._ini
        End Get
    End Property

    Public ReadOnly Property Settings As SettingsRegistry Implements IControllerContext.Settings
        Get
            Return Me._settings
        End Get
    End Property

    Public ReadOnly Property Processes As DnetcProcessTracker Implements IControllerContext.Processes
        Get
            Return Me._processes
        End Get
    End Property

    Public ReadOnly Property Parser As DnetcLogParser Implements IControllerContext.Parser
        Get
            ' One module-level parser is shared, so every reader sees the same snapshot the
            ' scheduler fills.
            Return modLogParser.SharedParser
        End Get
    End Property

    ''' <summary>
    ''' Today's peak counters, plain auto-properties with no lock; they stay zero unless
    ''' LoadDailyPeaks restores a record stamped today, and SaveDailyPeaks persists them.
    ''' </summary>
    Public Property MaxDoneWu As Long Implements IControllerContext.MaxDoneWu
    Public Property MaxTodoWu As Long Implements IControllerContext.MaxTodoWu
    Public Property MaxDoneSu As Long Implements IControllerContext.MaxDoneSu
    Public Property MaxTodoSu As Long Implements IControllerContext.MaxTodoSu
    ' The UTC day the peaks belong to; LoadDailyPeaks keeps only today's.
    Friend Property PeaksDay As Date = Date.UtcNow.Date

    Public ReadOnly Property ParserBusy As Boolean Implements IControllerContext.ParserBusy
        Get
            ' False until Start has created the scheduler, because requests can arrive between the
            ' server starting and the scheduler existing.
            Return Me._scheduler IsNot Nothing AndAlso Me._scheduler.IsParsing
        End Get
    End Property

    Public Function WaitForParserIdle(timeout As TimeSpan) As Boolean Implements IControllerContext.WaitForParserIdle
        ' With no scheduler there is nothing to wait for, so the call succeeds at once.
        If Me._scheduler Is Nothing Then
            Return True
        End If
        Return Me._scheduler.WaitForIdle(timeout)
    End Function

    ''' <summary>
    ''' A placeholder result, so that readers never get Nothing before the first discovery has run.
    ''' </summary>
    Private _lastDiscoveryAttempt As New ClientDiscovery.Result With {.Problem = "No discovery attempt has run yet."}

    Public ReadOnly Property LastDiscoveryAttempt As ClientDiscovery.Result Implements IControllerContext.LastDiscoveryAttempt
        Get
            SyncLock Me._sync
                Return Me._lastDiscoveryAttempt
            End SyncLock
        End Get
    End Property

    Friend Sub RecordDiscoveryAttempt(outcome As ClientDiscovery.Result)
        SyncLock Me._sync
            ' The whole result is replaced by reference under _sync, never edited in place.
            Me._lastDiscoveryAttempt = outcome
        End SyncLock
    End Sub

    Public Sub RequestShutdown() Implements IControllerContext.RequestShutdown
        ' Runs on a pool thread so the current request can finish its reply. The 250 ms pause
        ' gives that reply time to go out before the server stops listening. Only an interactive
        ' or --console run ends the process here.
        ThreadPool.QueueUserWorkItem(
            Sub()
                Thread.Sleep(250)
                Shutdown()
                ' Under a service host the process is not ended here; only the components are
                ' stopped.
                If Environment.UserInteractive OrElse ServiceMain.ConsoleRun Then Environment.Exit(0)
            End Sub)
    End Sub

    ''' <summary>
    ''' Must be called after Start, because it uses the pause arbiter and the client control that
    ''' Start creates.
    ''' </summary>
    Friend Sub SetClientLocation(sClientPath As String, sExeName As String, sLogPath As String)
        SyncLock Me._sync
            ' A client found somewhere else is a new connection: its pause reasons start afresh.
            If Not String.Equals(Me._clientPath, If(sClientPath, ""), StringComparison.OrdinalIgnoreCase) Then Me._pause.Reset()
            ' All five assignments happen inside one lock, so ClientIniPath never combines an old
            ' path with a new exe name.
            Me._clientPath = If(sClientPath, "")
            Me._clientExeName = If(sExeName, "")
            Me._clientLogPath = If(sLogPath, "")
            ' The client control needs to track the same location.
            Me._clientControl.ClientPath = Me._clientPath
            Me._clientControl.ClientExeName = Me._clientExeName
        End SyncLock
    End Sub

    ' Enters from a windows service or by a console test run
    Public Sub Start()
        ' The file log replaces the trace log first, so the single-instance check below is already
        ' recorded to file.
        _log = New DebugWriterLog("dnetc_service_console")
        ' The log file is closed before throwing, so a refused second instance leaves no open
        ' handle behind.
        If AlreadyRunning() Then
            _log.Write("SERVICE :: Allready running")
            _log.CloseFile()
            Throw New InvalidOperationException("Another controller instance is already running.")
        End If
        _log.Write("SERVICE :: Started up v" & modInfo.VersionX(True))
        _log.Write("SERVICE :: hosted " & If(Environment.UserInteractive, "in user space", "as a service"))

        If File.Exists(ControllerIniPath) = False Then
            _log.Write("SERVICE :: dnetc_ctrl.ini doesn't exists, file will be created with default values")
        End If
        ' The ini access must exist before SettingsRegistry, which is given it, and before
        ' LoadDailyPeaks, which reads through it.
        _ini = New MyIniAdapter()
        _settings = New SettingsRegistry(ControllerIniPath, _ini)
        _processes = New DnetcProcessTracker(_log)

        ' Everything the parser records goes to the log
        modLogParser.SharedParser.TraceWriter = Sub(message) _log.Write(message)
        ' Durations arrive in seconds as a Double and are truncated to whole seconds before
        ' formatting.
        modLogParser.SharedParser.DurationFormatter = Function(seconds As Double) modInfo.Clock(CLng(seconds), True, True, False, False)
        modLogParser.InitializeParsed()
        ' Runs before the scheduler exists, so restored peaks cannot be overwritten by a cycle
        ' that is already running.
        LoadDailyPeaks()

        ' Controll based clients
        _clientControl = New ClientController(_processes, _settings, Sub(message) _log.Write(message))
        _queries = New QueryCommands(Me)
        _backup = New BufferBackup(Me)
        _html = New HtmlPresenter(Me)
        _package = New UpdatePackage(Me)
        ' Created after the client control, which it receives; SetClientLocation depends on it
        ' existing.
        _pause = New PauseArbiter(_clientControl, _log)

        ' The tracked processes are refreshed once before the server accepts requests or the
        ' scheduler starts.
        _processes.Refresh("", DNetcStatus.main)

        ' The router must be filled before the server starts, because any request is routed
        ' through it at once.
        _router = New CommandRouter()
        ' Handlers given with AddressOf bind to the helper instances that exist at this moment,
        ' which is why every helper above is built first.
        RegisterCommands()
        _server = New HttpControlServer(_router, Sub(message) _log.Write(message))
        _server.Start()

        ' Started after the server, so commands can answer while the first parse is still pending.
        _scheduler = New ParseScheduler(Me, _clientControl, _backup, _pause)
        _scheduler.Start()

        ' The first tick comes one minute after Start, then one every minute.
        _activityCleanup = New System.Threading.Timer(AddressOf CleanupClientActivity, Nothing,
                                     TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
    End Sub

    Public Sub Shutdown()
        SyncLock Me._sync
            ' A second caller, for example Dispose after RequestShutdown, returns here and does
            ' nothing more.
            If Me._shuttingDown Then Return
            Me._shuttingDown = True
        End SyncLock
        _log.Write("SERVICE :: shutting down")
        ' The cleanup timer stops first, so it cannot fire against a presenter whose server is
        ' stopping.
        SafeStop(Sub() _activityCleanup?.Dispose(), "activity cleanup")
        SafeStop(Sub() _scheduler?.Shutdown(), "parse scheduler")
        ' Each stop is wrapped on its own, so a failing scheduler still lets the server stop and
        ' the peaks be saved.
        SafeStop(Sub() _server?.StopListening(), "web server")
        ' Runs after the scheduler is down
        SaveDailyPeaks()
        _log.Write("SERVICE :: stopped")
        ' The log file closes after the last entry, so nothing else is written to it after this
        ' line.
        _log.CloseFile()
        ' Signalled last, after the peaks are saved and the log file is closed.
        _stopped.Set()
    End Sub

    ' Teardown is best effort: one broken piece doesn't block the rest.
    Private Sub SafeStop(action As Action, what As String)
        Try
            action()
        Catch ex As Exception
            _log.Write("SERVICE :: stopping " & what & ": " & ex.Message)
        End Try
    End Sub

    Private Shared Function AlreadyRunning() As Boolean
        Try
            ' The list includes this process itself, so only a count above one means that another
            ' instance is running.
            Return Process.GetProcessesByName(SingleInstanceProcessName).Length > 1
        Catch
            ' If the process list cannot be read, startup continues instead of failing.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool timer thread, where an unhandled exception would end the whole
    ''' process, so every error is logged and swallowed.
    ''' </summary>
    Private Sub CleanupClientActivity(state As Object)
        Try
            ' Clients idle for over a minute are dropped; the null check covers a tick that
            ' arrives before the presenter exists.
            Me._html?.ForgetIdleClients(TimeSpan.FromMinutes(1))
        Catch ex As Exception
            Me._log.Write("SERVICE :: client activity cleanup: " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Shutdown goes first so that the timer and server are stopped before they are disposed.
        Shutdown()
        _activityCleanup?.Dispose()
        _server?.Dispose()
        _stopped.Dispose()
    End Sub

    ' Yesterday's leftovers are not today's peaks, so keep only the
    ' values stamped with today's date. Stored in the controller's own
    ' ini, next to the other values it owns. Written as
    ' dd.MM.yyyy;donewu;todowu;donesu;todosu
    Private Sub LoadDailyPeaks()
        Try
            Dim stored = Me._ini.Read(Me.ControllerIniPath, "Default", "Dayly", "")
            ' Missing or empty data leaves all four peaks at zero.
            If stored.Length = 0 Then Return
            Dim parts = stored.Split(";"c)
            ' A record with any other field count is ignored as a whole rather than partly
            ' applied.
            If parts.Length <> 5 Then Return
            Dim stamped As Date
            ' Parsed with the invariant culture and the exact pattern SaveDailyPeaks writes, so
            ' the machine's culture cannot change how the stamp is read.
            If Not Date.TryParseExact(parts(0), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture,
                                      Globalization.DateTimeStyles.None, stamped) Then Return
            ' Compared against the UTC date, the same clock SaveDailyPeaks stamps with; a record
            ' saved on an earlier UTC day is dropped.
            If stamped.Date <> Date.UtcNow.Date Then Return

            ' A field that fails to parse becomes zero without discarding the other three.
            MaxDoneWu = ParseLong(parts(1))
            MaxTodoWu = ParseLong(parts(2))
            MaxDoneSu = ParseLong(parts(3))
            MaxTodoSu = ParseLong(parts(4))
        Catch ex As Exception
            _log.Write("SERVICE :: Load older data: " & ex.ToString())
        End Try
    End Sub

    Friend Sub SaveDailyPeaks()
        Try
            _ini.Write(ControllerIniPath, "Default", "Dayly",
                       String.Join(";", {
                        Date.UtcNow.ToString("dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture),
                        MaxDoneWu.ToString(Globalization.CultureInfo.InvariantCulture),
                        MaxTodoWu.ToString(Globalization.CultureInfo.InvariantCulture),
                        MaxDoneSu.ToString(Globalization.CultureInfo.InvariantCulture),
                        MaxTodoSu.ToString(Globalization.CultureInfo.InvariantCulture)
                                  }))
        Catch ex As Exception
            ' A failed save is only logged, so shutdown and ResetPeaks still complete.
            _log.Write("SERVICE :: Save daily data: " & ex.Message)
        End Try
    End Sub

    Private Shared Function ParseLong(text As String) As Long
        Dim value As Long
        ' Allows a leading sign and surrounding whitespace but no thousands separators, matching
        ' the plain invariant output of SaveDailyPeaks.
        If Long.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then
            Return value
        End If
        Return 0
    End Function

    Private Sub RegisterCommands()
        With Me._router
            ' The help text is built when the command is called, so it lists commands registered
            ' after this line too.
            .Add("help", "this list", Sub(ctx) ctx.SendPair("Message", Me._router.BuildHelp(), HttpStatusCode.OK))
            .Add("info", "version and identity of this controller and the client", AddressOf Me._queries.GiveInfo)
            .Add("getdata", "all the parsed client data", AddressOf Me._queries.ReturnData)
            .Add("getworklines", "the log lines the parser last worked from", AddressOf Me._queries.ReturnWorkLines)
            .Add("getdebug", "tracked dnet processes and parser state", AddressOf Me._queries.ReturnDebug)
            .Add("getsnapshot", "every field on the parser's last snapshot, unfiltered", AddressOf Me._queries.ReturnSnapshot)
            .Add("logsnapshot", "writes the full snapshot to this instance's own log", AddressOf Me._queries.LogSnapshot)
            .Add("bufferlist", "names of the buffer files", AddressOf Me._queries.ReturnBufferFilenames)
            .Add("getlog", "download the dnet log file", AddressOf Me._queries.ReturnClientLog)
            .Add("getservicelog", "download this controller's log file", AddressOf Me._queries.ReturnServiceLog)
            .Add("getdnetini", "download the dnet ini file", AddressOf Me._queries.ReturnClientIni)

            .Add("start", "start the dnet client", AddressOf Me._clientControl.StartClient)
            .Add("stop", "shut the dnet clients down (-shutdown, then terminate)", AddressOf Me._clientControl.StopClient)
            .Add("restart", "restart the dnet client", AddressOf Me._clientControl.Restart)
            ' Lambdas like this one read the field each time they run, unlike the AddressOf
            ' handlers, which are bound once.
            .Add("install", "install the dnet client as a service", Sub(ctx) Me._clientControl.InstallService(ctx, False))
            .Add("uninstall", "remove the dnet client service", Sub(ctx) Me._clientControl.InstallService(ctx, True))
            .Add("pause", "pause all running clients", Sub(ctx) SetManualPause(ctx, True))
            .Add("unpause", "resume all running clients", Sub(ctx) SetManualPause(ctx, False))

            .Add("fetch", "fetch new work", Sub(ctx) Me._clientControl.FetchFlush(ctx, False, False))
            .Add("flush", "flush finished work", Sub(ctx) Me._clientControl.FetchFlush(ctx, True, False))
            .Add("update", "fetch and flush in one go", Sub(ctx) Me._clientControl.FetchFlush(ctx, True, True))
            .Add("resetpeaks", "clear today's high-water marks", AddressOf ResetPeaks)
            .Add("backup", "copy the buffers aside now", AddressOf BackupNow)

            ' Parameterised
            .Add("setting", _settings.HelpText(), AddressOf HandleSetting, True)

            ' Parameterised
            .Add("html", "a web page instead of JSON", AddressOf ShowHtml, True)
            .Add("config", "the basic control panel: field definitions and current values",
                 AddressOf ShowConfigPanel, True)
            .Add("configsave", "apply changes: POST {""id"":""a@b.c"",""core_rc5"":""3""}",
                 AddressOf SaveConfigPanel, True, True)
            .Add("upload", "POST the new controller exe as the body: upload?sha256=<hash>",
                 AddressOf Me._package.Receive, True, True)
            .Add("updateme", "replace this controller with the uploaded update",
                 Sub(ctx) SelfUpdate.BeginUpdate(ctx, _log, Me._package), True)
            .Add("unloadme", "stop this controller", AddressOf UnloadMe, True)
        End With
    End Sub

    Private Sub SetManualPause(ctx As RequestContext, paused As Boolean)
        _log.Write(ctx.ClientIp & " :: " & If(paused, "Pause", "Unpause"))
        ' The arbiter keeps several pause reasons; this changes only the manual one.
        Me._pause.SetReason(PauseReason.Manual, paused)
        Dim still = Me._pause.Reasons
        ' For example, if another reason is still set after the manual pause is cleared, the reply
        ' names the remaining reasons instead of claiming the client runs.
        If Not paused AndAlso still <> PauseReason.None Then
            ctx.SendPair("Message",
                         "Manual pause cleared, but the client stays paused: " & still.ToString(),
                         HttpStatusCode.OK)
            Return
        End If
        ctx.SendPair("Message",
                     "All distributed.net clients are " & If(paused, "paused", "unpaused") & ", check info for the new status (can take a update cycle)",
                     HttpStatusCode.OK)
    End Sub

    Private Sub ShowConfigPanel(ctx As RequestContext)
        Me._log.Write(ctx.ClientIp & " :: config panel requested")
        ctx.SendObject(GetConfigPanel().ReadPanel(), HttpStatusCode.OK)
    End Sub

    Private Sub SaveConfigPanel(ctx As RequestContext, argument As String)
        ' Any method other than POST or PUT is refused before the body is read.
        If Not String.Equals(ctx.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(ctx.HttpMethod, "PUT", StringComparison.OrdinalIgnoreCase) Then
            ctx.SendError("POST the changed values as a JSON object", HttpStatusCode.MethodNotAllowed)
            Return
        End If

        Dim body As String
        Using buffer As New MemoryStream()
            ' The body is capped at 256 * 1024 bytes, that is 262144; a negative return signals
            ' that the cap was exceeded and nothing is parsed.
            If ctx.CopyBodyTo(buffer, 256 * 1024) < 0 Then
                ctx.SendError("Body too large", HttpStatusCode.RequestEntityTooLarge)
                Return
            End If
            body = Text.Encoding.UTF8.GetString(buffer.ToArray())
        End Using

        Dim values As Dictionary(Of String, String)
        Try
            ' Every value must be a JSON string or scalar; a nested object or array throws and
            ' becomes a 400 reply.
            values = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(body)
        Catch ex As Exception
            ctx.SendError("Body is not a JSON object of name to value: " & ex.Message, HttpStatusCode.BadRequest)
            Return
        End Try
        ' A body of JSON null deserializes to Nothing, and an empty object gives zero entries;
        ' both are rejected.
        If values Is Nothing OrElse values.Count = 0 Then
            ctx.SendError("Nothing to save", HttpStatusCode.BadRequest)
            Return
        End If

        ' The caller's IP goes with the save so that the panel can record who changed the values.
        Dim outcome = GetConfigPanel().Save(values, ctx.ClientIp)
        ' Any rejected field turns the whole reply into 400, even when the applied list is not
        ' empty.
        ctx.SendObject(
            New With {.applied = outcome.Applied,
                      .rejected = outcome.Rejected,
                      .restartNeeded = outcome.RestartNeeded,
                      .Error = If(outcome.Rejected.Count = 0,
                          "",
                          "Nothing was saved, see rejected")
            },
            If(outcome.Rejected.Count = 0, HttpStatusCode.OK, HttpStatusCode.BadRequest))
    End Sub

    Private Sub ResetPeaks(ctx As RequestContext)
        ' The old values go to the log before they are cleared, since the reset cannot be undone.
        _log.Write(ctx.ClientIp & " :: resetting daily peaks (were todo " & MaxTodoWu & "/" & MaxTodoSu & ", done " & MaxDoneWu & "/" & MaxDoneSu & ")")
        MaxTodoWu = 0
        MaxTodoSu = 0
        MaxDoneWu = 0
        MaxDoneSu = 0
        ' Saved at once, so a restart later the same day reloads zeros instead of the cleared
        ' values.
        SaveDailyPeaks()
        ctx.SendPair("Message", "Daily peaks cleared", HttpStatusCode.OK)
    End Sub

    Private Sub BackupNow(ctx As RequestContext)
        _log.Write(ctx.ClientIp & " :: Manual backup")
        ' A false result is answered with 404 rather than a server error.
        If Me._backup.Run() Then
            ctx.SendPair("Message", "Buffers backed up", HttpStatusCode.OK)
        Else
            ctx.SendError("Backup did not run, check log book", HttpStatusCode.NotFound)
        End If
    End Sub

    Private Sub UnloadMe(ctx As RequestContext)
        _log.Write(ctx.ClientIp & " :: UnloadMe")
        ' The reply is sent before the shutdown is queued, so the caller gets an answer.
        ctx.SendPair("Message", "Controller is shutting down", HttpStatusCode.OK)
        ' Outside this request: the shutdown takes seconds and would kill this very connection.
        RequestShutdown()
    End Sub

    Private Sub HandleSetting(ctx As RequestContext, argument As String)
        If argument.Length = 0 Then
            ' No action given, so give the guide how to work
            ctx.SendPair("Message", _settings.HelpText(), HttpStatusCode.OK)
            Return
        End If

        ' Support for setting as g:pwd and s:pwd
        Dim action = argument.Substring(0, Math.Min(2, argument.Length)).ToLowerInvariant()
        ' For example, s: name = value gives the action s: and the payload name = value after
        ' trimming.
        Dim payload = If(argument.Length > 2, argument.Substring(2).Trim(), "")

        If action = "g:" Then
            If payload.Length = 0 OrElse String.Equals(payload, "?help", StringComparison.OrdinalIgnoreCase) Then
                ctx.SendPair("Message", _settings.HelpText(), HttpStatusCode.OK)
                Return
            End If
            ' The word all, in any case, returns every setting at once instead of one.
            If String.Equals(payload, "all", StringComparison.OrdinalIgnoreCase) Then
                ctx.SendObject(_settings.ReadAll(), HttpStatusCode.OK)
                Return
            End If
            Dim definition = _settings.Find(payload)
            If definition Is Nothing Then
                ctx.SendError("Unknown setting '" & payload & "'. " & _settings.HelpText(), HttpStatusCode.NotFound)
                Return
            End If
            ctx.SendPair(definition.Label, _settings.ReadValue(definition), HttpStatusCode.OK)
        ElseIf action = "s:" Then
            Dim separator = payload.IndexOf("="c)
            ' A result of minus one means there is no equals sign, and zero means the name is
            ' empty; both are refused.
            If separator <= 0 Then
                ctx.SendError("Use setting s:name=value. " & _settings.HelpText(), HttpStatusCode.NotFound)
                Return
            End If
            ' Continuing the example, the separator at index five gives the name name and the
            ' value value, each trimmed.
            Dim name = payload.Substring(0, separator).Trim()
            Dim value = payload.Substring(separator + 1).Trim()
            Dim definition = _settings.Find(name)
            If definition Is Nothing Then
                ctx.SendError("Unknown setting '" & name & "'. " & _settings.HelpText(), HttpStatusCode.NotFound)
                Return
            End If
            ' Validate returns Nothing when the value is accepted and a message otherwise; only an
            ' accepted value is written.
            Dim rejection = definition.Validate(value)
            If rejection IsNot Nothing Then
                ctx.SendError(rejection, HttpStatusCode.NotFound)
                Return
            End If
            _settings.WriteValue(definition, value)
            Me._log.Write(ctx.ClientIp & " :: " & definition.Label & " set to " & value)
            ctx.SendPair(definition.Label, value, HttpStatusCode.OK)
        Else
            ctx.SendError("Use setting g:name to read or s:name=value to write. " & _settings.HelpText(), HttpStatusCode.NotFound)
        End If
    End Sub

    Private Sub ShowHtml(ctx As RequestContext, argument As String)
        Try
            ' Only the argument data, in any case, selects the JSON poll; any other argument,
            ' including an empty one, gets the full page.
            If Not String.Equals(argument, "data", StringComparison.OrdinalIgnoreCase) Then
                ctx.Send(_html.BuildPage(), HttpStatusCode.OK, ControllerContentType.HTML)
                Return
            End If
            ' A poll; Nothing means the caller polls too fast.
            Dim json = _html.BuildData(ctx.ClientIp)
            If json Is Nothing Then
                ' The presenter's own status constant is cast to HttpStatusCode, so the reply
                ' carries the code the presenter defines.
                ctx.SendPair("Error", "Polling too fast", CType(HtmlPresenter.TooManyRequests, HttpStatusCode))
                Return
            End If
            ctx.Send(json, HttpStatusCode.OK, ControllerContentType.JSON)
        Catch ex As Exception
            Me._log.WriteError(ex, "ShowHTML")
            ' A handler that has already replied is not answered a second time; the error is only
            ' logged.
            If Not ctx.Replied Then
                ctx.SendError("Could not build the page, check log book", HttpStatusCode.NotFound)
            End If
        End Try
    End Sub

End Class
