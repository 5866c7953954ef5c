''' <summary>
'''  Every value the webroot may display for one client.
''' </summary>
Public NotInheritable Class DnetcSnapshot

    ''' <summary>
    ''' This defaults to the moment the snapshot object was created, in UTC.
    ''' </summary>
    Public Property TakenAtUtc As Date = Date.UtcNow

    ' Identity of the client this was taken for.
    Public Property Project As CrunchType = CrunchType.all
    ''' <summary>
    ''' Text properties default to String.Empty rather than Nothing.
    ''' </summary>
    Public Property ProjectName As String = String.Empty
    Public Property ProjectExtension As String = String.Empty

    ' Client version details.
    Public Property ClientVersion As String = String.Empty
    Public Property ClientDescriptor As String = String.Empty
    Public Property ClientFlavour As String = String.Empty
    Public Property ClientPlatform As String = String.Empty

    ' Summary totals.
    Public Property WorkUnitsSummary As Long
    Public Property StatsUnitsSummary As Decimal

    ' Buffered and completed work.
    Public Property WorkUnitsTodo As Long
    Public Property StatsUnitsTodo As Decimal
    Public Property WorkUnitsDone As Long
    Public Property StatsUnitsDone As Decimal
    Public Property StatsUnitsMaxTodoToday As Decimal

    ' Provenance of those buffer counts.
    Public Property TodoOrigin As CountOrigin = CountOrigin.None
    Public Property DoneOrigin As CountOrigin = CountOrigin.None
    Public Property BufferWarning As String = String.Empty
    ''' <summary>
    ''' Both trust flags start False until set.
    ''' </summary>
    Public Property TodoTrusted As Boolean
    Public Property DoneTrusted As Boolean

    ' Flush & Fetch
    Public Property WorkUnitsFlushed As Long
    Public Property StatsUnitsFlushed As Decimal
    Public Property FlushedTimes As Integer
    Public Property WorkUnitsFetched As Long
    Public Property StatsUnitsFetched As Decimal
    Public Property FetchedTimes As Integer

    Public Property CurrentWorkUnit As String = String.Empty
    Public Property StatsUnitsCurrentWorkUnit As Decimal

    Public Property LastWorkUnit As String = String.Empty
    Public Property StatsUnitsLastWorkUnit As Decimal
    Public Property LastWorkUnitStamp As String = String.Empty
    ''' <summary>
    ''' Date.MinValue means no work unit has been recorded yet.
    ''' </summary>
    Public Property LastWorkUnitTime As Date = Date.MinValue
    Public Property LastWorkUnitCore As String = String.Empty

    ' Text values, verbatim.
    Public Property ReloadInfo As String = String.Empty
    Public Property LastRate As String = String.Empty
    Public Property LastRateTime As String = String.Empty
    Public Property SummaryRate As String = String.Empty
    Public Property SummaryRateTime As String = String.Empty

    Public Property TimeToComplete As String = String.Empty
    Public Property ProcessorInfo As String = String.Empty

    ' Per-core usage breakdown, verbatim.
    Public Property CoreUsageInfo As String = String.Empty

    ' Core this client crunches for; -1 until known.
    Public Property CoreId As Integer = -1

    ' How many crunchers are running.
    Public Property CrunchersRunning As Integer
    ''' <summary>
    ''' A new snapshot reports Running until told otherwise.
    ''' </summary>
    Public Property RunState As ClientRunState = ClientRunState.Running

    ' Work queue lines, verbatim.
    Public Property WorkLines As String() = Array.Empty(Of String)()

    ' An empty string on success, otherwise a message to report.
    Public Property ErrorMessage As String = String.Empty

    Public ReadOnly Property Succeeded As Boolean
        Get
            ' Both Nothing and "" count as success.
            Return String.IsNullOrEmpty(ErrorMessage)
        End Get
    End Property

    Public Function Clone() As DnetcSnapshot
        ' The copy is shallow. The WorkLines array is shared with the original, so changing
        ' its elements changes both snapshots, while assigning a new array to one does not
        ' affect the other.
        Return DirectCast(MemberwiseClone(), DnetcSnapshot)
    End Function

End Class
