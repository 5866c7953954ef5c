' Describes the outcome of fetching a file from a service: where it was saved, its suggested name
' and its size. Ok needs both transport success and empty failure text.
Option Explicit On
Option Strict On

Public NotInheritable Class ServiceDownload
    Public Property LocalFile As String = ""
    Public Property SuggestedName As String = ""
    Public Property Bytes As Long
    Public Property Transport As TransportStatus = TransportStatus.Ok
    Public Property Failure As String = ""

    Public ReadOnly Property Ok As Boolean
        Get
            Return Me.Transport = TransportStatus.Ok AndAlso String.IsNullOrEmpty(Me.Failure)
        End Get
    End Property

End Class
