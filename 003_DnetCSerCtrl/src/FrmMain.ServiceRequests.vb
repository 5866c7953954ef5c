' Runs the form's requests to the controller service on client PCs: listing buffer files,
' uploading a new service executable and restarting it, single-client and fleet polling, sending
' commands, and downloading service files into the logs folder. Each request reads the address
' from ModServiceFunctions.CurrentClient when it starts and keeps it across its awaits. Failures
' come back as a reply whose Ok is false and whose Failure text is logged and shown in a message
' box. The two poll routines share the _polling flag and the refresh menu item, so only one poll
' round runs at a time.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' UpdateServiceAsync turns this item off while an upload and restart are in flight and turns
    ''' it back on afterwards.
    ''' </summary>
    Friend WithEvents MnuUpdateService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuServiceInstall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuServiceUnstall As System.Windows.Forms.ToolStripMenuItem

#Region " Buffer list and Update service "

    ''' <summary>
    ''' The reply carries a count under "Files" and the names under "File_1" to "File_n". For
    ''' example, Files=3 with File_2 empty lists two names.
    ''' </summary>
    Private Async Function ShowBufferListAsync() As Task
        Dim reply As ServiceReply = Await DnetcServiceClient.SendAsync(
            ModServiceFunctions.CurrentClient.IP, "bufferlist", CancellationToken.None, True)

        If Not reply.Ok Then
            Logging.WriteLine(reply.Failure)
            MessageBox.Show(reply.Failure, "Get buffer list",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
        End If

        ' A missing "Files" key falls back to 0, so it gets the same "no buffer files" message as
        ' an empty buffer.
        Dim n As Integer = reply.iValue("Files", 0)
        If (n <= 0) Then
            MessageBox.Show("There are no buffer files on that PC.", "Buffer list",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        Dim lines As New List(Of String)
        For i As Integer = 1 To n
            Dim name As String = reply.sValue("File_" & i, "")
            ' Blank entries are skipped, so the list can be shorter than n. If every entry is
            ' blank, the dialog shows only its header.
            If (name.Length > 0) Then
                lines.Add("  " & name)
            End If
        Next

        MessageBox.Show("Buffer files on " & ModServiceFunctions.CurrentClient.IP & ":" &
            Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, lines),
            "Buffer list", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Function

    Private Async Function UpdateServiceAsync() As Task
        ' The host is read once, so the upload and the "updateme" command go to the same machine
        ' even if the selection changes while either is awaited.
        Dim host As String = ModServiceFunctions.CurrentClient.IP

        ' The controller service executable to send, picked in a dialog
        ' of its own that defaults to the controller exe.
        Dim sSrc As String

        Using dlg As New OpenFileDialog()
            dlg.Title = "Select the controller service executable to send to " & host
            dlg.Filter =
                "Controller service (Dnetc_Ctrl_Service.exe)|Dnetc_Ctrl_Service.exe|" &
                "Executables (*.exe)|*.exe"
            dlg.InitialDirectory = Application.StartupPath
            dlg.CheckFileExists = True

            ' Cancelling the file dialog, or answering No below, returns before anything is sent.
            If (dlg.ShowDialog() <> DialogResult.OK) Then Exit Function
            sSrc = dlg.FileName

            If (MessageBox.Show("Send" & Environment.NewLine &
                    "  " & sSrc & Environment.NewLine &
                    "to " & host & " and restart its controller service with it?" &
                    Environment.NewLine & Environment.NewLine &
                    "The service will be unreachable for a moment.",
                    "Update controller service", MessageBoxButtons.YesNo,
                    MessageBoxIcon.Exclamation) <> DialogResult.Yes) Then
                Exit Function
            End If

            ' The Finally below re-enables the item on every exit, including the early Exit
            ' Function after a failed upload. It checks IsDisposed because the form may have
            ' closed during an await.
            MnuUpdateService.Enabled = False
            Try
                ' Step 1: copy the new controller exe over to the service.
                Dim up As ServiceReply = Await DnetcServiceClient.UploadExeAsync(
                    host, sSrc, CancellationToken.None)

                If Not up.Ok Then
                    MessageBox.Show("Upload failed:" & Environment.NewLine & up.Failure,
                        "Update controller service", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End If

                ' Step 2: tell the service to apply it and restart. The
                ' restart may drop the connection, so an unreachable
                ' service or a timeout here counts as success.
                Dim go As ServiceReply = Await DnetcServiceClient.CommandAsync(
                    host, "updateme", CancellationToken.None)

                ' Any other transport failure, or a reply the service refused, falls through to
                ' the warning.
                If (go.Ok OrElse go.Transport = TransportStatus.Unreachable OrElse
                    go.Transport = TransportStatus.Timeout) Then
                    MessageBox.Show(
                        "Sent and applied. The service is restarting; give it a few seconds.",
                        "Update controller service", MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
                Else
                    MessageBox.Show(
                        "The service refused the update:" & Environment.NewLine & go.Failure,
                        "Update controller service", MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
                End If

            Finally
                If (Not IsDisposed) Then MnuUpdateService.Enabled = True
            End Try
        End Using
    End Function

#End Region

#Region " Polling "

#Region " SINGLE "

    ' One poll round against the selected client.
    Private Async Function PollSelectedAsync() As Task
        ' The flag is set before the first await, so a second call on the UI thread while a round
        ' is running returns at once instead of queuing.
        If (_polling) Then Return
        _polling = True
        mnuCtrlRefresh.Enabled = False

        Try
            Dim token As CancellationToken = NewPollToken()

            ' DebugOpen is passed through to the fetcher along with the selected client and the
            ' new token.
            Dim fo As FetchOutcome = Await DnetcClientFetcher.FetchAsync(
                ModServiceFunctions.CurrentClient, DebugOpen, token)

            ' If the poll was cancelled the fetched data no longer
            ' matches whatever is selected. Bail out.
            If (token.IsCancellationRequested OrElse Me.IsDisposed) Then Return

            ' On a failed fetch the render, balloon, flush-window and HTML steps are all skipped.
            If (Not fo.Ok) Then
                ShowPollFailure(fo)
                Return
            End If

            If (fo.VersionWarning.Length > 0) Then Logging.WriteLine(fo.VersionWarning)

            ' These steps run only after a successful fetch that was not cancelled, back on the UI
            ' thread after the await.
            RenderSingleClient()
            HandleBalloon()
            CheckMegaFlushWindow()
            WriteHtmlIfWanted()

        Catch ex As OperationCanceledException
            ' Poll cancelled.
        Finally
            ' This runs on every exit path: early Return, cancellation or success. Without it,
            ' polling would stay locked out for good.
            _polling = False
            If (Not Me.IsDisposed) Then
                mnuCtrlRefresh.Enabled = True
                ' Re-evaluate the service menu for the now-current client.
                UpdateServiceMenu()
            End If
        End Try
    End Function

#End Region

#Region " FLEET "

    ' One fleet round: the local service plus every saved net PC.
    Private Async Function PollFleetAsync() As Task
        If (_polling) Then Return
        _polling = True
        mnuCtrlRefresh.Enabled = False

        Try
            Dim token As CancellationToken = NewPollToken()

            Dim clients As New List(Of ServiceClient)
            ' The local service always goes first in the list, addressed as 127.0.0.1. Then each
            ' saved net PC follows in CtrlSettings order.
            clients.Add(ModServiceFunctions.GetOrAddClient("127.0.0.1"))

            For Each PC As NetPcEntry In CtrlSettings.NetPcs
                Dim sc As ServiceClient = ModServiceFunctions.GetOrAddClient(PC.Host)
                ' The saved name is copied onto the client on every round, so a rename in the
                ' settings shows up on the next poll.
                sc.DisplayName = PC.Name
                clients.Add(sc)
            Next

            Await DnetcClientFetcher.FetchManyAsync(clients, token)

            If (token.IsCancellationRequested OrElse Me.IsDisposed) Then Return

            ' The totals are kept in _totals as well as rendered, so they outlive this round.
            _totals = FleetTotals.FromClients(clients)
            RenderFleet(_totals)
            WriteHtmlIfWanted()

        Catch ex As OperationCanceledException
        Finally
            _polling = False
            ' Unlike the single poll, this does not re-evaluate the service menu.
            If (Not Me.IsDisposed) Then mnuCtrlRefresh.Enabled = True
        End Try
    End Function

#End Region

#End Region

#Region " Commands and the service menu "

    ' Sends a command to the selected client, shows its reply or the
    ' failure and, if asked, refreshes the data afterwards.
    Public Async Function CommandAsync(ByVal sCommand As String,
                                        ByVal sTitle As String,
                                        Optional ByVal bRefreshAfter As Boolean = True) As Task(Of ServiceReply)

        ' The address is captured before the await, so the log line and any refresh refer to the
        ' machine the command was sent to.
        Dim sIP As String = ModServiceFunctions.CurrentClient.IP

        Dim reply As ServiceReply = Await DnetcServiceClient.CommandAsync(
            sIP, sCommand, CancellationToken.None)

        ' A failed command never triggers the refresh, even when bRefreshAfter is True. The reply
        ' is still returned so the caller can inspect Transport or Failure.
        If Not reply.Ok Then
            Logging.WriteLine("Command " & sCommand & " on " & sIP & ": " & reply.Failure)
            MessageBox.Show(reply.Failure, sTitle,
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return reply
        End If
        Dim result As String = ReplyText(reply)
        ' An empty reply text shows no box, but the refresh below still runs.
        If (result.Length > 0) Then
            MessageBox.Show(result, sTitle,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        If (bRefreshAfter) Then RefreshData()
        Return reply
    End Function

    ' Downloads a service file, saves it in Logs and offers to open it.
    Private Async Function DownloadAndOfferAsync(ByVal sCommand As String, ByVal sFallbackName As String, ByVal sTitle As String) As Task
        Dim sIP As String = ModServiceFunctions.CurrentClient.IP

        ' Save beside the other logs and let the user look at it.
        Dim sLogs As String = Path.Combine(Application.StartupPath, "logs")
        Try
            ' If the folder cannot be created, nothing is downloaded and the error is both dumped
            ' to file and shown.
            If (Not Directory.Exists(sLogs)) Then Directory.CreateDirectory(sLogs)
        Catch ex As Exception
            Logging.DumpStringTofile(ex, "FrmMain: create logs folder", "")
            MessageBox.Show("Could not create the logs folder:" & Environment.NewLine &
                ex.Message, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try

        ' The client's address goes in the filename so reports from
        ' several machines don't collide.
        Dim sSafe As String = String.Join("_", sIP.Split(Path.GetInvalidFileNameChars()))
        Dim sFile As String = Path.Combine(sLogs, sSafe & "_" & sFallbackName)

        ' The target path is built before the download, so the service writes straight to the file
        ' that is offered below.
        Dim dl As ServiceDownload = Await DnetcServiceClient.DownloadAsync(
            sIP, sCommand, sFile, CancellationToken.None)

        If Not dl.Ok Then
            Logging.WriteLine(dl.Failure)
            MessageBox.Show(dl.Failure, sTitle,
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
        End If

        ' The byte count is formatted with the user's culture. For example, 12345 appears as
        ' "12,345" under en-US.
        If (MessageBox.Show(sFile & Environment.NewLine &
                "(" & dl.Bytes.ToString("#,##0", Globalization.CultureInfo.CurrentCulture) & " bytes) downloaded." &
                Environment.NewLine & "Open it now?",
                sTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
            Try
                ' UseShellExecute hands the file to the shell's associated program. On .NET Core
                ' and later the default is False, which would fail for a non-executable file.
                Process.Start(New ProcessStartInfo(sFile) With {.UseShellExecute = True})
            Catch ex As Exception
                Logging.DumpStringTofile(ex, "FrmMain: open downloaded file", "")
                MessageBox.Show("Could not open the file:" & Environment.NewLine &
                    ex.Message, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Function

#End Region

End Class
