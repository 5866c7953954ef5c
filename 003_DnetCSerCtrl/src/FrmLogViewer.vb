Imports System.IO
Imports System.Threading

Public Class FrmLogViewer

    ' Each refresh downloads the log into this scratch file; it is
    ' deleted when the form closes.
    Private ReadOnly _scratchFile As String = Path.Combine(Application.StartupPath, "logs",
                                                           "logview_" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".tmp")

    Private _lineSelected As Integer = -1   'Last selected line
    Private _busy As Boolean                'True while a download is in flight
    Private _lastSignature As String = ""   'Last line count + last line

    Private _cancel As New CancellationTokenSource

    ' The logfile is downloaded through DnetcServiceClient ("getlog"),
    ' so while viewing the log there is no chance of concurrent access to the
    ' local dnetc.log file that the program itself is using.

    Private Sub FrmLogViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Location = FrmMain.Location
        ss1lbl2.Text = ""

        Me.Text = "Real time Log Viewer - " & CurrentClient.IP

        ' Size the list before the first fill.
        FrmLogViewer_Resize(Me, e)

        BeginRefresh()
    End Sub

    ' When the form gets resized, make the list fill the window
    Private Sub FrmLogViewer_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Minimized, the client size drops to zero and would give a negative list size.
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub

        lstLog.Width = Me.ClientSize.Width - lstLog.Left
        lstLog.Height = Me.ClientSize.Height - lstLog.Top - StatusStrip1.Height
    End Sub

    'When the form is closing, a running download is cancelled and the scratch file removed
    Private Sub FrmLogViewer_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' The window must still close if the source is already disposed.
            _cancel.Cancel()
        Catch ex As ObjectDisposedException
        End Try
        Try
            ' A scratch file that cannot be deleted is only left behind.
            If File.Exists(_scratchFile) Then File.Delete(_scratchFile)
        Catch
        End Try
    End Sub

    'When checked auto reload is set to initiate a function every 10 seconds
    Private Sub ChkAutoReload_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoReload.CheckedChanged
        Timer1.Enabled = chkAutoReload.Checked
        ' Checking refreshes at once instead of waiting for the first tick.
        If chkAutoReload.Checked Then BeginRefresh()
    End Sub

    'Automatic timer function to refresh the given file every 10 seconds
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        BeginRefresh()
    End Sub

    'Clicking the refresh button initiates this function
    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        BeginRefresh()
    End Sub

    'Debug button to call the debug window
    Private Sub BtnDebug_Click(sender As Object, e As EventArgs) Handles btnDebug.Click
        FrmDebug.Show()
        FrmDebug.BringToFront()
    End Sub

    'When an item in the listbox is selected line and line lenght information is written to the statusbar
    Private Sub LstLog_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstLog.SelectedIndexChanged
        ' With no selection, SelectedIndex is -1 and this shows "#0".
        ss1lbl1.Text = "#" & (lstLog.SelectedIndex + 1) & " :: " & lstLog.Items.Count

        ' Refilling the list fires this event, and Clear alone would report index -1. Skipping
        ' while busy keeps _lineSelected as the user's own choice.
        If _busy Then Exit Sub
        _lineSelected = lstLog.SelectedIndex
    End Sub

    ' Starts downloading a fresh copy of the logfile, then shows it.
    ' Never overlaps itself: one refresh in flight at a time.
    Private Sub BeginRefresh()
        ' A refresh requested while one is running is dropped, not queued.
        If _busy Then Exit Sub
        UiHelpers.Observe(RefreshLogAsync(),
            Sub(ex) FrmMain.Logging.DumpStringTofile(ex, "FrmLogViewer: RefreshLogAsync", ""))
    End Sub

    'Show line information and decide to show in the end or to show on the last selected line
    Private Sub ShowLines(sLines As String())
        ' Clearing the signature means the next non-empty log is always redrawn.
        If sLines Is Nothing OrElse sLines.Length = 0 Then
            lstLog.Items.Clear()
            _lastSignature = ""
            ss1lbl2.Text = "Log file empty"
            Exit Sub
        End If

        'Only touch the listbox when the log actually changed, otherwise it
        'would reset the scroll position on every poll
        Dim sig As String = sLines.Length & "|" & sLines(sLines.Length - 1)
        ' The signature only sees the line count and the last line. An edit elsewhere that keeps
        ' both unchanged is not redrawn.
        If sig = _lastSignature Then
            ss1lbl2.Text = ""
            Exit Sub
        End If
        _lastSignature = sig

        'Follow the end of the log only when the user was already there
        Dim atEnd As Boolean = (_lineSelected < 0) OrElse (_lineSelected >= lstLog.Items.Count - 1)

        ' atEnd must be worked out before this point, because it compares against the old item
        ' count.
        lstLog.BeginUpdate()
        Try
            lstLog.Items.Clear()
            lstLog.Items.AddRange(sLines)
        Finally
            lstLog.EndUpdate()
        End Try

        ' If the log shrank below the saved selection, jump to the last line instead.
        If atEnd OrElse _lineSelected >= lstLog.Items.Count Then
            lstLog.SelectedIndex = lstLog.Items.Count - 1
        Else
            lstLog.SelectedIndex = _lineSelected
        End If
        ' The busy flag kept the handler from saving this, so the next refresh compares against it.
        _lineSelected = lstLog.SelectedIndex
        ss1lbl2.Text = ""
    End Sub

    ' Downloads the log via the service into the scratch file, then shows it.
    Private Async Function RefreshLogAsync() As Task
        _busy = True
        btnRefresh.Enabled = False
        Try
            Dim download As ServiceDownload =
                Await DnetcServiceClient.DownloadAsync(CurrentClient.IP, "getlog", _scratchFile, _cancel.Token)
            ' The form may have closed during the await. Touching its controls after disposal
            ' would throw, so stop here.
            If _cancel.IsCancellationRequested OrElse IsDisposed Then Exit Function

            If Not download.Ok Then
                ss1lbl2.Text = download.Failure
                FrmMain.Logging.WriteLine("FrmLogViewer: " & download.Failure)
                ' Unchecking also disables Timer1 through CheckedChanged, so a failing service is
                ' not polled every 10 seconds.
                chkAutoReload.Checked = False

                Exit Function
            End If

            If Not File.Exists(_scratchFile) Then
                ss1lbl2.Text = "No log file received"
                Exit Function
            End If

            Dim sLines As String()
            Try
                sLines = File.ReadAllLines(_scratchFile)
            Catch ex As Exception
                FrmMain.Logging.DumpStringTofile(ex, "FrmLogViewer: ReadAllLines", "")
                ss1lbl2.Text = "Could not read the downloaded log"
                Exit Function
            End Try

            ShowLines(sLines)
        Finally
            ' This runs on every early exit too, so the next refresh is never blocked.
            _busy = False
            If Not IsDisposed Then btnRefresh.Enabled = True
        End Try
    End Function

End Class
