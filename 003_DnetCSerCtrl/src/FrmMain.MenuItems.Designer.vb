Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents sysMnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCtrlSettingsDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCtrlDnetcStress As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCtrlDnetcBenchAllAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCtrlDnetcBenchRc5All As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCtrlDnetcBenchRc5Sel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCtrlDnetcBenchOgrAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCtrlDnetcBenchOgrSel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sysMnuReset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BgwGetData As System.ComponentModel.BackgroundWorker
    Friend WithEvents MnuCtrlService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BuffersToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceBuffersFetch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceBuffersFlush As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceBuffersUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CommandsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StartClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StopDNETClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestartDNETClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InstallDNETClientAsServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnisntallDNETClientAsServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MnuCtrlServiceShutdown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlLocal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlLocalGuiMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceMegaFlushInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlLocalImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PauseDNETClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnpauseDNETClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CbProject As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuCtrlSettings2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GetFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceGetBufferList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceGetServiceLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlServiceGetLogFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CtrlServiceRTLV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CtrlServBcp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuCtrlLocalLogs As ToolStripMenuItem
End Class
