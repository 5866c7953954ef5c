Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar


Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form


#Region "Threading code"

    ' True while a poll round is awaiting; the single and the fleet rounds share it.
    Private _polling As Boolean
    Private _pollCancel As New Threading.CancellationTokenSource
    ' The totals of the last complete fleet round.
    Private _totals As New FleetTotals
    ' True while the debug window is open, so the polls ask for the work lines too.
    Public DebugOpen As Boolean

    ' Cancels the round still out, if any, and gives the token of the next one.
    Private Function NewPollToken() As Threading.CancellationToken
        _pollCancel.Cancel()
        _pollCancel = New Threading.CancellationTokenSource
        Return _pollCancel.Token
    End Function

    ' Polls now (the fleet or the selected client) and starts the countdown to the next poll again.
    Public Sub RefreshData()
        _secondsUntilRefresh = DataRefreshSeconds
        If _fleetView Then
            Observe(PollFleetAsync(), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: PollFleetAsync", ""))
        Else
            Observe(PollSelectedAsync(), Sub(ex) Logging.DumpStringTofile(ex, "FrmMain: PollSelectedAsync", ""))
        End If
    End Sub

    Private Sub TmrSerCtrl_Tick(sender As Object, e As EventArgs) Handles tmrSerCtrl.Tick
        _secondsUntilRefresh -= tmrSerCtrl.Interval \ 1000
        If _secondsUntilRefresh <= 0 Then RefreshData()
    End Sub

    ' The selected client is a fleet of one: RenderFleet fills the bars, the todo and done lines,
    ' the tray and the taskbar, then the client's own details replace the fleet's "Multi" texts.
    Private Sub RenderSingleClient()
        RenderFleet(FleetTotals.FromClients({CurrentClient}))
        Try
            With CurrentClient
                gbFrame.Text = .PcName & " [" & .DNET_State & "]"
                ss3lbl2.Text = .DNET_Path
                ss3lbl2.ToolTipText = .DNET_ExeName
                ss3lbl4.Text = .DNET_Id
                ss3lbl4.ToolTipText = "Account"
                ss1lbl5.Visible = False
                ss2lbl1.Text = .Data.TimelastWUdone
                ss2lbl2.Text = .Data.TimeToComplete
                ss2lbl2.ToolTipText = .Data.Estimatedtimeofwu
                ss2lbl3.Text = .Data.WuInfoCurrent
                ss2lbl3.ToolTipText = .Data.Core
            End With
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "FrmMain: RenderSingleClient", "")
        End Try
    End Sub

    ' Says on the window and in the tray that the selected client gave nothing this round.
    Private Sub ShowPollFailure(fo As FetchOutcome)
        Logging.WriteLine(fo.Failure)
        ss3lbl1.Text = If(fo.Response = ServiceResponse.unreachable, "Unreachable", "No data")
        ss3lbl1.ToolTipText = fo.Failure
        SetTrayIcon("exclamation", Function() My.Resources.dnet_cow_128_exlamation)
        SetNotifyIconText(TrayIcon1, ss3lbl1.Text & ": " & fo.Failure)
        TrayIcon1.Visible = True
    End Sub

    ' A NotifyIcon takes at most 63 characters; a longer text is cut.
    Private Shared Sub SetNotifyIconText(oIcon As NotifyIcon, sText As String)
        oIcon.Text = If(sText.Length > 63, sText.Substring(0, 63), sText)
    End Sub

#End Region

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CtrlSettings.Load(IO.Path.Combine(Application.StartupPath, "dnetc_ctrl.ini"))
        ' A use count above 0 means a close has saved the position; before that the designer's stays.
        If CtrlSettings.UseCount > 0 Then Location = New Point(CtrlSettings.PosX, CtrlSettings.PosY)
        If CtrlSettings.StartMinimised Then WindowState = FormWindowState.Minimized
        If CtrlSettings.RefreshAllPcs Then MnuNetPCAll_Click(Me, EventArgs.Empty) Else RefreshData()
        tmrSerCtrl.Enabled = True
    End Sub

    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        tmrSerCtrl.Enabled = False
        CtrlSettings.SaveWindowPosition(Left, Top)
        CtrlSettings.BumpUseCount()
        DnetcServiceClient.ShutDown()
        CtrlIcons.ReleaseAll()
        ' Taken out of the tray here: left to the finalizer, Mono removes it after the display is gone and the exit crashes.
        TrayIcon1.Visible = False
    End Sub


End Class

#Region "Service Data class"
    ''' <summary>Persisted (disk-backed) setting of the dnetc_DaemonCtrl service for one client.</summary>
    Public Class ServiceSetting
        Public Property BackUp As Boolean
        Public Property CleanLog As Boolean
        Public Property FetchLevel As Integer
        Public Property AutoFlush As Boolean
        Public Property LowBuffer As Boolean
        Public Property BackUpTime As Integer
        Public Property AutoFlushVal As Integer
        Public Property MegaFlush As Boolean
        ''' <summary>
        ''' The default is the local date at midnight on the day the object is created, not the day
        ''' the value is used.
        ''' </summary>
        Public Property MegaFlushdate As DateTime = Date.Today
        Public Property MegaFlushOutEnabled As Boolean
        Public Property MegaFlushOut As Integer
    End Class

    ''' <summary>Persisted (disk-backed) data of the dnetc_DaemonCtrl service for one client.</summary>
    Public Class ServiceData
        Public Property WusSummary As Long
        Public Property WusTodo As Integer
        Public Property WusDone As Integer
        Public Property LastAvarageRate As String = ""
        Public Property LastRateKeysPs As Double
        Public Property TimeToComplete As String = ""
        Public Property ReloadInfo As String = ""
        Public Property WuInfoCurrent As String = ""
        Public Property ProcessorType As String = ""
        Public Property SummaryrateTime As String = ""
        Public Property SummaryrateInfo As String = ""
        Public Property SummaryRateKeysPs As Double
        Public Property TimelastWUdone As String = ""
        Public Property Estimatedtimeofwu As String = ""
        Public Property ClientState As Integer
        Public ReadOnly Property RunState As ClientRunState
            Get
                ' ClientState 1 maps to Paused and 2 to Stopped. Every other value, including 0,
                ' negatives and unknown codes, reads as Running, so a new state code added on the
                ' service side shows as Running here until it is mapped.
                Select Case ClientState
                    Case 1
                        Return ClientRunState.Paused
                    Case 2
                        Return ClientRunState.Stopped
                    Case Else
                        Return ClientRunState.Running
                End Select
            End Get
        End Property
        Public Property Core As String = ""
        Public Property CoreId As Integer
        Public Property WusFlushed As Integer
        Public Property WusFlushedTimes As Integer
        Public Property CrunchersStarted As Integer
        Public Property LastCore As String = ""
        Public Property WusFetched As Integer
        Public Property WusFetchedTimes As Integer
        Public Property SusSummary As Long
        Public Property SusTodo As Long
        Public Property SusDone As Long
        Public Property SusFlushed As Long
        Public Property SusFetched As Long
        Public Property SusLastWuDone As Long
        Public Property WuInfoLast As String = ""
        Public Property SusCurrentWu As Long
        Public Property SusMaxTodoToday As Long
        Public Property SusMaxDoneToday As Long

    End Class
#End Region

#Region "Client Ctrl Class"

    ''' <summary>
    ''' The negotiated feature set between this Ctrl and a dnetc_DaemonCtrl
    ''' service, resolved from that service's DataVersion. Controller features
    ''' are gated on these flags, never on raw version comparisons.
    ''' </summary>
    Public NotInheritable Class ServiceCapabilities
        ''' <summary>DataVersion 1: the released line - no config panel,
        ''' no service update, no pause reasons.</summary>
        Public Const LegacyVersion As Integer = 1
        ''' <summary>DataVersion 2+: DAT/CFG editing panel, service
        ''' self-update and pause reasons.</summary>
        Public Const ConfigPanelVersion As Integer = 2
        ''' <summary>Oldest service version able to auto-update itself
        ''' (the self-update arrived with the config-panel generation).</summary>
        Public Const SelfUpdateVersion As Integer = 2
        ''' <summary>Oldest service version that publishes pause
        ''' reasons.</summary>
        Public Const PauseArbiterVersion As Integer = 2

        Private ReadOnly _version As Integer
        Private ReadOnly _resolved As Boolean

        ''' <summary>
        ''' The constructor is private, so instances come only from None() and ForClient(). Both
        ''' fields are read-only, so a capability set never changes after it is created.
        ''' </summary>
        Private Sub New(iVersion As Integer, bResolved As Boolean)
            _version = iVersion
            _resolved = bResolved
        End Sub

        ''' <summary>The raw DataVersion of the service (0 if no service was
        ''' heard from yet).</summary>
        Public ReadOnly Property Version As Integer
            Get
                ' This is 0 for None(). A resolved client never gets below LegacyVersion here.
                Return _version
            End Get
        End Property

        ''' <summary>True if a service was heard from and its version could be
        ''' resolved - only then the feature flags below are meaningful.</summary>
        Public ReadOnly Property IsResolved As Boolean
            Get
                Return _resolved
            End Get
        End Property

        ''' <summary>True if the service provides the dat/cfg editing
        ''' panel.</summary>
        Public ReadOnly Property SupportsConfigPanel As Boolean
            Get
                Return _resolved AndAlso _version >= ConfigPanelVersion
            End Get
        End Property

        ''' <summary>True if the service is able to auto-update itself.</summary>
        Public ReadOnly Property SupportsSelfUpdate As Boolean
            Get
                Return _resolved AndAlso _version >= SelfUpdateVersion
            End Get
        End Property

        ''' <summary>True if the service provides pause reasons (the
        ''' arbiter).</summary>
        Public ReadOnly Property SupportsPauseReasons As Boolean
            Get
                Return _resolved AndAlso _version >= PauseArbiterVersion
            End Get
        End Property

        ''' <summary>True if the service is newer than this controller knows
        ''' about.</summary>
        Public ReadOnly Property IsNewerThanController As Boolean
            Get
                ' This compares against ConfigPanelVersion as the newest level this controller
                ' knows. If a higher level is ever added, this comparison has to move with it.
                Return _resolved AndAlso _version > ConfigPanelVersion
            End Get
        End Property

        ''' <summary>One-line description of the service level - shown in
        ''' tooltips and hints.</summary>
        Public ReadOnly Property Describe As String
            Get
                If Not _resolved Then Return "No service data yet."
                ' This check has to come before the ">= ConfigPanelVersion" line. Otherwise
                ' version 3 would get the "all features available" text instead of the warning.
                If IsNewerThanController Then Return "Service speaks DataVersion " & CStr(_version) & "; this controller was built for " & CStr(ConfigPanelVersion) & ". Newer features may be missing here."
                If _version >= ConfigPanelVersion Then Return "DataVersion " & CStr(_version) & " - all features available."
                Return "DataVersion " & CStr(_version) & " - older service: no config panel, no service update."
            End Get
        End Property

        ''' <summary>Capabilities of a service that was not heard from yet:
        ''' nothing can be assumed.</summary>
        Public Shared Function None() As ServiceCapabilities
            Return New ServiceCapabilities(0, False)
        End Function

        ''' <summary>Negotiates the capabilities from a client's
        ''' DataVersion.</summary>
        Public Shared Function ForClient(oClient As ServiceClient) As ServiceCapabilities
            ' A client that is Nothing or not loaded yet is not resolved, so every Supports flag
            ' is false and nothing is enabled on a guess.
            If oClient Is Nothing OrElse Not oClient.DataLoaded Then Return None()
            ' A loaded service that reports DataVersion 0 or less is treated as LegacyVersion. For
            ' example, DataVersion 0 with DataLoaded set resolves to version 1 with all feature
            ' flags false, while an unloaded client gets None() and IsResolved false.
            Return New ServiceCapabilities(If(oClient.DataVersion > 0, oClient.DataVersion, LegacyVersion), True)
        End Function
    End Class

    ''' <summary>
    ''' One dnetc_DaemonCtrl service instance as seen by this controller
    ''' client. A client either points at this Ctrl's local service
    ''' ("This PC" / "127.0.0.1") or at a remote one.
    ''' </summary>
    Public Class ServiceClient
        Public Property IP As String = ""
        ''' <summary>The name used for this service throughout the Ctrl's UI.</summary>
        Public Property DisplayName As String = ""
        Public Property PcName As String = ""
        Public Property ServiceVersion As String = ""
        Public Property CoreVersion As String = ""
        Public Property DataVersion As Integer
        Public Property Hosted As HostedMode = HostedMode.Unknown
        Public Property DNET_Path As String = ""
        Public Property DNET_Id As String = ""
        Public Property DNET_ExeName As String = ""
        Public Property DNET_Version As String = ""
        Public Property DNET_State As String = ""
        Public Property CtrlRunning As Boolean
        Public Property Data As New ServiceData
        Public Property Setting As New ServiceSetting
        Public Property Project As CrunchType = CrunchType.all
        Public Property DataLoaded As Boolean
        Public Property Response As ServiceResponse = ServiceResponse.olddata
        Public Property LastFailure As String = ""
        ''' <summary>
        ''' MinValue stays until a caller sets the time.
        ''' </summary>
        Public Property LastUpdatedUtc As DateTime = DateTime.MinValue
        Public Property WorkLines As List(Of String) = New List(Of String)

        ''' <summary>The capabilities of this service, negotiated from its
        ''' DataVersion. Always resolve Ctrl features through this instead of
        ''' comparing raw version numbers.</summary>
        Public ReadOnly Property Capabilities As ServiceCapabilities
            Get
                ' A new instance is built on every read, so the result always follows the current
                ' DataVersion and DataLoaded. Callers that hold an old instance will not see later
                ' changes.
                Return ServiceCapabilities.ForClient(Me)
            End Get
        End Property

        ''' <summary>True for the service running on this very PC ("This PC");
        ''' the comparison also accepts localhost and the blank IP, which is sent to 127.0.0.1.</summary>
        Public ReadOnly Property IsLocal As Boolean
            Get
                Return String.IsNullOrWhiteSpace(IP) OrElse String.Equals(IP, "127.0.0.1", StringComparison.Ordinal) OrElse String.Equals(IP, "localhost", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>Resets everything that is heard from the service, so that
        ''' no information from a previous run of the service is kept.</summary>
        Public Sub ResetTransient()
            ServiceVersion = ""
            PcName = ""
            CoreVersion = ""
            DataVersion = 0
            Hosted = HostedMode.Unknown
            DNET_State = ""
            DNET_Path = ""
            DNET_ExeName = ""
            DNET_Id = ""
            DNET_Version = ""
            CtrlRunning = False
            ' Clearing DataLoaded makes Capabilities fall back to None() until the service is
            ' heard from again. IP, DisplayName, Data, Setting, Project, WorkLines and
            ' LastUpdatedUtc are not touched here.
            DataLoaded = False
            LastFailure = ""
            Response = ServiceResponse.olddata
        End Sub
    End Class
#End Region
