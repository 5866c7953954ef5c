''' <summary>
''' Holds the module-level state that legacy callers read and feeds it from one shared
''' DnetcLogParser. DnetLogParser configures that parser and mirrors the path, exe name and log file
''' into public fields. When a parse succeeds, Publish flattens the snapshot into the thirty-string
''' Parsed array plus CoreId, ProjectTypeExt and WorkLines. The remaining functions are thin
''' wrappers over DnetcLogParser and DnetcLogPatterns, read the shared snapshot directly, or check
''' connectivity by pinging hosts.
''' </summary>
Module modLogParser
    ''' <summary>
    ''' Thirty text slots, each starting as "0"; Publish fills them by index, and DnetState reads
    ''' slot 12 as the run state.
    ''' </summary>
    Public Parsed() As String = Enumerable.Repeat("0", 30).ToArray()

    Public DnetClient As New List(Of DnetClientdata)

    Public CoreId As Integer = -1
    Public Const Core_Version As String = "3.00"

    Public Dnet_Path As String = ""
    Public Dnet_Exe_Name As String = ""
    Public LogFile As String = ""

    Public ProjectTypeExt As String = ""

    ''' <summary>
    ''' Ten work-line slots; Publish pads unused ones with empty strings.
    ''' </summary>
    Public WorkLines() As String = New String(9) {}

    Public ReadOnly DnetReg() As String = {
        "HKEY_LOCAL_MACHINE\SOFTWARE\Distributed Computing Technologies, Inc.",
        "HKEY_CLASSES_ROOT\VirtualStore\MACHINE\SOFTWARE\Wow6432Node\Distributed Computing Technologies, Inc."
    }
    Public whatReg As Integer = 1

    Public ReadOnly SharedParser As New DnetcLogParser()

    ''' <summary>
    ''' Slots that InitializeParsed keeps across a reset; Publish still overwrites them.
    ''' </summary>
    Private ReadOnly StickyIndices() As Integer = {7, 12, 13, 14, 15, 18, 19, 23, 24}

    ''' <summary>Count mode of the shared parser.</summary>
    Public Property BufferCounts As BufferCountMode
        Get
            Return SharedParser.CountMode
        End Get
        Set(value As BufferCountMode)
            SharedParser.CountMode = value
        End Set
    End Property

    ''' <summary>
    ''' Whether the legacy module keeps producing the regional-settings inversion of
    ''' the rate strings (default True).
    ''' </summary>
    Public LegacyRateFormatting As Boolean = True

    Public Sub InitializeParsed()
        ' Reset every slot except the sticky ones.
        For x As Integer = 0 To Parsed.Length - 1
            ' A sticky slot is kept only if it holds a value; a Nothing slot is reset to "0" like
            ' the rest.
            If Parsed(x) Is Nothing OrElse Not StickyIndices.Contains(x) Then
                Parsed(x) = "0"
            End If
        Next
    End Sub

    Public Sub DnetLogParser(DNETC_Pathname As String,
                             LogFile As String,
                             dnetc_exe_name As String,
                             CruncherType As CrunchType,
                             Optional CleanLog As Boolean = True,
                             Optional BuffIn As String = "buff-in",
                             Optional Buff_out As String = "buff-out")
        With SharedParser
            .ClientPath = DNETC_Pathname
            .LogFileName = LogFile
            .ClientExeName = dnetc_exe_name
            .Project = CruncherType
            .CleanLog = CleanLog
            .BufferInName = BuffIn
            .BufferOutName = Buff_out
        End With

        Dnet_Path = DNETC_Pathname
        Dnet_Exe_Name = dnetc_exe_name
        modLogParser.LogFile = LogFile

        ' When Parse returns False nothing is published, so Parsed and the other fields keep the
        ' previous results.
        If SharedParser.Parse() Then
            Publish(SharedParser.Snapshot)
        End If
    End Sub

    ''' <summary>
    ''' Copies a finished snapshot into the legacy storage, converting to the legacy
    ''' text representation: the thirty-slot <see cref="Parsed"/> model, the core-id /
    ''' project / work-line scalars, plus the legacy rate inversion layered on for
    ''' the compatibility consumers.
    ''' </summary>
    Private Sub Publish(snap As DnetcSnapshot)
        If snap Is Nothing Then Return

        ' Every slot is set from the new snapshot or left at "0", and all thirty are copied over
        ' Parsed, so no slot keeps a value from an earlier snapshot.
        Dim values = Enumerable.Repeat("0", 30).ToArray()
        values(0) = Str0(snap.WorkUnitsSummary)
        values(1) = Str0(snap.WorkUnitsTodo)
        values(2) = Str0(snap.WorkUnitsDone)
        values(3) = Text0(LegacyLastRate(snap.LastRate))
        values(4) = Text0(snap.TimeToComplete)
        values(5) = Text0(snap.ReloadInfo)
        values(6) = Text0(snap.CurrentWorkUnit)
        values(7) = Text0(snap.ProcessorInfo)
        values(8) = Text0(snap.SummaryRateTime)
        values(9) = Text0(LegacySummaryRate(snap.SummaryRate))
        values(10) = Text0(snap.LastWorkUnitStamp)
        values(11) = Text0(snap.LastRateTime)
        ' Stored as the enum's numeric value, which DnetState maps back to a word.
        values(12) = CInt(snap.RunState).ToString()
        values(13) = Text0(snap.CoreUsageInfo)
        values(14) = Str0(snap.WorkUnitsFlushed)
        values(15) = Str0(snap.FlushedTimes)
        values(16) = Str0(snap.CrunchersRunning)
        values(17) = Text0(snap.LastWorkUnitCore)
        values(18) = Str0(snap.WorkUnitsFetched)
        values(19) = Str0(snap.FetchedTimes)
        values(20) = Dec0(snap.StatsUnitsSummary)
        values(21) = Dec0(snap.StatsUnitsTodo)
        values(22) = Dec0(snap.StatsUnitsDone)
        values(23) = Dec0(snap.StatsUnitsFlushed)
        values(24) = Dec0(snap.StatsUnitsFetched)
        values(25) = Dec0(snap.StatsUnitsLastWorkUnit)
        values(26) = Text0(snap.LastWorkUnit)
        values(27) = Dec0(snap.StatsUnitsCurrentWorkUnit)
        values(28) = Text0(snap.ClientVersion)
        values(29) = Dec0(snap.StatsUnitsMaxTodoToday)

        Array.Copy(values, Parsed, Parsed.Length)
        CoreId = snap.CoreId
        ProjectTypeExt = snap.ProjectExtension

        For x As Integer = 0 To WorkLines.Length - 1
            ' Snapshot lines beyond the tenth are dropped, and missing ones become empty strings.
            WorkLines(x) = If(x < snap.WorkLines.Length, snap.WorkLines(x), "")
        Next
    End Sub

    Private Function Str0(value As Long) As String
        Return value.ToString()
    End Function

    Private Function Str0(value As Integer) As String
        Return value.ToString()
    End Function

    Private Function Dec0(value As Decimal) As String
        ' Whole values lose their fraction, so 12.00 becomes "12"; other values are rounded to two
        ' places, so 3.456 becomes "3.46", written with the current culture's separator.
        If value = Decimal.Truncate(value) Then Return CLng(value).ToString()
        Return Math.Round(value, 2).ToString()
    End Function

    Private Function Text0(value As String) As String
        ' Empty or Nothing text is shown as "0", so every slot has a value.
        Return If(String.IsNullOrEmpty(value), "0", value)
    End Function

    Private Function LegacyLastRate(rate As String) As String
        If Not LegacyRateFormatting OrElse String.IsNullOrEmpty(rate) Then Return rate
        ' Turns every comma into a dot, so "12,5" becomes "12.5".
        Return rate.Replace(",", ".")
    End Function

    Private Function LegacySummaryRate(rate As String) As String
        If Not LegacyRateFormatting OrElse String.IsNullOrEmpty(rate) Then Return rate
        ' Swaps commas and dots through a temporary "#", so "1,234.56" becomes "1.234,56".
        Return rate.Replace(",", "#").Replace(".", ",").Replace("#", ".")
    End Function

    Public Function CountsAreFromBuffers() As Boolean
        Dim snap = SharedParser.Snapshot
        ' True only when both the to-do and the done counts were taken from buffer files.
        Return snap.TodoOrigin = CountOrigin.BufferFile AndAlso
               snap.DoneOrigin = CountOrigin.BufferFile
    End Function

    Public Function BufferReadWarning() As String
        Return SharedParser.Snapshot.BufferWarning
    End Function

    Public Function DnetState() As String
        Dim state As String = ""
        Dim runState As String = Parsed(12)
        ' "2" maps to Shutdown, "1" to Paused, and anything else, including the reset value "0",
        ' to Running.
        Select Case runState
            Case "2"
                state = "Shutdown"
            Case "1"
                state = "Paused"
            Case Else
                state = "Running"
        End Select
        Return state
    End Function

    ''' <summary>Tests internet/LAN connectivity by cycling through a list of hosts.</summary>
    Public Function HasInternet(Optional OtherhostNameOrAdress As String = "") As Boolean
        ' Returns False at once, without pinging, when no network is available.
        If My.Computer.Network.IsAvailable = False Then
            Return False
        End If
        Dim hostnames As String() = {"www.host1.example", "www.distributed.net", "www.cloudflare.com"}
        If String.IsNullOrEmpty(OtherhostNameOrAdress) = False Then
            ' A caller-supplied host replaces the default list rather than being added to it.
            hostnames = {OtherhostNameOrAdress}
        End If
        For Each hostname In hostnames
            Try
                ' The first host that answers wins; a ping that throws counts as a failure, and
                ' the next host is tried.
                If My.Computer.Network.Ping(hostname) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

    Public Function Get_Core(Core As Integer, CruncherType As CrunchType, Optional Pu As ProcessingUnitType = ProcessingUnitType.cpu) As String
        Return DnetcLogParser.CoreName(Core, CruncherType, Pu)
    End Function

    Public Function ParseKeyRate(Keyrate As String) As String
        Return DnetcLogParser.FormatKeyRate(Keyrate)
    End Function

    Public Function ParseDnetcTime(ToParse As String, Optional Year As Integer = -1) As DateTime
        Return DnetcLogPatterns.ToDate(ToParse, Year)
    End Function

    Public Function KeysPs(InputKeys As String) As Decimal
        Return DnetcLogParser.KeysPerSecond(InputKeys)
    End Function

    Public Function DNet_Path_LAN(sPath As String) As String
        Return DnetcLogParser.HostFromPath(sPath)
    End Function

    Public Sub Cleanup_Log_File(ByRef LogFileContents() As String, LogPath As String)
        ' The cleaned contents replace the caller's array through ByRef.
        LogFileContents = SharedParser.Cleanup(LogFileContents, LogPath)
    End Sub

End Module
