Public Class FrmInfo

    Public Enum Lang
        English
    End Enum

    ''' <summary>The language of the About text; English is the only one.</summary>
    Public Property Language As Lang = Lang.English

    Private Sub FrmInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Location = FrmMain.Location
        Me.Text = "About " & My.Application.Info.Title
        lblInfo.Text = My.Application.Info.Title & Environment.NewLine & "Version " & VersionX(True)
    End Sub

End Class
