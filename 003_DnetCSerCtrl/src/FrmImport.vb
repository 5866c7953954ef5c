Imports System.IO

Public Class FrmImport

    Private Sub FrmImport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Location = FrmMain.Location
        lblResult.Text = ""
    End Sub

    ' The user picks the client's exe; its folder and its name go to the local controller.
    Private Async Sub BtnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        Dim sExe As String
        Using dlg As New OpenFileDialog()
            dlg.Title = "Select the dnetc client executable on this PC"
            dlg.Filter = "Executables (*.exe)|*.exe|All files (*.*)|*.*"
            dlg.CheckFileExists = True
            If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
            sExe = dlg.FileName
        End Using

        ' Kept off while both requests are out, so a second click cannot mix its settings with
        ' this pair.
        btnSelect.Enabled = False
        Try
            ' The folder goes out first as "clientpath" and the bare name as "clientexe" only if
            ' that succeeded, so a failure stops after the first step; e.g. C:\dnetc\dnetc.exe
            ' sends C:\dnetc, then dnetc.
            Dim oReply As ServiceReply = Await DnetcServiceClient.SetSettingAsync("127.0.0.1", "clientpath", Path.GetDirectoryName(sExe))
            If oReply.Ok Then oReply = Await DnetcServiceClient.SetSettingAsync("127.0.0.1", "clientexe", Path.GetFileNameWithoutExtension(sExe))
            ' The form may have been closed during the awaits; a disposed form's labels are left
            ' alone.
            If IsDisposed Then Exit Sub
            If oReply.Ok Then
                lblResult.Text = "Saved: the local controller takes " & sExe & " when it starts again or its current client is gone"
                ' Polls at once and restarts the countdown.
                FrmMain.RefreshData()
            Else
                FrmMain.Logging.WriteLine("FrmImport: " & oReply.Failure)
                lblResult.Text = oReply.Failure
            End If
        Finally
            If Not IsDisposed Then btnSelect.Enabled = True
        End Try
    End Sub

End Class
