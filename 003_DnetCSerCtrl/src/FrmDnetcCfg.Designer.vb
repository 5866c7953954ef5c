<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDnetcCfg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabParams = New System.Windows.Forms.TabPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbCrunchoMeter = New System.Windows.Forms.ComboBox()
        Me.txtId = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TabPU = New System.Windows.Forms.TabPage()
        Me.TabRc5 = New System.Windows.Forms.TabPage()
        Me.lblRc5Wus = New System.Windows.Forms.Label()
        Me.hsbRc5Wus = New System.Windows.Forms.HScrollBar()
        Me.cmbRc5Core = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.hsbRc5PacketSize = New System.Windows.Forms.HScrollBar()
        Me.lblRc5PacketSize = New System.Windows.Forms.Label()
        Me.TabOgr = New System.Windows.Forms.TabPage()
        Me.lblOgrWus = New System.Windows.Forms.Label()
        Me.hsbOgrWus = New System.Windows.Forms.HScrollBar()
        Me.cmbOgrCore = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TabLog = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtLogFile = New System.Windows.Forms.TextBox()
        Me.cmbLogType = New System.Windows.Forms.ComboBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TabControl1.SuspendLayout()
        Me.TabParams.SuspendLayout()
        Me.TabRc5.SuspendLayout()
        Me.TabOgr.SuspendLayout()
        Me.TabLog.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabParams)
        Me.TabControl1.Controls.Add(Me.TabPU)
        Me.TabControl1.Controls.Add(Me.TabRc5)
        Me.TabControl1.Controls.Add(Me.TabOgr)
        Me.TabControl1.Controls.Add(Me.TabLog)
        Me.TabControl1.Location = New System.Drawing.Point(16, 15)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.ShowToolTips = True
        Me.TabControl1.Size = New System.Drawing.Size(380, 149)
        Me.TabControl1.TabIndex = 0
        '
        'TabParams
        '
        Me.TabParams.Controls.Add(Me.Label4)
        Me.TabParams.Controls.Add(Me.cmbCrunchoMeter)
        Me.TabParams.Controls.Add(Me.txtId)
        Me.TabParams.Controls.Add(Me.Label3)
        Me.TabParams.Location = New System.Drawing.Point(4, 25)
        Me.TabParams.Margin = New System.Windows.Forms.Padding(4)
        Me.TabParams.Name = "TabParams"
        Me.TabParams.Padding = New System.Windows.Forms.Padding(4)
        Me.TabParams.Size = New System.Drawing.Size(372, 120)
        Me.TabParams.TabIndex = 0
        Me.TabParams.Text = "Parameters"
        Me.TabParams.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 43)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(98, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Crunch-o-meter"
        '
        'cmbCrunchoMeter
        '
        Me.cmbCrunchoMeter.FormattingEnabled = True
        Me.cmbCrunchoMeter.Items.AddRange(New Object() {"Auto-sense", "Disabled", "Absolute", "Relative", "Live-rate"})
        Me.cmbCrunchoMeter.Location = New System.Drawing.Point(121, 39)
        Me.cmbCrunchoMeter.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbCrunchoMeter.Name = "cmbCrunchoMeter"
        Me.cmbCrunchoMeter.Size = New System.Drawing.Size(160, 24)
        Me.cmbCrunchoMeter.TabIndex = 2
        '
        'txtId
        '
        Me.txtId.Location = New System.Drawing.Point(121, 7)
        Me.txtId.Margin = New System.Windows.Forms.Padding(4)
        Me.txtId.Name = "txtId"
        Me.txtId.Size = New System.Drawing.Size(160, 22)
        Me.txtId.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 11)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(23, 16)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "ID:"
        '
        'TabPU
        '
        Me.TabPU.Location = New System.Drawing.Point(4, 25)
        Me.TabPU.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPU.Name = "TabPU"
        Me.TabPU.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPU.Size = New System.Drawing.Size(372, 120)
        Me.TabPU.TabIndex = 1
        Me.TabPU.Text = "Processor"
        Me.TabPU.UseVisualStyleBackColor = True
        '
        'TabRc5
        '
        Me.TabRc5.Controls.Add(Me.lblRc5Wus)
        Me.TabRc5.Controls.Add(Me.hsbRc5Wus)
        Me.TabRc5.Controls.Add(Me.cmbRc5Core)
        Me.TabRc5.Controls.Add(Me.Label5)
        Me.TabRc5.Controls.Add(Me.hsbRc5PacketSize)
        Me.TabRc5.Controls.Add(Me.lblRc5PacketSize)
        Me.TabRc5.Location = New System.Drawing.Point(4, 25)
        Me.TabRc5.Margin = New System.Windows.Forms.Padding(4)
        Me.TabRc5.Name = "TabRc5"
        Me.TabRc5.Padding = New System.Windows.Forms.Padding(4)
        Me.TabRc5.Size = New System.Drawing.Size(372, 120)
        Me.TabRc5.TabIndex = 2
        Me.TabRc5.Text = "RC5"
        Me.TabRc5.UseVisualStyleBackColor = True
        '
        'lblRc5Wus
        '
        Me.lblRc5Wus.AutoSize = True
        Me.lblRc5Wus.Location = New System.Drawing.Point(8, 4)
        Me.lblRc5Wus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRc5Wus.Name = "lblRc5Wus"
        Me.lblRc5Wus.Size = New System.Drawing.Size(40, 16)
        Me.lblRc5Wus.TabIndex = 5
        Me.lblRc5Wus.Text = "WU's"
        '
        'hsbRc5Wus
        '
        Me.hsbRc5Wus.LargeChange = 50
        Me.hsbRc5Wus.Location = New System.Drawing.Point(137, 0)
        Me.hsbRc5Wus.Maximum = 10000
        Me.hsbRc5Wus.Minimum = 1
        Me.hsbRc5Wus.Name = "hsbRc5Wus"
        Me.hsbRc5Wus.Size = New System.Drawing.Size(228, 13)
        Me.hsbRc5Wus.SmallChange = 10
        Me.hsbRc5Wus.TabIndex = 0
        Me.hsbRc5Wus.Value = 1
        '
        'cmbRc5Core
        '
        Me.cmbRc5Core.FormattingEnabled = True
        Me.cmbRc5Core.Location = New System.Drawing.Point(137, 47)
        Me.cmbRc5Core.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbRc5Core.Name = "cmbRc5Core"
        Me.cmbRc5Core.Size = New System.Drawing.Size(227, 24)
        Me.cmbRc5Core.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(8, 49)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(93, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Selected Core"
        '
        'hsbRc5PacketSize
        '
        Me.hsbRc5PacketSize.LargeChange = 20
        Me.hsbRc5PacketSize.Location = New System.Drawing.Point(137, 23)
        Me.hsbRc5PacketSize.Maximum = 512
        Me.hsbRc5PacketSize.Minimum = 1
        Me.hsbRc5PacketSize.Name = "hsbRc5PacketSize"
        Me.hsbRc5PacketSize.Size = New System.Drawing.Size(228, 13)
        Me.hsbRc5PacketSize.SmallChange = 10
        Me.hsbRc5PacketSize.TabIndex = 1
        Me.hsbRc5PacketSize.Value = 1
        '
        'lblRc5PacketSize
        '
        Me.lblRc5PacketSize.AutoSize = True
        Me.lblRc5PacketSize.Location = New System.Drawing.Point(8, 23)
        Me.lblRc5PacketSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRc5PacketSize.Name = "lblRc5PacketSize"
        Me.lblRc5PacketSize.Size = New System.Drawing.Size(76, 16)
        Me.lblRc5PacketSize.TabIndex = 0
        Me.lblRc5PacketSize.Text = "Packet size"
        '
        'TabOgr
        '
        Me.TabOgr.Controls.Add(Me.lblOgrWus)
        Me.TabOgr.Controls.Add(Me.hsbOgrWus)
        Me.TabOgr.Controls.Add(Me.cmbOgrCore)
        Me.TabOgr.Controls.Add(Me.Label6)
        Me.TabOgr.Location = New System.Drawing.Point(4, 25)
        Me.TabOgr.Margin = New System.Windows.Forms.Padding(4)
        Me.TabOgr.Name = "TabOgr"
        Me.TabOgr.Padding = New System.Windows.Forms.Padding(4)
        Me.TabOgr.Size = New System.Drawing.Size(372, 120)
        Me.TabOgr.TabIndex = 3
        Me.TabOgr.Text = "OGR"
        Me.TabOgr.UseVisualStyleBackColor = True
        '
        'lblOgrWus
        '
        Me.lblOgrWus.AutoSize = True
        Me.lblOgrWus.Location = New System.Drawing.Point(8, 9)
        Me.lblOgrWus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOgrWus.Name = "lblOgrWus"
        Me.lblOgrWus.Size = New System.Drawing.Size(40, 16)
        Me.lblOgrWus.TabIndex = 7
        Me.lblOgrWus.Text = "WU's"
        '
        'hsbOgrWus
        '
        Me.hsbOgrWus.LargeChange = 50
        Me.hsbOgrWus.Location = New System.Drawing.Point(137, 9)
        Me.hsbOgrWus.Maximum = 1000
        Me.hsbOgrWus.Minimum = 1
        Me.hsbOgrWus.Name = "hsbOgrWus"
        Me.hsbOgrWus.Size = New System.Drawing.Size(228, 13)
        Me.hsbOgrWus.SmallChange = 10
        Me.hsbOgrWus.TabIndex = 6
        Me.hsbOgrWus.Value = 1
        '
        'cmbOgrCore
        '
        Me.cmbOgrCore.FormattingEnabled = True
        Me.cmbOgrCore.Items.AddRange(New Object() {"Auto select", "FLEGE-64 2.0", "cj-asm-generic", "cj-asm-sse2", "cj-asm-sse2-lzcnt"})
        Me.cmbOgrCore.Location = New System.Drawing.Point(137, 28)
        Me.cmbOgrCore.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbOgrCore.Name = "cmbOgrCore"
        Me.cmbOgrCore.Size = New System.Drawing.Size(227, 24)
        Me.cmbOgrCore.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 32)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(93, 16)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Core selection"
        '
        'TabLog
        '
        Me.TabLog.Controls.Add(Me.Label2)
        Me.TabLog.Controls.Add(Me.Label1)
        Me.TabLog.Controls.Add(Me.txtLogFile)
        Me.TabLog.Controls.Add(Me.cmbLogType)
        Me.TabLog.Location = New System.Drawing.Point(4, 25)
        Me.TabLog.Margin = New System.Windows.Forms.Padding(4)
        Me.TabLog.Name = "TabLog"
        Me.TabLog.Padding = New System.Windows.Forms.Padding(4)
        Me.TabLog.Size = New System.Drawing.Size(372, 120)
        Me.TabLog.TabIndex = 4
        Me.TabLog.Text = "Log options"
        Me.TabLog.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 49)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 16)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Logfile name:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Log-type:"
        '
        'txtLogFile
        '
        Me.txtLogFile.Location = New System.Drawing.Point(120, 46)
        Me.txtLogFile.Margin = New System.Windows.Forms.Padding(4)
        Me.txtLogFile.Name = "txtLogFile"
        Me.txtLogFile.Size = New System.Drawing.Size(160, 22)
        Me.txtLogFile.TabIndex = 9
        '
        'cmbLogType
        '
        Me.cmbLogType.FormattingEnabled = True
        Me.cmbLogType.Items.AddRange(New Object() {"None", "No limit", "Restart", "fifo", "Rotate"})
        Me.cmbLogType.Location = New System.Drawing.Point(120, 12)
        Me.cmbLogType.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbLogType.Name = "cmbLogType"
        Me.cmbLogType.Size = New System.Drawing.Size(160, 24)
        Me.cmbLogType.TabIndex = 8
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(16, 171)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(105, 31)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Enabled = False
        Me.btnSave.Location = New System.Drawing.Point(129, 171)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(105, 31)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 214)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(409, 26)
        Me.StatusStrip1.TabIndex = 3
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(153, 20)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'FrmDnetcCfg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(409, 240)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "FrmDnetcCfg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "DNETC Basic Config Panel"
        Me.TabControl1.ResumeLayout(False)
        Me.TabParams.ResumeLayout(False)
        Me.TabParams.PerformLayout()
        Me.TabRc5.ResumeLayout(False)
        Me.TabRc5.PerformLayout()
        Me.TabOgr.ResumeLayout(False)
        Me.TabOgr.PerformLayout()
        Me.TabLog.ResumeLayout(False)
        Me.TabLog.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabParams As TabPage
    Friend WithEvents TabPU As TabPage
    Friend WithEvents TabRc5 As TabPage
    Friend WithEvents TabOgr As TabPage
    Friend WithEvents btnClose As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents txtId As TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbCrunchoMeter As System.Windows.Forms.ComboBox
    Friend WithEvents lblRc5PacketSize As System.Windows.Forms.Label
    Friend WithEvents TabLog As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtLogFile As System.Windows.Forms.TextBox
    Friend WithEvents cmbLogType As System.Windows.Forms.ComboBox
    Friend WithEvents hsbRc5PacketSize As System.Windows.Forms.HScrollBar
    Friend WithEvents cmbRc5Core As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbOgrCore As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblRc5Wus As System.Windows.Forms.Label
    Friend WithEvents hsbRc5Wus As System.Windows.Forms.HScrollBar
    Friend WithEvents lblOgrWus As System.Windows.Forms.Label
    Friend WithEvents hsbOgrWus As System.Windows.Forms.HScrollBar
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
End Class
