Imports System.IO
Imports Microsoft.Win32
Imports System.Threading

''' <summary>
''' Finds the dnetc client and the log it writes to.
'''
''' Where to look comes from these places, in this order. The clientpath and
''' clientexe currently in use. The configured clientpath and clientexe.
''' The location remembered last time. The Windows registry, as the last
''' resort.
'''
''' The log needs some care. dnetc.ini names a log file, but the client
''' rotates that log, so the configured name is only a pattern when the
''' file itself does not exist. The live log is then whichever file
''' matching that pattern has the most recent write.
'''
''' Locate never starts anything. It only reports. The controller decides
''' what to do when there is no client.
'''
''' The log file in use, or a missing match, is logged once, then again
''' only when it changes.
''' </summary>
Public NotInheritable Class ClientDiscovery

    ''' <summary>
    ''' Where the client keeps its registry keys. A client that ran without
    ''' elevation may have written under the VirtualStore root instead of
    ''' under SOFTWARE, so that root is checked as well.
    ''' </summary>
    Private Shared ReadOnly RegistryRoots As String() = {
        "HKEY_LOCAL_MACHINE\SOFTWARE\" & "Distributed Computing Technologies, Inc.",
        "HKEY_CLASSES_ROOT\VirtualStore\MACHINE\SOFTWARE\Wow6432Node\" & "Distributed Computing Technologies, Inc."}

    Private ReadOnly _log As IServiceLog
    Private ReadOnly _ini As IIniFile
    Private ReadOnly _processes As DnetcProcessTracker
    Private ReadOnly _logStateSync As New Object
    Private _lastReportedLogPath As String
    Private _lastReportedNoMatch As String

    Public Sub New(log As IServiceLog, ini As IIniFile, processes As DnetcProcessTracker)
        _log = log
        _ini = ini
        _processes = processes
    End Sub

    ''' <summary>
    ''' What Locate learned about the client. Found is the short way to
    ''' read it, a non empty Problem means something is wrong.
    ''' </summary>
    Public NotInheritable Class Result
        Public Property ClientPath As String = ""
        Public Property ExeName As String = ""
        Public Property LogPath As String = ""
        Public Property Problem As String = ""
        Public ReadOnly Property Found As Boolean
            Get
                Return Me.Problem.Length = 0
            End Get
        End Property
    End Class

    Public Function Locate(currentPath As String, currentExeName As String,
        Optional configuredPath As String = "", Optional configuredExeName As String = "",
        Optional persistedPath As String = "", Optional persistedExeName As String = "") As Result

        ' Starting from the current pair means a client still in place costs one file check
        ' and no registry read.
        Dim outcome As New Result With {.ClientPath = currentPath, .ExeName = currentExeName}

        ' Each source is used only when its exe exists, tried in order: current, configured,
        ' persisted, registry.
        If Not ExeExists(outcome.ClientPath, outcome.ExeName) Then
            If ExeExists(configuredPath, configuredExeName) Then
                outcome.ClientPath = configuredPath
                outcome.ExeName = configuredExeName

            ElseIf ExeExists(persistedPath, persistedExeName) Then
                outcome.ClientPath = persistedPath
                outcome.ExeName = persistedExeName

            Else
                ' Setting either value is enough to stop here, even when ExeExists rejected
                ' the pair because the other one is empty.
                If configuredPath.Length > 0 OrElse configuredExeName.Length > 0 Then
                    ' The user said where to look but it is not there, never run a different client in its place.
                    outcome.Problem = "clientpath/clientexe is set but " & Path.Combine(If(configuredPath, ""), configuredExeName & ".exe") & " does not exist"
                    Return outcome
                End If

                If Not LocateFromRegistry(outcome) Then Return outcome
            End If
        End If

        ' The ini sits beside the exe with the same base name, so C:\dnetc and dnetc give
        ' C:\dnetc\dnetc.ini.
        Dim iniPath As String = Path.Combine(outcome.ClientPath, outcome.ExeName & ".ini")
        If Not File.Exists(iniPath) Then
            outcome.Problem = "No dnetc ini found on path: " & iniPath
        Else
            outcome.LogPath = ResolveLogPath(outcome.ClientPath, iniPath)

            ' An empty LogPath means the ini named no log. A log path that does not exist
            ' still counts as found.
            If outcome.LogPath.Length = 0 Then outcome.Problem = "No DNETC Log Name found in: " & iniPath

        End If

        Return outcome
    End Function

    ''' <summary>
    ''' Both parts are required. The exe name is passed without its extension, since .exe is
    ''' appended here.
    ''' </summary>
    Private Shared Function ExeExists(sClientPath As String, sExeName As String) As Boolean

        If String.IsNullOrEmpty(sClientPath) OrElse String.IsNullOrEmpty(sExeName) Then
            Return False
        End If

        Return File.Exists(Path.Combine(sClientPath, sExeName & ".exe"))
    End Function

    Private Function LocateFromRegistry(outcome As Result) As Boolean

        Dim clientDirOrExe As String = ""

        ' The first root with a non-empty MRUClient wins, so SOFTWARE takes precedence over
        ' VirtualStore.
        For Each sRoot In RegistryRoots
            clientDirOrExe = Me.ReadRegistry(sRoot, "MRUClient")

            If clientDirOrExe.Length > 0 Then Exit For

        Next sRoot

        If clientDirOrExe.Length = 0 Then
            outcome.Problem = "Cannot find the right key, Dnet client not started up?" & Environment.NewLine & "Please start dnetc manually"
            Return False
        End If

        If clientDirOrExe.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            ' The key holds the full path of the exe.
            outcome.ClientPath = Path.GetDirectoryName(clientDirOrExe)
            outcome.ExeName = Path.GetFileNameWithoutExtension(clientDirOrExe)

        Else
            ' Here the value is taken as the folder, and the exe name comes from the process
            ' the tracker reports as main.
            outcome.ClientPath = clientDirOrExe
            Dim data As DnetClientdata = _processes.Find(DNetcStatus.main)
            outcome.ExeName = Path.GetFileNameWithoutExtension(data.Filename)

        End If

        ' The registry result is checked like the other sources, so a stale key becomes a
        ' Problem.
        If Not ClientDiscovery.ExeExists(outcome.ClientPath, outcome.ExeName) Then
            outcome.Problem = "Registry points at " & Path.Combine(If(outcome.ClientPath, ""), outcome.ExeName & ".exe") & " which does not exist"
            Return False
        End If

        Me._log.Write("SERVICE :: found client " & outcome.ExeName & " in " & outcome.ClientPath)

        Return True
    End Function

    Private Function ReadRegistry(root As String, name As String) As String
        ' A key that does not exist reads as Nothing instead of an error.
        Try
            Dim value As Object = My.Computer.Registry.GetValue(root, name, Nothing)
            If value Is Nothing Then Return ""
            Return value.ToString().Trim()

        Catch ex As Exception
            ' Any failure, such as denied access, is logged and read as empty, so the next
            ' root is still tried.
            Me._log.Write("SERVICE :: reading " & root & "\" & name & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the log the client is writing to, even when the ini names
    ''' an older one. Empty when the ini names no log at all.
    ''' </summary>
    Private Function ResolveLogPath(sClientPath As String, sIniPath As String) As String
        Dim configured As String = Me._ini.Read(sIniPath, "logging", "Log-file", "")
        If configured.Length = 0 Then Return ""

        ' The ini may use forward slashes. A relative name is resolved against the client
        ' folder, so logs/dnetc.log becomes C:\dnetc\logs\dnetc.log.
        configured = configured.Replace("/"c, Path.DirectorySeparatorChar)

        Dim basePath As String = configured

        If Not Path.IsPathRooted(basePath) Then basePath = Path.Combine(sClientPath, basePath)
        ' When the configured file exists it is used as it is,
        ' otherwise its name is the pattern for the rotated logs.
        If File.Exists(basePath) Then Return basePath

        ' The live log is the file matching that pattern with the most
        ' recent write.
        Dim folder As String = Path.GetDirectoryName(basePath)
        ' Returning the configured path keeps LogPath non-empty, so Locate still reports the
        ' client as found.
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then
            Me._log.Write("SERVICE :: log folder does not exist: " & If(folder, "(none)"))
            Return basePath
        End If

        Dim baseFile As String = Path.GetFileName(basePath)
        ' dnetc.log gives the pattern dnetc.log*, and dnetc (a rotate prefix) dnetc*.log. A
        ' configured name ending in a separator has no file name and matches every file in the folder.
        Dim pattern As String = If(baseFile.Length = 0, "*", baseFile & If(Path.HasExtension(baseFile), "*", "*.log"))

        Try
            Dim resolved As String = Directory.GetFiles(folder, pattern) _
                                               .OrderByDescending(Function(f) New FileInfo(f).LastWriteTimeUtc) _
                                                               .FirstOrDefault()

            If resolved IsNot Nothing Then
                Me.ReportResolvedLog(resolved)
                Return resolved
            End If

            ' With no match the configured path is returned anyway, and the miss is logged
            ' once per folder and pattern.
            Me.ReportNoMatch(pattern, folder)
            Return basePath

        Catch ex As Exception
            ' Failures while listing are logged on every call, unlike the resolved and
            ' no-match notices.
            Me._log.Write("SERVICE :: looking for a log in " & folder & ": " & ex.Message)
            Return basePath
        End Try
    End Function

    Private Sub ReportResolvedLog(sPath As String)

        ' Locate may be called from more than one thread, so the check
        ' and the update happen under one lock.
        SyncLock Me._logStateSync
            ' Same log as last time means nothing to write. A new log clears the no-match
            ' note, so a later miss is logged again.
            If String.Equals(sPath, Me._lastReportedLogPath, StringComparison.OrdinalIgnoreCase) Then Return

            Me._lastReportedLogPath = sPath
            Me._lastReportedNoMatch = Nothing
        End SyncLock

        Me._log.Write("SERVICE :: using rotated log " & sPath)
    End Sub

    Private Sub ReportNoMatch(pattern As String, sFolder As String)

        ' Folder and pattern together identify a miss, compared without regard to case.
        Dim signature As String = sFolder & "|" & pattern

        SyncLock Me._logStateSync
            If String.Equals(signature, Me._lastReportedNoMatch, StringComparison.OrdinalIgnoreCase) Then Return

            Me._lastReportedNoMatch = signature
        End SyncLock

        Me._log.Write("SERVICE :: no log matching '" & pattern & "' in " & sFolder)
    End Sub

End Class
