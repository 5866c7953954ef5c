''' <summary>
''' Data about one tracked client process.
''' </summary>

Public Class DnetClientdata
    Public WindowTitle As String = ""
    Public Filename As String = ""
    Public ProcessId As Integer = 0
    Public Status As DNetcStatus = DNetcStatus.main
    ''' <summary>
    ''' Local time at construction, so blank items carry their creation time.
    ''' </summary>
    Public LastUpdate As Date = Now
End Class
