' On load the form sits at the main form's position and builds a text summary of the client's
' progress towards its mega flush date; any exception while building it is logged and its message
' shown in the label instead. The summary pairs a progress bar over a window of at least 90 days
' with a projection that adds stats units earned at the latest key rate to those already done.
Imports System.Globalization
Imports System.Text

Public Class FrmMegaFlush

    Private Sub FrmMegaFlush_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Location = FrmMain.Location

        Try
            Render()
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmMegaFlush: Load", "")
            lblMfInfo.Text = "Could not work out the mega flush figures." & Environment.NewLine & ex.Message
        End Try
    End Sub

    ''' <summary>Shows where the client is within the megaflush window and,
    ''' from the current key rate, roughly how many stats units the
    ''' client will have reached by the megaflush date.</summary>
    Private Sub Render()
        Dim setting As ServiceSetting = CurrentClient.Setting
        Dim data As ServiceData = CurrentClient.Data

        If Not CurrentClient.DataLoaded Then
            lblMfInfo.Text = "No client data loaded yet."
            pgbMf.Maximum = 1
            pgbMf.Value = 0
            Exit Sub
        End If

        ' Whole days to the date, rounded up and clamped at zero once it has passed: a date 30
        ' days ahead gives 30, yesterday gives 0.
        Dim daysLeft As Integer = CInt(Math.Max(0.0,
            Math.Ceiling((setting.MegaFlushdate.Date - Date.Today).TotalDays)))
        ' The window is never shorter than 90 days, so 30 days left shows as day 60 of 90; with
        ' more than 90 left the window equals daysLeft and the bar stays at 0.
        Dim totalDays As Integer = Math.Max(90, daysLeft)

        UiHelpers.SetProgress(pgbMf, totalDays - daysLeft, totalDays)

        Dim suPerDay As Double = SusPerDay(data.LastRateKeysPs)
        ' Without a positive rate or with no days left, the projection is just the units already
        ' done.
        Dim projectedSus As Long = data.SusDone
        If suPerDay > 0 AndAlso daysLeft > 0 Then
            Dim projected As Double = suPerDay * daysLeft + data.SusDone
            ' Caps the value before conversion, since CLng throws on a Double beyond the Long
            ' range.
            projectedSus = If(projected >= Long.MaxValue, Long.MaxValue, CLng(projected))
        End If

        Dim sb As New StringBuilder

        If daysLeft = 0 Then
            sb.AppendLine("The mega flush date (" & setting.MegaFlushdate.ToString("dd MMMM yy", CultureInfo.CurrentCulture) & ") has been reached.")
        Else
            sb.AppendLine("Day " & (totalDays - daysLeft) &
                " of a mega flush running to " & setting.MegaFlushdate.ToString("dd MMMM yy", CultureInfo.CurrentCulture) &
                " - " & daysLeft & " day" & If(daysLeft = 1, "", "s") & " to go.")
        End If

        If data.LastRateKeysPs <= 0 Then
            sb.AppendLine("No current key rate, so no projection is possible.")
            sb.AppendLine("Buffer-out holds " & data.SusDone.ToString("#,##0", CultureInfo.CurrentCulture) & " stats units.")
        Else
            sb.AppendLine("At " & FormatKeyRate(data.LastRateKeysPs, "k") & " (" &
                suPerDay.ToString("#,##0", CultureInfo.CurrentCulture) & " SU's a day)")
            sb.AppendLine("you should reach roughly " & projectedSus.ToString("#,##0", CultureInfo.CurrentCulture) & " stats units,")
            sb.AppendLine("from the " & data.SusDone.ToString("#,##0", CultureInfo.CurrentCulture) & " already in buffer-out.")
        End If

        If setting.MegaFlushOutEnabled Then
            sb.AppendLine()
            sb.AppendLine("Buffer-out will be renamed at " &
                (setting.MegaFlushOut * 1000000L).ToString("#,##0", CultureInfo.CurrentCulture) & " SU's.")
        End If

        lblMfInfo.Text = sb.ToString().TrimEnd()
    End Sub

End Class
