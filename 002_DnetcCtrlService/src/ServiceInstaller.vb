Imports System.Reflection
Imports System.ServiceProcess
Imports System.Text

''' <summary>
''' Registers and removes this service via <c>sc.exe</c>. The executable is
''' launched with <c>--install</c> or <c>--uninstall</c> and then runs elevated.
''' Plain interactive startup without those flags registers nothing.
''' Registered on <c>LocalSystem</c> unless <c>--account</c> asks for another.
''' </summary>
Public Module ServiceInstaller
    Private Const DisplayName As String = "Distributed.net Controller Service"
    Private Const Description As String =
        "Monitors and controls the local distributed.net client."

    ''' <summary>
    ''' Registers the service, running as LocalSystem unless <paramref name="account"/>
    ''' names another Windows account. The password is only ever read from the
    ''' console. Returns <c>sc.exe</c>'s exit code, or zero when the entry is
    ''' already present.
    ''' </summary>
    Public Function Install(Optional account As String = Nothing) As Integer
        ' GetEntryAssembly can return Nothing, and ?. turns that into Nothing. IsNullOrEmpty then
        ' catches that case together with an empty location.
        Dim exePath = Assembly.GetEntryAssembly()?.Location
        If String.IsNullOrEmpty(exePath) Then
            Console.Error.WriteLine("Install: cannot determine own location.")
            Return 1
        End If

        ' An existing entry counts as success, so a repeated --install returns 0. It leaves that
        ' entry's configuration, logon account and URL reservations as they are.
        If IsInstalled() Then
            Console.Error.WriteLine(
                $"Install: {ServiceMain.ServiceName} is already registered.")
            Return 0
        End If

        ' The escaped quotes survive sc.exe's own argument parsing. The stored image path
        ' therefore stays quoted, so a path containing spaces is not split when the SCM launches
        ' it.
        Dim path = $"\""{exePath}\"""

        ' sc.exe keeps binPath literal; the values after key= keep their spaces.
        Dim created = RunSc(
            $"create {ServiceMain.ServiceName} " &
            $"binPath= ""{path}"" " &
            $"DisplayName= ""{DisplayName}"" " &
            "start= auto")
        ' Only a failed create aborts. The description and failure actions below are best-effort,
        ' and their exit codes are ignored.
        If created <> 0 Then
            Return created
        End If

        RunSc($"description {ServiceMain.ServiceName} ""{Description}""")
        ' reset= 86400 seconds is one day without failures before the count starts again. The
        ' first and second failures restart after 60000 ms (60 s). The third action is empty with
        ' a 0 delay, so nothing happens.
        RunSc($"failure {ServiceMain.ServiceName} reset= 86400 " &
              "actions= restart/60000/restart/60000//0")

        Console.WriteLine($"Installed {ServiceMain.ServiceName}.")

        ' Both Nothing and an empty string mean LocalSystem, so the reservation goes to SYSTEM's
        ' account name.
        If String.IsNullOrEmpty(account) Then
            Console.WriteLine("Running as LocalSystem.")
            GrantUrlAcl("NT AUTHORITY\SYSTEM")
            Return 0
        End If

        Console.WriteLine()
        ' A logon left or kept at LocalSystem reserves the prefixes for SYSTEM, as above.
        GrantUrlAcl(If(SetLogonAccount(account), account, "NT AUTHORITY\SYSTEM"))
        Return 0
    End Function

    ''' <summary>
    ''' Points the service at a non-SYSTEM account. Windows stores the password
    ''' with the service entry, so it cannot be avoided -- it is read from the
    ''' console and handed to <c>sc.exe</c>, whose arguments are never echoed.
    ''' Returns False when the service stays on LocalSystem.
    ''' </summary>
    Private Function SetLogonAccount(account As String) As Boolean
        Console.WriteLine($"The service will run as {account}.")
        Console.WriteLine(
            "Windows needs that account's password to store the logon.")
        Console.Write("Password (blank to leave it as LocalSystem): ")

        Dim password = ReadPassword()
        Console.WriteLine()

        ' Escape in ReadPassword also lands here, because it returns an empty string.
        If password.Length = 0 Then
            Console.WriteLine("Skipped; the service stays as LocalSystem.")
            Return False
        End If

        ' The password goes through QuoteArgument so quotes and backslashes in it survive. redact
        ' keeps it out of the failure echo in RunTool.
        If RunSc($"config {ServiceMain.ServiceName} obj= ""{account}"" " &
                  $"password= {QuoteArgument(password)}", redact:=True) <> 0 Then
            Console.Error.WriteLine(
                "Could not set the logon account. Set it in services.msc instead.")
            Return False
        End If

        Console.WriteLine("Logon account set.")

        ' sc.exe cannot assign the "Log on as a service" user right; say so now.
        Console.WriteLine()
        Console.WriteLine(
            "NOTE: sc.exe does not grant the ""Log on as a service"" right.")
        Console.WriteLine(
            "If the service fails to start with error 1069, grant it once:")
        Console.WriteLine(
            "  secpol.msc -> Local Policies -> User Rights Assignment")
        Console.WriteLine(
            $"  -> Log on as a service -> add {account}")
        Return True
    End Function

    ''' <summary>
    ''' Wraps a value in quotes for a command line, escaping embedded quotes and
    ''' the backslashes in front of them.
    ''' </summary>
    Private Function QuoteArgument(value As String) As String
        Dim result = New StringBuilder("""")
        Dim backslashes = 0
        ' Backslashes are only counted at first. How many get written depends on what follows
        ' them.
        For Each ch In value
            If ch = "\"c Then
                backslashes += 1
                Continue For
            End If
            ' Before a quote, n backslashes become 2n+1 so the quote stays literal. Elsewhere they
            ' stay n. For example, a\"b becomes "a\\\"b".
            result.Append("\"c, If(ch = """"c, backslashes * 2 + 1, backslashes))
            result.Append(ch)
            backslashes = 0
        Next
        ' Trailing backslashes are doubled so the closing quote is not read as escaped. For
        ' example, x\ becomes "x\\".
        result.Append("\"c, backslashes * 2)
        result.Append(""""c)
        Return result.ToString()
    End Function

    ' The port of the local HTTP listeners.
    Private Const ListenerPort As Integer = 2828

    ''' <summary>
    ''' Reserves the local HTTP prefixes for <paramref name="account"/>, so that
    ''' listening on them does not fail with access denied. This is best-effort and
    ''' never undoes registration.
    ''' </summary>
    Private Sub GrantUrlAcl(account As String)
        For Each prefix In {$"http://localhost:{ListenerPort}/", $"http://127.0.0.1:{ListenerPort}/"}
            ' Idempotent: a stale reservation from a previous run would conflict.
            RunNetsh($"http delete urlacl url={prefix}")
            If RunNetsh($"http add urlacl url={prefix} user=""{account}""") = 0 Then
                Console.WriteLine($"Reserved {prefix} for {account}.")
            Else
                Console.Error.WriteLine(
                    $"Could not reserve {prefix}; the listener may fail with access denied.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads a password from the console without echoing it. Escape cancels and
    ''' returns an empty string.
    ''' </summary>
    Private Function ReadPassword() As String
        Dim buffer = New StringBuilder()
        Do
            ' intercept:=True keeps the typed key off the screen.
            Dim key = Console.ReadKey(intercept:=True)

            Select Case key.Key
                Case ConsoleKey.Enter
                    Exit Do
                Case ConsoleKey.Backspace
                    ' Backspace on an empty buffer does nothing.
                    If buffer.Length > 0 Then
                        buffer.Length -= 1
                    End If
                Case ConsoleKey.Escape
                    Return ""
                Case Else
                    ' Tab and keys without a character (arrows, function keys report a control
                    ' char) add nothing.
                    If Not Char.IsControl(key.KeyChar) Then
                        buffer.Append(key.KeyChar)
                    End If
            End Select
        Loop
        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Stops, then removes, the service. Returns <c>sc.exe</c>'s exit code, or
    ''' zero when the entry is absent.
    ''' </summary>
    Public Function Uninstall() As Integer
        ' Absent counts as success, mirroring Install.
        If Not IsInstalled() Then
            Console.Error.WriteLine(
                $"Uninstall: {ServiceMain.ServiceName} is not registered.")
            Return 0
        End If

        Try
            Using sc = New ServiceController(ServiceMain.ServiceName)
                If sc.Status <> ServiceControllerStatus.Stopped Then
                    sc.[Stop]()
                    ' WaitForStatus throws after 30 s if the service has not stopped. The catch
                    ' below then reports it and removal goes ahead.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped,
                                     TimeSpan.FromSeconds(30))
                End If
            End Using
        Catch ex As Exception
            ' Removal can still go through; we just could not quiesce first.
            Console.Error.WriteLine($"Uninstall: could not stop the service: {ex.Message}")
        End Try

        ' Do not leave URL reservations behind for a service that is gone.
        For Each prefix In {$"http://localhost:{ListenerPort}/", $"http://127.0.0.1:{ListenerPort}/"}
            ' The exit codes are ignored; a prefix that was never reserved makes netsh fail
            ' harmlessly.
            RunNetsh($"http delete urlacl url={prefix}")
        Next

        Dim code = RunSc($"delete {ServiceMain.ServiceName}")
        If code = 0 Then
            Console.WriteLine($"Removed {ServiceMain.ServiceName}.")
        End If
        Return code
    End Function

    ''' <summary>
    ''' True when the SCM has an entry by that name, queried through
    ''' <c>ServiceController</c>.
    ''' </summary>
    Public Function IsInstalled() As Boolean
        Try
            ' SCM service names are case-insensitive, so the comparison is too.
            Return ServiceController.GetServices() _
                .Any(Function(service) String.Equals(service.ServiceName,
                                                     ServiceMain.ServiceName,
                                                     StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Console.Error.WriteLine($"Checking service registration: {ex.Message}")
            ' False on error means Install attempts the create and lets sc.exe report the problem.
            ' Uninstall, by contrast, returns 0 without removing anything.
            Return False
        End Try
    End Function

    Private Function RunSc(arguments As String, Optional redact As Boolean = False) As Integer
        Return RunTool("sc.exe", arguments, redact)
    End Function

    Private Function RunNetsh(arguments As String) As Integer
        Return RunTool("netsh.exe", arguments, False)
    End Function

    ''' <summary>
    ''' Runs an external tool, echoes anything unexpected, and returns its exit
    ''' code. <paramref name="redact"/> withholds the arguments from the console
    ''' for the one call that carries a password.
    ''' </summary>
    Private Function RunTool(fileName As String, arguments As String,
                             redact As Boolean) As Integer
        Try
            ' UseShellExecute must be False for the output to be redirected.
            Using process = System.Diagnostics.Process.Start(New ProcessStartInfo With {
                .FileName = fileName,
                .Arguments = arguments,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
            })
                If process Is Nothing Then
                    Return 1
                End If

                ' Both pipes are read to the end before WaitForExit, so the child is not left
                ' waiting on a full pipe buffer during the wait.
                Dim stdout = process.StandardOutput.ReadToEnd()
                Dim stderr = process.StandardError.ReadToEnd()
                process.WaitForExit()

                ' Successful runs print nothing, which keeps normal install output short.
                If process.ExitCode <> 0 Then
                    Console.Error.WriteLine(
                        $"{fileName} {If(redact, "(arguments hidden)", arguments)}")
                    If stdout.Length > 0 Then
                        Console.Error.WriteLine(stdout.Trim())
                    End If
                    If stderr.Length > 0 Then
                        Console.Error.WriteLine(stderr.Trim())
                    End If
                    ' 5 is ERROR_ACCESS_DENIED, the usual result of running without elevation.
                    If process.ExitCode = 5 Then
                        Console.Error.WriteLine(
                            "Run this from an elevated command prompt.")
                    End If
                End If

                Return process.ExitCode
            End Using
        Catch ex As Exception
            Console.Error.WriteLine($"Running {fileName}: {ex.Message}")
            ' Callers treat any nonzero value as failure, so 1 also covers a tool that could not
            ' be started.
            Return 1
        End Try
    End Function

End Module
