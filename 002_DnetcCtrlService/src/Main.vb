Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Threading

''' <summary>Entry point. The executable runs as the service and nothing else.</summary>
Public Module ServiceMain

    ''' <summary>The service name the SCM starts the process under.</summary>
    Public Const ServiceName As String = "Dnetc_Ctrl_Service"

    ''' <summary>
    ''' <c>AttachConsole</c> argument meaning "the parent process". That is the
    ''' shell this executable was started from, which is how a program with the
    ''' <c>WinExe</c> subsystem gets to print to a window that already exists.
    ''' </summary>
    Private Const AttachParentProcess As Integer = -1

    ''' <summary>True when this run created the console instead of attaching to
    ''' an existing window; such a window has to survive our own exit, so the user
    ''' gets a chance to read what the last command printed.</summary>
    Private _ownsConsole As Boolean

    ''' <summary>True for a --console run, which unloadme ends like an interactive one.</summary>
    Friend ConsoleRun As Boolean

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function AttachConsole(processId As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function AllocConsole() As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function FreeConsole() As Boolean
    End Function

    ''' <summary>
    ''' Ensures this process has a window for its status text. Run from a shell this
    ''' attaches to the console that is already there; double-clicked there is none,
    ''' so one is created. A console created here is later handed over to the user
    ''' via <see cref="ReleaseConsole"/>.
    ''' </summary>
    Private Sub EnsureConsole()
        ' This fails when the parent has no console, for example when started from Explorer. A
        ' console is then allocated instead.
        If AttachConsole(AttachParentProcess) Then
            RebindConsoleStreams()
            ' Start on a fresh line after the shell's prompt.
            Console.WriteLine()
        Else
            ' If AllocConsole also fails, _ownsConsole stays False, output has no window, and
            ' ReleaseConsole does nothing.
            _ownsConsole = AllocConsole()
            If _ownsConsole Then
                RebindConsoleStreams()
            End If
        End If
    End Sub

    Private Sub RebindConsoleStreams()
        ' Console.Out was captured at startup; a console attached afterwards
        ' leaves it pointing at something stale.
        Try
            ' AutoFlush makes text appear before a prompt or the process exit without an explicit
            ' Flush.
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
            Console.SetError(New StreamWriter(Console.OpenStandardError()) With {.AutoFlush = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Whether this process runs with administrator rights. Registering a service,
    ''' changing its logon account and removing it all need them.
    ''' </summary>
    Private Function IsElevated() As Boolean
        Try
            Using identity = WindowsIdentity.GetCurrent()
                ' Under UAC an unelevated administrator gets False here, which is what triggers
                ' the elevated relaunch.
                Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds <c>--account</c> pointing at the user running this process unless one
    ''' is already given, so the relaunched elevated copy knows whose password to ask
    ''' for.
    ''' </summary>
    Private Function WithAccountArgument(args As String()) As String()
        ' Any argument that begins with --account counts as already given.
        If args.Any(Function(arg) arg.StartsWith("--account", StringComparison.OrdinalIgnoreCase)) Then
            Return args
        End If

        Dim current As String
        Try
            current = WindowsIdentity.GetCurrent().Name
        Catch
            ' Without a name there is nothing to carry over; the elevated copy
            ' falls back to its own default.
            Return args
        End Try

        If String.IsNullOrEmpty(current) Then
            Return args
        End If

        Return args.Concat({"--account", current}).ToArray()
    End Function

    ''' <summary>Pulls a <c>--account</c> value out of the raw command line.</summary>
    ''' <returns>The account, or Nothing when none was given or "LocalSystem" was
    ''' spelled out.</returns>
    Private Function AccountFromArguments(args As String()) As String
        ' The loop stops one short of the end, so a trailing --account with no value is ignored.
        ' The first match wins.
        For index = 0 To args.Length - 2
            If String.Equals(args(index), "--account", StringComparison.OrdinalIgnoreCase) Then
                Dim value = args(index + 1).Trim()
                Return If(String.Equals(value, "LocalSystem",
                                        StringComparison.OrdinalIgnoreCase),
                          Nothing, value)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts this same executable a second time with administrator rights and waits
    ''' for it, then reports that run's result. <paramref name="forwarded"/> sets the
    ''' command line for the elevated copy; left out, this run's own is reused.
    ''' </summary>
    ''' <returns>The elevated copy's exit code, or -1 when the user declined.</returns>
    Private Function RelaunchElevated(args As String(), Optional forwarded As String() = Nothing) As Integer
        Dim exePath = Assembly.GetEntryAssembly()?.Location
        If String.IsNullOrEmpty(exePath) Then
            Return 1
        End If

        Console.WriteLine("This needs administrator rights; asking for elevation...")

        Try
            Dim info As New ProcessStartInfo With {
                .FileName = exePath,
                .Arguments = String.Join(" ", If(forwarded, args).
                                              Select(Function(arg) If(arg.Contains(" "),
                                                                      """" & arg & """",
                                                                      arg))),
                .UseShellExecute = True,
                .Verb = "runas",
                .WorkingDirectory = Path.GetDirectoryName(exePath)
            }

            Using child = Process.Start(info)
                If child Is Nothing Then
                    Return 1
                End If
                ' Waiting here lets the elevated copy's exit code become this process's exit code.
                child.WaitForExit()
                Return child.ExitCode
            End Using
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            ' ERROR_CANCELLED: the user declined the elevation prompt.
            Console.Error.WriteLine("Elevation was declined, so nothing was changed.")
            ' -1 keeps a declined prompt distinct from a tool failure, which returns 1.
            Return -1
        Catch ex As Exception
            Console.Error.WriteLine($"Could not restart elevated: {ex.Message}")
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' When this run created its own console window, leaves the final output on
    ''' screen until the user presses a key, instead of letting the window vanish
    ''' with the process.
    ''' </summary>
    Private Sub ReleaseConsole()
        ' An attached console belongs to the calling shell and stays open anyway, so there is no
        ' pause.
        If Not _ownsConsole Then
            Return
        End If

        Console.WriteLine()
        Console.Write("Press any key to close...")
        Try
            ' ReadKey can throw when input is redirected. That is ignored so FreeConsole still
            ' runs.
            Console.ReadKey(intercept:=True)
        Catch
        End Try

        FreeConsole()
    End Sub

    ''' <summary>
    ''' Entry point for the service executable.
    ''' </summary>
    <STAThread>
    Function Main(args As String()) As Integer

        ' Spawned by the updater to replace the files and restart.
        If args.Length >= 2 AndAlso
           String.Equals(args(0), "--update", StringComparison.OrdinalIgnoreCase) Then
            ' With only "--update" and no path, this branch is skipped and the flag checks below
            ' run instead.
            EnsureConsole()
            Try
                Return SelfUpdate.ReplaceAndRestart(args(1))
            Finally
                ReleaseConsole()
            End Try
        End If

        ' Registration needs administrator rights, so it happens here and nowhere
        ' else. The SCM hand-off only happens when the process is not interactive;
        ' otherwise a double-click would reconfigure the machine just by starting.
        If args.Any(Function(arg) String.Equals(arg, "--install", StringComparison.OrdinalIgnoreCase)) Then
            EnsureConsole()
            Try
                If Not IsElevated() Then
                    ' The unelevated user's name is forwarded so the elevated copy asks for that
                    ' account's password rather than defaulting to LocalSystem.
                    Return RelaunchElevated(args, WithAccountArgument(args))
                End If
                Return ServiceInstaller.Install(AccountFromArguments(args))
            Finally
                ReleaseConsole()
            End Try
        ElseIf args.Any(Function(arg) String.Equals(arg, "--uninstall", StringComparison.OrdinalIgnoreCase)) Then
            EnsureConsole()
            Try
                If Not IsElevated() Then
                    Return RelaunchElevated(args)
                End If
                Return ServiceInstaller.Uninstall()
            Finally
                ReleaseConsole()
            End Try
        ElseIf args.Any(Function(arg) String.Equals(arg, "--console", StringComparison.OrdinalIgnoreCase)) Then
            EnsureConsole()
            ConsoleRun = True
            Try
                Return RunInteractive()
            Finally
                ReleaseConsole()
            End Try
        ElseIf Environment.UserInteractive Then
            Return RunSilent()
        End If

        ServiceBase.Run(New ControllerService())

        ' ServiceBase.Run returns once the service has been asked to stop.
        Return 0
    End Function

    ''' <summary>
    ''' Runs the host without a console, for an interactive start without flags,
    ''' until the process ends. Startup failures go to the event log.
    ''' </summary>
    Private Function RunSilent() As Integer

        Dim host = New ControllerHost()

        ' Covers user logoff/restart/shutdown and any other end of the process.
        AddHandler AppDomain.CurrentDomain.ProcessExit,
            Sub() SafeShutdown(host)

        Try
            host.Start()
        Catch ex As Exception
            Try
                ' WriteEntry creates the ServiceName source if it is missing, which can fail
                ' without administrator rights. Any failure is ignored and 1 is still returned.
                EventLog.WriteEntry(ServiceName, "Startup failed: " & ex.ToString(),
                                    EventLogEntryType.Error)
            Catch
            End Try
            Return 1
        End Try

        ' Runs until the process is ended.
        Using released = New ManualResetEventSlim(False)
            ' Nothing ever sets this event, so the wait only ends with the process.
            released.Wait()
        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Supervises a console session until the caller asks for a stop (Ctrl+C or
    ''' the process ending); returns the process exit code.
    ''' </summary>
    Private Function RunInteractive() As Integer

        Dim host = New ControllerHost()

        ' Set by any of the handlers below; the watcher parks here until then.
        Dim released = New ManualResetEventSlim(False)

        ' Both handlers below go through this one shutdown path.
        Dim requestShutdown As Action =
            Sub()
                SafeShutdown(host)
                ' Set only after the shutdown completes, so Wait returns, and the method exits,
                ' once the host has shut down.
                released.Set()
            End Sub

        ' Ctrl-C: suppress the default termination of the process.
        AddHandler Console.CancelKeyPress,
            Sub(sender As Object, e As ConsoleCancelEventArgs)
                ' Without Cancel the process would be torn down while requestShutdown runs. With
                ' it, Main returns 0 normally. ProcessExit then calls requestShutdown again, so
                ' Shutdown runs a second time.
                e.Cancel = True
                requestShutdown()
            End Sub

        ' Any other end of the process.
        AddHandler AppDomain.CurrentDomain.ProcessExit,
            Sub() requestShutdown()

        Try
            host.Start()
        Catch ex As Exception
            Console.Error.WriteLine("Startup failed: " & ex.ToString())
            Return 1
        End Try

        Console.WriteLine($"{ServiceName} running. Press Ctrl+C to stop.")
        released.Wait()
        Return 0
    End Function

    ''' <summary>
    ''' Runs the host's shutdown, discarding its exception. It runs in contexts
    ''' (process teardown, console events) where throwing would end the process
    ''' with an unhandled exception rather than a clean exit.
    ''' </summary>
    Private Sub SafeShutdown(host As ControllerHost)
        Try
            host.Shutdown()
        Catch ex As Exception
            Try
                Console.Error.WriteLine("Shutdown: " & ex.Message)
            Catch
            End Try
        End Try
    End Sub

End Module

''' <summary>
''' The service object registered with the SCM.
''' </summary>
Public NotInheritable Class ControllerService
    Inherits ServiceBase

    Private ReadOnly _host As New ControllerHost()

    Public Sub New()
        ' This must match the name Install registers, so both use the same constant.
        ServiceName = ServiceMain.ServiceName
        CanStop = True
        ' The SCM only calls OnShutdown at system shutdown because this is True.
        CanShutdown = True
        ' There is no useful pause semantic for a supervising service; stopping
        ' it and letting it restart is the right operation.
        CanPauseAndContinue = False
        ' AutoLog False keeps ServiceBase from writing its own start and stop entries to the event
        ' log.
        AutoLog = False
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        _host.Start()
    End Sub

    Protected Overrides Sub OnStop()
        _host.Shutdown()
    End Sub

    Protected Overrides Sub OnShutdown()
        ' System shutdown takes the same path as a normal stop.
        _host.Shutdown()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The host is disposed only on the disposing path, not from a finalizer.
            _host.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
