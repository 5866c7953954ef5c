''' <summary>
''' One allowed value of a Choice field on the Configuration tab: the value stored in the ini and
''' the label shown for it.
''' </summary>
Public NotInheritable Class ClientConfigChoice

    ''' <summary>
    ''' The value stored in the ini file.
    ''' </summary>
    Public Property Value As String

    ''' <summary>
    ''' The text shown for the value.
    ''' </summary>
    Public Property Label As String

    ''' <summary>
    ''' Validate compares input with Value ignoring case and writes Value back, so its spelling is
    ''' what the ini receives.
    ''' </summary>
    Public Sub New(value As String, label As String)
        Me.Value = value
        Me.Label = label
    End Sub

End Class
