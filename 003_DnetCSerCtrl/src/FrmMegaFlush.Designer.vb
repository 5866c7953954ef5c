<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMegaFlush
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pgbMf = New System.Windows.Forms.ProgressBar()
        Me.lblMfInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'pgbMf
        '
        Me.pgbMf.Location = New System.Drawing.Point(16, 15)
        Me.pgbMf.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.pgbMf.Name = "pgbMf"
        Me.pgbMf.Size = New System.Drawing.Size(543, 37)
        Me.pgbMf.TabIndex = 0
        '
        'lblMfInfo
        '
        Me.lblMfInfo.AutoSize = True
        Me.lblMfInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMfInfo.Location = New System.Drawing.Point(12, 60)
        Me.lblMfInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMfInfo.Name = "lblMfInfo"
        Me.lblMfInfo.Size = New System.Drawing.Size(59, 20)
        Me.lblMfInfo.TabIndex = 1
        Me.lblMfInfo.Text = "Label1"
        '
        'FrmMegaFlush
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(575, 123)
        Me.Controls.Add(Me.lblMfInfo)
        Me.Controls.Add(Me.pgbMf)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmMegaFlush"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Megaflush Info"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pgbMf As ProgressBar
    Friend WithEvents lblMfInfo As Label
End Class
