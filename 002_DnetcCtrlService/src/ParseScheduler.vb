' Drives parsing of the client log. A timer ticks every ten seconds; each tick locates the client,
' arms file watchers on its log folder and its own folder, then parses. Watcher events for log or
' buffer changes request extra parses, throttled to one per 250 ms. Only one parse runs at a time:
' _parsing is claimed with Interlocked and _idle is cleared for the duration, which lets Shutdown
' and WaitForIdle wait for the running parse to finish. Shutdown sets _stopping and removes the
' timer and watchers, then waits up to 30 seconds.
Imports System.IO

''' <summary>
''' Owns the client-log parse cycle on <see cref="ControllerHost"/>: the periodic
''' tick, client discovery, and the client-log and client buffer file watchers.
''' </summary>
Public NotInheritable Class ParseScheduler
    Implements IDisposable

    ''' <summary>How often the client log is re-parsed.</summary>
    Private Shared ReadOnly TickPeriod As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' This is not enforced as a limit: a tick that finds a parse older than this only logs a
    ''' warning, and does so on every tick until the parse ends.
    ''' </summary>
    Private Shared ReadOnly ParseTimeout As TimeSpan = TimeSpan.FromMinutes(5)

    ''' <summary>Minimum gap between watcher-triggered parses.</summary>
    Private Const WatcherQuietMs As Integer = 250

    ''' <summary>
    ''' Only changes to files with these extensions in the client folder trigger a parse; the
    ''' comparison ignores case.
    ''' </summary>
    Private Shared ReadOnly BufferExtensions() As String = {".r72", ".og2"}

    ''' <summary>
    ''' Limits the "no client located" message to one line per five minutes while the client path
    ''' stays empty.
    ''' </summary>
    Private Shared ReadOnly NoClientLogInterval As TimeSpan = TimeSpan.FromMinutes(5)

    Private ReadOnly _host As ControllerHost

    Private ReadOnly _context As IControllerContext

    Private ReadOnly _automation As AutomationRules

    Private ReadOnly _discovery As ClientDiscovery

    ''' <summary>Set whenever no parse is in flight.</summary>
    Private ReadOnly _idle As New Threading.ManualResetEventSlim(True)

    ''' <summary>0 = idle, 1 = parse in progress; claimed atomically via Interlocked.</summary>
    Private _parsing As Integer
    ''' <summary>
    ''' Set when a parse claims _parsing and reset to MinValue when it finishes; Tick reads it to
    ''' detect a long-running parse.
    ''' </summary>
    Private _parseStartedUtc As DateTime = DateTime.MinValue

    Private _timer As Threading.Timer

    Private _logWatcher As FileSystemWatcher

    Private _bufferWatcher As FileSystemWatcher

    Private _watchedLogFolder As String = ""

    Private _watchedBufferFolder As String = ""

    ''' <summary>
    ''' Time of the last accepted watcher request; guarded by SyncLock on _idle in RequestParse.
    ''' </summary>
    Private _lastWatcherEvent As DateTime = DateTime.MinValue

    Private _stopping As Boolean

    Private _lastNoClientLogUtc As DateTime = DateTime.MinValue

    Public Sub New(host As ControllerHost, clientControl As ClientController,
                   backup As BufferBackup, pause As PauseArbiter)
        _host = host
        ' The host is kept twice: as ControllerHost for its own members, and as IControllerContext
        ' for paths, settings, INI and logging.
        _context = host
        _discovery = New ClientDiscovery(host.Log, host.Ini, host.Processes)
        _automation = New AutomationRules(host, clientControl, backup, pause)
    End Sub

    Public ReadOnly Property IsParsing As Boolean
        Get
            Return Threading.Thread.VolatileRead(_parsing) <> 0
        End Get
    End Property

    Public Function WaitForIdle(timeout As TimeSpan) As Boolean
        Return _idle.Wait(timeout)
    End Function

    Public Sub Start()
        _stopping = False
        ' The due time is zero, so the first locate-and-parse runs immediately rather than after
        ' ten seconds.
        _timer = New Threading.Timer(AddressOf Tick, Nothing, TimeSpan.Zero, TickPeriod)
    End Sub

    Public Sub Shutdown()
        _stopping = True
        _timer?.Dispose()
        _timer = Nothing
        DisposeWatcher(_logWatcher)
        DisposeWatcher(_bufferWatcher)
        _logWatcher = Nothing
        _bufferWatcher = Nothing
        ' The timer and watchers are already gone at this point, so this waits only for a parse
        ' already in progress, for up to 30 seconds.
        If Not _idle.Wait(TimeSpan.FromSeconds(30)) Then
            _context.Log.Write("SERVICE :: parse still running at shutdown")
        End If
    End Sub

    Private Sub DisposeWatcher(watcher As FileSystemWatcher)
        If watcher IsNot Nothing Then
            Try
                watcher.EnableRaisingEvents = False
                watcher.Dispose()
            Catch ex As Exception
                _context.Log.Write("SERVICE :: disposing watcher: " & ex.Message)
            End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Shutdown()
        ' Shutdown must come first because it waits on _idle, which is disposed afterwards.
        _idle.Dispose()
    End Sub

    Private Sub Tick(state As Object)
        If _stopping Then Return
        Try
            ' A tick never waits for or overlaps a running parse; it returns, and logs only once
            ' that parse exceeds ParseTimeout.
            If IsParsing Then
                If DateTime.UtcNow.Subtract(_parseStartedUtc) >= ParseTimeout Then
                    _context.Log.Write("SERVICE :: parse has been running for over " & CInt(ParseTimeout.TotalMinutes) & " minutes")
                End If
                Return
            End If

            EnsureClientLocated()
            RunParse()
        Catch ex As Exception
            _context.Log.Write("SERVICE :: Timer: " & ex.Message)
        End Try
    End Sub

    Private Sub EnsureClientLocated()
        Dim iniDnetPath = _context.Ini.Read(_context.ControllerIniPath, "Default", "Dnet_Path", "")
        Dim iniDnetExe = _context.Ini.Read(_context.ControllerIniPath, "Default", "Dnet_Exe", "")
        ' Candidates come from the current location, the settings and the Default section of the
        ' controller INI; the attempt is recorded whether or not it succeeds.
        Dim result = _discovery.Locate(_context.ClientPath,
                                       _context.ClientExeName,
                                       _context.Settings.ReadClientPath(),
                                       _context.Settings.ReadClientExeName(),
                                       iniDnetPath,
                                       iniDnetExe)
        _host.RecordDiscoveryAttempt(result)
        If Not result.Found Then
            _context.Log.Write("SERVICE :: Timer: " & result.Problem)
            Return
        End If

        _host.SetClientLocation(result.ClientPath, result.ExeName, result.LogPath)
        ' Watchers are re-armed on every successful tick, but each Arm call returns early while
        ' the folder is unchanged, so this is cheap in the usual case.
        ArmLogWatcher(System.IO.Path.GetDirectoryName(result.LogPath))
        ArmBufferWatcher(result.ClientPath)
    End Sub

    Private Sub ArmLogWatcher(sFolder As String)
        ' Skips empty or missing folders and the folder already watched (compared ignoring case),
        ' so an existing watcher is replaced only when the log folder moves.
        If String.IsNullOrEmpty(sFolder) OrElse Not Directory.Exists(sFolder) OrElse
           String.Equals(sFolder, _watchedLogFolder, StringComparison.OrdinalIgnoreCase) Then Return
        DisposeWatcher(_logWatcher)
        Try
            _logWatcher = New FileSystemWatcher(sFolder, "*.*") With {
                .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.LastWrite,
                .IncludeSubdirectories = False}
            AddHandler _logWatcher.Changed, AddressOf OnLogChanged
            AddHandler _logWatcher.Created, AddressOf OnLogCreated
            AddHandler _logWatcher.Error, AddressOf OnWatcherError
            _logWatcher.EnableRaisingEvents = True
            _watchedLogFolder = sFolder
            _context.Log.Write("SERVICE :: watching logs in " & sFolder)
        Catch ex As Exception
            _context.Log.Write("SERVICE :: cannot watch " & sFolder & ": " & ex.Message)
        End Try
    End Sub

    Private Sub ArmBufferWatcher(sFolder As String)
        If String.IsNullOrEmpty(sFolder) OrElse Not Directory.Exists(sFolder) OrElse
           String.Equals(sFolder, _watchedBufferFolder, StringComparison.OrdinalIgnoreCase) Then Return
        DisposeWatcher(_bufferWatcher)
        Try
            _bufferWatcher = New FileSystemWatcher(sFolder, "*.*") With {
                .NotifyFilter = IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite,
                .IncludeSubdirectories = False}
            AddHandler _bufferWatcher.Changed, AddressOf OnBufferChanged
            AddHandler _bufferWatcher.Error, AddressOf OnWatcherError
            _bufferWatcher.EnableRaisingEvents = True
            _watchedBufferFolder = sFolder
            _context.Log.Write("SERVICE :: watching buffers in " & sFolder)
        Catch ex As Exception
            _context.Log.Write("SERVICE :: cannot watch buffers in " & sFolder & ": " & ex.Message)
        End Try
    End Sub

    Private Sub OnWatcherError(sender As Object, e As ErrorEventArgs)
        _context.Log.WriteError(e.GetException(), "SERVICE :: FileSystemWatcher")

        ' Forget the watched folders so the next tick re-arms the watchers.
        _watchedLogFolder = ""
        _watchedBufferFolder = ""
    End Sub

    Private Sub OnLogCreated(sender As Object, e As FileSystemEventArgs)
        ' Every created file is logged, but only files ending in .log go on to change the log
        ' path.
        _context.Log.Write(e.FullPath & " was created")
        ' A new log created in the watched log folder (a rotated one) becomes the client log path.
        If Not e.FullPath.EndsWith(".log", StringComparison.OrdinalIgnoreCase) Then Return
        _host.SetClientLocation(_context.ClientPath, _context.ClientExeName, e.FullPath)
        RequestParse()
    End Sub

    Private Sub OnLogChanged(sender As Object, e As FileSystemEventArgs)
        ' Renames and deletions are ignored; only content changes request a parse.
        If e.ChangeType <> WatcherChangeTypes.Changed Then Return
        RequestParse()
    End Sub

    Private Sub OnBufferChanged(sender As Object, e As FileSystemEventArgs)
        If e.ChangeType <> WatcherChangeTypes.Changed Then Return
        Dim extension As String = Path.GetExtension(e.Name)
        ' For example, buff-in.r72 requests a parse, while buff-in.txt or a name without an
        ' extension is ignored.
        If String.IsNullOrEmpty(extension) OrElse Not BufferExtensions.Any(Function(x) String.Equals(x, extension, StringComparison.OrdinalIgnoreCase)) Then Return
        RequestParse()
    End Sub

    Private Sub RequestParse()
        If _stopping Then Return
        ' The lock makes the throttle's check-and-set atomic across watcher threads. Events at 0,
        ' 100 and 300 ms queue parses at 0 and 300 ms only, and RunParse may still drop a queued
        ' one if a parse is already running.
        SyncLock _idle
            If DateTime.UtcNow.Subtract(_lastWatcherEvent).TotalMilliseconds < WatcherQuietMs Then Return
            _lastWatcherEvent = DateTime.UtcNow
        End SyncLock
        Threading.ThreadPool.QueueUserWorkItem(Sub() RunParse())
    End Sub

    Private Sub RunParse()
        If _stopping Then Return
        If String.IsNullOrEmpty(_context.ClientPath) Then
            If DateTime.UtcNow.Subtract(_lastNoClientLogUtc) >= NoClientLogInterval Then
                _lastNoClientLogUtc = DateTime.UtcNow
                _context.Log.Write("SERVICE :: no client located yet, nothing to parse")
            End If
            Return
        End If

        ' Claims the single parse slot; a tick or watcher request that loses the exchange returns
        ' without parsing and is not retried.
        If Threading.Interlocked.CompareExchange(_parsing, 1, 0) <> 0 Then Return
        _idle.Reset()
        _parseStartedUtc = DateTime.UtcNow
        Try
            Dim clientIni = _context.ClientIniPath
            ' Buffer base names come from the buffers section of the client INI, falling back to
            ' buff-in and buff-out.
            modLogParser.DnetLogParser(_context.ClientPath,
                                       _context.ClientLogPath,
                                       _context.ClientExeName,
                                       _host.ConfiguredProject,
                                       _context.Settings.ReadBool("cleanlog"),
                                       _context.Ini.Read(clientIni, "buffers", "buffer-file-basename", "buff-in"),
                                       _context.Ini.Read(clientIni, "buffers", "output-file-basename", "buff-out"))
            ' Process status is refreshed and automation rules run only after a parse that did not
            ' throw.
            _context.Processes.Refresh(_context.ClientExeName, DNetcStatus.update)
            _automation.AfterParse()
        Catch ex As Exception
            _context.Log.WriteError(ex, "ParseScheduler.RunParse")
        Finally
            ' Released in Finally, so a failed parse still frees the slot and wakes anyone waiting
            ' on _idle.
            Threading.Interlocked.Exchange(_parsing, 0)
            _parseStartedUtc = DateTime.MinValue
            _idle.Set()
        End Try

    End Sub
End Class
