<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLogViewer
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLogViewer))
        Me.btnDebug = New System.Windows.Forms.Button()
        Me.chkAutoReload = New System.Windows.Forms.CheckBox()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ss1lbl1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss1lbl2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnDebug
        '
        Me.btnDebug.Location = New System.Drawing.Point(501, 1)
        Me.btnDebug.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDebug.Name = "btnDebug"
        Me.btnDebug.Size = New System.Drawing.Size(100, 28)
        Me.btnDebug.TabIndex = 0
        Me.btnDebug.Text = "Debug"
        Me.ToolTip1.SetToolTip(Me.btnDebug, "Show debug window")
        Me.btnDebug.UseVisualStyleBackColor = True
        '
        'chkAutoReload
        '
        Me.chkAutoReload.AutoSize = True
        Me.chkAutoReload.Location = New System.Drawing.Point(13, 6)
        Me.chkAutoReload.Margin = New System.Windows.Forms.Padding(4)
        Me.chkAutoReload.Name = "chkAutoReload"
        Me.chkAutoReload.Size = New System.Drawing.Size(357, 20)
        Me.chkAutoReload.TabIndex = 1
        Me.chkAutoReload.Text = "Auto reload the log every 10 seconds (!!CPU intensive!!)"
        Me.ToolTip1.SetToolTip(Me.chkAutoReload, "Auto reload the logfile")
        Me.chkAutoReload.UseVisualStyleBackColor = True
        '
        'lstLog
        '
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.ItemHeight = 16
        Me.lstLog.Location = New System.Drawing.Point(0, 34)
        Me.lstLog.Margin = New System.Windows.Forms.Padding(4)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(707, 308)
        Me.lstLog.TabIndex = 2
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(393, 1)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(100, 28)
        Me.btnRefresh.TabIndex = 3
        Me.btnRefresh.Text = "Refresh"
        Me.ToolTip1.SetToolTip(Me.btnRefresh, "Manually refresh the list")
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 10000
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ss1lbl1, Me.ss1lbl2})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 391)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 19, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(917, 26)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ss1lbl1
        '
        Me.ss1lbl1.Name = "ss1lbl1"
        Me.ss1lbl1.Size = New System.Drawing.Size(48, 20)
        Me.ss1lbl1.Text = "#0 :: 0"
        Me.ss1lbl1.ToolTipText = "On what line are you of how many lines"
        '
        'ss1lbl2
        '
        Me.ss1lbl2.Name = "ss1lbl2"
        Me.ss1lbl2.Size = New System.Drawing.Size(153, 20)
        Me.ss1lbl2.Text = "ToolStripStatusLabel1"
        Me.ss1lbl2.ToolTipText = "Error messages can appear here"
        '
        'FrmLogViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(917, 417)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.lstLog)
        Me.Controls.Add(Me.chkAutoReload)
        Me.Controls.Add(Me.btnDebug)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FrmLogViewer"
        Me.Text = "Real time Log Viewer"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnDebug As Button
    Friend WithEvents chkAutoReload As CheckBox
    Friend WithEvents lstLog As ListBox
    Friend WithEvents btnRefresh As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ss1lbl1 As ToolStripStatusLabel
    Friend WithEvents ss1lbl2 As ToolStripStatusLabel
    Friend WithEvents ToolTip1 As ToolTip
End Class
