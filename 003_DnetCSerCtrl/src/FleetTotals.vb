' Sums per-client status figures from a set of service clients into one fleet-wide snapshot.
' FromClients walks the clients once and counts every client, but it only adds figures from
' clients whose data is loaded and whose response is ok. Clients that fail that check only set
' AnyUnreachable. While summing it also keeps the first real version string it sees, flags any
' later mismatch, and keeps the worst run state. SecondsToComplete turns the summed pending units
' and the summed last rate into a time estimate.
Option Explicit On
Option Strict On

Public NotInheritable Class FleetTotals
    Public Property Clients As Integer
    Public Property Responding As Integer
    Public Property LastRateKeysPs As Double
    Public Property SummaryRateKeysPs As Double
    Public Property WuTodo As Long
    Public Property WuDone As Long
    Public Property WuSummary As Long
    Public Property SuTodo As Long
    Public Property SuDone As Long
    Public Property SuSummary As Long
    Public Property SuCurrentWu As Long
    Public Property SuMaxTodo As Long
    Public Property SuMaxDone As Long
    Public Property WusFlushed As Long
    Public Property WusFlushedTimes As Long
    Public Property WusFetched As Long
    Public Property WusFetchedTimes As Long
    Public Property SusFlushed As Long
    Public Property SusFetched As Long
    Public Property DnetcVersion As String = ""
    Public Property MixedVersions As Boolean
    ''' <summary>
    ''' Starts at Running and only moves toward Paused or Stopped, so it reports the least active
    ''' state among the clients that responded.
    ''' </summary>
    Public Property WorstState As ClientRunState = ClientRunState.Running
    Public Property AnyUnreachable As Boolean

    Public ReadOnly Property SecondsToComplete As Double
        Get
            If LastRateKeysPs <= 0 Then Return 0
            ' Each unit counts as 2^32 keys, so SuTodo 10 at 4294967296 keys/s gives 10 seconds; a
            ' rate of zero or less returns 0 instead of dividing.
            Return SuTodo * 4294967296.0 / LastRateKeysPs
        End Get
    End Property

    Public Shared Function FromClients(oClients As IEnumerable(Of ServiceClient)) As FleetTotals
        Dim oTotals As New FleetTotals
        For Each oClient As ServiceClient In oClients
            oTotals.Clients += 1
            ' Skipped clients still count in Clients but not in Responding, so the difference
            ' between the two is the number of clients left out of the sums.
            If Not oClient.DataLoaded OrElse oClient.Response <> ServiceResponse.ok Then
                oTotals.AnyUnreachable = True
                Continue For
            End If

            oTotals.Responding += 1
            With oClient.Data
                oTotals.LastRateKeysPs += .LastRateKeysPs
                oTotals.SummaryRateKeysPs += .SummaryRateKeysPs
                oTotals.WuTodo += .WusTodo
                oTotals.WuDone += .WusDone
                oTotals.WuSummary += .WusSummary
                oTotals.SuTodo += .SusTodo
                oTotals.SuDone += .SusDone
                oTotals.SuSummary += .SusSummary
                oTotals.SuCurrentWu += .SusCurrentWu
                oTotals.SuMaxTodo += .SusMaxTodoToday
                If oClient.Setting.MegaFlush AndAlso oClient.Setting.MegaFlushOutEnabled Then
                    oTotals.SuMaxDone += oClient.Setting.MegaFlushOut * 1000000L
                Else
                    oTotals.SuMaxDone += .SusDone + .SusTodo
                End If
                oTotals.WusFlushed += .WusFlushed
                oTotals.WusFlushedTimes += .WusFlushedTimes
                oTotals.WusFetched += .WusFetched
                oTotals.WusFetchedTimes += .WusFetchedTimes
                oTotals.SusFlushed += .SusFlushed
                oTotals.SusFetched += .SusFetched

                ' An empty version or "0" is ignored, and the first real version is kept; a later
                ' different one only sets MixedVersions and does not replace it.
                If Not String.IsNullOrEmpty(oClient.DNET_Version) AndAlso oClient.DNET_Version <> "0" Then
                    If String.IsNullOrEmpty(oTotals.DnetcVersion) Then
                        oTotals.DnetcVersion = oClient.DNET_Version
                    ElseIf oTotals.DnetcVersion <> oClient.DNET_Version Then
                        oTotals.MixedVersions = True
                    End If
                End If

                If .RunState = ClientRunState.Stopped Then
                    oTotals.WorstState = ClientRunState.Stopped
                ' Paused is taken only if no Stopped client has been seen, so the result does not
                ' depend on the order of the clients.
                ElseIf .RunState = ClientRunState.Paused AndAlso oTotals.WorstState <> ClientRunState.Stopped Then
                    oTotals.WorstState = ClientRunState.Paused
                End If
            End With
        Next

        Return oTotals
    End Function

End Class
