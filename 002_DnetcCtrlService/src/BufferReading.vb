Public NotInheritable Class BufferReading
    ' The result of reading one buffer file. It can't be used when
    ' - it's locked
    ' - it's too short to have a header
    ' - it's too short for its header (still being written)
    ' - its header is invalid

    Public Property FilePath As String = String.Empty
    Public Property [Exists] As Boolean
    Public Property Packets As Long
    Public Property StatsUnits As Decimal
    Public Property ErrorMessage As String = String.Empty

    Public ReadOnly Property IsUsable As Boolean
        Get
            ' A missing file leaves ErrorMessage empty, so it counts as usable with zero packets
            ' and units.
            Return String.IsNullOrEmpty(ErrorMessage)
        End Get
    End Property
End Class
