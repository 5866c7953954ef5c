Public Enum ClientRunState
    Running
    Paused
    Stopped
End Enum

Public Enum HostedMode
    Unknown
    UserSpace
    WindowsService
End Enum


Public Enum CrunchType
    rc5_72
    ogr_ng
    ''' <summary>
    ''' -1 keeps "all" clear of the real types numbered from 0.
    ''' </summary>
    all = -1
End Enum

Public Enum ProcessingUnitType
    cpu
    stream
    cuda
    gpu
End Enum

Public Enum FetchStage
    None
    Info
    Settings
    Data
    WorkLines
    Complete
End Enum

''' <summary>
''' The numbers are explicit; renumbering changes any integer form of these values.
''' </summary>
Public Enum ServiceResponse
    ok = 0
    timeout = 1
    nodata = 2
    olddata = 3
    unreachable = 4
End Enum

''' <summary>
''' These are powers of two matching the Windows taskbar progress flags, so keep the numbers.
''' </summary>
Public Enum TaskbarState

    ''' <summary> No state is being displayed.</summary>
    NoProgress = 0

    ''' <summary> The progress is indeterminate (marquee).</summary>
    Indeterminate = 1

    ''' <summary> Normal progress is being displayed.</summary>
    Normal = 2

    ''' <summary> An error occurred (red).</summary>
    [Error] = 4

    ''' <summary> The operation is paused (yellow)</summary>
    Paused = 8

End Enum

''' <summary>Lightweight mirror of Http statuses for own error-handling.</summary>
Public Enum TransportStatus
    Ok
    Timeout
    Unreachable        ' DNS failure, connection refused, host down, etc.
    HttpError
    BadPayload
    Cancelled
End Enum
