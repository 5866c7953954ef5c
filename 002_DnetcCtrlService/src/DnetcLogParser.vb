Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

#Region "	Class/Module"

''' <summary>
''' Turns a dnetc text log into a <see cref="DnetcSnapshot"/>.
'''
''' The pure text-mining side of the class: pattern matching, buffer reads, and cleanup of the
''' log on disk. Everything here is usable from a console, a unit test, or the service itself;
''' it carries no thought of how often it is called.
'''
''' The hosting service owns the schedule. Build one of these, set the handful of properties,
''' then call <see cref="Parse()"/> whenever you like. Parse does nothing when neither the log
''' file nor the buffers have changed, and <see cref="Snapshot"/> is readable the whole time
''' from any thread.
''' </summary>
Public NotInheritable Class DnetcLogParser

    Public Const CoreVersion As String = "3.00"

    ' The first 24 lines after the anchor hold the data.
    Private Const WorkWindowLines As Integer = 24

    ' Lines this short or shorter are never data.
    Private Const ShortLineLength As Integer = 10

    ' The most work-window lines kept as diagnostics.
    Private Const DiagnosticLines As Integer = 10

    ' Longest wait for a shared read of the log after a write burst, and the pause between retries.
    Private Shared ReadOnly ReadTimeout As TimeSpan = TimeSpan.FromSeconds(20)
    Private Const ReadRetryDelayMs As Integer = 50

    ' What survives -cleanlog. A stamped line is kept only when its text mentions one of these.
    Private Shared ReadOnly KeepPhrases() As String = {
        "Completed", "Saved", "Loaded", "Summary", "packet", "using core", "cruncher",
        "Automatic processor", "dnetc v", "Sent", "Retrieved", "Shutdown", "Paused", "Restarting", "Running"}

    ' No packet legitimately files this much work. Higher reads as bit-rot.
    Private Const MaxStatsUnitsPerPacket As Decimal = 65536D

#Region "	Fields / Variables"

    Private ReadOnly _sync As New Object
    ''' <summary>
    ''' A reader that arrives before the first Parse sees this message rather than blank data.
    ''' </summary>
    Private _snapshot As New DnetcSnapshot With {.ErrorMessage = "No parse has run yet."}
    ''' <summary>
    ''' Date.MinValue and an empty stamp mean nothing has been parsed, so the first call always
    ''' reads.
    ''' </summary>
    Private _lastWriteTime As Date = Date.MinValue
    Private _lastBufferStamp As String = String.Empty

    ' Buffer counts read directly, and the packets seen in today's log.
    Private ReadOnly _buffers As New DnetcBufferSource
    Private ReadOnly _flushed As New DailyLedger
    Private ReadOnly _fetched As New DailyLedger

#End Region

#Region "	Properties"

    ''' <summary>Where dnetc is installed. The log, the buffers and the executable all live here.</summary>
    Public Property ClientPath As String = String.Empty

    ''' <summary>The executable name, without the .exe extension.</summary>
    Public Property ClientExeName As String = String.Empty

    ''' <summary>The date-stamped log file to read.</summary>
    Public Property LogFileName As String = String.Empty

    ''' <summary>Which cruncher is running, or <see cref="CrunchType.all"/> to work it out from the log.</summary>
    Public Property Project As CrunchType = CrunchType.all

    ''' <summary>Rewrite the log, removing all blank lines and all but the essential lines.</summary>
    Public Property CleanLog As Boolean = False

    ''' <summary>
    ''' Name of the input buffer, without any extension: the <c>in=</c> of dnetc.ini.
    ''' dnetc writes every retrieved work packet here, so it is the authoritative count of
    ''' units waiting to be processed. Needed to tell a <c>Retrieved</c> packet that is still
    ''' waiting apart from one already flushed back out as <c>Completed</c>.
    ''' </summary>
    Public Property BufferInName As String = "buff-in"

    ''' <summary>
    ''' Name of the output buffer, without any extension: the <c>out=</c> of dnetc.ini, where
    ''' finished packets wait to be flushed to the keyserver.
    ''' </summary>
    Public Property BufferOutName As String = "buff-out"

    ''' <summary>Which source wins when the log-file tally and the buffer file disagree.</summary>
    Public Property CountMode As BufferCountMode = BufferCountMode.PreferBuffers

    ''' <summary>Expands a time in seconds into something readable, for remaining-time estimates.</summary>
    Public Property DurationFormatter As Func(Of Double, String) = AddressOf DefaultDurationFormat

    ''' <summary>Receives diagnostic detail about fallbacks and rejected values. Null discards it.</summary>
    Public Property TraceWriter As Action(Of String) = AddressOf DefaultTrace

#End Region

#Region "	Public Methods"

    Public Sub New()
        ' The lambda goes through WriteTrace, so the buffer source picks up TraceWriter as it
        ' stands at the time of each message, including later reassignments.
        _buffers.TraceWriter = Sub(m As String) WriteTrace(m)
    End Sub

    ''' <summary>The most recent result, readable from any thread.</summary>
    Public ReadOnly Property Snapshot As DnetcSnapshot
        Get
            ' The lock gives readers on other threads the reference most recently published by
            ' Parse or Fail.
            SyncLock _sync
                Return _snapshot
            End SyncLock
        End Get
    End Property

    ''' <summary>Full path of the log file being parsed.</summary>
    Public ReadOnly Property FullLogPath As String
        Get
            ' An empty path here makes Parse treat the stamped log as absent.
            If String.IsNullOrEmpty(ClientPath) OrElse String.IsNullOrEmpty(LogFileName) Then
                Return String.Empty
            End If
            Return Path.Combine(ClientPath, LogFileName)
        End Get
    End Property

    ''' <summary>Full path of the client executable, used to read its real version.</summary>
    Public ReadOnly Property FullExePath As String
        Get
            If String.IsNullOrEmpty(ClientPath) OrElse String.IsNullOrEmpty(ClientExeName) Then
                Return String.Empty
            End If
            Return Path.Combine(ClientPath, ClientExeName & ".exe")
        End Get
    End Property

    ''' <summary>
    ''' Reads and interprets the log, provided it has changed since the last good read.
    ''' Safe to call as often as the hosting service cares to; an unchanged log costs only a
    ''' file-time check.
    ''' </summary>
    ''' <returns>True when a fresh snapshot is now available.</returns>
    Public Function Parse() As Boolean
        ' Parse must not run on two threads at once. Only the snapshot swap is locked, while
        ' the stamps and the daily ledgers are read and written without a lock.
        ' Directory.Exists returns False for an empty path, so an unset ClientPath fails here.
        If Not Directory.Exists(ClientPath) Then
            Return Fail("Client path does not exist: " & ClientPath)
        End If

        Dim sLogPath As String = FullLogPath
        Dim bStampedLogExists As Boolean = (sLogPath.Length > 0 AndAlso File.Exists(sLogPath))

        ' No date-stamped log. The fallbacks only pay rent when the counts are wanted from the buffers.
        If Not bStampedLogExists AndAlso CountMode = BufferCountMode.LogOnly Then
            Return Fail("No log file and CountMode is LogOnly: " & If(sLogPath.Length > 0, sLogPath, "(no log name set)"))
        End If

        ' The "freshness stamp". Only a new log write or a changed buffer file means anything
        ' has moved on; everything else keeps the snapshot as it stands.
        Dim dtLogWrite As Date = If(bStampedLogExists, File.GetLastWriteTimeUtc(sLogPath), Date.MinValue)
        Dim sBufferStamp As String = CurrentBufferStamp()

        ' Only a run with a stamped log can be skipped here, and only when both the log time
        ' and the buffer stamp match. Under LogOnly the buffer stamp is always empty, so the
        ' log's write time alone decides.
        If bStampedLogExists AndAlso dtLogWrite = _lastWriteTime AndAlso String.Equals(sBufferStamp, _lastBufferStamp, StringComparison.Ordinal) Then
            Return False
        End If

        ' No date-stamped log to read yet; if buffers are fresh, build a buffers-only snapshot.
        If Not bStampedLogExists Then
            If String.Equals(sBufferStamp, _lastBufferStamp, StringComparison.Ordinal) Then
                Return False
            End If
            _lastBufferStamp = sBufferStamp
            Return ParseBuffersOnly()
        End If

        Dim lines() As String = ReadLines(sLogPath)

        ' Locked for the whole timeout, or the file came up empty.
        If lines.Length = 0 Then
            WriteTrace("Log file is empty or locked; falling back to buffers.")
            ' The buffer stamp is recorded but the log time is not. The next call therefore
            ' tries the log again even if neither has changed.
            _lastBufferStamp = sBufferStamp
            Return ParseBuffersOnly()
        End If

        If CleanLog Then
            lines = Cleanup(lines, sLogPath)
            If lines.Length = 0 Then Return Fail("Log file was empty after cleanup.")
        End If

        ' Record what was just parsed, taken from the on-disk file after any cleanup.
        ' If we kept the pre-clean time, the next check would always see a change and force a re-read.
        _lastWriteTime = File.GetLastWriteTimeUtc(sLogPath)
        _lastBufferStamp = sBufferStamp

        Dim snap As DnetcSnapshot
        Try
            ' A throw here goes through Fail, which keeps the previous snapshot's data and
            ' replaces only its message. The stamps above are already recorded, so the same
            ' log is not retried until it or a buffer changes, or until Invalidate is called.
            snap = Interpret(lines)
        Catch ex As Exception
            Return Fail("Unhandled parse failure: " & ex.Message)
        End Try

        ' The snapshot is swapped whole, never changed in place, so a reader cannot catch it
        ' with half of one snapshot and half of another.
        SyncLock _sync
            _snapshot = snap
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Forgets what was last parsed, so the next <see cref="Parse()"/> re-reads regardless of
    ''' whether the file's timestamp has moved. For when the file's path or identity may have
    ''' changed and the timestamp cannot be trusted.
    ''' </summary>
    Public Sub Invalidate()
        _lastWriteTime = Date.MinValue
        _lastBufferStamp = String.Empty
    End Sub

    ''' <summary>
    ''' Forgets today's running totals of packets seen, so the next parse counts from scratch.
    ''' For when a fresh start needs a fresh tally.
    ''' </summary>
    Public Sub ResetDailyCounters()
        ' The keys hold each line's stamp and index, so after this the lines already in the
        ' log are counted again on the next parse. Day is left empty, so the first stamped
        ' anchor then sets it.
        _flushed.Reset(String.Empty)
        _fetched.Reset(String.Empty)
    End Sub

#End Region

#Region "	Private Methods"

    ''' <summary>Interprets one complete log.</summary>
    Private Function Interpret(ByVal lines() As String) As DnetcSnapshot
        ' The project has to be settled before the loop, because the Sent and Retrieved
        ' tallies, the run state and the anchor search all depend on ProjectName.
        Dim snap As New DnetcSnapshot With {.ClientVersion = ReadClientVersion()}
        ResolveProject(lines, snap)
        Dim anchor As Integer = -1

        ' One pass over the file collects everything interpreted from anywhere, and notes the
        ' last work unit the client set to work on, which is all that interpretation needs.
        For index As Integer = 0 To lines.Length - 1
            Dim sLine As String = lines(index)

            ' Ignore lines too short to carry data.
            If sLine.Length <= ShortLineLength Then Continue For

            ' Interpretable anywhere, whenever not diagnostic:
            '
            ' Count cruncher threads
            ' Using core lines to identify core number as this may be hinted by key assignments in dnetc.ini
            ' Identify platform and flavour of the client
            ' Identify processor information line

            ' A "Sent" line is only interpreted for the project that is known to be running: this avoids
            ' clear-downs shown in the OGR-NG stuff flagging any small amounts of RC5-72 stuff that may
            ' have pulsed through. Same for Retrieved lines.

            ' Stats units in todo are not embedded in the buffer line itself but live up the line:
            ' the buff-in row is immediately preceded by the packet line that was deposited into that buffer.

            If index > 0 AndAlso sLine.IndexOf(BufferInName, StringComparison.Ordinal) >= 0 Then
                Dim statsUnitsTodo As Decimal = DnetcLogPatterns.ExtractStatsUnits(lines(index - 1))
                If statsUnitsTodo > snap.StatsUnitsMaxTodoToday Then snap.StatsUnitsMaxTodoToday = statsUnitsTodo
            End If

            If snap.ClientDescriptor.Length = 0 Then
                ' Unlike everything below, this line is only written when the client starts, so it is
                ' seen or missed depending on when the watching began. Each field takes the first good
                ' value and holds it.
                Dim desc As Match = DnetcLogPatterns.VersionDescriptor.Match(sLine)
                If desc.Success Then
                    ' TrimEnd removes any run of trailing "(" left at the end of the match
                    ' before the rest is trimmed.
                    snap.ClientDescriptor = desc.Value.TrimEnd("("c).Trim()
                    snap.ClientFlavour = desc.Groups("flavour").Value.Trim()
                    snap.ClientPlatform = desc.Groups("platform").Value.Trim()
                End If
            End If

            ' The processor detected by the client.
            If snap.ProcessorInfo.Length = 0 Then
                Dim detect As Match = DnetcLogPatterns.ProcessorDetected.Match(sLine)
                If detect.Success Then snap.ProcessorInfo = detect.Groups("cpu").Value.Trim()
            End If

            Dim core As Match = DnetcLogPatterns.UsingCore.Match(sLine)
            If core.Success Then
                ' A later Using core line replaces an earlier one. When its id does not parse
                ' as an integer, CoreId keeps its previous value.
                snap.CoreUsageInfo = core.Groups("name").Value.Trim()
                Dim id As Integer
                If Integer.TryParse(core.Groups("id").Value, id) Then snap.CoreId = id
            End If

            ' The latest cruncher count wins, so no persistence here.
            If sLine.IndexOf("cruncher", StringComparison.Ordinal) >= 0 AndAlso sLine.IndexOf("Loading", StringComparison.Ordinal) < 0 Then
                Dim crunch As Match = DnetcLogPatterns.Crunchers.Match(sLine)
                Dim n As Integer
                If crunch.Success AndAlso Integer.TryParse(crunch.Groups("n").Value, n) Then snap.CrunchersRunning = n
            End If

            ' With no project name, nothing below runs. No transfers are tallied, the run
            ' state keeps its default and no anchor is found.
            If snap.ProjectName.Length = 0 Then Continue For

            Dim forProject As Boolean = (sLine.IndexOf(snap.ProjectName, StringComparison.Ordinal) >= 0)

            ' Packets fetched and sent, and the units they stand for. These hit once per flush and
            ' fetch, not per block, which is what keeps the counts - and the running totals built on
            ' them - accurate. Each line is identified by its stamp plus its position.
            If forProject AndAlso sLine.IndexOf("Sent", StringComparison.Ordinal) >= 0 _
                    AndAlso sLine.IndexOf(" packet", StringComparison.Ordinal) >= 0 Then
                ' The ledgers are only rolled over on anchor lines, further down in this same
                ' pass. A transfer therefore lands in whichever day the most recent anchor
                ' set, not the day in its own stamp.
                RecordTransfer(_flushed, sLine, index)
            End If
            If forProject AndAlso sLine.IndexOf("Retrieved", StringComparison.Ordinal) >= 0 _
                    AndAlso sLine.IndexOf(" packet", StringComparison.Ordinal) >= 0 Then
                RecordTransfer(_fetched, sLine, index)
            End If

            ' This runs only for lines that pass the project check above, in file order, so
            ' the last line carrying a state word decides the state.
            UpdateRunState(sLine, snap)

            ' Note where the anchoring data for interpretation starts when either completed or saved.
            If IsAnchorLine(sLine, snap.ProjectName) Then
                ' Later anchors overwrite earlier ones, so the detail window always opens at
                ' the last Completed or Saved line for the project.
                anchor = index
                Dim stamp As Match = DnetcLogPatterns.Stamp.Match(sLine)
                If stamp.Success Then
                    snap.LastWorkUnitStamp = stamp.Groups("stamp").Value
                    snap.LastWorkUnitTime = DnetcLogPatterns.ToDate(snap.LastWorkUnitStamp, -1)
                    ' Roll the tallies over here, rather than assume the next parse will see a line
                    ' stamped with the day that took over.
                    Dim day As String = stamp.Groups("date").Value
                    ' The ledgers outlive a single parse, so the day of the latest anchor
                    ' decides whether the running tallies carry on or start again.
                    _flushed.RollOver(day)
                    _fetched.RollOver(day)
                End If
            End If
        Next

        ' Totals are the sum for today, read after the full file has been checked out.
        snap.WorkUnitsFlushed = _flushed.Packets
        snap.StatsUnitsFlushed = _flushed.StatsUnits
        snap.FlushedTimes = _flushed.Count
        snap.WorkUnitsFetched = _fetched.Packets
        snap.StatsUnitsFetched = _fetched.StatsUnits
        snap.FetchedTimes = _fetched.Count

        If snap.ProcessorInfo.Length = 0 Then snap.ProcessorInfo = "N/A"

        ' The authoritative, current counts come from the buffer files when enabled.
        ' The log-file tally stands in for them only when a buffer can't be read cleanly.
        ' Runs before the anchor check so the counts are there even when no anchor is found.
        ApplyBufferCounts(snap)

        If anchor < 0 Then
            snap.ErrorMessage = "No Completed/Saved line found for " & If(snap.ProjectName.Length = 0, "(unknown project)", snap.ProjectName) & "."
            WriteTrace(snap.ErrorMessage)
            Return snap
        End If

        ' The details for the current work and the last completed work unit are gleaned from the
        ' next 24 lines after the anchor.

        ExtractDetail(lines, anchor, snap)

        Finalise(snap)

        Return snap
    End Function

    ''' <summary>Whether a line starts a work unit's account.</summary>
    Private Shared Function IsAnchorLine(ByVal line As String, ByVal projectName As String) As Boolean
        If line.Length = 0 OrElse line(0) <> "["c Then Return False
        If projectName.Length = 0 Then Return False
        If line.IndexOf(projectName, StringComparison.Ordinal) < 0 Then Return False
        Return line.IndexOf("Completed", StringComparison.Ordinal) >= 0 OrElse line.IndexOf("Saved", StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>
    ''' Tallies one Sent or Retrieved line into <paramref name="ledger"/>. Identified by stamp
    ''' and position: keyed on the stamp alone it repeats within a day.
    ''' </summary>
    Private Sub RecordTransfer(ByVal ledger As DailyLedger, ByVal line As String, ByVal index As Integer)
        Dim stamp As Match = DnetcLogPatterns.Stamp.Match(line)
        ' For example, a stamped line at index 57 is keyed as its stamp text followed by
        ' "#57". An unstamped line uses its trimmed text in place of the stamp.
        Dim key As String = If(stamp.Success, stamp.Groups("stamp").Value, line.Trim()) _
                & "#" & index.ToString(CultureInfo.InvariantCulture)
        ledger.Add(key, DnetcLogPatterns.ExtractPackets(line), DnetcLogPatterns.ExtractStatsUnits(line))
    End Sub

    ''' <summary>Shutdown wins over Paused, which wins over running.</summary>
    Private Sub UpdateRunState(ByVal line As String, ByVal snap As DnetcSnapshot)
        ' A Shutdown line with the process still present reads as a restart, so the state is
        ' Running. A Paused line changes nothing once the process has gone, and the earlier
        ' state stands. Each such line costs one process lookup. The lowercase "using" catches
        ' "using core" lines.
        If line.IndexOf("Shutdown", StringComparison.Ordinal) >= 0 Then
            snap.RunState = If(IsClientProcessAlive(), ClientRunState.Running, ClientRunState.Shutdown)
        ElseIf line.IndexOf("Paused", StringComparison.Ordinal) >= 0 Then
            If IsClientProcessAlive() Then snap.RunState = ClientRunState.Paused
        ElseIf line.IndexOf("Running", StringComparison.Ordinal) >= 0 OrElse
               line.IndexOf("Restarting", StringComparison.Ordinal) >= 0 OrElse
               line.IndexOf("using", StringComparison.Ordinal) >= 0 Then
            snap.RunState = ClientRunState.Running
        End If
    End Sub

    ''' <summary>Whether a cruncher process is present, as a check that dnetc is genuinely running.</summary>
    Private Function IsClientProcessAlive() As Boolean
        If String.IsNullOrEmpty(ClientExeName) Then Return False
        Try
            ' GetProcessesByName takes the name without ".exe", which is why ClientExeName is
            ' kept bare.
            Return Process.GetProcessesByName(ClientExeName).Length > 0
        Catch ex As Exception
            WriteTrace("IsClientProcessAlive: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The details that originate in the 24 lines after the anchor. Packets outside the work
    ''' window of the current work unit closure do not play here.
    ''' </summary>
    Private Sub ExtractDetail(ByVal lines() As String, ByVal anchor As Integer, ByVal snap As DnetcSnapshot)
        Dim diagnostics As New List(Of String)()
        ' The window runs from the anchor itself to 24 lines past it, both ends included, so
        ' up to 25 lines. It is clamped to the last line of the file.
        Dim last As Integer = Math.Min(anchor + WorkWindowLines, lines.Length - 1)

        For index As Integer = anchor To last
            Dim sLine As String = lines(index)
            If String.IsNullOrWhiteSpace(sLine) Then Continue For

            ' Another stamped line means the closure ends here: the next work unit starts.
            If index > anchor AndAlso IsAnchorLine(sLine, snap.ProjectName) Then Exit For

            Dim body As String = DnetcLogPatterns.Stamp.Replace(sLine, String.Empty).Trim()
            ' An unstamped line continues the stamped line above it.
            Dim stamped As Boolean = DnetcLogPatterns.Stamp.IsMatch(sLine)

            ' The first 10 non-blank bodies in the window, stamped or not, with the stamp
            ' removed.
            If diagnostics.Count < DiagnosticLines Then diagnostics.Add(body)

            If Not stamped Then
                ' Median rates, per core and summary.
                Dim rate As Match = DnetcLogPatterns.RateLine.Match(sLine)
                ' The first rate line in the window becomes LastRate and the second becomes
                ' SummaryRate. Any further rate lines are dropped. Continue For keeps a rate
                ' line out of every check below.
                If rate.Success Then
                    Dim sRate As String = rate.Groups("rate").Value.Trim()
                    Dim t As String = DnetcLogPatterns.TidyDuration(rate.Groups("time").Value)
                    If snap.LastRate.Length = 0 Then
                        snap.LastRate = sRate
                        snap.LastRateTime = t
                        Continue For
                    End If
                    If snap.SummaryRate.Length = 0 Then
                        snap.SummaryRate = sRate
                        snap.SummaryRateTime = t
                        Continue For
                    End If
                    Continue For
                End If

                ' Time to completion, per core.
                Dim completion As Match = DnetcLogPatterns.Completion.Match(sLine)
                ' Only the first completion time in the window is kept.
                If completion.Success AndAlso snap.TimeToComplete.Length = 0 Then
                    snap.TimeToComplete = DnetcLogPatterns.TidyDuration(completion.Groups("time").Value)
                End If
            End If

            '-----------------------------------------------------------------
            ' Below here are project specific bits.

            If snap.ProjectName.Length > 0 AndAlso body.IndexOf(snap.ProjectName, StringComparison.Ordinal) < 0 Then Continue For

            ' Ensure line is a packet count related one.
            If body.IndexOf(" packet", StringComparison.Ordinal) >= 0 Then

                Dim packets As Long = DnetcLogPatterns.ExtractPackets(body)
                Dim statsUnits As Decimal = DnetcLogPatterns.ExtractStatsUnits(body)

                '----------------------------------------------------------------------
                ' The meaty stuff comes from reading the saved or loaded lines, or to pick up additional quantities for the summary.

                '  Loaded 17 packets for RC5-72; contest is closed, 1.589e+011 (54%)
                ' or:
                ' [Fri Feb 24 23:04:57 2012] Completed packet for block having 0 keys: 0:00000000:60000000 -> 1:12A05F20

                ' The buffer name may spill onto the next line, so that line is read along with this one.

                Dim line As String = body
                ' This is the raw next line, stamp and all. If it names the other buffer, the
                ' buff-in check below still wins because it is tested first. "Summary" is
                ' tested on this line's body alone.
                If index + 1 <= last Then line &= " " & lines(index + 1)

                If body.IndexOf("Summary", StringComparison.Ordinal) >= 0 Then
                    snap.WorkUnitsSummary = packets
                    snap.StatsUnitsSummary = statsUnits
                ElseIf MentionsBuffer(line, BufferInName, snap.ProjectExtension) Then
                    ' Only take the log's figures when the buffer file has not already supplied them.
                    If snap.TodoOrigin <> CountOrigin.BufferFile Then
                        snap.WorkUnitsTodo = packets
                        snap.StatsUnitsTodo = statsUnits
                        snap.TodoOrigin = CountOrigin.LogFile
                        snap.TodoTrusted = True
                    End If
                ElseIf MentionsBuffer(line, BufferOutName, snap.ProjectExtension) Then
                    If snap.DoneOrigin <> CountOrigin.BufferFile Then
                        snap.WorkUnitsDone = packets
                        snap.StatsUnitsDone = statsUnits
                        snap.DoneOrigin = CountOrigin.LogFile
                        snap.DoneTrusted = True
                    End If
                End If

                '  [Wed Feb 04 13:28:38 2026] RC5-72:dd37:07b535e7880.3e49a157b4.2822d83972:57c4efceac3156135c2f1c Completed packet for block having 2.277e+012 keys: 27:71CD9458:7BD5D597 -> 28:A11CB0F2

            End If

            ' Work unit closures, encoded on the lines.
            Dim workUnit As Match = DnetcLogPatterns.WorkUnit.Match(body)
            If workUnit.Success Then
                Dim statsUnitsSplit As Decimal
                Dim verb As String = workUnit.Groups("verb").Value
                Dim id As String = DnetcLogPatterns.SplitWorkUnitId(workUnit.Groups("id").Value, statsUnitsSplit)
                ' The first Completed line in the window gives the last work unit. The first
                ' line with any other verb gives the current one. Later matches of either kind
                ' are ignored.
                If String.Equals(verb, "Completed", StringComparison.Ordinal) Then
                    If snap.LastWorkUnit.Length = 0 Then
                        snap.LastWorkUnit = id
                        snap.StatsUnitsLastWorkUnit = DnetcLogPatterns.ExtractStatsUnits(body)
                        snap.LastWorkUnitCore = workUnit.Groups("core").Value
                    End If
                ElseIf snap.CurrentWorkUnit.Length = 0 Then
                    ' This is a sure sign that the current work unit changed.
                    snap.CurrentWorkUnit = id
                    snap.StatsUnitsCurrentWorkUnit = statsUnitsSplit
                End If
            End If

            If snap.ReloadInfo.Length = 0 Then
                Dim pct As Match = DnetcLogPatterns.PercentDone.Match(body)
                ' Spaces are removed from the percentage, so "54 %" is stored as "54%".
                If pct.Success Then snap.ReloadInfo = pct.Groups("pct").Value.Replace(" ", String.Empty)
            End If
        Next

        snap.WorkLines = diagnostics.ToArray()
    End Sub

    ''' <summary>
    ''' Whether a line talks of the given buffer, either by its full name, extension and all, or
    ''' by its bare name alone. The bare name is how a packet line that spilled onto the next
    ''' line is written, and the two are never told apart by anything firmer than this.
    ''' </summary>
    Private Shared Function MentionsBuffer(ByVal text As String, ByVal bufferName As String,
            ByVal ext As String) As Boolean
        If String.IsNullOrEmpty(bufferName) Then Return False
        If text.IndexOf(bufferName & ext, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Return text.IndexOf(bufferName, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>Placeholders for anything left blank, and an estimate where given the means to one.</summary>
    Private Sub Finalise(ByVal snap As DnetcSnapshot)
        If snap.ReloadInfo.Length = 0 Then snap.ReloadInfo = "N/A"
        If snap.SummaryRate.Length = 0 Then snap.SummaryRate = "N/A"

        ' RC5-72 always gets an estimate of its own. OGR-NG keeps the client's figure, or N/A.

        If snap.TimeToComplete.Length = 0 OrElse snap.Project = CrunchType.rc5_72 Then
            If snap.Project = CrunchType.ogr_ng Then
                If snap.TimeToComplete.Length = 0 Then snap.TimeToComplete = "N/A"
            Else
                snap.TimeToComplete = EstimateCompletion(snap)
            End If
        End If
    End Sub

    ''' <summary>Derives an estimated time to completion from the rate and the stats units left to do.</summary>
    Private Function EstimateCompletion(ByVal snap As DnetcSnapshot) As String
        Try
            Dim keyRate As Decimal = KeysPerSecond(snap.LastRate)
            If keyRate <= 0D OrElse snap.StatsUnitsTodo <= 0D Then Return "N/A"

            ' One stats unit is 2^32 keys.
            Dim seconds As Double = CDbl(snap.StatsUnitsTodo) * 4294967296.0 / CDbl(keyRate)
            If Double.IsNaN(seconds) OrElse Double.IsInfinity(seconds) OrElse seconds < 0 Then Return "N/A"

            ' Anything a custom formatter throws is caught below and reported as N/A.
            Return DurationFormatter.Invoke(seconds)
        Catch ex As Exception
            WriteTrace("EstimateCompletion: " & ex.Message)
            Return "N/A"
        End Try
    End Function

    ''' <summary>
    ''' The whole snapshot from the buffer files alone, when there is no date-stamped log to draw on.
    ''' </summary>
    Private Function ParseBuffersOnly() As Boolean
        Dim snap As New DnetcSnapshot With {.ClientVersion = ReadClientVersion()}
        ResolveProjectFromDisk(snap)

        ' With no configured project and no buffer file on disk, Fail keeps the previous
        ' snapshot and only changes its message.
        If snap.ProjectExtension.Length = 0 Then Return Fail("No log file, and no buffer file found to identify the project.")

        ApplyBufferCounts(snap)
        snap.RunState = If(IsClientProcessAlive(), ClientRunState.Running, ClientRunState.Shutdown)

        ' This overwrites any message ApplyBufferCounts left under BuffersOnly. A buffers-only
        ' snapshot has no rates, transfers or work-unit detail, and the daily ledgers are not
        ' touched.
        If snap.TodoOrigin <> CountOrigin.BufferFile AndAlso snap.DoneOrigin <> CountOrigin.BufferFile Then
            snap.ErrorMessage = "No log file, and no buffer could be read. " & snap.BufferWarning
            WriteTrace(snap.ErrorMessage)
        End If

        SyncLock _sync
            _snapshot = snap
        End SyncLock
        Return True
    End Function

    ''' <summary>When no log supplies it, works the project out from whichever buffer file is freshest.</summary>
    Private Sub ResolveProjectFromDisk(ByVal snap As DnetcSnapshot)
        ' A configured project is used as it stands, whether or not its buffer files exist.
        If Project <> CrunchType.all Then
            ApplyProject(snap, Project)
            Return
        End If

        Dim bestType As CrunchType = CrunchType.all
        Dim bestWrite As Date = Date.MinValue

        ' The newest last-write time across the four possible files wins. Because the
        ' comparison is strictly greater, a tie keeps the earlier candidate: RC5-72 before
        ' OGR-NG, and in before out. With no files at all the result stays unresolved and the
        ' extension stays empty.
        For Each candidate As CrunchType In {CrunchType.rc5_72, CrunchType.ogr_ng}
            Dim ext As String = If(candidate = CrunchType.rc5_72, ".r72", ".og2")
            For Each candidateBuffer As String In {BufferInName, BufferOutName}
                Dim sBufferPath As String = DnetcBufferSource.BufferPath(ClientPath, candidateBuffer, ext)
                If sBufferPath.Length = 0 OrElse Not File.Exists(sBufferPath) Then Continue For

                Dim written As Date = File.GetLastWriteTimeUtc(sBufferPath)
                If written > bestWrite Then
                    bestWrite = written
                    bestType = candidate
                End If
            Next
        Next

        ApplyProject(snap, bestType)
    End Sub

    ''' <summary>Why a reading was refused, for the warning that follows it.</summary>
    Private Shared Function DescribeFailure(ByVal reading As BufferReading) As String
        If reading.ErrorMessage.Length > 0 Then Return reading.ErrorMessage
        Return "implausible reading (" & reading.Packets & " packets, " & reading.StatsUnits & " stats units)"
    End Function

    ''' <summary>Whether a buffer reading is usable and believable.</summary>
    Private Function IsPlausible(ByVal reading As BufferReading, ByVal what As String) As Boolean
        If Not reading.IsUsable Then Return False

        If reading.Packets < 0 OrElse reading.StatsUnits < 0D Then
            WriteTrace(what & ": negative counts (" & reading.Packets & " packets, " & reading.StatsUnits & " su), ignoring")
            Return False
        End If

        ' Zero packets holding zero stats units passes, as an empty buffer. Stats units with
        ' no packets to hold them do not.
        If reading.Packets = 0L AndAlso reading.StatsUnits > 0D Then
            WriteTrace(what & ": " & reading.StatsUnits & " stats units across 0 packets, ignoring")
            Return False
        End If

        If reading.Packets > 0L Then
            Dim perPacket As Decimal = reading.StatsUnits / reading.Packets
            ' For example, 100 packets carrying 7,000,000 stats units is 70,000 per packet,
            ' above 65,536, so that reading is rejected.
            If perPacket > MaxStatsUnitsPerPacket Then
                WriteTrace(what & ": " & reading.StatsUnits & " stats units across " & reading.Packets _
                       & " packets is " & Math.Round(perPacket, 1) & " per packet, which is not credible; ignoring this reading")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets the todo and done counts from the buffer files when CountMode is not LogOnly. On a
    ''' clean read these are taken over the log, and in BuffersOnly mode any failure is fatal.
    ''' </summary>
    Private Sub ApplyBufferCounts(ByVal snap As DnetcSnapshot)
        If CountMode = BufferCountMode.LogOnly Then Return

        If snap.ProjectExtension.Length = 0 Then
            If CountMode = BufferCountMode.BuffersOnly Then snap.ErrorMessage = "Cannot read buffers: project not identified."
            Return
        End If

        Dim inPath As String = DnetcBufferSource.BufferPath(ClientPath, BufferInName, snap.ProjectExtension)
        Dim outPath As String = DnetcBufferSource.BufferPath(ClientPath, BufferOutName, snap.ProjectExtension)

        ' Both buffers are always read, so a failure on one does not keep the other's counts
        ' out.
        Dim todoReading As BufferReading = _buffers.Read(inPath)
        Dim doneReading As BufferReading = _buffers.Read(outPath)

        Dim problems As New List(Of String)()

        If IsPlausible(todoReading, BufferInName) Then
            snap.WorkUnitsTodo = todoReading.Packets
            snap.StatsUnitsTodo = todoReading.StatsUnits
            snap.TodoOrigin = CountOrigin.BufferFile
            ' A missing buff-in is accepted as zero packets but flagged as untrusted.
            snap.TodoTrusted = todoReading.Exists
            If Not todoReading.Exists Then _
                WriteTrace("buff-in not found at " & inPath & "; reporting 0 packets, but not treating that as an empty buffer")
            ' Capture the maximum stats units left todo for the day, too.
            If todoReading.StatsUnits > snap.StatsUnitsMaxTodoToday Then snap.StatsUnitsMaxTodoToday = todoReading.StatsUnits
        Else
            problems.Add(BufferInName & ": " & DescribeFailure(todoReading))
        End If

        If IsPlausible(doneReading, BufferOutName) Then
            snap.WorkUnitsDone = doneReading.Packets
            snap.StatsUnitsDone = doneReading.StatsUnits
            snap.DoneOrigin = CountOrigin.BufferFile
            snap.DoneTrusted = True
        Else
            problems.Add(BufferOutName & ": " & DescribeFailure(doneReading))
        End If

        If problems.Count <> 0 Then
            snap.BufferWarning = String.Join("; ", problems)
            WriteTrace("Buffer read: " & snap.BufferWarning)
            ' Under PreferBuffers a failed buffer is only a warning. Its count is left unset,
            ' so the log's figure from ExtractDetail can take its place.
            If CountMode = BufferCountMode.BuffersOnly Then snap.ErrorMessage = "Buffer read failed: " & snap.BufferWarning
        End If
    End Sub

    ''' <summary>Change stamp for the buffer files, independent of the log file being read.</summary>
    Private Function CurrentBufferStamp() As String
        ' Under LogOnly the stamp is always empty, so buffer changes never trigger a re-parse.
        If CountMode = BufferCountMode.LogOnly Then Return String.Empty
        If String.IsNullOrEmpty(ClientPath) Then Return String.Empty

        Try
            ' Every entry for the buffer names reaches the stamp, locks and backups included,
            ' so a change to any of them counts as a change.
            Dim parts As New List(Of String)()
            For Each stem As String In {BufferInName, BufferOutName}
                If String.IsNullOrEmpty(stem) Then Continue For
                ' The "stem.*" pattern picks up every file with that stem, whatever its
                ' extension, so the buffers of both projects feed the stamp. Each entry reads
                ' as name:length:ticks.
                For Each sFile As String In Directory.GetFiles(ClientPath, stem & ".*")
                    Dim info As New FileInfo(sFile)
                    parts.Add(info.Name & ":" & info.Length.ToString(CultureInfo.InvariantCulture) _
                           & ":" & info.LastWriteTimeUtc.Ticks.ToString(CultureInfo.InvariantCulture))
                Next
            Next
            ' Sorting makes the stamp independent of the order the directory listing comes
            ' back in, so only a real change to a file alters it.
            parts.Sort(StringComparer.Ordinal)
            Return String.Join("|", parts)
        Catch ex As Exception
            WriteTrace("CurrentBufferStamp: " & ex.Message)
            ' A failed listing gives an empty stamp, the same as no buffer files at all.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Works the project out from the log, or adopts the one that was set in the code.
    ''' </summary>
    Private Sub ResolveProject(ByVal lines() As String, ByVal snap As DnetcSnapshot)
        Dim resolved As CrunchType = Project
        ' An explicitly configured project skips the log scan altogether.
        If resolved = CrunchType.all Then
            ' Bottom up: only the last announcement counts.
            For index As Integer = lines.Length - 1 To 0 Step -1
                Dim sLine As String = lines(index)
                If sLine.Length <= ShortLineLength Then Continue For
                If sLine.IndexOf("RC5-72", StringComparison.Ordinal) >= 0 Then
                    resolved = CrunchType.rc5_72
                    Exit For
                End If
                If sLine.IndexOf("OGR-NG", StringComparison.Ordinal) >= 0 Then
                    resolved = CrunchType.ogr_ng
                    Exit For
                End If
            Next

            If resolved = CrunchType.all Then
                ' A log with no sign of either project is the tell: between cleanup and the next
                ' batch starting, such a log can last a day.
                WriteTrace("Project not identified from " & lines.Length & " log lines in " & FullLogPath _
                        & "; falling back to the buffer files")
                ResolveProjectFromDisk(snap)
                ' ResolveProjectFromDisk has already applied whatever project the buffer files
                ' gave, so return here. Falling through to ApplyProject below would overwrite
                ' it with the unresolved value.
                If snap.Project <> CrunchType.all Then Return
                WriteTrace("Project still unidentified: no " & BufferInName & ".r72/.og2 in " & ClientPath _
                        & ". Core, buffer counts and project type will all report -1.")
                Return
            End If
        End If
        ApplyProject(snap, resolved)
    End Sub

    Private Shared Sub ApplyProject(ByVal snap As DnetcSnapshot, ByVal resolved As CrunchType)
        snap.Project = resolved
        Select Case resolved
            Case CrunchType.rc5_72
                snap.ProjectName = "RC5-72"
                snap.ProjectExtension = ".r72"
            Case CrunchType.ogr_ng
                snap.ProjectName = "OGR-NG"
                snap.ProjectExtension = ".og2"
            Case Else
                snap.ProjectName = String.Empty
                snap.ProjectExtension = String.Empty
        End Select
    End Sub

    Private Function ReadClientVersion() As String
        Dim exePath As String = FullExePath
        If String.IsNullOrEmpty(exePath) OrElse Not File.Exists(exePath) Then Return "N/A"
        Try
            ' FileVersion is Nothing when the executable carries no version resource, and that
            ' also reports as N/A.
            Return If(FileVersionInfo.GetVersionInfo(exePath).FileVersion, "N/A")
        Catch ex As Exception
            WriteTrace("ReadClientVersion: " & ex.Message)
            Return "N/A"
        End Try
    End Function

    ''' <summary>Reads every line of the log, waiting out anything - dnetc included - that briefly holds it.</summary>
    Private Function ReadLines(ByVal sPath As String) As String()
        Dim result As String() = Nothing
        Dim giveUp As Date = Date.UtcNow.Add(ReadTimeout)

        While True
            Try
                ' Sharing Write and Delete lets dnetc keep the log open for writing, or
                ' replace it, while this read runs. Without them the open fails for as long as
                ' the client holds the file.
                Using stream As New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                    ' UTF-8 is only the default here. A byte order mark at the start of the
                    ' file overrides it.
                    Using reader As New StreamReader(stream, Encoding.UTF8, True)
                        Dim lines As New List(Of String)
                        Dim sLine As String
                        sLine = reader.ReadLine()
                        While sLine IsNot Nothing
                            lines.Add(sLine)
                            sLine = reader.ReadLine()
                        End While
                        result = lines.ToArray()
                        Exit While
                    End Using
                End Using
            Catch ex As IOException
                ' Only IOException is retried, and FileNotFoundException is one, so a log that
                ' vanishes between the existence check and the open is also waited on. The
                ' calling thread blocks for up to 20 seconds, in 50 ms steps.
                If Date.UtcNow >= giveUp Then
                    WriteTrace("ReadLines: gave up waiting for " & sPath & " (" & ex.Message & ")")
                    result = Array.Empty(Of String)()
                    Exit While
                End If
                Thread.Sleep(ReadRetryDelayMs)
            Catch ex As UnauthorizedAccessException
                WriteTrace("ReadLines: access denied on " & sPath)
                result = Array.Empty(Of String)()
                Exit While
            Catch ex As Exception
                WriteTrace("ReadLines: " & ex.ToString())
                result = Array.Empty(Of String)()
                Exit While
            End Try
        End While

        Return result
    End Function

#Region "Cleanup the log"

    ''' <summary>
    ''' Removes all blank lines and all but the essential lines from the log, rewriting it on disk,
    ''' and returns what is left. The rewrite goes through a '.tmp' file copied over the log with
    ''' overwrite; a failure there leaves the original alone.
    ''' </summary>
    Public Function Cleanup(ByVal lines() As String, ByVal sLogPath As String) As String()
        ' Logs of eight lines or fewer are left alone, and a null input comes back as an empty
        ' array.
        If lines Is Nothing OrElse lines.Length <= 8 Then
            Return If(lines, Array.Empty(Of String)())
        End If

        Dim keep As Boolean() = SelectKeepers(lines)

        Dim kept As New List(Of String)(lines.Length)
        For index As Integer = 0 To lines.Length - 1
            If keep(index) Then kept.Add(lines(index))
        Next

        ' When nothing would be dropped there is no rewrite, so the log's write time does not
        ' move.
        If lines.Length - kept.Count = 0 Then Return lines

        ' An empty file makes for a complicated structure when it comes to dealing with the
        ' timestamps in this class.
        If kept.Count = 0 Then
            WriteTrace("Cleanup: nothing matched, refusing to empty the log.")
            Return lines
        End If

        Try
            Dim tempPath As String = sLogPath & ".tmp"
            File.WriteAllLines(tempPath, kept.ToArray())
            ' In .NET Framework File.Move cannot overwrite an existing file, so the temporary
            ' file is copied over the log and then deleted.
            File.Copy(tempPath, sLogPath, True)
            File.Delete(tempPath)
        Catch ex As Exception
            ' The original lines are returned, so the parse still goes ahead on the log as it
            ' was read.
            WriteTrace("Cleanup: rewrite failed, keeping original. " & ex.Message)
            Return lines
        End Try

        WriteTrace("Cleanup: kept " & kept.Count & " of " & lines.Length & " lines")
        Return kept.ToArray()
    End Function

    ''' <summary>Decides which lines survive a cleanup pass, index for index.</summary>
    Private Shared Function SelectKeepers(ByVal lines() As String) As Boolean()
        Dim keep As Boolean() = New Boolean(lines.Length - 1) {}

        For index As Integer = 0 To lines.Length - 1
            Dim sLine As String = lines(index)
            If String.IsNullOrWhiteSpace(sLine) Then
                keep(index) = False   ' Blank lines go completely.
            ElseIf DnetcLogPatterns.Stamp.IsMatch(sLine) Then
                ' The phrase match ignores case, so "packet" also keeps lines that mention
                ' "Packets", and "Running" keeps "running".
                keep(index) = KeepPhrases.Any(Function(p) sLine.IndexOf(p, StringComparison.OrdinalIgnoreCase) >= 0)
            Else
                ' A median rate or completion value has no stamp yet is meaningful data.
                keep(index) = DnetcLogPatterns.RateLine.IsMatch(sLine) OrElse DnetcLogPatterns.Completion.IsMatch(sLine)
            End If
        Next

        ' Unstamped lines following a kept line are adopted along with it. Will accommodate multiple
        ' such lines in a row. Blank lines are never adopted.
        For index As Integer = 1 To lines.Length - 1
            ' This scans left to right, and a line adopted at one index makes the next index
            ' eligible in turn. That is how a run of continuation lines is kept whole.
            If keep(index) OrElse Not keep(index - 1) Then Continue For
            If String.IsNullOrWhiteSpace(lines(index)) OrElse DnetcLogPatterns.Stamp.IsMatch(lines(index)) Then Continue For
            keep(index) = True
        Next

        Return keep
    End Function

#End Region

    Private Function Fail(ByVal message As String) As Boolean
        WriteTrace(message)
        SyncLock _sync
            ' The snapshot is cloned rather than edited, so a reader already holding the old
            ' one never sees its message change under it.
            Dim updated As DnetcSnapshot = _snapshot.Clone()
            updated.ErrorMessage = message
            _snapshot = updated
        End SyncLock
        Return False
    End Function

#Region "	Shared Helpers / Functions"

    ''' <summary>
    ''' Converts a dnetc key-rate string, "365 Kkeys/s" and the like, into keys per second.
    ''' "sec" and "s" are both accepted, and an absent scale prefix means a multiplier of one.
    ''' </summary>
    Public Shared Function KeysPerSecond(ByVal rate As String) As Decimal
        If String.IsNullOrWhiteSpace(rate) Then Return 0D

        ' For example, "365 Kkeys/sec" becomes "365kkeys/s" at this point. The table below
        ' then gives a multiplier of 1000 and leaves "365", for 365,000 keys a second.
        Dim scaled As String = rate.Trim().ToLowerInvariant().Replace("sec", "s").Replace(" ", String.Empty)

        Dim multiplier As Decimal = 1D
        For Each known In New Dictionary(Of String, Decimal) From {{"kkeys/s", 1000D}, {"mkeys/s", 1000000D},
                {"gkeys/s", 1000000000D}, {"tkeys/s", 1000000000000D}, {"pkeys/s", 1000000000000000D},
                {"ekeys/s", 1000000000000000000D}}
            If scaled.EndsWith(known.Key, StringComparison.Ordinal) Then
                multiplier = known.Value
                scaled = scaled.Substring(0, scaled.Length - known.Key.Length)
                Exit For
            End If
        Next

        ' With no scale prefix the bare unit "keys/s" is still on the end, so peel it.
        If multiplier = 1D AndAlso scaled.EndsWith("keys/s", StringComparison.Ordinal) Then
            scaled = scaled.Substring(0, scaled.Length - "keys/s".Length)
        End If

        Return DnetcLogPatterns.ParseNumber(scaled) * multiplier
    End Function

    ''' <summary>
    ''' Reformats a dnetc key rate, "365 Kkeys/s" and the like, onto a clean ladder of keys a
    ''' second: dividing by a thousand per step, up to Ekeys/s, adding the designation to match.
    ''' </summary>
    Public Shared Function FormatKeyRate(ByVal rate As String) As String
        Dim keyRate As Decimal = KeysPerSecond(rate)

        Dim designations As String() = {"", "k", "M", "G", "T", "P", "E"}
        Dim step_ As Integer = 0
        ' For example, "1234567 keys/s" steps down twice, to 1.234567, and prints as "1.23
        ' Mkeys/s". The ladder stops at E. Because the number uses CurrentCulture, the decimal
        ' separator follows the machine's locale.
        While step_ < designations.Length - 1 AndAlso Math.Abs(keyRate) >= 1000D
            keyRate /= 1000D
            step_ += 1
        End While

        Return Math.Round(keyRate, 2).ToString(CultureInfo.CurrentCulture) & " " & designations(step_) & "keys/s"
    End Function

    ''' <summary>Returns the dnetc core label for the working core number.</summary>
    Public Shared Function CoreName(ByVal coreId As Integer, ByVal cruncher As CrunchType,
            Optional ByVal unit As ProcessingUnitType = ProcessingUnitType.cpu) As String
        ' Any id not listed here, negative ones included, gives "Auto select". The unit only
        ' changes the answer for RC5-72.
        Select Case coreId
            Case 0
                If cruncher = CrunchType.ogr_ng Then Return "FLEGE-64 2.0"
                Return If(unit = ProcessingUnitType.cpu, "SNJL 3-pipe", "CL ANSI 1-pipe")
            Case 1
                If cruncher = CrunchType.ogr_ng Then Return "cj-asm-generic"
                Return If(unit = ProcessingUnitType.cpu, "KBE-64 3-pipe", "CL 1-pipe")
            Case 2
                If cruncher = CrunchType.ogr_ng Then Return "cj-asm-sse2"
                Return If(unit = ProcessingUnitType.cpu, "GO 2-pipe c", "CL 2-pipe")
            Case 3
                If cruncher = CrunchType.ogr_ng Then Return "cj-asm-sse2-lzcnt"
                Return If(unit = ProcessingUnitType.cpu, "GO 2-pipe d", "CL 4-pipe")
            Case 4
                If cruncher = CrunchType.ogr_ng Then Return "n/a"
                Return If(unit = ProcessingUnitType.cpu, "YK AVX2", "n/a")
            Case 5
                If cruncher = CrunchType.ogr_ng Then Return "n/a"
                Return If(unit = ProcessingUnitType.cpu, "KS SPMD", "n/a")
            Case Else
                Return "Auto select"
        End Select
    End Function

    ''' <summary>The host of a UNC path, or an empty string for a local path.</summary>
    Public Shared Function HostFromPath(ByVal sPath As String) As String
        If String.IsNullOrEmpty(sPath) OrElse Not sPath.StartsWith("\\", StringComparison.Ordinal) Then
            Return String.Empty
        End If
        ' For example, "\\server\share\dnetc" gives "server", and a bare "\\server" gives
        ' "server".
        Dim rest As String = sPath.Substring(2)
        Dim slash As Integer = rest.IndexOf("\"c)
        Return If(slash < 0, rest, rest.Substring(0, slash))
    End Function

    ''' <summary>Fallback expansion of a duration in seconds, used when nothing is supplied.</summary>
    Private Shared Function DefaultDurationFormat(ByVal seconds As Double) As String
        Try
            Dim span As TimeSpan = TimeSpan.FromSeconds(seconds)
            ' For example, 93784 seconds is one day plus 2:03:04, shown as "1.02:03:04". Under
            ' a day, only hh:mm:ss is shown.
            If span.TotalDays >= 1 Then
                Return CInt(Math.Floor(span.TotalDays)).ToString(CultureInfo.InvariantCulture) & "." & span.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
            End If
            Return span.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
        Catch
            Return "N/A"
        End Try
    End Function

    Private Sub WriteTrace(ByVal message As String)
        ' Copying the delegate into a local once means the check and the call see the same
        ' writer, even if TraceWriter is reassigned in between.
        Dim writer As Action(Of String) = TraceWriter
        If writer IsNot Nothing Then writer(message)
    End Sub

    Private Shared Sub DefaultTrace(ByVal message As String)
        ' Nothing by default.
    End Sub

#End Region

#End Region

#Region "	Sub Classes"

    ''' <summary>
    ''' A day's running tally of one kind of line, keyed on what identifies each line. A key seen
    ''' before is not counted again, so re-reading the same log cannot double the count. The
    ''' tally starts over when a new day comes along.
    ''' </summary>
    Private NotInheritable Class DailyLedger

        Private ReadOnly _seen As New HashSet(Of String)(StringComparer.Ordinal)

        Public Sub New()
            Day = String.Empty
        End Sub

        Friend Property Day As String

        Friend Property Packets As Long

        Friend Property StatsUnits As Decimal

        Friend ReadOnly Property Count As Integer
            Get
                Return _seen.Count
            End Get
        End Property

        Friend Sub Add(ByVal key As String, ByVal packetCount As Long, ByVal statsUnitCount As Decimal)
            ' HashSet.Add returns False for a key already present, so a line seen on an
            ' earlier parse adds nothing.
            If _seen.Add(key) Then
                Packets += packetCount
                StatsUnits += statsUnitCount
            End If
        End Sub

        ''' <summary>Starts a new tally when a different, non-empty day comes along.</summary>
        Friend Sub RollOver(ByVal newDay As String)
            ' An empty day never resets a tally. An anchor whose stamp gave no date leaves the
            ' running totals as they are.
            If String.IsNullOrEmpty(newDay) OrElse String.Equals(newDay, Day, StringComparison.Ordinal) Then Return
            ' The first day seen keeps what was counted before it in the same parse.
            If Day.Length = 0 Then
                Day = newDay
                Return
            End If
            Reset(newDay)
        End Sub

        Friend Sub Reset(ByVal newDay As String)
            Day = newDay
            Packets = 0L
            StatsUnits = 0D
            _seen.Clear()
        End Sub

    End Class

#End Region

End Class

#End Region
