''' <summary>One configured NetPC: its name and its path.</summary>
Public NotInheritable Class NetPcEntry
    Public Property Name As String = ""
    Public Property Host As String = ""

    ''' <summary>
    ''' Leaves Name and Host empty rather than Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal sName As String, ByVal sHost As String)
        Name = sName
        Host = sHost
    End Sub

End Class
