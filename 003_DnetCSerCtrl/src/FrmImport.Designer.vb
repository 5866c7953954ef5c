<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmImport
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(12, 12)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(456, 36)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = "Pick the dnetc client executable on this PC. The local controller service then uses its folder and name."
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(12, 54)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(160, 28)
        Me.btnSelect.TabIndex = 1
        Me.btnSelect.Text = "Select client exe..."
        Me.btnSelect.UseVisualStyleBackColor = True
        '
        'lblResult
        '
        Me.lblResult.Location = New System.Drawing.Point(12, 90)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(456, 36)
        Me.lblResult.TabIndex = 2
        '
        'FrmImport
        '
        Me.ClientSize = New System.Drawing.Size(480, 136)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.btnSelect)
        Me.Controls.Add(Me.lblInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmImport"
        Me.ShowIcon = False
        Me.Text = "Import local client"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblInfo As Label
    Friend WithEvents btnSelect As Button
    Friend WithEvents lblResult As Label
End Class
