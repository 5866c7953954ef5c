''' <summary>
''' Tracks distributed.net client processes for the control service.
''' <c>Refresh</c> adds any client found on the system to the list and
''' removes a client once it is found to have stopped.
'''
''' <para>
''' A process is taken to be a client where the file description in its
''' main module's version metadata contains the distributed.net or proxy
''' marker, or whose process name is the client's exe name handed to <c>Refresh</c>.
''' </para>
''' </summary>

Public NotInheritable Class DnetcProcessTracker

    ''' <summary>
    ''' Matched as case-insensitive substrings of the main module's FileDescription.
    ''' </summary>
    Private Shared ReadOnly Markers() As String = {"distributed.net", "proxy"}
    ''' <summary>
    ''' These are matched against the lower-cased English message text. Exceptions containing them
    ''' are not logged.
    ''' </summary>
    Private Shared ReadOnly ExpectedFailures() As String = {
        "access is denied",
        "32 bit processes",
        "unable to enumerate",
        "has exited"}

    ''' <summary>
    ''' Guards _clients; every public member takes this lock.
    ''' </summary>
    Private ReadOnly _sync As New Object()
    Private ReadOnly _clients As New List(Of DnetClientdata)
    Private ReadOnly _log As IServiceLog

    Public Sub New(log As IServiceLog)
        ' A null log falls back to TraceLog.
        _log = If(log, New TraceLog())
    End Sub

    ''' <summary>
    ''' Copy of every client currently tracked.
    ''' </summary>

    Public Function All() As List(Of DnetClientdata)
        SyncLock _sync
            ' Copies keep callers from changing tracked entries outside the lock.
            Return _clients.Select(AddressOf Copy).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Is there a client in the given status?
    ''' </summary>

    Public Function HasStatus(status As DNetcStatus) As Boolean
        SyncLock _sync
            ' Unlike Find, this does no liveness check, so a stopped client still counts until the
            ' next Refresh or Find.
            Return _clients.Any(Function(c) c.Status = status)
        End SyncLock
    End Function

    ''' <summary>
    ''' Find a client with the given status that is still alive. A dead
    ''' client found along the way is removed. Returns a blank item when
    ''' no live client in that status is found.
    ''' </summary>

    Public Function Find(status As DNetcStatus) As DnetClientdata
        SyncLock _sync
            ' Walks backward so RemoveAt does not skip entries. The newest match wins, and dead
            ' entries before it in the list are left in place.
            For i As Integer = _clients.Count - 1 To 0 Step -1
                If _clients(i).Status = status Then
                    If IsAlive(_clients(i).ProcessId) Then
                        Return Copy(_clients(i))
                    End If

                    _clients.RemoveAt(i)
                End If
            Next
            ' The blank item has ProcessId 0, which IsAlive always treats as dead.
            Return New DnetClientdata()
        End SyncLock
    End Function

    ''' <summary>
    ''' Sweep the clients found on the system: remove those that have
    ''' stopped and add those that are new. Each live client's last seen
    ''' time is renewed by this.
    ''' </summary>

    Public Sub Refresh(
            clientExeName As String,
            Optional statusForNew As DNetcStatus = DNetcStatus.update)

        SyncLock _sync
            ' One time for the whole sweep, so every renewed entry shares it.
            Dim seenAt As Date = Date.Now

            ' A lone client is promoted back to main.

            If _clients.Count = 1 AndAlso _clients(0).Status <> DNetcStatus.main Then
                ' This runs before pruning, so a lone client is promoted even if it is about to be
                ' removed. A single survivor of this sweep is promoted only on the next Refresh.
                _clients(0).Status = DNetcStatus.main
            End If

            ' Pruning first frees the ids of dead clients for reuse and lets DiscoverNew see an
            ' empty list and assign main.
            PruneDead(seenAt, clientExeName)
            DiscoverNew(seenAt, statusForNew, clientExeName)
        End SyncLock

    End Sub

    Private Sub PruneDead(seenAt As Date, clientExeName As String)

        For i As Integer = _clients.Count - 1 To 0 Step -1
            Dim client As DnetClientdata = _clients(i)
            Try
                Using proc As Process = Process.GetProcessById(client.ProcessId)
                    ' IsDnetcProcess is False when the module cannot be read, so such a client is
                    ' removed. A reused id that now belongs to another program is removed too.
                    If Not IsDnetcProcess(proc, clientExeName) Then
                        _log.Write("SERVICE :: Dnet client with pid:" & client.ProcessId & " (" & client.Status.ToString & ") is no more")
                        _clients.RemoveAt(i)
                    Else
                        client.LastUpdate = seenAt
                        ' Filled only while empty; a title once set is never refreshed.
                        If client.WindowTitle.Length = 0 Then
                            client.WindowTitle = SafeWindowTitle(proc)
                        End If
                    End If
                End Using
            Catch ex As ArgumentException
                _log.Write("SERVICE :: Dnet client with pid:" & client.ProcessId & " (" & client.Status.ToString & ") is no more")
                _clients.RemoveAt(i)
            Catch ex As Exception
                If Not IsExpected(ex) Then
                    _log.Write("DnetcProcessTracker.PruneDead :: " & ex.Message)
                End If
            End Try
        Next

    End Sub

    Private Sub DiscoverNew(seenAt As Date, statusForNew As DNetcStatus, clientExeName As String)

        Dim known As New HashSet(Of Integer)(_clients.Select(Function(c) c.ProcessId))
        For Each proc As Process In Process.GetProcesses()
            Try
                If known.Contains(proc.Id) Then Continue For
                If Not IsDnetcProcess(proc, clientExeName) Then Continue For
                ' Only the first client added while the list is empty becomes main, since Count
                ' grows after each Add.
                Dim status = If(_clients.Count = 0,
                              DNetcStatus.main,
                              statusForNew)
                _log.Write("SERVICE :: New Dnet client with pid:" & proc.Id & " with status " & status.ToString)
                _clients.Add(New DnetClientdata With {.Status = status, .ProcessId = proc.Id, .Filename = SafeModuleName(proc), .LastUpdate = seenAt, .WindowTitle = SafeWindowTitle(proc)})
                known.Add(proc.Id)
            Catch ex As Exception
                If Not IsExpected(ex) Then
                    _log.Write("DnetcProcessTracker.DiscoverNew :: " & proc.ProcessName & ": " & ex.Message)
                End If
            Finally
                ' Continue For still runs Finally, so every process returned by GetProcesses is
                ' disposed.
                proc.Dispose()
            End Try
        Next

    End Sub

    Private Shared Function IsDnetcProcess(p As Process, clientExeName As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(clientExeName) AndAlso String.Equals(p.ProcessName, clientExeName, StringComparison.OrdinalIgnoreCase) Then Return True
            Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(p.MainModule.FileName)
            Dim desc As String = info.FileDescription
            If String.IsNullOrEmpty(desc) Then Return False
            Return Markers.Any(Function(m) desc.IndexOf(m, StringComparison.OrdinalIgnoreCase) >= 0)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function IsAlive(processId As Integer) As Boolean
        If processId = 0 Then Return False
        Try
            Using proc As Process = Process.GetProcessById(processId)
                ' An exception from HasExited, such as access denied, reads as dead, and Find then
                ' removes the entry.
                Return Not proc.HasExited
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Shared Function SafeWindowTitle(p As Process) As String
        Try
            Return If(p.MainWindowTitle, String.Empty)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function SafeModuleName(p As Process) As String
        Try
            Return p.MainModule.ModuleName
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function IsExpected(ex As Exception) As Boolean
        Dim msg As String = If(ex.Message, String.Empty).ToLowerInvariant()
        Return ExpectedFailures.Any(Function(f) msg.IndexOf(f, StringComparison.Ordinal) >= 0)
    End Function

    ''' <summary>
    ''' A field-by-field copy. A field added to DnetClientdata is lost from copies unless it is
    ''' added here.
    ''' </summary>
    Private Shared Function Copy(source As DnetClientdata) As DnetClientdata
        Return New DnetClientdata With {
            .Status = source.Status,
            .ProcessId = source.ProcessId,
            .Filename = source.Filename,
            .LastUpdate = source.LastUpdate,
            .WindowTitle = source.WindowTitle}
    End Function

End Class
