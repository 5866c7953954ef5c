''' <summary>
''' Holds a packet count and a total of stats units, both unsigned.
''' </summary>
Public Class BufferSummary
    Public Property PacketCount As UInt32
    Public Property TotalStatsUnits As ULong
End Class
