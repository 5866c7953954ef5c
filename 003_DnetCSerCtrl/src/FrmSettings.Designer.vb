<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSettings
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
        Me.components = New System.ComponentModel.Container()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.tt = New System.Windows.Forms.ToolTip(Me.components)
        Me.hsToolTipTime = New System.Windows.Forms.HScrollBar()
        Me.chkStartMin = New System.Windows.Forms.CheckBox()
        Me.chkRefreshAll = New System.Windows.Forms.CheckBox()
        Me.chkBalloon = New System.Windows.Forms.CheckBox()
        Me.CbLowBuffer = New System.Windows.Forms.CheckBox()
        Me.chkCleanLog = New System.Windows.Forms.CheckBox()
        Me.hsbFetchLevel = New System.Windows.Forms.HScrollBar()
        Me.chkBackup = New System.Windows.Forms.CheckBox()
        Me.chkAutoFlush = New System.Windows.Forms.CheckBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.cmdShow = New System.Windows.Forms.Button()
        Me.chk2html = New System.Windows.Forms.CheckBox()
        Me.hsRefresh = New System.Windows.Forms.HScrollBar()
        Me.BtnLoad = New System.Windows.Forms.Button()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.chkMfWarning = New System.Windows.Forms.CheckBox()
        Me.chkMf = New System.Windows.Forms.CheckBox()
        Me.CbMfOut = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TpSettings = New System.Windows.Forms.TabPage()
        Me.lblRefresh = New System.Windows.Forms.Label()
        Me.lblToolTipTim = New System.Windows.Forms.Label()
        Me.chkAutoStart = New System.Windows.Forms.CheckBox()
        Me.hsBalloonTip = New System.Windows.Forms.HScrollBar()
        Me.TpClientSettings = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.HsOutbuffer = New System.Windows.Forms.HScrollBar()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.lblFetchLvl = New System.Windows.Forms.Label()
        Me.hsBackup = New System.Windows.Forms.HScrollBar()
        Me.hsAutoFlush = New System.Windows.Forms.HScrollBar()
        Me.TpExtraModules = New System.Windows.Forms.TabPage()
        Me.txtHtmlDir = New System.Windows.Forms.TextBox()
        Me.TabControl1.SuspendLayout()
        Me.TpSettings.SuspendLayout()
        Me.TpClientSettings.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TpExtraModules.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnBack
        '
        Me.btnBack.Location = New System.Drawing.Point(12, 394)
        Me.btnBack.Margin = New System.Windows.Forms.Padding(4)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(91, 43)
        Me.btnBack.TabIndex = 1
        Me.btnBack.Text = "&Back"
        Me.tt.SetToolTip(Me.btnBack, "Closes this window")
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'hsToolTipTime
        '
        Me.hsToolTipTime.LargeChange = 1
        Me.hsToolTipTime.Location = New System.Drawing.Point(7, 81)
        Me.hsToolTipTime.Maximum = 10
        Me.hsToolTipTime.Minimum = 1
        Me.hsToolTipTime.Name = "hsToolTipTime"
        Me.hsToolTipTime.Size = New System.Drawing.Size(378, 19)
        Me.hsToolTipTime.TabIndex = 12
        Me.tt.SetToolTip(Me.hsToolTipTime, "Balloontip time")
        Me.hsToolTipTime.Value = 5
        '
        'chkStartMin
        '
        Me.chkStartMin.AutoSize = True
        Me.chkStartMin.Location = New System.Drawing.Point(8, 314)
        Me.chkStartMin.Margin = New System.Windows.Forms.Padding(4)
        Me.chkStartMin.Name = "chkStartMin"
        Me.chkStartMin.Size = New System.Drawing.Size(119, 20)
        Me.chkStartMin.TabIndex = 15
        Me.chkStartMin.Text = "Start minimized"
        Me.tt.SetToolTip(Me.chkStartMin, "Start the program minimized (to systray)")
        Me.chkStartMin.UseVisualStyleBackColor = True
        '
        'chkRefreshAll
        '
        Me.chkRefreshAll.AutoSize = True
        Me.chkRefreshAll.Location = New System.Drawing.Point(8, 257)
        Me.chkRefreshAll.Margin = New System.Windows.Forms.Padding(4)
        Me.chkRefreshAll.Name = "chkRefreshAll"
        Me.chkRefreshAll.Size = New System.Drawing.Size(145, 20)
        Me.chkRefreshAll.TabIndex = 13
        Me.chkRefreshAll.Text = "All pc's auto refresh"
        Me.tt.SetToolTip(Me.chkRefreshAll, "On checked when you select All pc's it wil update it the same time as normal upd" &
        "ate")
        Me.chkRefreshAll.UseVisualStyleBackColor = True
        '
        'chkBalloon
        '
        Me.chkBalloon.AutoSize = True
        Me.chkBalloon.Location = New System.Drawing.Point(8, 7)
        Me.chkBalloon.Margin = New System.Windows.Forms.Padding(4)
        Me.chkBalloon.Name = "chkBalloon"
        Me.chkBalloon.Size = New System.Drawing.Size(205, 20)
        Me.chkBalloon.TabIndex = 8
        Me.chkBalloon.Text = "Show baloon tip every xx wu's"
        Me.tt.SetToolTip(Me.chkBalloon, "Shows a balloon with the competed packed numbers in.")
        Me.chkBalloon.UseVisualStyleBackColor = True
        '
        'CbLowBuffer
        '
        Me.CbLowBuffer.AutoSize = True
        Me.CbLowBuffer.Location = New System.Drawing.Point(204, 315)
        Me.CbLowBuffer.Margin = New System.Windows.Forms.Padding(4)
        Me.CbLowBuffer.Name = "CbLowBuffer"
        Me.CbLowBuffer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CbLowBuffer.Size = New System.Drawing.Size(145, 20)
        Me.CbLowBuffer.TabIndex = 11
        Me.CbLowBuffer.Text = "Pause on low buffer"
        Me.tt.SetToolTip(Me.CbLowBuffer, "If checked then when the buffer is under 3 packets, the client will be paused an" &
        "d unpaused if the fetched acket count went up." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Still buggy)")
        Me.CbLowBuffer.UseVisualStyleBackColor = True
        '
        'chkCleanLog
        '
        Me.chkCleanLog.AutoSize = True
        Me.chkCleanLog.Location = New System.Drawing.Point(16, 315)
        Me.chkCleanLog.Margin = New System.Windows.Forms.Padding(4)
        Me.chkCleanLog.Name = "chkCleanLog"
        Me.chkCleanLog.Size = New System.Drawing.Size(137, 20)
        Me.chkCleanLog.TabIndex = 10
        Me.chkCleanLog.Text = "Cleanup dnetc log"
        Me.tt.SetToolTip(Me.chkCleanLog, "If checked then everytime the  parser runs it will clean up the dnetc log.")
        Me.chkCleanLog.UseVisualStyleBackColor = True
        '
        'hsbFetchLevel
        '
        Me.hsbFetchLevel.LargeChange = 1
        Me.hsbFetchLevel.Location = New System.Drawing.Point(11, 38)
        Me.hsbFetchLevel.Minimum = 5
        Me.hsbFetchLevel.Name = "hsbFetchLevel"
        Me.hsbFetchLevel.Size = New System.Drawing.Size(372, 19)
        Me.hsbFetchLevel.TabIndex = 24
        Me.tt.SetToolTip(Me.hsbFetchLevel, "When Autoflush or megaflush is enabled then the client will get new work when th" &
        "e in buffer goes low as this level.")
        Me.hsbFetchLevel.Value = 10
        '
        'chkBackup
        '
        Me.chkBackup.AutoSize = True
        Me.chkBackup.Location = New System.Drawing.Point(11, 113)
        Me.chkBackup.Margin = New System.Windows.Forms.Padding(4)
        Me.chkBackup.Name = "chkBackup"
        Me.chkBackup.Size = New System.Drawing.Size(190, 20)
        Me.chkBackup.TabIndex = 19
        Me.chkBackup.Text = "Take backup every xx wu's"
        Me.tt.SetToolTip(Me.chkBackup, "Take a backup of the current buffers.")
        Me.chkBackup.UseVisualStyleBackColor = True
        '
        'chkAutoFlush
        '
        Me.chkAutoFlush.AutoSize = True
        Me.chkAutoFlush.Location = New System.Drawing.Point(11, 63)
        Me.chkAutoFlush.Margin = New System.Windows.Forms.Padding(4)
        Me.chkAutoFlush.Name = "chkAutoFlush"
        Me.chkAutoFlush.Size = New System.Drawing.Size(194, 20)
        Me.chkAutoFlush.TabIndex = 17
        Me.chkAutoFlush.Text = "Autoflush if buffer-out is > xxx"
        Me.tt.SetToolTip(Me.chkAutoFlush, "When the out buffer is greater then the setted number it will flush the buffer")
        Me.chkAutoFlush.UseVisualStyleBackColor = True
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(247, 68)
        Me.cmdBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(89, 26)
        Me.cmdBrowse.TabIndex = 24
        Me.cmdBrowse.Text = "Browse..."
        Me.tt.SetToolTip(Me.cmdBrowse, "Browse for a output folder")
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'cmdTest
        '
        Me.cmdTest.Enabled = False
        Me.cmdTest.Location = New System.Drawing.Point(136, 68)
        Me.cmdTest.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(67, 26)
        Me.cmdTest.TabIndex = 23
        Me.cmdTest.Text = "Test"
        Me.tt.SetToolTip(Me.cmdTest, "Generates the html file and opens it")
        Me.cmdTest.UseVisualStyleBackColor = True
        '
        'cmdShow
        '
        Me.cmdShow.Enabled = False
        Me.cmdShow.Location = New System.Drawing.Point(7, 68)
        Me.cmdShow.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdShow.Name = "cmdShow"
        Me.cmdShow.Size = New System.Drawing.Size(67, 26)
        Me.cmdShow.TabIndex = 22
        Me.cmdShow.Text = "Show"
        Me.tt.SetToolTip(Me.cmdShow, "Shows the generated file (if there is one)")
        Me.cmdShow.UseVisualStyleBackColor = True
        '
        'chk2html
        '
        Me.chk2html.AutoSize = True
        Me.chk2html.Enabled = False
        Me.chk2html.Location = New System.Drawing.Point(7, 7)
        Me.chk2html.Margin = New System.Windows.Forms.Padding(4)
        Me.chk2html.Name = "chk2html"
        Me.chk2html.Size = New System.Drawing.Size(172, 20)
        Me.chk2html.TabIndex = 20
        Me.chk2html.Text = "DNETc 2 HTML [0.0.0.0]"
        Me.tt.SetToolTip(Me.chk2html, "Enables the module")
        Me.chk2html.UseVisualStyleBackColor = True
        '
        'hsRefresh
        '
        Me.hsRefresh.LargeChange = 2
        Me.hsRefresh.Location = New System.Drawing.Point(7, 126)
        Me.hsRefresh.Maximum = 600
        Me.hsRefresh.Minimum = 30
        Me.hsRefresh.Name = "hsRefresh"
        Me.hsRefresh.Size = New System.Drawing.Size(378, 19)
        Me.hsRefresh.TabIndex = 28
        Me.tt.SetToolTip(Me.hsRefresh, "The refresh or update rate for the program")
        Me.hsRefresh.Value = 60
        '
        'BtnLoad
        '
        Me.BtnLoad.Enabled = False
        Me.BtnLoad.Location = New System.Drawing.Point(247, 394)
        Me.BtnLoad.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnLoad.Name = "BtnLoad"
        Me.BtnLoad.Size = New System.Drawing.Size(162, 43)
        Me.BtnLoad.TabIndex = 3
        Me.BtnLoad.Text = "Sync settings with local"
        Me.tt.SetToolTip(Me.BtnLoad, "Read local settings and pushes them to the active client")
        Me.BtnLoad.UseVisualStyleBackColor = True
        '
        'BtnSave
        '
        Me.BtnSave.Enabled = False
        Me.BtnSave.Location = New System.Drawing.Point(111, 394)
        Me.BtnSave.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(91, 43)
        Me.BtnSave.TabIndex = 2
        Me.BtnSave.Text = "&Save"
        Me.tt.SetToolTip(Me.BtnSave, "Closes this window")
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'chkMfWarning
        '
        Me.chkMfWarning.AutoSize = True
        Me.chkMfWarning.Location = New System.Drawing.Point(24, 49)
        Me.chkMfWarning.Margin = New System.Windows.Forms.Padding(4)
        Me.chkMfWarning.Name = "chkMfWarning"
        Me.chkMfWarning.Size = New System.Drawing.Size(241, 20)
        Me.chkMfWarning.TabIndex = 26
        Me.chkMfWarning.Text = "Show warning when date is reached"
        Me.tt.SetToolTip(Me.chkMfWarning, "Show a popup balloon when date is reached")
        Me.chkMfWarning.UseVisualStyleBackColor = True
        '
        'chkMf
        '
        Me.chkMf.AutoSize = True
        Me.chkMf.Location = New System.Drawing.Point(7, 22)
        Me.chkMf.Margin = New System.Windows.Forms.Padding(4)
        Me.chkMf.Name = "chkMf"
        Me.chkMf.Size = New System.Drawing.Size(106, 20)
        Me.chkMf.TabIndex = 24
        Me.chkMf.Text = "Megaflush till"
        Me.tt.SetToolTip(Me.chkMf, "Set a Megaflush date = horder till the time is there and then flusch everything.")
        Me.chkMf.UseVisualStyleBackColor = True
        '
        'CbMfOut
        '
        Me.CbMfOut.AutoSize = True
        Me.CbMfOut.Location = New System.Drawing.Point(7, 77)
        Me.CbMfOut.Margin = New System.Windows.Forms.Padding(4)
        Me.CbMfOut.Name = "CbMfOut"
        Me.CbMfOut.Size = New System.Drawing.Size(319, 20)
        Me.CbMfOut.TabIndex = 27
        Me.CbMfOut.Text = "Rename outbuffer when 5000000 SU's is reached"
        Me.tt.SetToolTip(Me.CbMfOut, "Take a backup of the current buffers.")
        Me.CbMfOut.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TpSettings)
        Me.TabControl1.Controls.Add(Me.TpClientSettings)
        Me.TabControl1.Controls.Add(Me.TpExtraModules)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(397, 375)
        Me.TabControl1.TabIndex = 21
        '
        'TpSettings
        '
        Me.TpSettings.Controls.Add(Me.hsRefresh)
        Me.TpSettings.Controls.Add(Me.lblRefresh)
        Me.TpSettings.Controls.Add(Me.lblToolTipTim)
        Me.TpSettings.Controls.Add(Me.hsToolTipTime)
        Me.TpSettings.Controls.Add(Me.chkStartMin)
        Me.TpSettings.Controls.Add(Me.chkAutoStart)
        Me.TpSettings.Controls.Add(Me.chkRefreshAll)
        Me.TpSettings.Controls.Add(Me.hsBalloonTip)
        Me.TpSettings.Controls.Add(Me.chkBalloon)
        Me.TpSettings.Location = New System.Drawing.Point(4, 25)
        Me.TpSettings.Name = "TpSettings"
        Me.TpSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.TpSettings.Size = New System.Drawing.Size(389, 346)
        Me.TpSettings.TabIndex = 0
        Me.TpSettings.Text = "Program Settings"
        Me.TpSettings.UseVisualStyleBackColor = True
        '
        'lblRefresh
        '
        Me.lblRefresh.AutoSize = True
        Me.lblRefresh.Location = New System.Drawing.Point(7, 110)
        Me.lblRefresh.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRefresh.Name = "lblRefresh"
        Me.lblRefresh.Size = New System.Drawing.Size(197, 16)
        Me.lblRefresh.TabIndex = 29
        Me.lblRefresh.Text = "Refresh rate of data: xx seconds"
        '
        'lblToolTipTim
        '
        Me.lblToolTipTim.AutoSize = True
        Me.lblToolTipTim.Location = New System.Drawing.Point(7, 60)
        Me.lblToolTipTim.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblToolTipTim.Name = "lblToolTipTim"
        Me.lblToolTipTim.Size = New System.Drawing.Size(191, 16)
        Me.lblToolTipTim.TabIndex = 16
        Me.lblToolTipTim.Text = "Show Balloon Tip: xxx seconds"
        '
        'chkAutoStart
        '
        Me.chkAutoStart.AutoSize = True
        Me.chkAutoStart.Location = New System.Drawing.Point(8, 285)
        Me.chkAutoStart.Margin = New System.Windows.Forms.Padding(4)
        Me.chkAutoStart.Name = "chkAutoStart"
        Me.chkAutoStart.Size = New System.Drawing.Size(150, 20)
        Me.chkAutoStart.TabIndex = 14
        Me.chkAutoStart.Text = "Startup with windows"
        Me.chkAutoStart.UseVisualStyleBackColor = True
        '
        'hsBalloonTip
        '
        Me.hsBalloonTip.Location = New System.Drawing.Point(8, 32)
        Me.hsBalloonTip.Maximum = 1000
        Me.hsBalloonTip.Minimum = 5
        Me.hsBalloonTip.Name = "hsBalloonTip"
        Me.hsBalloonTip.Size = New System.Drawing.Size(378, 19)
        Me.hsBalloonTip.TabIndex = 9
        Me.hsBalloonTip.Value = 5
        '
        'TpClientSettings
        '
        Me.TpClientSettings.Controls.Add(Me.GroupBox1)
        Me.TpClientSettings.Controls.Add(Me.lblFetchLvl)
        Me.TpClientSettings.Controls.Add(Me.hsbFetchLevel)
        Me.TpClientSettings.Controls.Add(Me.chkBackup)
        Me.TpClientSettings.Controls.Add(Me.chkAutoFlush)
        Me.TpClientSettings.Controls.Add(Me.hsBackup)
        Me.TpClientSettings.Controls.Add(Me.hsAutoFlush)
        Me.TpClientSettings.Controls.Add(Me.CbLowBuffer)
        Me.TpClientSettings.Controls.Add(Me.chkCleanLog)
        Me.TpClientSettings.Location = New System.Drawing.Point(4, 25)
        Me.TpClientSettings.Name = "TpClientSettings"
        Me.TpClientSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.TpClientSettings.Size = New System.Drawing.Size(389, 346)
        Me.TpClientSettings.TabIndex = 1
        Me.TpClientSettings.Text = "Client settings"
        Me.TpClientSettings.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CbMfOut)
        Me.GroupBox1.Controls.Add(Me.HsOutbuffer)
        Me.GroupBox1.Controls.Add(Me.DateTimePicker1)
        Me.GroupBox1.Controls.Add(Me.chkMfWarning)
        Me.GroupBox1.Controls.Add(Me.chkMf)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 172)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(373, 136)
        Me.GroupBox1.TabIndex = 26
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Megaflush"
        '
        'HsOutbuffer
        '
        Me.HsOutbuffer.LargeChange = 1
        Me.HsOutbuffer.Location = New System.Drawing.Point(7, 103)
        Me.HsOutbuffer.Maximum = 10
        Me.HsOutbuffer.Minimum = 1
        Me.HsOutbuffer.Name = "HsOutbuffer"
        Me.HsOutbuffer.Size = New System.Drawing.Size(363, 19)
        Me.HsOutbuffer.TabIndex = 28
        Me.HsOutbuffer.Value = 5
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Location = New System.Drawing.Point(120, 22)
        Me.DateTimePicker1.Margin = New System.Windows.Forms.Padding(4)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(219, 22)
        Me.DateTimePicker1.TabIndex = 25
        '
        'lblFetchLvl
        '
        Me.lblFetchLvl.AutoSize = True
        Me.lblFetchLvl.Location = New System.Drawing.Point(7, 13)
        Me.lblFetchLvl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFetchLvl.Name = "lblFetchLvl"
        Me.lblFetchLvl.Size = New System.Drawing.Size(112, 16)
        Me.lblFetchLvl.TabIndex = 25
        Me.lblFetchLvl.Text = "AutoFetch level: 3"
        '
        'hsBackup
        '
        Me.hsBackup.LargeChange = 2
        Me.hsBackup.Location = New System.Drawing.Point(11, 139)
        Me.hsBackup.Minimum = 2
        Me.hsBackup.Name = "hsBackup"
        Me.hsBackup.Size = New System.Drawing.Size(372, 19)
        Me.hsBackup.TabIndex = 20
        Me.hsBackup.Value = 2
        '
        'hsAutoFlush
        '
        Me.hsAutoFlush.LargeChange = 100
        Me.hsAutoFlush.Location = New System.Drawing.Point(11, 84)
        Me.hsAutoFlush.Maximum = 1000000
        Me.hsAutoFlush.Minimum = 100
        Me.hsAutoFlush.Name = "hsAutoFlush"
        Me.hsAutoFlush.Size = New System.Drawing.Size(372, 19)
        Me.hsAutoFlush.SmallChange = 10
        Me.hsAutoFlush.TabIndex = 18
        Me.hsAutoFlush.Value = 1000
        '
        'TpExtraModules
        '
        Me.TpExtraModules.Controls.Add(Me.cmdBrowse)
        Me.TpExtraModules.Controls.Add(Me.cmdTest)
        Me.TpExtraModules.Controls.Add(Me.cmdShow)
        Me.TpExtraModules.Controls.Add(Me.txtHtmlDir)
        Me.TpExtraModules.Controls.Add(Me.chk2html)
        Me.TpExtraModules.Location = New System.Drawing.Point(4, 25)
        Me.TpExtraModules.Name = "TpExtraModules"
        Me.TpExtraModules.Padding = New System.Windows.Forms.Padding(3)
        Me.TpExtraModules.Size = New System.Drawing.Size(389, 346)
        Me.TpExtraModules.TabIndex = 2
        Me.TpExtraModules.Text = "Extra modules"
        Me.TpExtraModules.UseVisualStyleBackColor = True
        '
        'txtHtmlDir
        '
        Me.txtHtmlDir.Location = New System.Drawing.Point(7, 36)
        Me.txtHtmlDir.Margin = New System.Windows.Forms.Padding(4)
        Me.txtHtmlDir.Name = "txtHtmlDir"
        Me.txtHtmlDir.Size = New System.Drawing.Size(332, 22)
        Me.txtHtmlDir.TabIndex = 21
        '
        'FrmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(419, 445)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.BtnLoad)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnBack)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSettings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Settings"
        Me.TopMost = True
        Me.TabControl1.ResumeLayout(False)
        Me.TpSettings.ResumeLayout(False)
        Me.TpSettings.PerformLayout()
        Me.TpClientSettings.ResumeLayout(False)
        Me.TpClientSettings.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TpExtraModules.ResumeLayout(False)
        Me.TpExtraModules.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnBack As Button
    Friend WithEvents tt As ToolTip
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TpSettings As TabPage
    Friend WithEvents lblToolTipTim As Label
    Friend WithEvents hsToolTipTime As HScrollBar
    Friend WithEvents chkStartMin As CheckBox
    Friend WithEvents chkAutoStart As CheckBox
    Friend WithEvents chkRefreshAll As CheckBox
    Friend WithEvents hsBalloonTip As HScrollBar
    Friend WithEvents chkBalloon As CheckBox
    Friend WithEvents TpClientSettings As TabPage
    Friend WithEvents lblFetchLvl As Label
    Friend WithEvents hsbFetchLevel As HScrollBar
    Friend WithEvents chkBackup As CheckBox
    Friend WithEvents chkAutoFlush As CheckBox
    Friend WithEvents hsBackup As HScrollBar
    Friend WithEvents hsAutoFlush As HScrollBar
    Friend WithEvents CbLowBuffer As CheckBox
    Friend WithEvents chkCleanLog As CheckBox
    Friend WithEvents TpExtraModules As TabPage
    Friend WithEvents cmdBrowse As Button
    Friend WithEvents cmdTest As Button
    Friend WithEvents cmdShow As Button
    Friend WithEvents txtHtmlDir As TextBox
    Friend WithEvents chk2html As CheckBox
    Friend WithEvents hsRefresh As HScrollBar
    Friend WithEvents lblRefresh As Label
    Friend WithEvents BtnLoad As Button
    Friend WithEvents BtnSave As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents DateTimePicker1 As DateTimePicker
    Friend WithEvents chkMfWarning As CheckBox
    Friend WithEvents chkMf As CheckBox
    Friend WithEvents CbMfOut As CheckBox
    Friend WithEvents HsOutbuffer As HScrollBar
End Class
