Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.gbFrame = New System.Windows.Forms.GroupBox()
        Me.lblDone = New System.Windows.Forms.Label()
        Me.lblTodo = New System.Windows.Forms.Label()
        Me.pgbDone = New System.Windows.Forms.ProgressBar()
        Me.pgbTodo = New System.Windows.Forms.ProgressBar()
        Me.mnu = New System.Windows.Forms.MenuStrip()
        Me.mnuCtrl = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlService = New System.Windows.Forms.ToolStripMenuItem()
        Me.BuffersToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceBuffersFetch = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceBuffersFlush = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceBuffersUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommandsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StartClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StopDNETClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestartDNETClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripSeparator()
        Me.PauseDNETClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnpauseDNETClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator()
        Me.InstallDNETClientAsServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnisntallDNETClientAsServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceMegaFlushInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripSeparator()
        Me.CtrlServExtra = New System.Windows.Forms.ToolStripMenuItem()
        Me.CtrlServBcp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuUpdateService = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceShutdown = New System.Windows.Forms.ToolStripMenuItem()
        Me.GetFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceGetBufferList = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceGetServiceLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlServiceGetLogFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem9 = New System.Windows.Forms.ToolStripSeparator()
        Me.CtrlServiceRTLV = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlLocal = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlLocalImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtraToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcBenchStress = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcStress = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcBenchAllAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcBenchRc5All = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcBenchRc5Sel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcBenchOgrAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcBenchOgrSel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcCGPUInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCtrlDnetcOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcConfigIni = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlLocalGuiMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcCfgPanel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlDnetcLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuCtrlLocalLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlSettings2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlSettingsDebug = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCtrlRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCtrlExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNetwork = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNetPCAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNetPC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNetworkInstalls = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNetworkConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpReadme = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.CbProject = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tmrSerCtrl = New System.Windows.Forms.Timer(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ss1lbl3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss1lbl4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss1lbl5 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.ss2lbl1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss2lbl2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss2lbl3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss2lbl4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusStrip3 = New System.Windows.Forms.StatusStrip()
        Me.ss3lbl1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss3lbl2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss3lbl3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss3lbl4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss3lbl5 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ss3lbl6 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TrayIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.sysMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.sysMnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.sysMnuReset = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.sysMnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.BgwGetData = New System.ComponentModel.BackgroundWorker()
        Me.MnuServiceInstall = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuServiceUnstall = New System.Windows.Forms.ToolStripMenuItem()
        Me.gbFrame.SuspendLayout()
        Me.mnu.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.StatusStrip2.SuspendLayout()
        Me.StatusStrip3.SuspendLayout()
        Me.sysMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbFrame
        '
        Me.gbFrame.Controls.Add(Me.lblDone)
        Me.gbFrame.Controls.Add(Me.lblTodo)
        Me.gbFrame.Controls.Add(Me.pgbDone)
        Me.gbFrame.Controls.Add(Me.pgbTodo)
        resources.ApplyResources(Me.gbFrame, "gbFrame")
        Me.gbFrame.Name = "gbFrame"
        Me.gbFrame.TabStop = False
        '
        'lblDone
        '
        resources.ApplyResources(Me.lblDone, "lblDone")
        Me.lblDone.Name = "lblDone"
        '
        'lblTodo
        '
        resources.ApplyResources(Me.lblTodo, "lblTodo")
        Me.lblTodo.Name = "lblTodo"
        '
        'pgbDone
        '
        resources.ApplyResources(Me.pgbDone, "pgbDone")
        Me.pgbDone.Name = "pgbDone"
        Me.pgbDone.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        '
        'pgbTodo
        '
        resources.ApplyResources(Me.pgbTodo, "pgbTodo")
        Me.pgbTodo.Name = "pgbTodo"
        '
        'mnu
        '
        Me.mnu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCtrl, Me.mnuNetwork, Me.mnuHelp, Me.CbProject})
        resources.ApplyResources(Me.mnu, "mnu")
        Me.mnu.Name = "mnu"
        '
        'mnuCtrl
        '
        Me.mnuCtrl.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuCtrlService, Me.MnuCtrlLocal, Me.mnuCtrlSettings, Me.mnuCtrlRefresh, Me.ToolStripMenuItem2, Me.mnuCtrlExit})
        Me.mnuCtrl.Name = "mnuCtrl"
        resources.ApplyResources(Me.mnuCtrl, "mnuCtrl")
        '
        'MnuCtrlService
        '
        Me.MnuCtrlService.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BuffersToolStripMenuItem1, Me.CommandsToolStripMenuItem, Me.MnuCtrlServiceMegaFlushInfo, Me.ToolStripMenuItem7, Me.CtrlServExtra, Me.MnuCtrlServiceShutdown, Me.GetFilesToolStripMenuItem, Me.ToolStripMenuItem9, Me.CtrlServiceRTLV})
        resources.ApplyResources(Me.MnuCtrlService, "MnuCtrlService")
        Me.MnuCtrlService.Name = "MnuCtrlService"
        '
        'BuffersToolStripMenuItem1
        '
        Me.BuffersToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuCtrlServiceBuffersFetch, Me.MnuCtrlServiceBuffersFlush, Me.MnuCtrlServiceBuffersUpdate})
        Me.BuffersToolStripMenuItem1.Name = "BuffersToolStripMenuItem1"
        resources.ApplyResources(Me.BuffersToolStripMenuItem1, "BuffersToolStripMenuItem1")
        '
        'MnuCtrlServiceBuffersFetch
        '
        Me.MnuCtrlServiceBuffersFetch.Name = "MnuCtrlServiceBuffersFetch"
        resources.ApplyResources(Me.MnuCtrlServiceBuffersFetch, "MnuCtrlServiceBuffersFetch")
        '
        'MnuCtrlServiceBuffersFlush
        '
        Me.MnuCtrlServiceBuffersFlush.Name = "MnuCtrlServiceBuffersFlush"
        resources.ApplyResources(Me.MnuCtrlServiceBuffersFlush, "MnuCtrlServiceBuffersFlush")
        '
        'MnuCtrlServiceBuffersUpdate
        '
        Me.MnuCtrlServiceBuffersUpdate.Name = "MnuCtrlServiceBuffersUpdate"
        resources.ApplyResources(Me.MnuCtrlServiceBuffersUpdate, "MnuCtrlServiceBuffersUpdate")
        '
        'CommandsToolStripMenuItem
        '
        Me.CommandsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartClientToolStripMenuItem, Me.StopDNETClientToolStripMenuItem, Me.RestartDNETClientToolStripMenuItem, Me.ToolStripMenuItem8, Me.PauseDNETClientToolStripMenuItem, Me.UnpauseDNETClientToolStripMenuItem, Me.ToolStripMenuItem6, Me.InstallDNETClientAsServiceToolStripMenuItem, Me.UnisntallDNETClientAsServiceToolStripMenuItem})
        Me.CommandsToolStripMenuItem.Name = "CommandsToolStripMenuItem"
        resources.ApplyResources(Me.CommandsToolStripMenuItem, "CommandsToolStripMenuItem")
        '
        'StartClientToolStripMenuItem
        '
        Me.StartClientToolStripMenuItem.Name = "StartClientToolStripMenuItem"
        resources.ApplyResources(Me.StartClientToolStripMenuItem, "StartClientToolStripMenuItem")
        '
        'StopDNETClientToolStripMenuItem
        '
        Me.StopDNETClientToolStripMenuItem.Name = "StopDNETClientToolStripMenuItem"
        resources.ApplyResources(Me.StopDNETClientToolStripMenuItem, "StopDNETClientToolStripMenuItem")
        '
        'RestartDNETClientToolStripMenuItem
        '
        Me.RestartDNETClientToolStripMenuItem.Name = "RestartDNETClientToolStripMenuItem"
        resources.ApplyResources(Me.RestartDNETClientToolStripMenuItem, "RestartDNETClientToolStripMenuItem")
        '
        'ToolStripMenuItem8
        '
        Me.ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        resources.ApplyResources(Me.ToolStripMenuItem8, "ToolStripMenuItem8")
        '
        'PauseDNETClientToolStripMenuItem
        '
        Me.PauseDNETClientToolStripMenuItem.Name = "PauseDNETClientToolStripMenuItem"
        resources.ApplyResources(Me.PauseDNETClientToolStripMenuItem, "PauseDNETClientToolStripMenuItem")
        '
        'UnpauseDNETClientToolStripMenuItem
        '
        Me.UnpauseDNETClientToolStripMenuItem.Name = "UnpauseDNETClientToolStripMenuItem"
        resources.ApplyResources(Me.UnpauseDNETClientToolStripMenuItem, "UnpauseDNETClientToolStripMenuItem")
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        resources.ApplyResources(Me.ToolStripMenuItem6, "ToolStripMenuItem6")
        '
        'InstallDNETClientAsServiceToolStripMenuItem
        '
        Me.InstallDNETClientAsServiceToolStripMenuItem.Name = "InstallDNETClientAsServiceToolStripMenuItem"
        resources.ApplyResources(Me.InstallDNETClientAsServiceToolStripMenuItem, "InstallDNETClientAsServiceToolStripMenuItem")
        '
        'UnisntallDNETClientAsServiceToolStripMenuItem
        '
        Me.UnisntallDNETClientAsServiceToolStripMenuItem.Name = "UnisntallDNETClientAsServiceToolStripMenuItem"
        resources.ApplyResources(Me.UnisntallDNETClientAsServiceToolStripMenuItem, "UnisntallDNETClientAsServiceToolStripMenuItem")
        '
        'MnuCtrlServiceMegaFlushInfo
        '
        resources.ApplyResources(Me.MnuCtrlServiceMegaFlushInfo, "MnuCtrlServiceMegaFlushInfo")
        Me.MnuCtrlServiceMegaFlushInfo.Name = "MnuCtrlServiceMegaFlushInfo"
        '
        'ToolStripMenuItem7
        '
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        resources.ApplyResources(Me.ToolStripMenuItem7, "ToolStripMenuItem7")
        '
        'CtrlServExtra
        '
        Me.CtrlServExtra.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CtrlServBcp, Me.MnuUpdateService, Me.MnuServiceInstall, Me.MnuServiceUnstall})
        Me.CtrlServExtra.Name = "CtrlServExtra"
        resources.ApplyResources(Me.CtrlServExtra, "CtrlServExtra")
        '
        'CtrlServBcp
        '
        Me.CtrlServBcp.Name = "CtrlServBcp"
        resources.ApplyResources(Me.CtrlServBcp, "CtrlServBcp")
        '
        'MnuUpdateService
        '
        Me.MnuUpdateService.Name = "MnuUpdateService"
        resources.ApplyResources(Me.MnuUpdateService, "MnuUpdateService")
        '
        'MnuCtrlServiceShutdown
        '
        Me.MnuCtrlServiceShutdown.Name = "MnuCtrlServiceShutdown"
        resources.ApplyResources(Me.MnuCtrlServiceShutdown, "MnuCtrlServiceShutdown")
        '
        'GetFilesToolStripMenuItem
        '
        Me.GetFilesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuCtrlServiceGetBufferList, Me.MnuCtrlServiceGetServiceLog, Me.MnuCtrlServiceGetLogFile})
        Me.GetFilesToolStripMenuItem.Name = "GetFilesToolStripMenuItem"
        resources.ApplyResources(Me.GetFilesToolStripMenuItem, "GetFilesToolStripMenuItem")
        '
        'MnuCtrlServiceGetBufferList
        '
        Me.MnuCtrlServiceGetBufferList.Name = "MnuCtrlServiceGetBufferList"
        resources.ApplyResources(Me.MnuCtrlServiceGetBufferList, "MnuCtrlServiceGetBufferList")
        '
        'MnuCtrlServiceGetServiceLog
        '
        Me.MnuCtrlServiceGetServiceLog.Name = "MnuCtrlServiceGetServiceLog"
        resources.ApplyResources(Me.MnuCtrlServiceGetServiceLog, "MnuCtrlServiceGetServiceLog")
        '
        'MnuCtrlServiceGetLogFile
        '
        Me.MnuCtrlServiceGetLogFile.Name = "MnuCtrlServiceGetLogFile"
        resources.ApplyResources(Me.MnuCtrlServiceGetLogFile, "MnuCtrlServiceGetLogFile")
        '
        'ToolStripMenuItem9
        '
        Me.ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        resources.ApplyResources(Me.ToolStripMenuItem9, "ToolStripMenuItem9")
        '
        'CtrlServiceRTLV
        '
        Me.CtrlServiceRTLV.Name = "CtrlServiceRTLV"
        resources.ApplyResources(Me.CtrlServiceRTLV, "CtrlServiceRTLV")
        '
        'MnuCtrlLocal
        '
        Me.MnuCtrlLocal.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuCtrlLocalImport, Me.ExtraToolStripMenuItem, Me.MnuCtrlLocalLogs})
        Me.MnuCtrlLocal.Name = "MnuCtrlLocal"
        resources.ApplyResources(Me.MnuCtrlLocal, "MnuCtrlLocal")
        '
        'MnuCtrlLocalImport
        '
        Me.MnuCtrlLocalImport.Name = "MnuCtrlLocalImport"
        resources.ApplyResources(Me.MnuCtrlLocalImport, "MnuCtrlLocalImport")
        '
        'ExtraToolStripMenuItem
        '
        Me.ExtraToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCtrlDnetcConfig, Me.mnuCtrlDnetcHelp, Me.mnuCtrlDnetcBenchStress, Me.mnuCtrlDnetcCGPUInfo, Me.ToolStripMenuItem5, Me.mnuCtrlDnetcOpen, Me.mnuCtrlDnetcConfigIni, Me.MnuCtrlLocalGuiMode, Me.mnuCtrlDnetcCfgPanel, Me.mnuCtrlDnetcLog})
        resources.ApplyResources(Me.ExtraToolStripMenuItem, "ExtraToolStripMenuItem")
        Me.ExtraToolStripMenuItem.Name = "ExtraToolStripMenuItem"
        '
        'mnuCtrlDnetcConfig
        '
        Me.mnuCtrlDnetcConfig.Name = "mnuCtrlDnetcConfig"
        resources.ApplyResources(Me.mnuCtrlDnetcConfig, "mnuCtrlDnetcConfig")
        '
        'mnuCtrlDnetcHelp
        '
        Me.mnuCtrlDnetcHelp.Name = "mnuCtrlDnetcHelp"
        resources.ApplyResources(Me.mnuCtrlDnetcHelp, "mnuCtrlDnetcHelp")
        '
        'mnuCtrlDnetcBenchStress
        '
        Me.mnuCtrlDnetcBenchStress.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCtrlDnetcStress, Me.mnuCtrlDnetcBenchAllAll, Me.mnuCtrlDnetcBenchRc5All, Me.mnuCtrlDnetcBenchRc5Sel, Me.mnuCtrlDnetcBenchOgrAll, Me.mnuCtrlDnetcBenchOgrSel})
        Me.mnuCtrlDnetcBenchStress.Name = "mnuCtrlDnetcBenchStress"
        resources.ApplyResources(Me.mnuCtrlDnetcBenchStress, "mnuCtrlDnetcBenchStress")
        '
        'mnuCtrlDnetcStress
        '
        Me.mnuCtrlDnetcStress.Name = "mnuCtrlDnetcStress"
        resources.ApplyResources(Me.mnuCtrlDnetcStress, "mnuCtrlDnetcStress")
        '
        'mnuCtrlDnetcBenchAllAll
        '
        Me.mnuCtrlDnetcBenchAllAll.Name = "mnuCtrlDnetcBenchAllAll"
        resources.ApplyResources(Me.mnuCtrlDnetcBenchAllAll, "mnuCtrlDnetcBenchAllAll")
        '
        'mnuCtrlDnetcBenchRc5All
        '
        Me.mnuCtrlDnetcBenchRc5All.Name = "mnuCtrlDnetcBenchRc5All"
        resources.ApplyResources(Me.mnuCtrlDnetcBenchRc5All, "mnuCtrlDnetcBenchRc5All")
        '
        'mnuCtrlDnetcBenchRc5Sel
        '
        Me.mnuCtrlDnetcBenchRc5Sel.Name = "mnuCtrlDnetcBenchRc5Sel"
        resources.ApplyResources(Me.mnuCtrlDnetcBenchRc5Sel, "mnuCtrlDnetcBenchRc5Sel")
        '
        'mnuCtrlDnetcBenchOgrAll
        '
        resources.ApplyResources(Me.mnuCtrlDnetcBenchOgrAll, "mnuCtrlDnetcBenchOgrAll")
        Me.mnuCtrlDnetcBenchOgrAll.Name = "mnuCtrlDnetcBenchOgrAll"
        '
        'mnuCtrlDnetcBenchOgrSel
        '
        resources.ApplyResources(Me.mnuCtrlDnetcBenchOgrSel, "mnuCtrlDnetcBenchOgrSel")
        Me.mnuCtrlDnetcBenchOgrSel.Name = "mnuCtrlDnetcBenchOgrSel"
        '
        'mnuCtrlDnetcCGPUInfo
        '
        Me.mnuCtrlDnetcCGPUInfo.Name = "mnuCtrlDnetcCGPUInfo"
        resources.ApplyResources(Me.mnuCtrlDnetcCGPUInfo, "mnuCtrlDnetcCGPUInfo")
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        resources.ApplyResources(Me.ToolStripMenuItem5, "ToolStripMenuItem5")
        '
        'mnuCtrlDnetcOpen
        '
        Me.mnuCtrlDnetcOpen.Name = "mnuCtrlDnetcOpen"
        resources.ApplyResources(Me.mnuCtrlDnetcOpen, "mnuCtrlDnetcOpen")
        '
        'mnuCtrlDnetcConfigIni
        '
        Me.mnuCtrlDnetcConfigIni.Name = "mnuCtrlDnetcConfigIni"
        resources.ApplyResources(Me.mnuCtrlDnetcConfigIni, "mnuCtrlDnetcConfigIni")
        '
        'MnuCtrlLocalGuiMode
        '
        Me.MnuCtrlLocalGuiMode.Name = "MnuCtrlLocalGuiMode"
        resources.ApplyResources(Me.MnuCtrlLocalGuiMode, "MnuCtrlLocalGuiMode")
        '
        'mnuCtrlDnetcCfgPanel
        '
        resources.ApplyResources(Me.mnuCtrlDnetcCfgPanel, "mnuCtrlDnetcCfgPanel")
        Me.mnuCtrlDnetcCfgPanel.Name = "mnuCtrlDnetcCfgPanel"
        '
        'mnuCtrlDnetcLog
        '
        resources.ApplyResources(Me.mnuCtrlDnetcLog, "mnuCtrlDnetcLog")
        Me.mnuCtrlDnetcLog.Name = "mnuCtrlDnetcLog"
        '
        'MnuCtrlLocalLogs
        '
        Me.MnuCtrlLocalLogs.Name = "MnuCtrlLocalLogs"
        resources.ApplyResources(Me.MnuCtrlLocalLogs, "MnuCtrlLocalLogs")
        '
        'mnuCtrlSettings
        '
        Me.mnuCtrlSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCtrlSettings2, Me.mnuCtrlSettingsDebug})
        Me.mnuCtrlSettings.Name = "mnuCtrlSettings"
        resources.ApplyResources(Me.mnuCtrlSettings, "mnuCtrlSettings")
        '
        'mnuCtrlSettings2
        '
        Me.mnuCtrlSettings2.Name = "mnuCtrlSettings2"
        resources.ApplyResources(Me.mnuCtrlSettings2, "mnuCtrlSettings2")
        '
        'mnuCtrlSettingsDebug
        '
        Me.mnuCtrlSettingsDebug.Name = "mnuCtrlSettingsDebug"
        resources.ApplyResources(Me.mnuCtrlSettingsDebug, "mnuCtrlSettingsDebug")
        '
        'mnuCtrlRefresh
        '
        Me.mnuCtrlRefresh.Name = "mnuCtrlRefresh"
        resources.ApplyResources(Me.mnuCtrlRefresh, "mnuCtrlRefresh")
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        resources.ApplyResources(Me.ToolStripMenuItem2, "ToolStripMenuItem2")
        '
        'mnuCtrlExit
        '
        Me.mnuCtrlExit.Name = "mnuCtrlExit"
        resources.ApplyResources(Me.mnuCtrlExit, "mnuCtrlExit")
        '
        'mnuNetwork
        '
        Me.mnuNetwork.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNetPCAll, Me.mnuNetPC, Me.mnuNetworkInstalls, Me.ToolStripMenuItem3, Me.mnuNetworkConfig})
        Me.mnuNetwork.Name = "mnuNetwork"
        resources.ApplyResources(Me.mnuNetwork, "mnuNetwork")
        '
        'mnuNetPCAll
        '
        resources.ApplyResources(Me.mnuNetPCAll, "mnuNetPCAll")
        Me.mnuNetPCAll.Name = "mnuNetPCAll"
        '
        'mnuNetPC
        '
        Me.mnuNetPC.Checked = True
        Me.mnuNetPC.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuNetPC.MergeAction = System.Windows.Forms.MergeAction.Insert
        Me.mnuNetPC.Name = "mnuNetPC"
        resources.ApplyResources(Me.mnuNetPC, "mnuNetPC")
        '
        'mnuNetworkInstalls
        '
        Me.mnuNetworkInstalls.Name = "mnuNetworkInstalls"
        resources.ApplyResources(Me.mnuNetworkInstalls, "mnuNetworkInstalls")
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        resources.ApplyResources(Me.ToolStripMenuItem3, "ToolStripMenuItem3")
        '
        'mnuNetworkConfig
        '
        Me.mnuNetworkConfig.Name = "mnuNetworkConfig"
        resources.ApplyResources(Me.mnuNetworkConfig, "mnuNetworkConfig")
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpReadme, Me.mnuHelpUpdate, Me.mnuHelpHistory, Me.ToolStripMenuItem1, Me.mnuHelpAbout})
        Me.mnuHelp.Name = "mnuHelp"
        resources.ApplyResources(Me.mnuHelp, "mnuHelp")
        '
        'mnuHelpReadme
        '
        Me.mnuHelpReadme.Name = "mnuHelpReadme"
        resources.ApplyResources(Me.mnuHelpReadme, "mnuHelpReadme")
        '
        'mnuHelpUpdate
        '
        Me.mnuHelpUpdate.Name = "mnuHelpUpdate"
        resources.ApplyResources(Me.mnuHelpUpdate, "mnuHelpUpdate")
        '
        'mnuHelpHistory
        '
        Me.mnuHelpHistory.Name = "mnuHelpHistory"
        resources.ApplyResources(Me.mnuHelpHistory, "mnuHelpHistory")
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        resources.ApplyResources(Me.mnuHelpAbout, "mnuHelpAbout")
        '
        'CbProject
        '
        Me.CbProject.BackColor = System.Drawing.SystemColors.Control
        Me.CbProject.Items.AddRange(New Object() {resources.GetString("CbProject.Items"), resources.GetString("CbProject.Items1"), resources.GetString("CbProject.Items2")})
        Me.CbProject.Name = "CbProject"
        resources.ApplyResources(Me.CbProject, "CbProject")
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        resources.ApplyResources(Me.ToolStripMenuItem4, "ToolStripMenuItem4")
        '
        'tmrSerCtrl
        '
        Me.tmrSerCtrl.Interval = 5000
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ss1lbl3, Me.ss1lbl4, Me.ss1lbl5})
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.ShowItemToolTips = True
        Me.StatusStrip1.SizingGrip = False
        '
        'ss1lbl3
        '
        Me.ss1lbl3.AutoToolTip = True
        Me.ss1lbl3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss1lbl3.Name = "ss1lbl3"
        resources.ApplyResources(Me.ss1lbl3, "ss1lbl3")
        '
        'ss1lbl4
        '
        Me.ss1lbl4.AutoToolTip = True
        Me.ss1lbl4.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss1lbl4.Name = "ss1lbl4"
        resources.ApplyResources(Me.ss1lbl4, "ss1lbl4")
        '
        'ss1lbl5
        '
        Me.ss1lbl5.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss1lbl5.Name = "ss1lbl5"
        resources.ApplyResources(Me.ss1lbl5, "ss1lbl5")
        '
        'StatusStrip2
        '
        Me.StatusStrip2.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ss2lbl1, Me.ss2lbl2, Me.ss2lbl3, Me.ss2lbl4})
        resources.ApplyResources(Me.StatusStrip2, "StatusStrip2")
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.ShowItemToolTips = True
        Me.StatusStrip2.SizingGrip = False
        '
        'ss2lbl1
        '
        Me.ss2lbl1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss2lbl1.Name = "ss2lbl1"
        resources.ApplyResources(Me.ss2lbl1, "ss2lbl1")
        '
        'ss2lbl2
        '
        Me.ss2lbl2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss2lbl2.Name = "ss2lbl2"
        resources.ApplyResources(Me.ss2lbl2, "ss2lbl2")
        '
        'ss2lbl3
        '
        Me.ss2lbl3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss2lbl3.Name = "ss2lbl3"
        resources.ApplyResources(Me.ss2lbl3, "ss2lbl3")
        '
        'ss2lbl4
        '
        Me.ss2lbl4.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss2lbl4.Name = "ss2lbl4"
        resources.ApplyResources(Me.ss2lbl4, "ss2lbl4")
        '
        'StatusStrip3
        '
        Me.StatusStrip3.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ss3lbl1, Me.ss3lbl2, Me.ss3lbl3, Me.ss3lbl4, Me.ss3lbl5, Me.ss3lbl6})
        resources.ApplyResources(Me.StatusStrip3, "StatusStrip3")
        Me.StatusStrip3.Name = "StatusStrip3"
        Me.StatusStrip3.ShowItemToolTips = True
        Me.StatusStrip3.SizingGrip = False
        '
        'ss3lbl1
        '
        Me.ss3lbl1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss3lbl1.Name = "ss3lbl1"
        resources.ApplyResources(Me.ss3lbl1, "ss3lbl1")
        '
        'ss3lbl2
        '
        Me.ss3lbl2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss3lbl2.Name = "ss3lbl2"
        resources.ApplyResources(Me.ss3lbl2, "ss3lbl2")
        '
        'ss3lbl3
        '
        Me.ss3lbl3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss3lbl3.Name = "ss3lbl3"
        resources.ApplyResources(Me.ss3lbl3, "ss3lbl3")
        '
        'ss3lbl4
        '
        Me.ss3lbl4.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss3lbl4.Name = "ss3lbl4"
        resources.ApplyResources(Me.ss3lbl4, "ss3lbl4")
        '
        'ss3lbl5
        '
        Me.ss3lbl5.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss3lbl5.Name = "ss3lbl5"
        resources.ApplyResources(Me.ss3lbl5, "ss3lbl5")
        '
        'ss3lbl6
        '
        Me.ss3lbl6.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.ss3lbl6.Name = "ss3lbl6"
        resources.ApplyResources(Me.ss3lbl6, "ss3lbl6")
        '
        'TrayIcon1
        '
        Me.TrayIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.TrayIcon1.ContextMenuStrip = Me.sysMenu
        resources.ApplyResources(Me.TrayIcon1, "TrayIcon1")
        '
        'sysMenu
        '
        Me.sysMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.sysMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sysMnuSettings, Me.sysMnuReset, Me.ToolStripSeparator1, Me.sysMnuExit})
        Me.sysMenu.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.sysMenu, "sysMenu")
        '
        'sysMnuSettings
        '
        Me.sysMnuSettings.Name = "sysMnuSettings"
        resources.ApplyResources(Me.sysMnuSettings, "sysMnuSettings")
        '
        'sysMnuReset
        '
        Me.sysMnuReset.Name = "sysMnuReset"
        resources.ApplyResources(Me.sysMnuReset, "sysMnuReset")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'sysMnuExit
        '
        Me.sysMnuExit.Name = "sysMnuExit"
        resources.ApplyResources(Me.sysMnuExit, "sysMnuExit")
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'BgwGetData
        '
        Me.BgwGetData.WorkerReportsProgress = True
        Me.BgwGetData.WorkerSupportsCancellation = True
        '
        'MnuServiceInstall
        '
        resources.ApplyResources(Me.MnuServiceInstall, "MnuServiceInstall")
        Me.MnuServiceInstall.Name = "MnuServiceInstall"
        '
        'MnuServiceUnstall
        '
        resources.ApplyResources(Me.MnuServiceUnstall, "MnuServiceUnstall")
        Me.MnuServiceUnstall.Name = "MnuServiceUnstall"
        '
        'FrmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.StatusStrip3)
        Me.Controls.Add(Me.StatusStrip2)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.gbFrame)
        Me.Controls.Add(Me.mnu)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.mnu
        Me.MaximizeBox = False
        Me.Name = "FrmMain"
        Me.gbFrame.ResumeLayout(False)
        Me.gbFrame.PerformLayout()
        Me.mnu.ResumeLayout(False)
        Me.mnu.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.StatusStrip2.ResumeLayout(False)
        Me.StatusStrip2.PerformLayout()
        Me.StatusStrip3.ResumeLayout(False)
        Me.StatusStrip3.PerformLayout()
        Me.sysMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
