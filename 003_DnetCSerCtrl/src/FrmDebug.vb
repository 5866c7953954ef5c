Public Class FrmDebug

    ' The work lines come with the main window's polls while this window is open (DebugOpen);
    ' the timer only shows the latest of them.
    Private Sub FrmDebug_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Location = FrmMain.Location
        FrmMain.DebugOpen = True
        ShowWorkLines()
    End Sub

    Private Sub FrmDebug_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        FrmMain.DebugOpen = False
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ShowWorkLines()
    End Sub

    Private Sub ShowWorkLines()
        Me.Text = "Debug - work lines of " & CurrentClient.IP
        Dim sText As String = String.Join(Environment.NewLine, WorkLines)
        ' Only a change is written, so the scroll position stays put.
        If txtWorkLines.Text <> sText Then txtWorkLines.Text = sText
    End Sub

End Class
