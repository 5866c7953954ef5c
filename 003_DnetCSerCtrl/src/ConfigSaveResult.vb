Imports Newtonsoft.Json.Linq

''' <summary>The outcome of a configuration save: which fields the service
''' refused (keyed by name, carrying the reason), any error text, and whether a
''' restart is needed for the changes to take full effect.</summary>
Public NotInheritable Class ConfigSaveResult
    Public Property Saved As Boolean
    Public Property ErrorText As String = ""

    ''' <summary>Field name to rejection reason.</summary>
    Public Property Rejected As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property RestartNeeded As Boolean

    ''' <summary>Build a result from the service client's reply body.</summary>
    ''' <remarks>A reply without an "Error" and without a "rejected" object is
    ''' read as saved.</remarks>
    Public Shared Function Parse(ByVal sJson As String) As ConfigSaveResult

        Dim r As New ConfigSaveResult()
        ' For an empty or whitespace reply, Saved stays False with this error text.
        If String.IsNullOrWhiteSpace(sJson) Then
            r.ErrorText = "Empty reply"
            Return r
        End If

        Try
            ' A body that is not a JSON object throws here and lands in the Catch with Saved
            ' False.
            Dim jo As JObject = JObject.Parse(sJson)
            'top-level {"Error":"..."}: record it for the caller
            Dim oError As JToken = jo("Error")
            ' An explicit JSON null counts as no error, and so does an empty string, since Saved
            ' checks for empty text.
            If Not (oError Is Nothing) AndAlso Not (oError.Type = JTokenType.Null) Then
                r.ErrorText = oError.ToString()
            End If
            Dim oRestart As JToken = jo("restartNeeded")
            Dim bRestart As Boolean
            ' Read even when an error is present; JSON true and the string "true" both parse.
            If Not (oRestart Is Nothing) AndAlso Boolean.TryParse(oRestart.ToString(), bRestart) Then
                r.RestartNeeded = bRestart
            End If
            ' A "rejected" that is not an object, such as an array, is ignored.
            Dim joRejected As JObject = TryCast(jo("rejected"), JObject)
            If Not (joRejected Is Nothing) Then
                ' Keys differing only in case collapse to one entry, and the last one read wins.
                For Each oItem As KeyValuePair(Of String, JToken) In joRejected
                    'the token's own string, whatever its type
                    r.Rejected(oItem.Key) = If(oItem.Value Is Nothing, "", oItem.Value.ToString())
                Next
            End If
            r.Saved = String.IsNullOrEmpty(r.ErrorText) AndAlso r.Rejected.Count = 0
        Catch ex As Exception
            r.ErrorText = "Unreadable reply: " & ex.Message
        End Try
        Return r

    End Function

    ''' <summary>One refused field per line (with the reason); empty when there
    ''' are no rejections.</summary>
    Public Function DescribeRejections() As String

        If Rejected.Count = 0 Then Return ""
        Dim sb As New Text.StringBuilder()
        For Each oItem As KeyValuePair(Of String, String) In Rejected
            sb.AppendLine("  " & oItem.Key & ": " & oItem.Value)
        Next
        ' TrimEnd drops the final line break and any trailing spaces of the last reason.
        Return sb.ToString().TrimEnd()

    End Function

End Class
