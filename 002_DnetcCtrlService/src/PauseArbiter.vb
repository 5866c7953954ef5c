Option Explicit On
Option Strict On
Option Infer On


''' <summary>
''' Keeps track of why the client should be paused, and keeps the client
''' in sync with that decision.
''' </summary>
''' <remarks>
''' Every reason to pause is an independent flag in _reasons. A command goes
''' to the client only when the state changes from "no reason" to "at least
''' one reason", or back. Manual pauses, monitoring pauses and download pauses
''' can therefore come and go at any time without cancelling each other out.
''' 
''' The state is read and changed under _sync.
''' </remarks>
Public NotInheritable Class PauseArbiter
  Private ReadOnly _sync As New Object
  '#Held from a reason change to its command, so commands reach the client in the order of the changes
  Private ReadOnly _issueOrder As New Object
  Private ReadOnly _client As ClientController
  Private ReadOnly _log As IServiceLog

  ''' <summary>
  ''' Each bit is one independent reason, so several reasons can be active at once. None means the
  ''' client should run.
  ''' </summary>
  Private _reasons As PauseReason = PauseReason.None
  Private _lastCommandUtc As DateTime = DateTime.MinValue
  Private _lastCommandWasPause As Boolean

  '#Quiet time after sending a command
  Private Shared ReadOnly SettleTime As TimeSpan = TimeSpan.FromSeconds(20)

  ''' <summary>__init__</summary>
  Public Sub New(client As ClientController, log As IServiceLog)
    _client = client
    _log = log
  End Sub

  ''' <summary>The reasons that currently apply, combined</summary>
  Public ReadOnly Property Reasons As PauseReason
    Get
      SyncLock _sync
        Return _reasons
      End SyncLock
    End Get
  End Property

  ''' <summary>True if at least one reason says the client should be paused</summary>
  Public ReadOnly Property ShouldBePaused As Boolean
    Get
      ' Reasons takes the lock itself, so this reads one consistent value.
      Return Reasons <> PauseReason.None
    End Get
  End Property

  ''' <summary>What is keeping the client paused, for the logbook</summary>
  Public Function Describe() As String
    Dim current As PauseReason = Reasons
    If current = PauseReason.None Then
      Return ("running")
    End If
    Return (current.ToString)
  End Function

  ''' <summary>Adds or removes one reason why the client should be paused</summary>
  Public Sub SetReason(reason As PauseReason, active As Boolean)
    Dim previous As PauseReason
    Dim current As PauseReason
    SyncLock _issueOrder
      SyncLock _sync
        previous = _reasons
        If active Then
          _reasons = _reasons Or reason
        Else
          _reasons = _reasons And (Not reason)
        End If
        current = _reasons
      End SyncLock

      ' Setting a reason that is already set, or clearing one that is not, changes nothing and sends
      ' no command.
      If previous = current Then Return

      _log.Write("PAUSE :: " & reason.ToString & If(active, " set", " cleared") & ", reasons now " & If(current = PauseReason.None, "none", current.ToString))

      ' Only the step from no reason to some reason, or back, sends a command. Adding a second
      ' reason while already paused stays silent.
      If previous = PauseReason.None AndAlso current <> PauseReason.None Then
        Issue(pause:=True, why:="reason " & reason.ToString)
      ElseIf previous <> PauseReason.None AndAlso current = PauseReason.None Then
        Issue(pause:=False, why:="last reason cleared")
      End If
    End SyncLock
  End Sub

  ''' <summary>Forgets everything, used when a client (re-)connects</summary>
  Public Sub Reset()
    SyncLock _sync
      _reasons = PauseReason.None
      ' Clearing the time lets the next Reconcile correct a mismatch at once instead of waiting
      ' out SettleTime.
      _lastCommandUtc = DateTime.MinValue
    End SyncLock
  End Sub

  ''' <summary>Compares the state the client reported with the current reasons and corrects a mismatch</summary>
  Public Sub Reconcile(observedState As ClientRunState)
    ' A client that is shutting down is not corrected in either direction.
    If observedState = ClientRunState.Shutdown Then Return

    Dim shouldPause As Boolean = ShouldBePaused
    Dim clientPaused As Boolean = (observedState = ClientRunState.Paused)

    If clientPaused = shouldPause Then Return

    '#Do not fight a command that only just left, the change needs a moment to show in the parser
    SyncLock _sync
      If _lastCommandUtc <> DateTime.MinValue Then
        ' Example: a command sent 5 seconds ago blocks correction for another 15 seconds.
        If DateTime.UtcNow.Subtract(_lastCommandUtc) < SettleTime Then Return
      End If
    End SyncLock

    ' A pause nobody here asked for was made at the client: keep it instead of undoing it.
    If clientPaused Then
      AdoptExternalPause()
      Return
    End If

    _log.Write("PAUSE :: client is " & If(clientPaused, "paused", "running") & " but should be " & If(shouldPause, "paused", "running") & " (" & Describe() & "), correcting")
    Issue(pause:=shouldPause, why:="reconcile")
  End Sub

  ''' <summary>
  ''' Records that the client was paused by something outside of this process.
  ''' </summary>
  Public Sub AdoptExternalPause()
    SyncLock _sync
      ' The pause is adopted only when nothing else explains it. With reasons already set, nothing
      ' changes.
      If _reasons <> PauseReason.None Then Return
      _reasons = PauseReason.Manual
    End SyncLock
    _log.Write("PAUSE :: client was paused externally, recording it as a manual pause")
  End Sub

  ''' <summary>Sends the command and marks it as sent</summary>
  Private Sub Issue(pause As Boolean, why As String)
    SyncLock _sync
      ' The time is stamped before the command goes out, so a Reconcile running meanwhile already
      ' sees the settle window.
      _lastCommandUtc = DateTime.UtcNow
      _lastCommandWasPause = pause
    End SyncLock

    _log.Write("PAUSE :: sending -" & If(pause, "pause", "unpause") & " (" & why & ")")
    ' This is called outside the lock, so a slow client call does not block readers of Reasons.
    _client.SetPausedSilently(pause)
  End Sub

End Class
