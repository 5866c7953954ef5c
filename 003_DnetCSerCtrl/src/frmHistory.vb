''' <summary>
''' Opens at the main form's location and shows the application title, full four-part version and a
''' fixed history note.
''' </summary>
Public Class frmHistory

    Private Sub FrmHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Location = FrmMain.Location
        txtHistory.Text = My.Application.Info.Title & " " & VersionX(True) & Environment.NewLine & Environment.NewLine &
                          "The version history is not recorded."
    End Sub

End Class
