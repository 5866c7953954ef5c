Option Explicit On
Option Strict On

Imports System.Threading

''' <summary>
''' Stateless poller for dnetc services. Every member is Shared, and results are written both
''' onto the ServiceClient and into the FetchOutcome that is returned.
''' </summary>
Public NotInheritable Class DnetcClientFetcher

    'the DataVersion this controller understands,
    '0 means an old client that predates the version field
    Public Const ExpectedDataVersion As Integer = 2

    'most parallel polls in flight at once. 8 is quick and tame: eight small requests at a time
    'setting this too high is asking for hammering your network ...  a polling storm, worst case. 
    Public Shared Property MaxParallelPolls As Integer = 8

    ''' <summary>
    ''' Private so the class cannot be instantiated; only the Shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    'marks oOut as failed with the reason carried by the reply. we also set the client level response
    'so the list badge shows the right icon
    Private Shared Function Fail(oOut As FetchOutcome, oClient As ServiceClient, oReply As ServiceReply) As FetchOutcome
        oOut.Failure = oReply.Failure
        ' Only Timeout and Unreachable mark the machine unreachable. Any other failed reply
        ' means the service answered but gave nothing usable, so it becomes nodata.
        oOut.Response = If(oReply.Transport = TransportStatus.Timeout OrElse oReply.Transport = TransportStatus.Unreachable,
                           ServiceResponse.unreachable, ServiceResponse.nodata)
        oClient.LastFailure = oOut.Failure
        oClient.Response = oOut.Response
        Return oOut
    End Function

    Private Shared Function Cancelled(oOut As FetchOutcome, oClient As ServiceClient) As FetchOutcome
        ' LastFailure is left alone here, unlike Fail. The client shows olddata because the
        ' stages applied before the cancel remain on it.
        oOut.Failure = "Cancelled"
        oOut.Response = ServiceResponse.olddata
        oClient.Response = ServiceResponse.olddata
        Return oOut
    End Function

    'catch a truncated getdata reply before ApplyData reads it.
    'Parsed(0)..Parsed(29) must all exist, returns the first missing key or Nothing
    Private Shared Function FirstMissingKey(oReply As ServiceReply) As String
        ' This covers 30 keys, 0 to 29 inclusive. The scan runs in order, so only the lowest
        ' missing index is reported, e.g. "Parsed(7)".
        For iIdx As Integer = 0 To 29
            Dim sKey As String = "Parsed(" & iIdx.ToString & ")"
            If Not oReply.Has(sKey) Then Return sKey
        Next
        Return Nothing
    End Function

    'stamps the info reply onto the client
    Private Shared Sub ApplyInfo(oClient As ServiceClient, oReply As ServiceReply)
        oClient.ServiceVersion = oReply.sValue("Version", "")
        oClient.PcName = oReply.sValue("Name", "")
        oClient.DNET_State = oReply.sValue("DNET_State", "")
        oClient.DNET_Path = oReply.sValue("DNET_Path", "")
        oClient.DNET_ExeName = oReply.sValue("DNET_ExeName", "")
        oClient.DNET_Id = oReply.sValue("DNET_Id", "")
        oClient.DNET_Version = oReply.sValue("DNET_Version", "")
        oClient.CtrlRunning = oReply.bValue("CtrlRunning", False)
        oClient.CoreVersion = oReply.sValue("Core", "")
        'old replies can lack these keys, then the defaults apply
        oClient.Project = ParseProject(oReply.sValue("ProjectType", ""))
        oClient.Hosted = ParseHosted(oReply.sValue("Hosted", ""))
        oClient.DataVersion = oReply.iValue("DataVersion", 0)
    End Sub

    'parses the project selection string into CrunchType,
    'the expected strings are rc5_72, ogr_ng or all, or the numbers 0, 1 and -1.
    'when unknown, an empty string or an unrecognised value we assume all the projects.
    Public Shared Function ParseProject(sRaw As String) As CrunchType
        If String.IsNullOrWhiteSpace(sRaw) Then Return CrunchType.all

        ' Normalises case and dashes, so "RC5-72" becomes "rc5_72".
        Dim sKey As String = sRaw.Trim.ToLowerInvariant.Replace("-", "_")
        Select Case sKey
            Case "rc5_72", "rc5", "0"
                Return CrunchType.rc5_72
            Case "ogr_ng", "ogr", "1"
                Return CrunchType.ogr_ng
            Case "all", "-1"
                Return CrunchType.all
            Case Else
                'other numeric forms, same idea but in numbers
                Dim lCrunch As Integer
                ' This catches numeric spellings the literal cases miss, such as "01" giving
                ' ogr_ng. Any other number, e.g. "2", falls through to all.
                If Integer.TryParse(sKey, lCrunch) Then
                    Select Case lCrunch
                        Case 0 : Return CrunchType.rc5_72
                        Case 1 : Return CrunchType.ogr_ng
                    End Select
                End If
                Return CrunchType.all
        End Select
    End Function

    'parses the Hosted key to HostedMode. older clients leave the unknown default.
    'the wire formats are serv:<name> and user:<user> and we just care about the prefix. 
    Public Shared Function ParseHosted(sRaw As String) As HostedMode
        If String.IsNullOrWhiteSpace(sRaw) Then Return HostedMode.Unknown
        Dim sPrefix As String = sRaw.Trim.ToLowerInvariant
        ' Only the prefix is tested, so "serv:x" and "service" both count as WindowsService.
        If sPrefix.StartsWith("serv", StringComparison.Ordinal) Then Return HostedMode.WindowsService
        If sPrefix.StartsWith("user", StringComparison.Ordinal) Then Return HostedMode.UserSpace
        Return HostedMode.Unknown
    End Function

    'stamps the setting g:all reply onto the client settings
    Private Shared Sub ApplySettings(oClient As ServiceClient, oReply As ServiceReply)
        Dim oSetting As ServiceSetting = oClient.Setting
        oSetting.AutoFlush = oReply.bValue("AutoFlush", False)
        oSetting.AutoFlushVal = oReply.iValue("AutoFlushVal", 1000)
        oSetting.BackUp = oReply.bValue("BackUp", False)
        oSetting.BackUpTime = oReply.iValue("BackUpTime", 2)
        oSetting.CleanLog = oReply.bValue("CleanLog", False)
        oSetting.FetchLevel = oReply.iValue("FetchLvl", 5)
        oSetting.LowBuffer = oReply.bValue("LowBuffer", True)
        oSetting.MegaFlush = oReply.bValue("MegaFlush", False)
        oSetting.MegaFlushdate = oReply.dtValue("MegaFlushdate", Date.Today)
        oSetting.MegaFlushOutEnabled = oReply.bValue("MegaFlushOutEn", False)
        oSetting.MegaFlushOut = oReply.iValue("MegaFlushOut", 5)
    End Sub

    'the getdata page is a numbered Parsed(n) run, ApplyData maps Parsed(0)..Parsed(29)
    'and the named keys onto the client data
    Private Shared Sub ApplyData(oClient As ServiceClient, oReply As ServiceReply)
        Dim oData As ServiceData = oClient.Data
        oData.WusSummary = oReply.lValue("Parsed(0)", 0)
        oData.WusTodo = oReply.iValue("Parsed(1)", 0)
        oData.WusDone = oReply.iValue("Parsed(2)", 0)
        oData.LastAvarageRate = oReply.sValue("Parsed(3)", "")
        'the rate text as keys per second
        oData.LastRateKeysPs = ModServiceFunctions.ParseRateToKeysPerSecond(oData.LastAvarageRate)
        oData.TimeToComplete = oReply.sValue("Parsed(4)", "")
        oData.ReloadInfo = oReply.sValue("Parsed(5)", "")
        oData.WuInfoCurrent = oReply.sValue("Parsed(6)", "")
        oData.ProcessorType = oReply.sValue("Parsed(7)", "")
        oData.SummaryrateTime = oReply.sValue("Parsed(8)", "")
        oData.SummaryrateInfo = oReply.sValue("Parsed(9)", "")
        'the rate text as keys per second
        oData.SummaryRateKeysPs = ModServiceFunctions.ParseRateToKeysPerSecond(oData.SummaryrateInfo)
        oData.TimelastWUdone = oReply.sValue("Parsed(10)", "")
        oData.Estimatedtimeofwu = oReply.sValue("Parsed(11)", "")
        oData.ClientState = oReply.iValue("Parsed(12)", 2)
        oData.Core = oReply.sValue("Parsed(13)", "")
        oData.WusFlushed = oReply.iValue("Parsed(14)", 0)
        oData.WusFlushedTimes = oReply.iValue("Parsed(15)", 0)
        oData.CrunchersStarted = oReply.iValue("Parsed(16)", 0)
        oData.LastCore = oReply.sValue("Parsed(17)", "")
        oData.WusFetched = oReply.iValue("Parsed(18)", 0)
        oData.WusFetchedTimes = oReply.iValue("Parsed(19)", 0)
        oData.SusSummary = oReply.lValue("Parsed(20)", 0)
        oData.SusTodo = oReply.lValue("Parsed(21)", 0)
        oData.SusDone = oReply.lValue("Parsed(22)", 0)
        oData.SusFlushed = oReply.lValue("Parsed(23)", 0)
        oData.SusFetched = oReply.lValue("Parsed(24)", 0)
        oData.SusLastWuDone = oReply.lValue("Parsed(25)", 0)
        oData.WuInfoLast = oReply.sValue("Parsed(26)", "")
        oData.SusCurrentWu = oReply.lValue("Parsed(27)", 0)
        oData.CoreId = oReply.iValue("CoreId", 0)
        'MaxTodoSu when present, else Parsed(29)
        oData.SusMaxTodoToday = oReply.lValue("MaxTodoSu", oReply.lValue("Parsed(29)", 0))
        oData.SusMaxDoneToday = oReply.lValue("MaxDoneSu", 0)
        'a DataVersion on the data page overrides the one from info
        If oReply.Has("DataVersion") Then oClient.DataVersion = oReply.iValue("DataVersion", oClient.DataVersion)
        'client version from the data page when info gave none
        If String.IsNullOrEmpty(oClient.DNET_Version) Then
            oClient.DNET_Version = oReply.sValue("Parsed(28)", "")
        End If
    End Sub

    'Workline(n) elements carry the live core activity, we take them till the first key is missing.
    'an empty list reads as no core activity
    Private Shared Function ExtractWorkLines(oReply As ServiceReply) As List(Of String)
        Dim oLines As New List(Of String)
        Dim iIdx As Integer = 0
        ' Reading stops at the first gap, so Workline(0), Workline(1) and Workline(3) give two
        ' lines.
        Do While oReply.Has("Workline(" & iIdx.ToString & ")")
            oLines.Add(oReply.sValue("Workline(" & iIdx.ToString & ")", ""))
            iIdx += 1
        Loop
        Return oLines
    End Function

    'polls all the clients given in, up to MaxParallelPolls in flight at once.
    'a failed poll of one client does not stop the rest
    Public Shared Async Function FetchManyAsync(oClients As IEnumerable(Of ServiceClient),
                                                Optional oToken As CancellationToken = Nothing) As Task(Of List(Of FetchOutcome))
        ' Materialised once, so the input is enumerated a single time and the task list can be
        ' presized.
        Dim lClients As List(Of ServiceClient) = oClients.ToList
        'the gate governs how many polls are allowed in flight at once
        Dim iDegree As Integer = Math.Max(1, MaxParallelPolls)
        ' The semaphore is disposed only after WhenAll completes, so no task can still be
        ' waiting on or releasing it.
        Using oGate As New SemaphoreSlim(iDegree, iDegree)
            Dim oTasks As New List(Of Task(Of FetchOutcome))(lClients.Count)
            For Each oClient As ServiceClient In lClients
                oTasks.Add(FetchGatedAsync(oGate, oClient, oToken))
            Next
            ' WhenAll keeps the task order, so outcome n belongs to client n of lClients.
            Dim oOutcomes() As FetchOutcome = Await Task.WhenAll(oTasks).ConfigureAwait(False)
            Return oOutcomes.ToList
        End Using
    End Function

    'polls one client once the gate lets it through, then opens the gate again
    Private Shared Async Function FetchGatedAsync(oGate As SemaphoreSlim,
                                                  oClient As ServiceClient,
                                                  oToken As CancellationToken) As Task(Of FetchOutcome)
        ' The wait sits outside the Try, so Release runs only when a slot was actually taken.
        ' A cancel while waiting throws out of this method without releasing.
        Await oGate.WaitAsync(oToken).ConfigureAwait(False)
        Try
            ' Batch polls pass False, so work lines are fetched only by direct FetchAsync
            ' calls.
            Return Await FetchAsync(oClient, False, oToken).ConfigureAwait(False)
        Finally
            oGate.Release()
        End Try
    End Function

    'runs the polling sequence against the client dnetc service
    Public Shared Async Function FetchAsync(oClient As ServiceClient,
                                            bWantWorkLines As Boolean,
                                            Optional oToken As CancellationToken = Nothing) As Task(Of FetchOutcome)
        Dim oOut As New FetchOutcome With {.Client = oClient}

        'a reused target starts clean; dunno the state of the old reply
        If oClient Is Nothing Then
            oOut.Failure = "No client selected"
            Return oOut
        End If
        ' This runs after the null check, since it needs a client.
        oClient.ResetTransient()

        Try
            'info sends the version, name, paths, state
            oOut.Stage = FetchStage.Info
            Dim oInfo As ServiceReply = Await DnetcServiceClient.SendAsync(oClient.IP, "info", oToken, True).ConfigureAwait(False)
            If Not oInfo.Ok Then Return Fail(oOut, oClient, oInfo)
            ApplyInfo(oClient, oInfo)
            ' Cancellation is checked between stages after each reply is applied, so a
            ' cancelled poll keeps what the finished stages wrote.
            If oToken.IsCancellationRequested Then Return Cancelled(oOut, oClient)

            'setting g:all sends all relevant settings
            oOut.Stage = FetchStage.Settings
            Dim oSettings As ServiceReply = Await DnetcServiceClient.SendAsync(oClient.IP, "setting g:all", oToken, True).ConfigureAwait(False)
            If Not oSettings.Ok Then Return Fail(oOut, oClient, oSettings)
            ApplySettings(oClient, oSettings)
            If oToken.IsCancellationRequested Then Return Cancelled(oOut, oClient)

            'getdata sends the busy page with all the statistics
            oOut.Stage = FetchStage.Data
            Dim oData As ServiceReply = Await DnetcServiceClient.SendAsync(oClient.IP, "getdata", oToken, True).ConfigureAwait(False)
            If Not oData.Ok Then Return Fail(oOut, oClient, oData)
            ' This check runs before ApplyData. A truncated reply then leaves the previous
            ' Data values in place instead of overwriting them with defaults.
            Dim sMissing As String = FirstMissingKey(oData)
            If sMissing IsNot Nothing Then
                'the data page is delivered w/o all Parsed(n) nodes
                oOut.Failure = "getdata: incomplete reply, " & sMissing & " missing"
                oClient.LastFailure = oOut.Failure
                oClient.Response = ServiceResponse.nodata
                oOut.Response = ServiceResponse.nodata
                Return oOut
            End If
            ApplyData(oClient, oData)
            ' DataVersion 0 is an old client without the field and gets no warning. A mismatch
            ' is only a warning, and the poll still succeeds.
            If oClient.DataVersion <> 0 AndAlso oClient.DataVersion <> ExpectedDataVersion Then
                oOut.VersionWarning = oClient.IP & " reports DataVersion " & oClient.DataVersion &
                                      ", this controller expects " & ExpectedDataVersion
            End If

            'getworklines
            'live core activity only if wanted and not cancelled,
            'a failed read of it is not worth a failed poll
            If bWantWorkLines AndAlso Not oToken.IsCancellationRequested Then
                oOut.Stage = FetchStage.WorkLines

                ' Any exception here, cancellation included, is swallowed and the poll still
                ' completes as ok. On a not-Ok reply WorkLines is not assigned.
                Try
                    'now need to readout current worklines (core activity)
                    Dim oLines As ServiceReply = Await DnetcServiceClient.SendAsync(oClient.IP, "getworklines", oToken, True).ConfigureAwait(False)
                    If oLines.Ok Then oClient.WorkLines = ExtractWorkLines(oLines)
                Catch ex As Exception
                End Try
            End If

            ' LastUpdatedUtc and DataLoaded are set only on this full-success path. Failure
            ' and cancel paths leave them as they were.
            oOut.Stage = FetchStage.Complete
            oOut.Ok = True
            oOut.Response = ServiceResponse.ok
            oClient.Response = ServiceResponse.ok
            oClient.DataLoaded = True
            oClient.LastUpdatedUtc = Date.UtcNow
            Return oOut
        Catch exception As Exception
            ' Stage names the step that was running, e.g. "failed at Settings", because it is
            ' set before each request.
            oOut.Failure = "Poll of " & oClient.IP & " failed at " & oOut.Stage.ToString & ": " & exception.Message
            oClient.LastFailure = oOut.Failure
            oClient.Response = ServiceResponse.nodata
            oOut.Response = ServiceResponse.nodata
            Return oOut
        End Try
    End Function

End Class
