Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Diagnostics
Imports System.Text
Imports Newtonsoft.Json
Imports Microsoft.Win32

''' <summary>
''' Hidden form that hosts a loopback HTTP command server, a timer that locates the distributed.net
''' client and its log, a file watcher that reacts to log writes, and a background worker whose
''' completion handler applies the buffer, flush, backup and restart rules. Request handlers run one
''' at a time on the server thread and share the HttpResponse and ClientIp fields.
''' </summary>
Public Class FrmA
    ''' <summary>
    ''' Address part of the current request's remote endpoint, without the port. ServerLoop writes
    ''' it for each request and it is prefixed to log lines; the completion handler sets it to
    ''' "LOCALHOST" before restarting the client itself.
    ''' </summary>
    Private ClientIp As String = ""
    ''' <summary>
    ''' Daily peaks of four parsed counters. The completion handler raises them and resets them on a
    ''' new UTC day, and they are persisted in the "Dayly" ini value. FrmA_Load restores them only
    ''' when that value carries today's date.
    ''' </summary>
    Public MaxDoneWu As Long = 0
    Public MaxTodoWu As Long = 0
    Public MaxDoneSu As Long = 0
    Public MaxTodoSu As Long = 0
    Public WuTodo As Long = 0
    Public WuLastSummary As Long = 0
    ''' <summary>
    ''' Tick counter that gates Timer1_Tick: a tick does its path and log work only once DataRefresh
    ''' / 4 reaches 10, that is at 40. RunParser resets it to 0, so the next 40 ticks only count up.
    ''' </summary>
    Public DataRefresh As Long = 0
    Private ReadOnly SuLastDone As Long = 0
    ''' <summary>
    ''' Non-zero while the low-buffer rule holds the client paused. It holds the Parsed(24) value
    ''' taken at pause time and is compared with later values to decide when to unpause.
    ''' </summary>
    Private RunningLow As Long = 0
    ''' <summary>
    ''' UTC day the Max fields belong to; when the completion handler sees another day it replaces
    ''' the peaks with the current values.
    ''' </summary>
    Private LastDate As Date = Date.UtcNow.Date
    Private OldControllerRunning As Boolean = False
    ''' <summary>
    ''' Set by the "noreturn" command and cleared by "info". While set, a successful "setting s:"
    ''' write answers with no read-back of the stored value.
    ''' </summary>
    Private NoReturn As Boolean = False
    ''' <summary>
    ''' True from RunParser until the completion handler ends. It keeps RunParser from starting a
    ''' second pass and makes ReturnData wait, and Timer1_Tick polices it once a pass is five
    ''' minutes old.
    ''' </summary>
    Private ParserRunning As Boolean = False
    ''' <summary>
    ''' True while the client is paused because the buffer was at or under the fetch level and
    ''' HasInternet failed. The fetch rule unpauses the client and clears the flag once HasInternet
    ''' succeeds.
    ''' </summary>
    Private NoInternetFetchingPause As Boolean = False
    ''' <summary>
    ''' Set when the current speed was at least three times the average and the client was
    ''' restarted. While set, FetchFlush does nothing and the fetch and auto flush rules are
    ''' skipped; a later pass with a ratio under 3, or a zero speed, clears it.
    ''' </summary>
    Private DriverCrash As Boolean = False
    ''' <summary>
    ''' Fixed to rc5_72: it selects the "rc5-72" section of the client ini for the core lookup, is
    ''' passed to the parser and is reported by "info" as a number.
    ''' </summary>
    Private ReadOnly ParseProject As CrunchType = CrunchType.rc5_72
    Private ReadOnly CoreType As ProcessingUnitType = ProcessingUnitType.cpu
    Private Logging As DebugWriter
    ''' <summary>
    ''' Settings file of this service, next to the executable. It holds the "Setting" keys handled
    ''' by Setting and the "Default" values written after each parse.
    ''' </summary>
    Private ReadOnly MyIniFile As String = Path.Combine(Application.StartupPath, "dnetc_ctrl.ini")
    Public ReadOnly StartupPath As String = AppDomain.CurrentDomain.BaseDirectory
    Private Listener As Net.HttpListener = New HttpListener
    ''' <summary>
    ''' Response of the request being handled. Every reply helper writes to it, and ServerLoop
    ''' closes its stream after the handler returns.
    ''' </summary>
    Private HttpResponse As HttpListenerResponse
    ''' <summary>
    ''' Loop condition of ServerLoop. FrmA_Closed clears it before stopping the listener, so the
    ''' failure of the pending GetContext ends the loop.
    ''' </summary>
    Private ServerMayBeRunning As Boolean = True
    Private Serverthread As System.Threading.Thread
    ''' <summary>
    ''' Watches the directory of the client's log for writes to *.log files. Timer1_Tick compares
    ''' its Path with the configured log directory to notice a change.
    ''' </summary>
    Private fsw As New FileSystemWatcher()
    ''' <summary>
    ''' Guards the DnetClient list, which is reached from the UI thread, the server thread and the
    ''' worker thread.
    ''' </summary>
    Private ReadOnly DnetClientLock As Object = New Object()
    ''' <summary>
    ''' Start time of the current pass, for the five-minute check in Timer1_Tick.
    ''' </summary>
    Private ParserStart As Date
    ''' <summary>
    ''' Re-entry guard of Back_Up, reset in its Finally block.
    ''' </summary>
    Private IsBackingUp As Boolean = False

    ''' <summary>
    ''' Shape of the getdebug reply: the tracked client list plus an Error field, serialized as
    ''' {"Clients":[...],"Error":""}.
    ''' </summary>
    Private Class JsonWrapper
        Public Property Clients As List(Of DnetClientdata)
        Public Property [Error] As String
    End Class

    ''' <summary>
    ''' Startup checks that each log and then end the process with End: another instance running,
    ''' Newtonsoft.Json.dll missing, or HttpListener unsupported. The order of the later steps
    ''' matters: known clients are registered before the server starts, and the timer is enabled
    ''' last.
    ''' </summary>
    Private Sub FrmA_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Logging = New DebugWriter("dnetc_service_console")
        ' GetProcessesByName includes this process itself, so a count above 1 means a second
        ' instance is already running.
        If Process.GetProcessesByName("Dnetc_Ctrl_Service").Count > 1 Then
            Logging.WriteLine("SERVICE :: Allready running")
            Logging.Close()
            End
        End If
        Logging.WriteLine("SERVICE :: Started up v" & VersionX(True))
        If Not File.Exists(Path.Combine(Application.StartupPath, "Newtonsoft.Json.dll")) Then
            Logging.WriteLine("SERVICE :: Newtonsoft.Json.dll not in the same map")
            Logging.Close()
            End
        End If
        If Not File.Exists(MyIniFile) Then
            Logging.WriteLine("SERVICE :: dnetc_ctrl.ini doesn't exists, file will be created with default values")
        End If
        Try
            Dim Dat0() As String = INIRead(MyIniFile, "Default", "Dayly", "").Split(";"c)
            If Dat0.Count = 5 AndAlso Date.ParseExact(Dat0(0), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture) = Date.UtcNow.Date Then
                If IsNumeric(Dat0(1)) Then MaxDoneWu = CLng(Dat0(1))
                If IsNumeric(Dat0(2)) Then MaxTodoWu = CLng(Dat0(2))
                If IsNumeric(Dat0(3)) Then MaxDoneSu = CLng(Dat0(3))
                If IsNumeric(Dat0(4)) Then MaxTodoSu = CLng(Dat0(4))
            End If
        Catch ex As Exception
            Logging.WriteLine("SERVICE :: Load older data: " & ex.ToString)
        End Try
        If Not HttpListener.IsSupported Then
            Logging.WriteLine("Unable to start web server. HttpListener class not supported.")
            Logging.Close()
            End
        End If
        ' Registers the distributed.net processes already running before the first parse. A
        ' process added to an empty list is tagged main.
        UpdDnetcPids("", DNetcStatus.main)
        StartWebServer()
        ' A value of 40 lets the first Timer1 tick pass the DataRefresh gate at once instead of
        ' waiting 40 ticks.
        DataRefresh = 40
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Any exception, such as the port being in use, is only logged and leaves the service without
    ''' a server thread.
    ''' </summary>
    Private Sub StartWebServer()
        Try
            ' Stopping the listener and clearing its prefixes means a repeated call starts from an
            ' empty prefix list.
            If Listener IsNot Nothing Then
                Listener.Stop()
                Listener.Prefixes.Clear()
            End If
            With Listener
                .Prefixes.Add("http://localhost:2828/")
                .Prefixes.Add("http://127.0.0.1:2828/")
                .Start()
            End With
            Serverthread = New Threading.Thread(AddressOf ServerLoop)
            ' A background thread, so it does not keep the process alive once the form has closed.
            Serverthread.IsBackground = True
            Serverthread.Start()
        Catch ex As Exception
            Logging.WriteLine("SERVICE :: StartWebServer: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Serves one request per iteration: it reads the context, maps the lower-cased path to a
    ''' handler, and then closes the response stream whether or not the handler wrote to it.
    ''' </summary>
    Private Sub ServerLoop()
        Do
            ' While the listener is not started, the loop polls every 10 ms instead of calling
            ' GetContext.
            If Not Listener.IsListening Then
                Threading.Thread.Sleep(10)
                Continue Do
            End If
            Dim context As Net.HttpListenerContext
            Try
                context = Listener.GetContext()
            Catch ex As Exception When Not ServerMayBeRunning
                Exit Do 'listener stopped at shutdown
            End Try
            HttpResponse = context.Response
            ClientIp = context.Request.RemoteEndPoint.ToString
            ClientIp = ClientIp.Substring(0, ClientIp.LastIndexOf(":"))
            Try
                ' A leading slash is dropped and "%20" becomes a space, so
                ' "/Setting%20s:FetchLvl=20" turns into "setting s:fetchlvl=20". Apart from
                ' "setting", each command below must match the whole path exactly, so a query
                ' string or trailing slash falls through to the NotImplemented reply.
                Dim Temp As String = context.Request.RawUrl.ToLower
                If Temp.Substring(0, 1) = "/" Then Temp = Temp.Substring(1)
                Temp = Temp.Replace("%20", " ")
                'a page of another site open in the browser can make it send any command, so none is taken from it
                Dim Site As String = context.Request.Headers("Sec-Fetch-Site"), Origin As String = context.Request.Headers("Origin")
                ' Requests carrying neither header, such as those from command-line tools, pass
                ' this check. A browser sends "none" for an address the user typed.
                If (Site IsNot Nothing AndAlso Site <> "same-origin" AndAlso Site <> "none") OrElse (Origin IsNot Nothing AndAlso Not String.Equals(Origin, context.Request.Url.GetLeftPart(UriPartial.Authority), StringComparison.OrdinalIgnoreCase)) Then
                    SendMsg(PrepareJSON("Error", "Commands are not taken from pages of other sites"), HttpResponse, HttpStatusCode.Forbidden)
                ElseIf Temp.Length = 4 AndAlso Temp.Substring(0, 4) = "stop" Then
                    StartStop(True)
                ElseIf Temp.Length = 4 AndAlso Temp.Substring(0, 4) = "info" Then
                    GiveInfo()
                ElseIf Temp.Length = 4 AndAlso Temp.Substring(0, 4) = "help" Then
                    SendHelp()
                ElseIf Temp.Length = 5 AndAlso Temp.Substring(0, 5) = "start" Then
                    StartStop(False)
                ElseIf Temp.Length = 5 AndAlso Temp.Substring(0, 5) = "fetch" Then
                    FetchFlush(False)
                ElseIf Temp.Length = 5 AndAlso Temp.Substring(0, 5) = "flush" Then
                    FetchFlush(True)
                ElseIf Temp.Length = 5 AndAlso Temp.Substring(0, 5) = "pause" Then
                    Unpause(True)
                ElseIf Temp.Length = 6 AndAlso Temp.Substring(0, 6) = "getlog" Then
                    ReturnTheDnetcLog()
                ElseIf Temp.Length = 6 AndAlso Temp.Substring(0, 6) = "update" Then
                    FetchFlush(True, True)
                ElseIf Temp.Length = 7 AndAlso Temp.Substring(0, 7) = "getdata" Then
                    ReturnData()
                ElseIf Temp.Length = 7 AndAlso Temp.Substring(0, 7) = "restart" Then
                    Restart()
                ElseIf Temp.Length = 7 AndAlso Temp.Substring(0, 7) = "install" Then
                    SVC(False)
                ElseIf Temp.Length = 7 AndAlso Temp.Substring(0, 7) = "unpause" Then
                    Unpause(False)
                ElseIf Temp.Length >= 7 AndAlso Temp.Substring(0, 7) = "setting" Then
                    ' "setting" is matched as a prefix. Every "setting " is removed, which leaves
                    ' for example "s:backup=1" or "g:all" for Setting.
                    Setting(Temp.Replace("setting ", ""))
                ElseIf Temp.Length = 8 AndAlso Temp.Substring(0, 8) = "getdebug" Then
                    ReturnDebug()
                ElseIf Temp.Length = 8 AndAlso Temp.Substring(0, 8) = "unloadme" Then
                    UnloadMe()
                ElseIf Temp.Length = 8 AndAlso Temp.Substring(0, 8) = "updateme" Then
                    UpdateMe()
                ElseIf Temp.Length = 8 AndAlso Temp.Substring(0, 8) = "noreturn" Then
                    ' Stays set until the next "info" request and only affects the write branch of
                    ' Setting.
                    NoReturn = True
                ElseIf Temp.Length = 9 AndAlso Temp.Substring(0, 9) = "uninstall" Then
                    SVC(True)
                ElseIf Temp.Length = 10 AndAlso Temp.Substring(0, 10) = "getdnetini" Then
                    ReturnDnetIni()
                ElseIf Temp.Length = 10 AndAlso Temp.Substring(0, 10) = "bufferlist" Then
                    ReturnBufferFilenames()
                ElseIf Temp.Length = 12 AndAlso Temp.Substring(0, 12) = "getworklines" Then
                    ReturnWorkLines()
                ElseIf Temp.Length = 13 AndAlso Temp.Substring(0, 13) = "getservicelog" Then
                    ReturnServiceLog()
                Else
                    SendMsg(PrepareJSON("Error", "Command not recognized, try help for all the commands"), HttpResponse, HttpStatusCode.NotImplemented)
                End If
            Catch ex As Exception
                Logging.WriteLine("ServerLoop err#" & Err.Number & " Msg: " & ex.Message)
                ' A handler exception gives a 404 JSON error. If the handler had already written a
                ' body, this second write fails and SendMsg logs it.
                SendMsg(PrepareJSON("Error", "Command recognized, but an error occured. Check log book for more information"), HttpResponse, HttpStatusCode.NotFound)
            End Try
            Try
                ' Closing the stream completes the response. A handler that wrote nothing, such as
                ' noreturn, yields an empty body with the default status 200.
                HttpResponse.OutputStream.Close()
            Catch ex As Exception
                'client gone, nothing left to send
            End Try
        Loop While ServerMayBeRunning
    End Sub

    ''' <summary>
    ''' Builds a one-member JSON object; PrepareJSON("Error", "x") returns {"Error":"x"}.
    ''' </summary>
    Public Function PrepareJSON(ByVal Key As String, Message As String) As String
        Dim JsonRetMsg As New Dictionary(Of String, String) From {
            {Key, Message}
        }
        Return JsonConvert.SerializeObject(JsonRetMsg)
    End Function

    ''' <summary>
    ''' Each tick first polices a pass that has run five minutes or more, then counts DataRefresh up
    ''' to 40. Only after that does it resolve the client path and ini, and it starts a parse and
    ''' the watcher when the log directory has changed. Once the watcher follows the right
    ''' directory, file changes rather than ticks start the parses.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            If ParserRunning Then
                ' A pass younger than five minutes ends the tick. An older one is either cleared,
                ' when the worker is idle, or cancelled so that DoWork aborts the parser thread;
                ' in both cases the tick goes on.
                If DateDiff(DateInterval.Minute, ParserStart, Now) < 5 Then Exit Sub
                If Not BgwGetData.IsBusy Then
                    ParserRunning = False
                    Logging.WriteLine("SERVICE :: Timer: ParserRunning = true, BGworker was not busy")
                Else
                    BgwGetData.CancelAsync()
                    Logging.WriteLine("SERVICE :: Timer: ParserRunning = true, cancelling BgWorker")
                End If
            End If
            'path
            If DataRefresh / 4 < 10 Then
                ' "/" is floating division: 39 / 4 = 9.75 counts up to 40, and 40 / 4 = 10 lets
                ' the tick through. DataRefresh then stays at 40 until RunParser sets it back to
                ' 0.
                DataRefresh += 1
                Exit Sub
            ElseIf Not File.Exists(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe")) Then
                ' The MRUClient value under DnetReg(1) is tried before the one under DnetReg(0).
                ' With neither set, the thrown exception is only logged and the next tick tries
                ' again.
                If Not String.IsNullOrEmpty(My.Computer.Registry.GetValue(DnetReg(1), "MRUClient", "")) Then
                    whatReg = 1
                ElseIf Not String.IsNullOrEmpty(My.Computer.Registry.GetValue(DnetReg(0), "MRUClient", "")) Then
                    whatReg = 0
                Else
                    Throw New Exception("Cannot find the right key, Dnet client not started up?" & Environment.NewLine & "Please start dnetc manually")
                End If
                Dnet_Path = My.Computer.Registry.GetValue(DnetReg(whatReg), "MRUClient", "")
                ' For "C:\dnet\dnetc.exe" the last backslash is at index 7 and the length is 17.
                ' The name is Substring(8, 17 - 7 - 5) = "dnetc", where the 5 covers the backslash
                ' and ".exe", and the path becomes "C:\dnet".
                If Dnet_Path.Contains(".exe") Then
                    Dnet_Exe_Name = (Dnet_Path.Substring(Dnet_Path.LastIndexOf("\") + 1, Dnet_Path.Length - Dnet_Path.LastIndexOf("\") - 5))
                    Dnet_Path = Dnet_Path.Substring(0, Dnet_Path.LastIndexOf("\"))
                Else
                    ' Without ".exe" in the value, the whole value is kept as the directory and
                    ' the name comes from the tracked main process.
                    Dnet_Exe_Name = GetDnetcData(DNetcStatus.main).Filename.Replace(".exe", "")
                End If
            End If
            ' The thrown exception ends the tick in the Catch, where only its message is logged.
            If Not File.Exists(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini")) Then Throw New DirectoryNotFoundException("No dnetc ini found on path: " & Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"))
            Dim TmpLogFile As String = INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "logging", "Log-file", "")
            If String.IsNullOrEmpty(TmpLogFile) Then
                Logging.WriteLine("SERVICE :: No DNETC Log Name found in: " & Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"))
                Exit Sub
            End If
            ' fsw.Path starts empty, so the first tick that gets this far always sets up the
            ' watcher. After that, this block runs only when the client's Log-file setting points
            ' to another directory.
            If Not fsw.Path = Path.GetDirectoryName(TmpLogFile) Then
                ' Takes the most recently written file of that directory, of any extension, as
                ' LogFile and parses it at once. First throws on an empty directory, which ends
                ' the tick in the Catch before the watcher is set up.
                Dim di2 As String() = IO.Directory.GetFiles(Path.GetDirectoryName(TmpLogFile))
                LogFile = (From f In di2 Order By New FileInfo(f).LastWriteTime Descending).First
                RunParser()
                FileSystemWatcherSub(Path.GetDirectoryName(TmpLogFile))
            End If
        Catch ex As Exception
            Logging.WriteLine("SERVICE :: Timer: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Watches LastWrite changes of *.log files directly in the given directory, without
    ''' subdirectories. Its events arrive on thread-pool threads, not on the form's thread.
    ''' </summary>
    Private Sub FileSystemWatcherSub(ByVal PathToMonitor As String)
        With fsw
            .Path = PathToMonitor
            .NotifyFilter = NotifyFilters.LastWrite
            AddHandler .Changed, AddressOf Fsw_Changed
            AddHandler .Created, AddressOf Fsw_Created
            AddHandler .Error, AddressOf OnError
            .Filter = "*.log"
            .IncludeSubdirectories = False
            .EnableRaisingEvents = True
        End With
    End Sub

    Private Sub OnError(sender As Object, e As ErrorEventArgs)
        ' Logs the watcher's exception through DebugWriter.
        Logging.DumpStringTofile(e.GetException(), "SERVICE :: FileSystemWatcher-Sub On", "")
    End Sub

    ''' <summary>
    ''' A new log file only becomes LogFile; parsing waits for its first Changed event.
    ''' </summary>
    Private Sub Fsw_Created(sender As Object, e As FileSystemEventArgs)
        If e.ChangeType = WatcherChangeTypes.Created Then
            Logging.WriteLine($"{e.FullPath} was created")
        End If
        LogFile = e.FullPath
    End Sub

    ''' <summary>
    ''' Any write to a watched log makes it LogFile and asks for a parse, which RunParser drops if a
    ''' pass is already active.
    ''' </summary>
    Private Sub Fsw_Changed(sender As Object, e As FileSystemEventArgs)
        If e.ChangeType = WatcherChangeTypes.Changed Then
            LogFile = e.FullPath
            RunParser()
        End If
    End Sub

    ''' <summary>
    ''' Starts a pass only when neither the worker nor an earlier pass is active. ParserRunning is
    ''' set before RunWorkerAsync, so another watcher event arriving during the 100 ms sleep is
    ''' dropped.
    ''' </summary>
    Private Sub RunParser()
        If Not BgwGetData.IsBusy AndAlso Not ParserRunning Then
            ' Resetting DataRefresh keeps Timer1_Tick from re-checking paths for the next 40
            ' ticks.
            DataRefresh = 0
            ParserRunning = True
            ParserStart = Now
            Threading.Thread.Sleep(100)
            BgwGetData.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Sets OldControllerRunning, which "info" reports as CtrlRunning, to whether a process is
    ''' running whose file description contains "dnetc ser ctrl" and whose version starts with
    ''' "2.0.0". The full scan is skipped unless a process named dnetc_ser_ctrl exists.
    ''' </summary>
    Private Sub IsOldControllerRunning()
        OldControllerRunning = False
        If Process.GetProcessesByName("dnetc_ser_ctrl").Count = 0 Then Exit Sub
        Dim cLocalProcessesLess() As Process = Process.GetProcesses()
        For Each processfile As Process In cLocalProcessesLess
            Try
                Dim versie As FileVersionInfo = FileVersionInfo.GetVersionInfo(processfile.MainModule.FileName)
                If Not versie.FileDescription Is Nothing Then
                    If versie.FileDescription.IndexOf("dnetc ser ctrl") > -1 AndAlso versie.FileVersion.Substring(0, 5) = "2.0.0" Then
                        OldControllerRunning = True
                        Exit For
                    End If
                End If
            Catch ex As Exception
                ' Reading MainModule of system, 32-bit or just-exited processes throws. Those
                ' messages are expected and are not logged; any other message is.
                If ex.Message.ToLower.IndexOf("access is denied") = -1 AndAlso ex.Message.ToLower.IndexOf("32 bit processes") = -1 AndAlso ex.Message.ToLower.IndexOf("unable to enumerate") = -1 AndAlso ex.Message.ToLower.IndexOf("has exited") = -1 Then
                    Logging.WriteLine("IsOldControllerRunning: processfile " & processfile.ProcessName & ": " & ex.Message)
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fixed help text; the command words it names are the ones matched in ServerLoop.
    ''' </summary>
    Private Sub SendHelp()
        Logging.WriteLine(ClientIp & " :: SendHelp")
        SendMsg(PrepareJSON("Help", "Hereby all the command and what they do:" & Environment.NewLine &
        "bufferlist: gets a list of all the buffer files stored in the Dnetc directory" & Environment.NewLine &
        "fetch: do a manual fetch" & Environment.NewLine &
        "flush: do a manual flush except when you're in MegaFlush mode" & Environment.NewLine &
        "getdata: returns all the parsed data, internally better know as Parsed()" & Environment.NewLine &
        "getdebuglog: this will return the log file from de service controller" & Environment.NewLine &
        "getdnetini: this will return the distributed.net ini file" & Environment.NewLine &
        "getlog: this will return the distributed.net log file" & Environment.NewLine &
        "getworklines: this will return the worklines where the service controller works with" & Environment.NewLine &
        "getservicelog: this will return the service log file" & Environment.NewLine &
        "info: some small info like versions" & Environment.NewLine &
        "install: this will install the distributed.net client as a service (-install)" & Environment.NewLine &
        "pause: this will pause all the active distributed.net clients (-pause)" & Environment.NewLine &
        "restart: this will stop and start the distributed.net client when it's installed as a service" & Environment.NewLine &
        "setting g:/s: : get or set a relevant setting use -setting g:?help for more info" & Environment.NewLine &
        "start: this will start the distributed.net client when it's installed as a service (-svcstart)" & Environment.NewLine &
        "stop: this will stop the distributed.net client when it's installed as a service (-shutdown)" & Environment.NewLine &
        "uninstall: this will install the distributed.net client as a service (-uninstall)" & Environment.NewLine &
        "unloadme: stops this service program" & Environment.NewLine &
        "unpause: this will unpause all the active distributed.net clients (-unpause)" & Environment.NewLine &
        "update: do a manual fetch & flush except when you're in MegaFlush mode" & Environment.NewLine &
        "updateme: this will start a update of this service (not completed yet)" & Environment.NewLine &
        "help: all this text :) "), HttpResponse, HttpStatusCode.OK)
    End Sub

    ''' <summary>
    ''' Message is the text that follows "setting ", lower-cased below.
    ''' "s:&lt;name&gt;=&lt;value&gt;" validates one key of the "Setting" section and writes it;
    ''' unless NoReturn is set, it then answers by calling itself with "g:&lt;name&gt;" to read the
    ''' stored value back. "g:&lt;name&gt;" and "g:all" only read. Any exception inside either
    ''' branch is returned as an Error reply.
    ''' </summary>
    Private Sub Setting(ByVal Message As String)
        Logging.WriteLine(ClientIp & " :: Setting." & Message)
        ' Anything shorter than five characters, such as "g:" alone, is rejected before the prefix
        ' tests.
        If Message.Length < 5 Then
            SendMsg(PrepareJSON("Error", "The command is to short, try again"), HttpResponse)
            Exit Sub
        End If
        Message = Message.ToLower
        If Message.Substring(0, 2) = "s:" Then
            Try
                If Message.Substring(0, 7) = "s:?help" Then
                    SendMsg("Possible settings are: backup, backuptime, cleanlog, fetchlvl, lowbuffer, autoflush, autoflushval, megaflush, megaflushdate, megaflushout, megaflushouten, datarefresh. Example: -setting s:datarefresh=60", HttpResponse)
                    Exit Sub
                End If
                ' Splits at the first "=" only, so a SitePing value may itself contain "=";
                ' "fetchlvl=20" gives {"fetchlvl", "20"}.
                Dim Sett() As String = Message.Substring(2).Split({"="c}, 2)
                If Sett.Count <> 2 Then
                    SendMsg(PrepareJSON("Error", "Setting not right, try again example: -setting s:datarefresh=60"), HttpResponse)
                    Exit Sub
                End If
                ' "true" and "false" become "1" and "0", so the boolean checks below accept 0, 1,
                ' true and false.
                If Sett(1) = "false" Then
                    Sett(1) = 0
                ElseIf Sett(1) = "true" Then
                    Sett(1) = 1
                End If

                ' Key names are matched on exact length, so "autoflush" and "autoflushval", or
                ' "megaflush", "megaflushout" and "megaflushouten", are never taken for one
                ' another.
                If Sett(0).Length = 6 AndAlso Sett(0).Substring(0, 6) = "backup" Then
                    ' And binds tighter than OrElse, so a value is refused when it is not numeric
                    ' or is neither 0 nor 1, for example "2".
                    If Not IsNumeric(Sett(1)) OrElse Sett(1) <> 0 And Sett(1) <> 1 Then
                        SendMsg(PrepareJSON("Error", "Backup: Value not right, must be a boolean (0,1,false,true)"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "BackUp", CBool(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:backup")
                ElseIf Sett(0).Length = 8 AndAlso Sett(0).Substring(0, 8) = "cleanlog" Then
                    If Not IsNumeric(Sett(1)) OrElse Sett(1) <> 0 And Sett(1) <> 1 Then
                        SendMsg(PrepareJSON("Error", "Cleanlog: Value not right, must be a boolean (0,1,false,true)"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "CleanLog", CBool(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:cleanlog")
                ElseIf Sett(0).Length = 8 AndAlso Sett(0).Substring(0, 8) = "fetchlvl" Then
                    ' Accepted range is 3 to 100 inclusive.
                    If Not IsNumeric(Sett(1)) OrElse CInt(Sett(1)) < 3 Or CInt(Sett(1)) > 100 Then
                        SendMsg(PrepareJSON("Error", "Fetch level: Value not right, must be a number between 3 and 100"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "FetchLvl", CInt(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:fetchlvl")
                ElseIf Sett(0).Length = 8 AndAlso Sett(0).Substring(0, 8) = "siteping" Then
                    ' Only the length is checked: values of 100 characters or more are refused.
                    ' The value has already been lower-cased.
                    If CStr(Sett(1)).Length >= 100 Then
                        SendMsg(PrepareJSON("Error", "SitePing: url is to long"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "SitePing", CStr(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:siteping")
                ElseIf Sett(0).Length = 9 AndAlso Sett(0).Substring(0, 9) = "autoflush" Then
                    If Not IsNumeric(Sett(1)) OrElse Sett(1) <> 0 And Sett(1) <> 1 Then
                        SendMsg(PrepareJSON("Error", "Autoflush: Value not right, must be a boolean (0,1,false,true)"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "AutoFlush", CBool(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:autoflush")
                ElseIf Sett(0).Length = 9 AndAlso Sett(0).Substring(0, 9) = "megaflush" Then
                    If Not IsNumeric(Sett(1)) OrElse Sett(1) <> 0 And Sett(1) <> 1 Then
                        SendMsg(PrepareJSON("Error", "Megaflush: Value not right, must be a boolean (0,1,false,true)"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "MegaFlush", CBool(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:megaflush")
                ElseIf Sett(0).Length = 9 AndAlso Sett(0).Substring(0, 9) = "lowbuffer" Then
                    If Not IsNumeric(Sett(1)) OrElse Sett(1) <> 0 And Sett(1) <> 1 Then
                        SendMsg(PrepareJSON("Error", "Lowbuffer: Value not right, must be a boolean (0,1,false,true)"), HttpResponse)
                        Exit Sub
                    Else
                        ' LowBuffer and MegaFlushOutEnable are written as the string "0" or "1";
                        ' the other boolean settings are passed to INIWrite as a Boolean.
                        INIWrite(MyIniFile, "Setting", "LowBuffer", CStr(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:lowbuffer")
                ElseIf Sett(0).Length = 10 AndAlso Sett(0).Substring(0, 10) = "backuptime" Then
                    If Not IsNumeric(Sett(1)) OrElse CInt(Sett(1)) < 2 Or CInt(Sett(1)) > 99 Then
                        SendMsg(PrepareJSON("Error", "Backup time: Value not right, must be a number between 2 and 99"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "BackUpTime", CInt(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:backuptime")
                ElseIf Sett(0).Length = 11 AndAlso Sett(0).Substring(0, 11) = "datarefresh" Then
                    ' Accepted range is 30 to 600 inclusive.
                    If Not IsNumeric(Sett(1)) OrElse CInt(Sett(1)) < 30 Or CInt(Sett(1)) > 600 Then
                        SendMsg(PrepareJSON("Error", "DataRefreash: Value not right, must be a number between 30 and 599"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "DataRefresh", CInt(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:datarefresh")
                ElseIf Sett(0).Length = 12 AndAlso Sett(0).Substring(0, 12) = "autoflushval" Then
                    ' Accepted range is 100 to 1,000,000 inclusive.
                    If Not IsNumeric(Sett(1)) OrElse CInt(Sett(1)) < 100 Or CInt(Sett(1)) > 1000000 Then
                        SendMsg(PrepareJSON("Error", "Autoflush value: Value not right, must be a number between 100 and 1.000.000"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "AutoFlushVal", CInt(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:autoflushval")
                ElseIf Sett(0).Length = 12 AndAlso Sett(0).Substring(0, 12) = "megaflushout" Then
                    ' Accepted range is 1 to 20. The completion handler multiplies it by 1,000,000
                    ' to get the threshold for renaming the output buffer.
                    If Not IsNumeric(Sett(1)) OrElse CInt(Sett(1)) < 1 Or CInt(Sett(1)) > 20 Then
                        SendMsg(PrepareJSON("Error", "Megaflushout: Value not right, must be a number between 1 and 20"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "MegaFlushOut", CInt(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:megaflushout")
                ElseIf Sett(0).Length = 13 AndAlso Sett(0).Substring(0, 13) = "megaflushdate" Then
                    Try
                        ' Parsed as day/month/year with the invariant culture, for example
                        ' "23/12/2099". A parse failure gives the date error reply instead of the
                        ' generic one.
                        INIWrite(MyIniFile, "Setting", "MegaFlushdate", Date.ParseExact(Sett(1), "d/M/yyyy", Globalization.CultureInfo.InvariantCulture))
                        If Not NoReturn Then Setting("g:megaflushdate")
                    Catch ex As Exception
                        SendMsg(PrepareJSON("Error", "Megaflushdate: Your date isn't parsed as a date try day/month/year (dd/mm/yyyy i.e. 23/12/2099)"), HttpResponse)
                    End Try
                ElseIf Sett(0).Length = 14 AndAlso Sett(0).Substring(0, 14) = "megaflushouten" Then
                    If Not IsNumeric(Sett(1)) OrElse Sett(1) <> 0 And Sett(1) <> 1 Then
                        SendMsg(PrepareJSON("Error", "Megaflush out enable: Value not right, must be a boolean (0,1,false,true)"), HttpResponse)
                        Exit Sub
                    Else
                        INIWrite(MyIniFile, "Setting", "MegaFlushOutEnable", CStr(Sett(1)))
                    End If
                    If Not NoReturn Then Setting("g:megaflushouten")
                Else
                    SendMsg(PrepareJSON("Error", "Setting not recognised, try ?help"), HttpResponse)
                End If
            Catch ex As Exception
                SendMsg(PrepareJSON("Error", ex.Message), HttpResponse)
            End Try
        ElseIf Message.Substring(0, 2) = "g:" Then
            Try
                If Message.Length = 7 AndAlso Message.Substring(0, 7) = "g:?help" Then
                    SendMsg(Environment.NewLine & "Possible settings are: backup, backuptime, cleanlog, fetchlvl, lowbuffer, autoflush, autoflushval, megaflush, megaflushdate, megaflushout, datarefresh and all", HttpResponse)
                    Exit Sub
                End If
                ' Removes every "g:", leaving only the setting name.
                Message = Message.Replace("g:", "")
                ' Returns all keys in one object. The fallback passed to INIRead for each key
                ' matches the one used by the single-key reads below.
                If Message.Length = 3 AndAlso Message.Substring(0, 3) = "all" Then
                    Dim AllGet As New Dictionary(Of String, String) From {
                        {"BackUp", INIRead(MyIniFile, "Setting", "BackUp", 0)},
                        {"CleanLog", INIRead(MyIniFile, "Setting", "CleanLog", 0)},
                        {"FetchLvl", INIRead(MyIniFile, "Setting", "FetchLvl", 10)},
                        {"AutoFlush", INIRead(MyIniFile, "Setting", "AutoFlush", 0)},
                        {"MegaFlush", INIRead(MyIniFile, "Setting", "MegaFlush", 0)},
                        {"LowBuffer", INIRead(MyIniFile, "Setting", "LowBuffer", 1)},
                        {"BackUpTime", INIRead(MyIniFile, "Setting", "BackUpTime", 2)},
                        {"DataRefresh", INIRead(MyIniFile, "Setting", "DataRefresh", 0)},
                        {"AutoFlushVal", INIRead(MyIniFile, "Setting", "AutoFlushVal", 1000)},
                        {"MegaFlushdate", INIRead(MyIniFile, "Setting", "MegaFlushdate", Date.UtcNow)},
                        {"MegaFlushOut", INIRead(MyIniFile, "Setting", "MegaFlushOut", 5)},
                        {"MegaFlushOutEn", INIRead(MyIniFile, "Setting", "MegaFlushOutEnable", 0)},
                        {"SitePing", INIRead(MyIniFile, "Setting", "SitePing", "")},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(AllGet), HttpResponse)
                ElseIf Message.Length = 6 AndAlso Message.Substring(0, 6) = "backup" Then
                    ' Each single read replies {"Setting": ini key, "Value": stored value,
                    ' "Error": ""}.
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "BackUp"},
                        {"Value", INIRead(MyIniFile, "Setting", "BackUp", 0)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 8 AndAlso Message.Substring(0, 8) = "cleanlog" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "CleanLog"},
                        {"Value", INIRead(MyIniFile, "Setting", "CleanLog", 0)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 8 AndAlso Message.Substring(0, 8) = "fetchlvl" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "FetchLvl"},
                        {"Value", INIRead(MyIniFile, "Setting", "FetchLvl", 10)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 8 AndAlso Message.Substring(0, 8) = "siteping" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "SitePing"},
                        {"Value", INIRead(MyIniFile, "Setting", "SitePing", "")},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 9 AndAlso Message.Substring(0, 9) = "autoflush" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "AutoFlush"},
                        {"Value", INIRead(MyIniFile, "Setting", "AutoFlush", 0)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 9 AndAlso Message.Substring(0, 9) = "megaflush" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "MegaFlush"},
                        {"Value", INIRead(MyIniFile, "Setting", "MegaFlush", 0)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 9 AndAlso Message.Substring(0, 9) = "lowbuffer" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "LowBuffer"},
                        {"Value", INIRead(MyIniFile, "Setting", "LowBuffer", 1)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 10 AndAlso Message.Substring(0, 10) = "backuptime" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "BackUpTime"},
                        {"Value", INIRead(MyIniFile, "Setting", "BackUpTime", 2)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 11 AndAlso Message.Substring(0, 11) = "datarefresh" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "DataRefresh"},
                        {"Value", INIRead(MyIniFile, "Setting", "DataRefresh", 0)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 12 AndAlso Message.Substring(0, 12) = "autoflushval" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "AutoFlushVal"},
                        {"Value", INIRead(MyIniFile, "Setting", "AutoFlushVal", 1000)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 12 AndAlso Message.Substring(0, 12) = "megaflushout" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "MegaFlushOut"},
                        {"Value", INIRead(MyIniFile, "Setting", "MegaFlushOut", 5)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 13 AndAlso Message.Substring(0, 13) = "megaflushdate" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "MegaFlushdate"},
                        {"Value", INIRead(MyIniFile, "Setting", "MegaFlushdate", Date.UtcNow)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                ElseIf Message.Length = 14 AndAlso Message.Substring(0, 14) = "megaflushouten" Then
                    Dim JsonRetMsg As New Dictionary(Of String, String) From {
                        {"Setting", "MegaFlushOutEn"},
                        {"Value", INIRead(MyIniFile, "Setting", "MegaFlushOutEnable", 0)},
                        {"Error", ""}
                    }
                    SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
                Else
                    SendMsg(PrepareJSON("Error", "Setting not recognised, try ?help"), HttpResponse)
                End If
            Catch ex As Exception
                SendMsg(PrepareJSON("Error", ex.Message), HttpResponse)
            End Try
        Else
            SendMsg(PrepareJSON("Error", "Command is not recognized"), HttpResponse)
        End If
    End Sub

    ''' <summary>
    ''' Finds the first installed service whose name contains "distributed.net". With bStop it stops
    ''' that service, or, when there is none, closes or kills the tracked main process, and then
    ''' returns. Without bStop it starts the service if it is not running, or runs the client
    ''' executable minimized when no service exists. The reply is sent before the action, so it does
    ''' not report the outcome.
    ''' </summary>
    Private Sub StartStop(ByVal bStop As Boolean, Optional ReStart As Boolean = False)
        Dim ws As ServiceProcess.ServiceController = Nothing
        For Each label As ServiceProcess.ServiceController In ServiceProcess.ServiceController.GetServices
            If label.ServiceName.IndexOf("distributed.net") > -1 Then
                ws = label
                Exit For
            End If
        Next
        Try
            If bStop AndAlso Not ReStart Then
                Logging.WriteLine(ClientIp & " :: Stopping DNET client")
                SendMsg(PrepareJSON("Message", "Stopping DNET Client"), HttpResponse)
                If ws IsNot Nothing Then
                    ws.Stop()
                    If ReStart Then
                        'no exit, else skip rest
                    Else
                        Exit Sub
                    End If
                Else
                    If Not GetDnetcStatus(DNetcStatus.main) Then
                        Logging.WriteLine(ClientIp & " :: No DNET client running")
                        If ReStart Then
                            'no exit, else skip rest
                        Else
                            Exit Sub
                        End If
                    Else
                        Using proc As Process = Process.GetProcessById(GetDnetcData(DNetcStatus.main).ProcessId)
                            ' CloseMainWindow returns False when the process has no main window,
                            ' and then Kill ends it outright.
                            If Not proc.CloseMainWindow() Then
                                Logging.WriteLine(ClientIp & " :: No DNET client main window, just killing it then")
                                proc.Kill()
                            End If
                        End Using
                        If ReStart Then
                            'no exit, else skip rest
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure while stopping ends the call here, so a stop request never falls through
            ' to the start part.
            Logging.WriteLine(ClientIp & " :: Stopping DNET client failed: " & ex.Message)
            Exit Sub
        End Try
        'continue
        Logging.WriteLine(ClientIp & " :: Starting DNET client")
        SendMsg(PrepareJSON("Message", "Starting DNET Client as a service"), HttpResponse)
        If ws IsNot Nothing Then
            ' This start is outside the Try, so a service that fails to start throws to the
            ' caller.
            If Not ws.Status = ServiceProcess.ServiceControllerStatus.Running Then ws.Start()
        Else
            ' Shell starts the executable without waiting for it to exit.
            Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe"), AppWinStyle.MinimizedNoFocus)
        End If
    End Sub

    ''' <summary>
    ''' Runs the client with -uninstall or -install in a hidden window. The command line is the
    ''' executable path with the switch appended.
    ''' </summary>
    Private Sub SVC(ByVal Un As Boolean)
        If Un Then
            Logging.WriteLine(ClientIp & " :: Uninstalling DNET client as a service")
            SendMsg(PrepareJSON("Message", "Uninstalling DNET Client as a service"), HttpResponse)
            Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -uninstall"), AppWinStyle.Hide)
        Else
            Logging.WriteLine(ClientIp & " :: Installing DNET client as a service")
            SendMsg(PrepareJSON("Message", "Installing DNET Client as a service"), HttpResponse)
            Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -install"), AppWinStyle.Hide)
        End If
    End Sub

    ''' <summary>
    ''' Starts at most one client run per kind: -flush with Flush, -update with DoBoth, and -fetch
    ''' otherwise, each skipped while a tracked process of that kind exists. After Shell,
    ''' UpdDnetcPids tags the new process with that kind, so GetDnetcStatus reports it until it
    ''' exits.
    ''' </summary>
    Private Sub FetchFlush(ByVal Flush As Boolean, Optional ByVal DoBoth As Boolean = False)
        ' While DriverCrash is set, no fetch, flush or update is started.
        If DriverCrash Then Exit Sub
        If Flush Or DoBoth Then
            Try
                ' A plain flush is skipped while a flush or an update is running. An update is
                ' skipped only while another update runs.
                If GetDnetcStatus(DNetcStatus.flush) And Not DoBoth Then Exit Sub
                If GetDnetcStatus(DNetcStatus.update) Then
                    Exit Sub
                ElseIf INIRead(MyIniFile, "Setting", "MegaFlush", 0) Then
                    Logging.WriteLine(ClientIp & " :: FetchFlush: Not flushing, you're in MegaFlush mode")
                    Exit Sub
                Else
                    If DoBoth Then
                        Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -update"), AppWinStyle.Hide)
                        UpdDnetcPids(Dnet_Exe_Name, DNetcStatus.update)
                    Else
                        Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -flush"), AppWinStyle.Hide)
                        UpdDnetcPids(Dnet_Exe_Name, DNetcStatus.flush)
                    End If
                    ' Parsed(22) is logged as the number of units being sent.
                    Logging.WriteLine(ClientIp & " :: FetchFlush: Flushing " & Parsed(22) & " units")
                    Exit Sub
                End If
            Catch ex As Exception
                ' An exception in the flush branch is logged, and execution then falls through to
                ' the fetch part below.
                Logging.DumpStringTofile(ex, ClientIp & " :: FetchFlush", "")
            End Try
        End If
        ' The fetch part is reached only when neither Flush nor DoBoth is set, or after an
        ' exception above.
        If Not GetDnetcStatus(DNetcStatus.fetch) Then
            Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -fetch"), AppWinStyle.Hide)
            UpdDnetcPids(Dnet_Exe_Name, DNetcStatus.fetch)
            Logging.WriteLine(ClientIp & " :: FetchFlush: Fetching new work")
        End If
    End Sub

    ''' <summary>
    ''' Pause is True for "pause" and False for "unpause". The switch goes to the client executable,
    ''' and the reply says it applies to all running clients.
    ''' </summary>
    Private Sub Unpause(ByVal Pause As Boolean)
        Logging.WriteLine(ClientIp & " :: Unpause")
        If Pause Then
            Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -pause"), AppWinStyle.Hide)
            SendMsg(PrepareJSON("Message", "All distributed.net clients are paused, check info for the new status (can take a update cycle)"), HttpResponse)
        Else
            Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -unpause"), AppWinStyle.Hide)
            SendMsg(PrepareJSON("Message", "All distributed.net clients are unpaused, check info for the new status (can take a update cycle)"), HttpResponse)
        End If
        ' Half a second after the switch, a space key press is sent to the active window with
        ' SendKeys. The low-buffer and no-internet rules repeat the same step after their own
        ' pause and unpause.
        Thread.Sleep(500)
        SendKeys.SendWait(" ")
    End Sub

    ''' <summary>
    ''' Runs the client with -restart in a hidden window and then replies; nothing checks that the
    ''' restart happened.
    ''' </summary>
    Private Sub Restart()
        Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -restart"), AppWinStyle.Hide)
        Logging.WriteLine(ClientIp & " :: Restart Distributed.net client")
        SendMsg(PrepareJSON("Message", "Restarting DNET Client"), HttpResponse)
    End Sub

    Private Sub ReturnTheDnetcLog()
        Logging.WriteLine(ClientIp & " :: Return DNETc log")
        Try
            ' LogFile holds a full path when it comes from the watcher or from Directory.GetFiles,
            ' and Path.Combine returns a rooted second argument unchanged.
            SendFile(Path.Combine(Dnet_Path, LogFile))
        Catch ex As Exception
            SendMsg(JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"Filename", LogFile}, {"Contents", ""}, {"Error", ex.Message}}), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    Private Sub ReturnServiceLog()
        Logging.WriteLine(ClientIp & " :: Return Service log")
        Try
            ' The writer is closed so that its file is not held open while SendFile copies it, and
            ' it is reopened afterwards.
            Logging.Close()
            SendFile(Logging.Filename)
            Logging.ReOpen()
        Catch ex As Exception
            SendMsg(JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"Filename", Logging.Filename}, {"Contents", ""}, {"Error", ex.Message}}), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    Private Sub ReturnDnetIni()
        Logging.WriteLine(ClientIp & " :: Return DNETc ini file")
        Try
            SendFile(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"))
        Catch ex As Exception
            SendMsg(JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"Filename", Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini")}, {"Error", ex.Message}}), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    ''' <summary>
    ''' Waits up to one minute for an active pass, calling DoEvents and sleeping 10 ms per round. It
    ''' then returns every Parsed entry under the key "Parsed(i)", together with CoreId and the four
    ''' daily peaks.
    ''' </summary>
    Private Sub ReturnData()
        Logging.WriteLine(ClientIp & " :: Return data")
        Dim LifeCycle As Date = Now
        Do While ParserRunning
            If DateDiff(DateInterval.Minute, LifeCycle, Now) >= 1 Then Exit Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Try
            Dim PartialData As Boolean = False
            Dim Data As New Dictionary(Of String, String)
            For i As Integer = 0 To Parsed.Length - 1
                ' A missing entry is stored back as "", and the reply's Error becomes "Partial
                ' Data".
                If IsNothing(Parsed(i)) Then
                    Parsed(i) = ""
                    PartialData = True
                End If
                Data.Add("Parsed(" & i & ")", Parsed(i))
            Next
            Data.Add("CoreId", CoreId)
            Data.Add("MaxDoneWu", MaxDoneWu)
            Data.Add("MaxTodoWu", MaxTodoWu)
            Data.Add("MaxDoneSu", MaxDoneSu)
            Data.Add("MaxTodoSu", MaxTodoSu)
            Data.Add("Error", If(PartialData, "Partial Data", ""))
            SendMsg(JsonConvert.SerializeObject(Data), HttpResponse)
        Catch ex As Exception
            SendMsg(PrepareJSON("Error", ex.Message), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the *.r72 files directly in the client directory. Two files buff-in.r72 and
    ''' buff-out.r72 give {"File_1":"buff-in","File_2":"buff-out","Files":"2","Error":""}, numbered
    ''' in the order GetFiles returns them.
    ''' </summary>
    Private Sub ReturnBufferFilenames()
        Logging.WriteLine(ClientIp & " :: Returning buffer filenames")
        Try
            Dim JSONData As New Dictionary(Of String, String)
            Dim TeR72files As Integer = 0
            For Each BufferFile As String In My.Computer.FileSystem.GetFiles(Dnet_Path, FileIO.SearchOption.SearchTopLevelOnly, {"*.r72"})
                TeR72files += 1
                JSONData.Add("File_" & CStr(TeR72files), Path.GetFileNameWithoutExtension(BufferFile))
            Next
            JSONData.Add("Files", CStr(TeR72files))
            JSONData.Add("Error", "")
            SendMsg(JsonConvert.SerializeObject(JSONData), HttpResponse)
        Catch ex As Exception
            SendMsg(PrepareJSON("Error", ex.Message), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as ReturnData, but for the WorkLines array: null entries become "" and are
    ''' reported as "Partial Data".
    ''' </summary>
    Private Sub ReturnWorkLines()
        Logging.WriteLine(ClientIp & " :: Return WorkLines")
        Try
            Dim PartialData As Boolean = False
            Dim JSONData As New Dictionary(Of String, String)
            For i As Integer = 0 To WorkLines.Length - 1
                If IsNothing(WorkLines(i)) Then
                    WorkLines(i) = ""
                    PartialData = True
                End If
                JSONData.Add("Workline(" & i & ")", WorkLines(i))
            Next
            JSONData.Add("Error", If(PartialData, "Partial Data", ""))
            SendMsg(JsonConvert.SerializeObject(JSONData), HttpResponse)
        Catch ex As Exception
            SendMsg(PrepareJSON("Error", ex.Message), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    ''' <summary>
    ''' Returns indented JSON of the tracked processes, including the status, process id, file name,
    ''' last update and window title that UpdDnetcPids sets.
    ''' </summary>
    Private Sub ReturnDebug()
        Logging.WriteLine(ClientIp & " :: Return debug information")
        Try
            Dim JSONDataTmp As New JsonWrapper() With {
                .Clients = DnetClient,
                .Error = ""
            }
            SendMsg(JsonConvert.SerializeObject(JSONDataTmp, Formatting.Indented), HttpResponse)
        Catch ex As Exception
            SendMsg(PrepareJSON("Error", ex.Message), HttpResponse, HttpStatusCode.ServiceUnavailable)
        End Try
    End Sub

    ''' <summary>
    ''' Shutdown order matters. The watcher is disabled first so that no new parse starts.
    ''' ServerMayBeRunning is then cleared and the server loop gets about 110 ms. The thread is
    ''' aborted if its state is still 0 (Running), and stopping the listener makes a pending
    ''' GetContext throw into the shutdown Catch of ServerLoop.
    ''' </summary>
    Private Sub FrmA_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' This goes to the last request's response; if that response is already closed, SendMsg
        ' logs the failure.
        SendMsg(PrepareJSON("Message", "Stopping monitoring"), HttpResponse, HttpStatusCode.ServiceUnavailable)
        fsw.EnableRaisingEvents = False
        fsw.Dispose()
        ServerMayBeRunning = False
        For i As Integer = 0 To 10
            Thread.Sleep(10)
            Application.DoEvents()
        Next
        If Serverthread.ThreadState = 0 Then Serverthread.Abort()
        Listener.Stop()
        Listener.Abort()
        Logging.WriteLine("SERVICE :: Closing down v" & VersionX(True))
        Logging.Close()
    End Sub

    ''' <summary>
    ''' Replies with status 501 and logs the request; no other action is taken.
    ''' </summary>
    Private Sub UpdateMe()
        SendMsg(PrepareJSON("Message", "Updating myself, not finished yet"), HttpResponse, HttpStatusCode.NotImplemented)
        Logging.WriteLine(ClientIp & " :: Closing to UpdateMe")
    End Sub

    ''' <summary>
    ''' Called on the server thread. Invoke runs it again on the UI thread, where Close raises
    ''' FrmA_Closed, and the server thread blocks until that call returns.
    ''' </summary>
    Private Sub UnloadMe()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(
            Sub()
                UnloadMe()
            End Sub))
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Also clears NoReturn, so "info" ends noreturn mode. The client version is taken from
    ''' Parsed(28) when the parser filled it, otherwise from the executable's file version,
    ''' otherwise it is "N/A".
    ''' </summary>
    Private Sub GiveInfo()
        NoReturn = False
        Logging.WriteLine(ClientIp & " :: GiveInfo")
        Dim DnetClientVersion As String = "N/A"
        If String.IsNullOrEmpty(Parsed(28)) AndAlso File.Exists(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe")) Then
            DnetClientVersion = FileVersionInfo.GetVersionInfo(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe")).FileVersion
        ElseIf Not String.IsNullOrEmpty(Parsed(28)) Then
            DnetClientVersion = Parsed(28)
        End If
        Try
            ' ProjectType is the numeric value of ParseProject; Core and DataVersion are fixed
            ' strings.
            Dim JsonRetMsg As New Dictionary(Of String, String) From {
                {"Version", VersionX(True)},
                {"Core", "2.89"},
                {"Name", Environment.MachineName},
                {"DataVersion", "1"},
                {"DNET_Path", Dnet_Path},
                {"DNET_Id", INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "parameters", "id", "")},
                {"DNET_ExeName", Dnet_Exe_Name},
                {"DNET_Version", DnetClientVersion},
                {"DNET_State", DnetState()},
                {"CtrlRunning", OldControllerRunning.ToString()},
                {"ProjectType", CInt(ParseProject).ToString},
                {"Error", ""}
            }
            SendMsg(JsonConvert.SerializeObject(JsonRetMsg), HttpResponse)
        Catch ex As Exception
            SendMsg(PrepareJSON("Error", ex.Message), HttpResponse, HttpStatusCode.NotFound)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the message as a UTF-8 JSON body with the given status, 200 by default, and leaves
    ''' closing the stream to ServerLoop. ContentLength64 is the byte count, not the character
    ''' count, so "é" counts as 2. Status and headers must be set before the first write sends them,
    ''' so a second call on the same response fails and is logged.
    ''' </summary>
    Private Sub SendMsg(ByVal Message As String, ByVal r As HttpListenerResponse, Optional ByVal StatusCode As HttpStatusCode = HttpStatusCode.OK)
        Try
            If r Is Nothing Then Exit Sub
            r.StatusCode = CInt(StatusCode)
            r.ContentType = "application/json"
            Dim buf() As Byte = Encoding.UTF8.GetBytes(Message)
            r.ContentLength64 = buf.Length
            r.OutputStream.Write(buf, 0, buf.Length)
        Catch ex As Exception
            Logging.WriteLine(ClientIp & " :: SendMsg err#" & Err.Number & " Msg: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a file as an attachment from a copy whose name has "copy" appended, so "dnetc.log"
    ''' becomes "dnetc.logcopy" and the stream reads that snapshot rather than the live file. The
    ''' copy is deleted at the end whether or not the transfer worked.
    ''' </summary>
    Private Sub SendFile(ByVal File2Send As String)
        If Not File.Exists(File2Send) Then
            SendMsg(JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"File", File2Send}, {"Error", "File Not Found"}}), HttpResponse, HttpStatusCode.NotFound)
            Exit Sub
        Else
            Try
                ' CopyFile does not overwrite, so a leftover copy from an earlier request makes
                ' this fail with the copy error reply.
                My.Computer.FileSystem.CopyFile(File2Send, File2Send & "copy")
            Catch ex As Exception
                Logging.WriteLine("SendFile::Error: couldn't create copy of file " & Environment.NewLine & ex.Message)
                SendMsg(PrepareJSON("Error", "File copy error, check logbook"), HttpResponse, HttpStatusCode.NotFound)
                Exit Sub
            End Try
        End If
        Try
            Using fsSource As FileStream = File.OpenRead(File2Send & "copy")
                With HttpResponse
                    .ContentLength64 = fsSource.Length
                    .SendChunked = False
                    .ContentType = "application/octet-stream"
                    ' The content length comes from the copy and chunking is off, so the client
                    ' receives an exact-length download named after the original file.
                    .AddHeader("Content-disposition", "attachment; filename=" & IO.Path.GetFileName(File2Send))
                    .StatusCode = CInt(HttpStatusCode.OK)
                    .StatusDescription = HttpStatusCode.OK.ToString
                    fsSource.CopyTo(.OutputStream)
                    .OutputStream.Close()
                End With
            End Using
        Catch ex As Exception
            ' If the transfer fails after bytes were sent, the headers are already out, and this
            ' error reply only ends up in the log through SendMsg.
            Logging.DumpStringTofile(ex, "SendFile", "")
            SendMsg(PrepareJSON("Error", "File transfer error, check logbook"), HttpResponse, HttpStatusCode.NotFound)
        End Try
        ' Delete the file.
        If File.Exists(File2Send & "copy") Then System.IO.File.Delete(File2Send & "copy")
    End Sub

    Private Sub FrmA_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Hides the form as soon as it is shown, so the program runs without a visible window.
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Runs the log parser on its own background thread so that a cancel from Timer1_Tick can abort
    ''' it. It polls every 100 ms until that thread stops or is aborted, or until cancellation is
    ''' requested. After that it refreshes the old-controller flag and tags newly seen client
    ''' processes with the update status.
    ''' </summary>
    Private Sub BgwParseData_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgwGetData.DoWork
        Dim LogParserThread As New Thread(AddressOf LogParserThreadSub)
        LogParserThread.IsBackground = True
        LogParserThread.Start()
        Do While Not BgwGetData.CancellationPending
            Threading.Thread.Sleep(100)
            If LogParserThread.ThreadState = Threading.ThreadState.Stopped Or LogParserThread.ThreadState = Threading.ThreadState.Aborted Then Exit Do
        Loop
        ' The abort happens only when Timer1_Tick has cancelled a pass that ran five minutes or
        ' longer.
        If BgwGetData.CancellationPending Then LogParserThread.Abort()
        IsOldControllerRunning()
        UpdDnetcPids(Dnet_Exe_Name, DNetcStatus.update)
    End Sub

    Public Sub LogParserThreadSub()
        ' Passes DnetLogParser the client directory, log file, executable name, project, the
        ' CleanLog setting, and the input and output buffer base names from the client ini, with
        ' "buff-in" and "buff-out" as the fallbacks given to INIRead.
        DnetLogParser(Dnet_Path, LogFile, Dnet_Exe_Name, ParseProject, INIRead(MyIniFile, "Setting", "CleanLog", 0), INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "buffers", "buffer-file-basename", "buff-in"), INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "buffers", "output-file-basename", "buff-out"))
    End Sub

    ''' <summary>
    ''' Runs after every pass and applies its steps in this order: core lookup, daily peaks, ini
    ''' save, speed check and MegaFlush output rename. Only while a main client is tracked does it
    ''' go on to the low-buffer, fetch, auto flush and backup rules. Each Exit Sub clears
    ''' ParserRunning first, so the next pass can start.
    ''' </summary>
    Private Sub BgwGetData_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgwGetData.RunWorkerCompleted
        ' The DoWork handler sets no Result. A non-null Result is logged and ends the pass without
        ' applying any rule.
        If e.Result IsNot Nothing Then
            Logging.WriteLine(e.Result.ToString)
            Logging.WriteLine("LogFile: " & LogFile)
            ParserRunning = False
            Exit Sub
        End If
        'core
        Try
            ' The core section of the client ini is "rc5-72" or "ogr-ng", depending on the
            ' project. The GPU type is used when "OpenCL" appears after the first character of the
            ' main client's window title.
            Parsed(13) = CStr(Get_Core(INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), If(ParseProject = CrunchType.rc5_72, "rc5-72", "ogr-ng"), "core", -1), ParseProject, If(GetDnetcData(DNetcStatus.main).WindowTitle.IndexOf("OpenCL") > 0, ProcessingUnitType.gpu, ProcessingUnitType.cpu)))
            CoreId = INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), If(ParseProject = CrunchType.rc5_72, "rc5-72", "ogr-ng"), "core", -1)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: get core", "")
        End Try
        'checkmax
        If LastDate <> Date.UtcNow.Date Then
            ' On a new UTC day the peaks restart from the current values; otherwise each one only
            ' rises. With MaxDoneWu at 12 and Parsed(2) at "15" it becomes 15, and on the next day
            ' a value of "3" sets it to 3.
            MaxDoneWu = Convert.ToUInt64(Parsed(2))
            MaxTodoWu = Convert.ToUInt64(Parsed(1))
            MaxDoneSu = Convert.ToUInt64(Parsed(22))
            MaxTodoSu = Convert.ToUInt64(Parsed(21))
            LastDate = Date.UtcNow.Date
        Else
            If MaxDoneWu < Convert.ToUInt64(Parsed(2)) Then MaxDoneWu = Convert.ToUInt64(Parsed(2))
            If MaxTodoWu < Convert.ToUInt64(Parsed(1)) Then MaxTodoWu = Convert.ToUInt64(Parsed(1))
            If MaxDoneSu < Convert.ToUInt64(Parsed(22)) Then MaxDoneSu = Convert.ToUInt64(Parsed(22))
            If MaxTodoSu < Convert.ToUInt64(Parsed(21)) Then MaxTodoSu = Convert.ToUInt64(Parsed(21))
        End If
        'INIsave
        Try
            INIWrite(MyIniFile, "Default", "Dnet_Log", LogFile)
            INIWrite(MyIniFile, "Default", "Dnet_Path", Dnet_Path)
            INIWrite(MyIniFile, "Default", "Dnet_Exe", Dnet_Exe_Name)
            INIWrite(MyIniFile, "Default", "Info", String.Join("==", Parsed))
            ' Same layout that FrmA_Load reads back, so the peaks survive a restart on the same
            ' UTC day.
            INIWrite(MyIniFile, "Default", "Dayly", Date.UtcNow.ToString("dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture) & ";" & MaxDoneWu & ";" & MaxTodoWu & ";" & MaxDoneSu & ";" & MaxTodoSu)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: write to ini", "")
        End Try
        'wucheck
        Try
            ' When NoWuSpeedCheck is set in the "H4(|<" section, the speed check is skipped
            ' entirely.
            If CBool(INIRead(MyIniFile, "H4(|<", "NoWuSpeedCheck", False)) Then
            Else
                ' Dots and " keys/s" are removed from Parsed(3), so "1.234.567 keys/s" becomes
                ' 1234567.
                Dim cCurrentSpeed As Decimal = Convert.ToDecimal(Parsed(3).Replace(".", "").Replace(" keys/s", ""))
                Dim cAvgSpeed As Decimal = KeysPs(Parsed(9))
                ' Or and OrElse share one precedence level and are read left to right, so the zero
                ' tests come first and the division never runs with a zero average. A ratio of 3
                ' or more, for example 900 against 250 (3.6), stops the client, waits about 31
                ' seconds and starts it again. A ratio of 600 against 250 (2.4) clears
                ' DriverCrash.
                If cCurrentSpeed = 0 Or cAvgSpeed = 0 OrElse cCurrentSpeed / cAvgSpeed < 3 Then
                    DriverCrash = False
                ElseIf Not DriverCrash Then
                    Logging.WriteLine($"Detected a to big key difference and restarting the client (Current: {cCurrentSpeed} vs. Avg.: {cAvgSpeed})")
                    Parsed(3) = 0
                    Parsed(9) = 0
                    DriverCrash = True
                    ClientIp = "LOCALHOST"
                    StartStop(True)
                    FetchFlush(False)
                    ' DoEvents is called between the 31 one-second sleeps while the client is
                    ' down.
                    For t As Integer = 0 To 30
                        Thread.Sleep(1000)
                        Application.DoEvents()
                    Next
                    StartStop(False)
                Else
                    ' While DriverCrash is still set and the ratio is still 3 or more, the pass
                    ' ends here without the remaining rules.
                    ParserRunning = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: wu time check", "")
        End Try
        'megaflushout
        Try
            ' The first six characters of Parsed(10) go through ParseDnetcTime. While MegaFlush is
            ' on and that date is before the MegaFlushDate setting, the output buffer may be
            ' renamed; in every other case a MegaFlush setting that is on is switched off.
            If Parsed(10).Length >= 6 Then
                If INIRead(MyIniFile, "Setting", "MegaFlush", 0) AndAlso
                    DateDiff(DateInterval.Day, Date.Parse(ParseDnetcTime(Parsed(10).Substring(0, 6), -1)), Date.Parse(INIRead(MyIniFile, "Setting", "MegaFlushDate", Date.UtcNow))) > 0 Then
                    ' With MegaFlushOut at 5 the threshold is 5,000,000, compared with Parsed(22);
                    ' reaching it renames the output buffer, provided that buffer file exists.
                    If INIRead(MyIniFile, "Setting", "MegaFlushOutEnable", 0) AndAlso CInt(INIRead(MyIniFile, "Setting", "MegaFlushOut", 5)) * 1000000.0 <= CInt(Parsed(22)) Then
                        Dim cDnetOutBufName As String = INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "buffers", "output-file-basename", "buff-out")
                        If Not File.Exists(Path.Combine(Dnet_Path, cDnetOutBufName & ProjectTypeExt)) Then Exit Try
                        ' The new name has the form "<base>_<Parsed(22)>_<yyyyMMdd-HHmmss><ext>".
                        ' If that name is taken, "_1", "_2" and so on go before the extension
                        ' until a free name is found. RenameFile takes only the new name, so the
                        ' file stays in the client directory.
                        Dim NewFileName As String = cDnetOutBufName & "_" & Parsed(22) & "_" & Now.ToString("yyyyMMdd-HHmmss") & ProjectTypeExt
                        Dim Counter As Integer = 1
                        Do While File.Exists(Path.Combine(Dnet_Path, NewFileName))
                            NewFileName = cDnetOutBufName & "_" & Parsed(22) & "_" & Now.ToString("yyyyMMdd-HHmmss") & "_" & Counter & ProjectTypeExt
                            Counter += 1
                        Loop
                        My.Computer.FileSystem.RenameFile(Path.Combine(Dnet_Path, cDnetOutBufName & ProjectTypeExt), NewFileName)
                        Logging.WriteLine("MF + Buffer Out active: renamed out buffer to " & NewFileName)
                    End If
                Else
                    If INIRead(MyIniFile, "Setting", "MegaFlush", 0) Then INIWrite(MyIniFile, "Setting", "MegaFlush", False)
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: MF part", "")
        End Try
        'dnet main client
        If Not GetDnetcStatus(DNetcStatus.main) Then
            ' Without a tracked main client, the low-buffer, fetch, flush and backup rules are not
            ' applied.
            ParserRunning = False
            Exit Sub
        End If
        'low buffer
        Try
            ' LowBuffer counts as on when the key is absent. If worklines 0, 2 and 4 are all
            ' empty, only a warning is logged.
            If CBool(INIRead(MyIniFile, "Setting", "LowBuffer", 1)) Then
                If String.IsNullOrEmpty(WorkLines(0)) AndAlso String.IsNullOrEmpty(WorkLines(2)) AndAlso String.IsNullOrEmpty(WorkLines(4)) Then
                    Logging.WriteLine("Low buffer enabled but worklines() are empty!!!")
                Else
                    Try
                        ' When Parsed(1) is 4 or less and Parsed(12) is 0, the current worklines
                        ' are logged, the client is paused and Parsed(24) is remembered in
                        ' RunningLow. For example, Parsed(1) at "3" and Parsed(24) at "7" set
                        ' RunningLow to 7. A conversion failure is swallowed and the unpause check
                        ' below still runs.
                        If CInt(Parsed(1)) <= 4 OrElse RunningLow <> 0 Then
                            If CDbl(Parsed(12)) = 0 AndAlso RunningLow = 0 Then
                                Dim CurrentWorkLines As String = ""
                                For i As Integer = 0 To WorkLines.Length - 1
                                    CurrentWorkLines &= If(CurrentWorkLines <> "", Environment.NewLine, "") & "WorkLines(" & i & "): " & WorkLines(i)
                                Next
                                Logging.WriteLine(CurrentWorkLines)
                                RunningLow = CInt(Parsed(24))
                                Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -pause"), AppWinStyle.Hide)
                                Parsed(12) = 1
                                Thread.Sleep(500)
                                SendKeys.SendWait(" ")
                                Logging.WriteLine("Buffer low, auto pause: " & Parsed(1) & " packets")
                            End If
                        End If
                    Catch ex As Exception
                        'rare cdbl can be null
                    End Try
                    ' The client is unpaused once Parsed(24) rises above the remembered value, 7
                    ' to 8 in the example, or once Parsed(1) is above 4 while Parsed(12) still
                    ' marks the pause. RunningLow then returns to 0.
                    If RunningLow > 0 AndAlso (RunningLow < CInt(Parsed(24)) OrElse (CInt(Parsed(1)) > 4 AndAlso CDbl(Parsed(12)) = 1)) Then 'auto unpause
                        Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -unpause"), AppWinStyle.Hide)
                        Parsed(12) = 0
                        RunningLow = 0
                        Thread.Sleep(500)
                        SendKeys.SendWait(" ")
                        Logging.WriteLine("Buffer filled backup, auto unpause: " & Parsed(1) & " packets")
                    End If
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: Low buffer-in", "")
        End Try
        'fetch or change
        Dim sURL As String = INIRead(MyIniFile, "Setting", "SitePing", "")
        Try
            ' Skipped during a DriverCrash restart. Otherwise the rule applies when Parsed(1) is
            ' at or below FetchLvl, read here with 0 as the fallback. A fetch that is already
            ' running ends the rule. A failed HasInternet pauses the client once and skips
            ' fetching, and a later success unpauses it.
            If DriverCrash Then
            ElseIf CInt(Parsed(1)) <= CInt(INIRead(MyIniFile, "Setting", "FetchLvl", 0)) Then
                If Not NoInternetFetchingPause AndAlso GetDnetcStatus(DNetcStatus.fetch) Then
                    Exit Try
                ElseIf Not HasInternet(sURL) AndAlso Not NoInternetFetchingPause Then
                    NoInternetFetchingPause = True
                    Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -pause"), AppWinStyle.Hide)
                    Parsed(12) = 1
                    Thread.Sleep(500)
                    SendKeys.SendWait(" ")
                    ' An empty SitePing setting is logged as "DEFAULT".
                    Logging.WriteLine("Tried to ping: " & If(String.IsNullOrEmpty(sURL), "DEFAULT", sURL) & " and no HttpResponse.")
                    Logging.WriteLine("Auto fetch buffer low no internet, auto pause: " & Parsed(1) & " packets")
                    Exit Try
                ElseIf NoInternetFetchingPause AndAlso HasInternet(sURL) Then
                    NoInternetFetchingPause = False
                    Shell(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".exe -unpause"), AppWinStyle.Hide)
                    Parsed(12) = 0
                    Thread.Sleep(500)
                    SendKeys.SendWait(" ")
                    Logging.WriteLine("Auto fetch buffer low no internet, auto unpause: " & Parsed(1) & " packets")
                End If
                ' With MegaFlush or AutoFlush on, only a fetch is started; otherwise an update
                ' fetches and flushes together. While the client is paused and still offline, none
                ' of the branches above match, so this point is still reached.
                If INIRead(MyIniFile, "Setting", "MegaFlush", 0) OrElse INIRead(MyIniFile, "Setting", "AutoFlush", 0) Then
                    FetchFlush(False)
                Else
                    FetchFlush(True, True)
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: fetch or change", "")
        End Try
        'autoflush
        Try
            ' Skipped during a DriverCrash restart or while an update runs. Otherwise, with
            ' AutoFlush on and MegaFlush off, an update starts once Parsed(2) reaches
            ' AutoFlushVal, for example 1200 against 1000, provided HasInternet succeeds.
            If DriverCrash Then
            ElseIf GetDnetcStatus(DNetcStatus.update) Then
            ElseIf INIRead(MyIniFile, "Setting", "AutoFlush", 0) AndAlso Not CBool(INIRead(MyIniFile, "Setting", "MegaFlush", 0)) AndAlso Convert.ToInt64(INIRead(MyIniFile, "Setting", "AutoFlushVal", 0)) <= Convert.ToInt64(Parsed(2)) Then
                If Not HasInternet(sURL) Then
                    Logging.WriteLine("Tried to ping: " & If(String.IsNullOrEmpty(sURL), "DEFAULT", sURL) & " and no HttpResponse.")
                    Logging.WriteLine("Buffer full and no internet.")
                    Exit Try
                End If
                FetchFlush(True, True)
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: auto flush", "")
        End Try
        'backup
        Try
            ' A backup is taken when Parsed(2) has fallen below the LastDone recorded at the
            ' previous backup, for example from 40 to 5. It is also taken when Parsed(2) has grown
            ' by more than BackUpTime since then, for example from 40 to 43 with BackUpTime at 2.
            If CBool(INIRead(MyIniFile, "Setting", "BackUp", 0)) Then
                If CLng(INIRead(MyIniFile, "Default", "LastDone", 0)) > CLng(Parsed(2)) Or (CLng(Parsed(2)) - CLng(INIRead(MyIniFile, "Default", "LastDone", 0))) > CInt(INIRead(MyIniFile, "Setting", "BackUpTime", 0)) Then
                    Back_Up()
                End If
            End If
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "BgwGetData_RunWorkerCompleted: backup", "")
        End Try
        'continue
        ParserRunning = False
    End Sub

    ''' <summary>
    ''' Copies the output and input .r72 buffers to
    ''' "&lt;base&gt;_backup_&lt;yyyyMMdd-HHmmss&gt;.r72" in the client directory, then records
    ''' Parsed(2) as LastDone. A failed copy throws to the caller before LastDone is written, so the
    ''' next pass tries again.
    ''' </summary>
    Private Sub Back_Up()
        If IsBackingUp Then Exit Sub
        IsBackingUp = True
        Try
            Dim cDnetInBufName As String = INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "buffers", "buffer-File-basename", "buff-in")
            Dim cDnetOutBufName As String = INIRead(Path.Combine(Dnet_Path, Dnet_Exe_Name & ".ini"), "buffers", "output-File-basename", "buff-out")
            Dim cDnetBakSuff As String = "_backup_" & Now.ToString("yyyyMMdd-HHmmss") & ".r72"
            ' A backup carrying the same timestamp is deleted before each copy.
            If File.Exists(Path.Combine(Dnet_Path, cDnetOutBufName & cDnetBakSuff)) Then
                File.Delete(Path.Combine(Dnet_Path, cDnetOutBufName & cDnetBakSuff))
            End If
            FileCopy(Path.Combine(Dnet_Path, cDnetOutBufName & ".r72"), Path.Combine(Dnet_Path, cDnetOutBufName & cDnetBakSuff))
            If File.Exists(Path.Combine(Dnet_Path, cDnetInBufName & cDnetBakSuff)) Then
                File.Delete(Path.Combine(Dnet_Path, cDnetInBufName & cDnetBakSuff))
            End If
            FileCopy(Path.Combine(Dnet_Path, cDnetInBufName & ".r72"), Path.Combine(Dnet_Path, cDnetInBufName & cDnetBakSuff))
            INIWrite(MyIniFile, "Default", "LastDone", CInt(Parsed(2)))
        Finally
            IsBackingUp = False
        End Try
    End Sub

    ''' <summary>
    ''' True when any tracked process has the given status. When UpdDnetcPids calls it, the lock is
    ''' taken a second time on the same thread, which Monitor allows.
    ''' </summary>
    Private Function GetDnetcStatus(ByVal GetStatus As DNetcStatus) As Boolean
        SyncLock DnetClientLock
            If DnetClient.Count = 0 OrElse DnetClient.Where(Function(client) client.Status = GetStatus).ToList.Count = 0 Then Return False
            Return Not DnetClient.Where(Function(client) client.Status = GetStatus).ToList.Count = 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Refreshes the tracked list under the lock in two passes. The first drops entries whose
    ''' process is gone or is no longer a distributed.net or proxy executable. The second adds every
    ''' running process whose file description contains "distributed.net" or "proxy" and that is not
    ''' yet tracked.
    ''' </summary>
    Private Sub UpdDnetcPids(programexe As String, Optional setstatus As DNetcStatus = DNetcStatus.update)
        SyncLock DnetClientLock
            Dim Date_Now As Date = Now
            ' A single remaining entry is promoted to main, for example when the main client ended
            ' while a fetch run was still tracked.
            If DnetClient.Count = 1 AndAlso Not GetDnetcStatus(DNetcStatus.main) Then DnetClient.Item(0).Status = DNetcStatus.main
            'remove deleted clients
            For i As Integer = DnetClient.Count - 1 To 0 Step -1
                ' The loop walks backwards so that RemoveAt never shifts an entry that has not
                ' been visited yet.
                Try
                    Using proc As Process = Process.GetProcessById(DnetClient.Item(i).ProcessId)
                        Dim versiepro As FileVersionInfo = FileVersionInfo.GetVersionInfo(proc.MainModule.FileName)
                        ' A process id reused by an unrelated program fails this description test
                        ' and is dropped.
                        If versiepro.FileDescription Is Nothing OrElse
                        (versiepro.FileDescription.IndexOf("distributed.net") < 0 AndAlso versiepro.FileDescription.IndexOf("proxy") < 0) Then
                            Logging.WriteLine("SERVICE :: Dnet client with pid:" & DnetClient.Item(i).ProcessId & " (" & DnetClient.Item(i).Status.ToString & ") is no more")
                            DnetClient.RemoveAt(i)
                            Continue For
                        End If
                        DnetClient.Item(i).LastUpdate = Date_Now
                        If String.IsNullOrEmpty(DnetClient.Item(i).WindowTitle) Then DnetClient.Item(i).WindowTitle = If(String.IsNullOrEmpty(proc.MainWindowTitle), "", proc.MainWindowTitle)
                    End Using
                Catch ex As ArgumentException
                    ' GetProcessById throws ArgumentException for a process id that is not
                    ' running.
                    Logging.WriteLine("SERVICE :: Dnet client with pid:" & DnetClient.Item(i).ProcessId & " (" & DnetClient.Item(i).Status.ToString & ") is no more")
                    If i < DnetClient.Count Then DnetClient.RemoveAt(i)
                Catch ex As Exception
                    Logging.WriteLine("UpdDnetcPids() :: " & ex.Message)
                    ' Any other error ends the removal pass; the add pass still runs.
                    Exit For
                End Try
            Next
            'add new clients
            For Each pro As Process In Process.GetProcesses()
                Try
                    Dim versiepro As FileVersionInfo = FileVersionInfo.GetVersionInfo(pro.MainModule.FileName)
                    If versiepro.FileDescription Is Nothing OrElse
                        (versiepro.FileDescription.IndexOf("distributed.net") < 0 AndAlso versiepro.FileDescription.IndexOf("proxy") < 0) Then
                        Continue For
                    End If
                    ' A process added to an empty list becomes main, and later ones get setstatus.
                    ' That is how FetchFlush marks the run it has just started.
                    If DnetClient.FirstOrDefault(Function(c) c.ProcessId = pro.Id) Is Nothing Then
                        Logging.WriteLine("SERVICE :: New Dnet client with pid:" & pro.Id & " with status " & If(DnetClient.Count = 0, DNetcStatus.main, setstatus).ToString)
                        DnetClient.Add(New DnetClientdata With {
                                .Status = If(DnetClient.Count = 0, DNetcStatus.main, setstatus),
                                .ProcessId = pro.Id,
                                .Filename = pro.MainModule.ModuleName,
                                .LastUpdate = Date_Now,
                                .WindowTitle = If(String.IsNullOrEmpty(pro.MainWindowTitle), "", pro.MainWindowTitle)})
                    End If
                Catch ex As Exception
                    ' Same filter of expected messages as in IsOldControllerRunning.
                    If ex.Message.ToLower.IndexOf("access is denied") = -1 AndAlso ex.Message.ToLower.IndexOf("32 bit processes") = -1 AndAlso ex.Message.ToLower.IndexOf("unable to enumerate") = -1 AndAlso ex.Message.ToLower.IndexOf("has exited") = -1 Then
                        Logging.WriteLine("UpdDnetcPids() :: " & pro.ProcessName & ": " & ex.Message)
                    End If
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the most recently added entry with the given status whose process still runs,
    ''' removing dead entries on the way. When there is none it returns a new DnetClientdata, so
    ''' callers can read its members without a null check.
    ''' </summary>
    Private Function GetDnetcData(ByVal GetStatus As DNetcStatus) As DnetClientdata
        SyncLock DnetClientLock
            If DnetClient.Count = 0 Then Return New DnetClientdata
            For i As Integer = DnetClient.Count - 1 To 0 Step -1
                If DnetClient.Item(i).Status = GetStatus Then
                    Try
                        ' Opening the process only tests that it exists; Using disposes the handle
                        ' on return.
                        Using proc As Process = Process.GetProcessById(DnetClient.Item(i).ProcessId)
                            Return DnetClient.Item(i)
                        End Using
                    Catch ex As ArgumentException
                        DnetClient.RemoveAt(i)
                    End Try
                End If
            Next
            Return New DnetClientdata
        End SyncLock
    End Function

End Class
