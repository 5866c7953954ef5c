''' <summary>
''' Contracts the controller code depends on. There is a service log, and an INI reader and writer
''' that takes the file path, section and key on every call. There is also a context that bundles
''' the client and controller paths, the active project, shared helpers and work-unit limits.
''' SettingsRegistry reaches the INI file only through IIniFile.
''' </summary>
Public Interface IServiceLog
    Sub Write(message As String)
    Sub WriteError(ex As Exception, context As String)
    ReadOnly Property Filename As String
    Sub CloseFile()
    Sub ReopenFile()
End Interface

Public Interface IIniFile
    ''' <summary>
    ''' SettingsRegistry.ReadValue passes its own INI path, the Setting section and each
    ''' definition's DefaultValue as defaultValue.
    ''' </summary>
    Function Read(sPath As String, section As String, key As String, defaultValue As String) As String
    Sub Write(sPath As String, section As String, key As String, value As String)
End Interface

Public Interface IControllerContext
    ReadOnly Property ClientPath As String
    ReadOnly Property ClientExeName As String
    ReadOnly Property ClientLogPath As String
    ReadOnly Property ClientIniPath As String
    ReadOnly Property ControllerIniPath As String
    ReadOnly Property Project As CrunchType
    ReadOnly Property Log As IServiceLog
    ReadOnly Property Ini As IIniFile
    ReadOnly Property Settings As Dnetc_Ctrl_Service.SettingsRegistry
    ReadOnly Property Processes As DnetcProcessTracker
    ReadOnly Property Parser As Dnetc_Ctrl_Service.DnetcLogParser
    ReadOnly Property MaxDoneWu As Long
    ReadOnly Property MaxTodoWu As Long
    ReadOnly Property MaxDoneSu As Long
    ReadOnly Property MaxTodoSu As Long
    ReadOnly Property ParserBusy As Boolean
    Function WaitForParserIdle(timeout As TimeSpan) As Boolean
    ReadOnly Property LastDiscoveryAttempt As Dnetc_Ctrl_Service.ClientDiscovery.Result
    Sub RequestShutdown()
End Interface
