<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDebug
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
        Me.components = New System.ComponentModel.Container()
        Me.txtWorkLines = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'txtWorkLines
        '
        Me.txtWorkLines.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWorkLines.Multiline = True
        Me.txtWorkLines.Name = "txtWorkLines"
        Me.txtWorkLines.ReadOnly = True
        Me.txtWorkLines.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtWorkLines.TabIndex = 0
        Me.txtWorkLines.WordWrap = False
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 2000
        '
        'FrmDebug
        '
        Me.ClientSize = New System.Drawing.Size(640, 300)
        Me.Controls.Add(Me.txtWorkLines)
        Me.Name = "FrmDebug"
        Me.ShowIcon = False
        Me.Text = "Debug"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtWorkLines As TextBox
    Friend WithEvents Timer1 As Timer
End Class
