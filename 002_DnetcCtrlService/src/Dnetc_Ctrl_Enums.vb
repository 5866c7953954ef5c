''' <summary>
''' Named value sets used by the controller's settings and state. CrunchType.all is -1, which
''' ReadProject returns for "auto". PauseReason is a bit set, so LowBuffer Or Manual gives 5.
''' </summary>
Public Enum CrunchType
    rc5_72
    ogr_ng
    all = -1
End Enum

Public Enum CountOrigin
    None
    LogFile
    BufferFile
End Enum

Public Enum BufferCountMode
    LogOnly
    PreferBuffers
    BuffersOnly
End Enum

Public Enum ClientRunState
    Running
    Paused
    Shutdown
End Enum

Public Enum DNetcStatus
    main
    fetch
    flush
    update
End Enum

Public Enum ProcessingUnitType
    cpu
    stream
    cuda
    gpu
End Enum

<Flags()>
Public Enum PauseReason
    None = 0
    LowBuffer = 1
    NoInternet = 2
    Manual = 4
End Enum

Public Enum ControllerContentType
    JSON
    HTML
End Enum
