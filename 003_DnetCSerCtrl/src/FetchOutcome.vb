''' <summary>The outcome of one fetch round: the client, whether it succeeded,
''' and the server's response.</summary>
Public NotInheritable Class FetchOutcome
    Public Property Client As ServiceClient
    ''' <summary>
    ''' Nothing here ties Ok to Stage or Failure; a new outcome has Ok False, Stage None and
    ''' Response olddata.
    ''' </summary>
    Public Property Ok As Boolean

    ''' <summary>Set accordingly if Ok is false.</summary>
    Public Property Stage As FetchStage = FetchStage.None
    Public Property Failure As String = ""

    ''' <summary>Initialised to olddata.</summary>
    Public Property Response As ServiceResponse = ServiceResponse.olddata

    Public Property VersionWarning As String = ""
End Class
