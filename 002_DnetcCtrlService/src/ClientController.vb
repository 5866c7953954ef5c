Imports System.IO
Imports System.Threading


Public NotInheritable Class ClientController

    ''' <summary>
    ''' With the 5s grace this is about 20 re-checks.
    ''' </summary>
    Private Const ShutdownPollMs As Integer = 250 'How often the shutdown of the clients is re-checked

    'Publics
    Public Property ClientPath As String = String.Empty        'Full path to dnetc.exe
    Public Property ClientExeName As String = String.Empty     'Without .exe extension

    'Privates
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _processes As DnetcProcessTracker
    Private ReadOnly _settings As SettingsRegistry

    'Ends polling for the end of a shutdown at the laggard
    Private Shared ReadOnly ShutdownGrace As TimeSpan = TimeSpan.FromSeconds(5)

    'How long a switch helper may run; dnetc flags and exits at once.
    Private Shared ReadOnly HelperGrace As TimeSpan = TimeSpan.FromSeconds(10)

    Private ReadOnly Property ExePath As String
        Get
            'True path to distributed.net client
            If ClientPath.Length = 0 OrElse ClientExeName.Length = 0 Then Return String.Empty
            ' Empty when either part is unset; callers treat empty as "client not found".
            Return Path.Combine(ClientPath, ClientExeName & ".exe")
        End Get
    End Property

    Public Sub New(processes As DnetcProcessTracker, settings As SettingsRegistry, log As Action(Of String))
        _processes = processes
        _settings = settings
        ' A Nothing logger becomes a no-op, so _log is always callable.
        _log = If(log, Sub(m) Return)
    End Sub

    Private Function RunClientSwitch(switch As String, Optional status As DNetcStatus = DNetcStatus.update) As Boolean
        Dim exePath As String = Me.ExePath
        If exePath.Length = 0 OrElse Not File.Exists(exePath) Then
            _log("ClientController: client not found at " & If(exePath.Length > 0, exePath, "(no path set)"))
            Return False
        End If

        ' The client runs from its own folder.
        Dim psi As New ProcessStartInfo() With {.FileName = exePath, .Arguments = switch, .UseShellExecute = True, .CreateNoWindow = True, .WindowStyle = ProcessWindowStyle.Minimized, .WorkingDirectory = ClientPath}

        Try
            Dim helper As Process = Process.Start(psi) ' Will start dnetc.exe -> expect the helper to shoot back and exit
            ' Process.Start can return Nothing with shell execute; nothing is registered then.
            If helper Is Nothing Then Return False 'Could not be started; don't mark anything as a running
            _processes.Refresh(ClientExeName, status) ' -> the new process gets registered
            ' Reaping runs on the thread pool so the request returns without waiting for the
            ' helper. The client itself (no switch) is no helper and keeps running.
            If switch.Length > 0 Then ThreadPool.QueueUserWorkItem(Sub() Reap(helper, switch))  'The helper should exit at once; its Exited event alone can miss that, so it is reaped with a watchdog.
            Return True
        Catch ex As Exception
            _log("ClientController: launching '" & switch & "' failed: " & ex.Message)
            Return False
        End Try
    End Function

    'Supervises a launch helper, reaping it once it quits and, if it never does,
    'terminates it after HelperGrace, so that none hangs around forever
    Private Sub Reap(helper As Process, switch As String)
        Try
            Using helper
                ' The Using disposes the helper on both the exit and the kill paths.
                If helper.WaitForExit(CInt(HelperGrace.TotalMilliseconds)) Then Return
                _log("ClientController: '" & switch & "' helper (pid " & helper.Id & ") did not exit within " & CInt(HelperGrace.TotalSeconds) & "s, terminating it")
                ' If the helper exits just before Kill, the exception is caught and only
                ' logged.
                helper.Kill()
            End Using
        Catch ex As Exception
            _log("ClientController: reaping '" & switch & "': " & ex.Message)
        End Try
    End Sub

    Private Function FindClientService() As ServiceProcess.ServiceController
        Try
            ' Only the first service whose name contains "distributed.net" is used, whatever
            ' case the name has.
            Return ServiceProcess.ServiceController.GetServices.FirstOrDefault(Function(s) s.ServiceName.IndexOf("distributed.net", StringComparison.OrdinalIgnoreCase) >= 0) 'Windows service that might be running
        Catch ex As Exception
            _log("ClientController: enumerating services: " & ex.Message)
            Return Nothing
        End Try
    End Function

    'The remaining some clients ignored -shutdown; forcing them down
    Private Function KillRemainingClients() As Integer
        Dim killed As Integer = 0
        For Each info As DnetClientdata In _processes.All
            ' A ProcessId of 0 records no live process, so there is nothing to kill.
            If info.ProcessId = 0 Then Continue For
            Try
                ' GetProcessById throws ArgumentException once the pid is gone, which counts
                ' as already exited.
                Using proc As Process = Process.GetProcessById(info.ProcessId)
                    If proc.HasExited Then Continue For
                    proc.Kill()
                    killed += 1
                End Using
            Catch ex As ArgumentException
                ' Has already exited
            Catch ex As Exception
                _log("ClientController: terminating pid " & info.ProcessId & ": " & ex.Message)
            End Try
        Next
        ' One refresh after the loop updates the tracker for all kills at once.
        _processes.Refresh(ClientExeName, DNetcStatus.update) 'The killed clients report themselves gone
        Return killed
    End Function

    'Shuts down all clients; returns whether all were down within the given grace
    Private Function ShutdownAllClients(grace As TimeSpan) As Boolean
        ' The launch result is not checked; the poll alone decides the outcome.
        RunClientSwitch("-shutdown")
        Dim deadline As DateTime = DateTime.UtcNow.Add(grace)
        While DateTime.UtcNow < deadline
            Thread.Sleep(ShutdownPollMs)
            _processes.Refresh(ClientExeName, DNetcStatus.update)
            ' Only the main process is watched; its exit is taken as the end of all clients.
            If Not _processes.HasStatus(DNetcStatus.main) Then Return True 'master has exited → everything has been shut down
        End While
        ' A last check after the deadline, since the final sleep may cross it.
        _processes.Refresh(ClientExeName, DNetcStatus.update)
        Return Not _processes.HasStatus(DNetcStatus.main)
    End Function

    Public Sub StartClient(ctx As RequestContext)
        _log(ctx.ClientIp & " :: Starting DNET client")
        Dim srvDnetc As ServiceProcess.ServiceController = FindClientService()
        If srvDnetc IsNot Nothing Then
            Try
                ' A service that is already running counts as started. Falling back to a
                ' direct launch happens only when the service call throws.
                If srvDnetc.Status <> ServiceProcess.ServiceControllerStatus.Running Then srvDnetc.Start()
                ctx.SendPair("Message", "Starting DNET Client as a service", Net.HttpStatusCode.OK)
                Return
            Catch ex As Exception
                _log("ClientController: service start failed: " & ex.Message)
            End Try
        End If
        ' An empty switch launches the client itself, registered as main.
        If RunClientSwitch("", DNetcStatus.main) Then
            ctx.SendPair("Message", "Starting DNET Client", Net.HttpStatusCode.OK)
        Else
            ctx.SendError("Could not start the DNET client, check log book", Net.HttpStatusCode.NotFound)
        End If
    End Sub

    Public Sub StopClient(ctx As RequestContext)
        _log(ctx.ClientIp & " :: Stopping DNET client")
        Dim srvDnetc As ServiceProcess.ServiceController = FindClientService()
        If srvDnetc IsNot Nothing Then
            Try
                If srvDnetc.CanStop AndAlso srvDnetc.Status = ServiceProcess.ServiceControllerStatus.Running Then srvDnetc.Stop()
                ctx.SendPair("Message", "Stopping DNET Client", Net.HttpStatusCode.OK)
                Return
            Catch ex As Exception
                _log("ClientController: service stop failed: " & ex.Message)
            End Try
        End If
        ' A main record with ProcessId 0 is taken as no client running, so no shutdown is
        ' sent.
        If _processes.Find(DNetcStatus.main).ProcessId = 0 Then
            _log(ctx.ClientIp & " :: No DNET client running")
            ctx.SendPair("Message", "No DNET Client running", Net.HttpStatusCode.OK)
            Return
        End If
        If ShutdownAllClients(ShutdownGrace) Then
            _log(ctx.ClientIp & " :: All DNET clients shut down cleanly")
            ctx.SendPair("Message", "Stopping DNET Client", Net.HttpStatusCode.OK)
            Return
        End If
        ' Zero killed means the stragglers exited between the deadline and this pass.
        Dim killed As Integer = KillRemainingClients()
        If killed = 0 Then
            ctx.SendPair("Message", "Stopping DNET Client", Net.HttpStatusCode.OK)
        Else
            _log(ctx.ClientIp & " :: " & killed & " DNET client(s) ignored -shutdown and were terminated")
            ctx.SendPair("Message", "Stopping DNET Client (" & killed & " did not respond to -shutdown within " & CInt(ShutdownGrace.TotalSeconds) & "s and were terminated)", Net.HttpStatusCode.OK)
        End If
    End Sub

    'Shuts down all clients; no teller is available here
    Public Function ShutdownSilently() As Boolean
        Return ShutdownAllClients(ShutdownGrace)
    End Function

    Public Sub Restart(ctx As RequestContext)
        _log(ctx.ClientIp & " :: Restart Distributed.net client")
        ' The launch result is not checked; the reply is always OK.
        RunClientSwitch("-restart", DNetcStatus.main)
        ctx.SendPair("Message", "Restarting DNET Client", Net.HttpStatusCode.OK)
    End Sub

    Public Sub InstallService(ctx As RequestContext, uninstall As Boolean)
        If uninstall Then
            _log(ctx.ClientIp & " :: Uninstalling DNET client as a service")
            RunClientSwitch("-uninstall")
            ctx.SendPair("Message", "Uninstalling DNET Client as a service", Net.HttpStatusCode.OK)
        Else
            _log(ctx.ClientIp & " :: Installing DNET client as a service")
            RunClientSwitch("-install")
            ctx.SendPair("Message", "Installing DNET Client as a service", Net.HttpStatusCode.OK)
        End If
    End Sub

    Public Sub FetchFlush(ctx As RequestContext, flush As Boolean, Optional doBoth As Boolean = False)
        If flush OrElse doBoth Then
            'dnetc flags output, concurrently flush is evt a usless thing -> see if we are already running, else
            'return a bad note the client is in flush
            If _processes.HasStatus(DNetcStatus.flush) AndAlso doBoth = False Then
                ctx.SendPair("Message", "A flush is already running", Net.HttpStatusCode.OK)
                Return
            ElseIf Not _processes.HasStatus(DNetcStatus.update) Then
                ' The megaflush setting blocks both the flush and the combined update.
                If _settings.ReadBool("megaflush") Then
                    _log(ctx.ClientIp & " :: FetchFlush: Not flushing, you're in MegaFlush mode")
                    ctx.SendPair("Message", "Not flushing, you're in MegaFlush mode", Net.HttpStatusCode.OK)
                    Return
                Else
                    RunClientSwitch(If(doBoth, "-update", "-flush"), If(doBoth, DNetcStatus.update, DNetcStatus.flush))
                End If
                _log(ctx.ClientIp & " :: FetchFlush: Flushing")
                ctx.SendPair("Message", If(doBoth, "Updating buffers", "Flushing buffers"), Net.HttpStatusCode.OK)
                Return
            Else
                ctx.SendPair("Message", "An update is already running", Net.HttpStatusCode.OK)
                Return
            End If
        End If

        ' Launches no second fetch while one is registered.
        If _processes.HasStatus(DNetcStatus.fetch) Then
            ctx.SendPair("Message", "A fetch is already running", Net.HttpStatusCode.OK)
        Else
            RunClientSwitch("-fetch", DNetcStatus.fetch)
            _log(ctx.ClientIp & " :: FetchFlush: Fetching new work")
            ctx.SendPair("Message", "Fetching new work", Net.HttpStatusCode.OK)
        End If
    End Sub

#Region " Silent switches "

    'Starts the client as service or a dnetc process; no teller is available here
    Public Sub StartSilently()
        Dim srvDnetc As ServiceProcess.ServiceController = FindClientService()
        If srvDnetc IsNot Nothing Then
            Try
                If srvDnetc.Status <> ServiceProcess.ServiceControllerStatus.Running Then srvDnetc.Start()
                Return
            Catch ex As Exception
                _log("ClientController: silent service start failed: " & ex.Message)
            End Try
        End If
        ' Same service-first order as StartClient, without a reply.
        RunClientSwitch("", DNetcStatus.main)
    End Sub

    'Updates the buffers; the outcome needs no teller
    Public Sub UpdateSilently()
        RunClientSwitch("-update")
    End Sub

    'Pauses or unpauses the client, depending on paused
    Public Sub SetPausedSilently(paused As Boolean)
        RunClientSwitch(If(paused, "-pause", "-unpause"))
    End Sub

    'Fetches new work, without the teller-bound message of FetchFlush
    Public Sub FetchSilently()
        RunClientSwitch("-fetch", DNetcStatus.fetch)
    End Sub

    'Flushes the finished work alone, without FetchFlush's MegaFlush gate
    Public Sub FlushSilently()
        ' Unlike FetchFlush, this checks neither megaflush nor a running flush.
        RunClientSwitch("-flush", DNetcStatus.flush)
    End Sub

#End Region

End Class 'ClientController
