Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>The client's editable fields as a node's "config" reply gives them:
''' {"fields":[{"Name","Group","Label","Hint","kind","value","default_value",
''' "choices":[{"Value","Label"}],"Minimum","Maximum","step_size"}],"IniPath",
''' "project","appliesOnRestart","Error"}.</summary>
Public NotInheritable Class ClientConfigSchema
    Public Property Fields As New List(Of ConfigField)
    ''' <summary>Why the reply could not be read; empty when it could.</summary>
    Public Property ParseError As String = ""
    ''' <summary>The service's own "Error" text.</summary>
    Public Property ErrorText As String = ""

    Public ReadOnly Property Ok As Boolean
        Get
            Return ParseError.Length = 0 AndAlso ErrorText.Length = 0 AndAlso Fields.Count > 0
        End Get
    End Property

    ''' <summary>Build a schema from the raw body of the "config" reply.</summary>
    Public Shared Function Parse(ByVal sJson As String) As ClientConfigSchema

        Dim r As New ClientConfigSchema()
        If String.IsNullOrWhiteSpace(sJson) Then
            r.ParseError = "Empty reply"
            Return r
        End If

        Try
            Dim jo As JObject = JObject.Parse(sJson)
            Dim oError As JToken = jo("Error")
            If Not (oError Is Nothing) AndAlso Not (oError.Type = JTokenType.Null) Then
                r.ErrorText = oError.ToString()
            End If
            Dim jaFields As JArray = TryCast(jo("fields"), JArray)
            If Not (jaFields Is Nothing) Then
                For Each joField As JObject In jaFields.OfType(Of JObject)()
                    Dim oField As New ConfigField With {
                        .Name = Text(joField, "Name"),
                        .Group = Text(joField, "Group"),
                        .Label = Text(joField, "Label"),
                        .Hint = Text(joField, "Hint"),
                        .Value = Text(joField, "value")}
                    Dim jaChoices As JArray = TryCast(joField("choices"), JArray)
                    If Not (jaChoices Is Nothing) Then
                        For Each joChoice As JObject In jaChoices.OfType(Of JObject)()
                            oField.Choices.Add(New ConfigChoice With {.Value = Text(joChoice, "Value"), .Label = Text(joChoice, "Label")})
                        Next
                    End If
                    ' The service sends a range for every field; it means something only for numbers.
                    If String.Equals(Text(joField, "kind"), "number", StringComparison.OrdinalIgnoreCase) Then
                        oField.Minimum = Number(joField, "Minimum")
                        oField.Maximum = Number(joField, "Maximum")
                    End If
                    r.Fields.Add(oField)
                Next
            End If
        Catch ex As Exception
            r.ParseError = "Unreadable reply: " & ex.Message
        End Try
        Return r

    End Function

    Private Shared Function Text(ByVal jo As JObject, ByVal sKey As String) As String
        Dim oToken As JToken = jo(sKey)
        If oToken Is Nothing OrElse oToken.Type = JTokenType.Null Then Return ""
        Return oToken.ToString()
    End Function

    Private Shared Function Number(ByVal jo As JObject, ByVal sKey As String) As Double?
        Dim dValue As Double
        If Double.TryParse(Text(jo, sKey), NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return Nothing
    End Function

    ''' <summary>The field with this name (ignoring case) in this group; an empty
    ''' group matches any. Nothing when there is none.</summary>
    Public Function Find(ByVal sName As String, ByVal sGroup As String) As ConfigField
        Return Fields.FirstOrDefault(Function(f) String.Equals(f.Name, sName, StringComparison.OrdinalIgnoreCase) AndAlso
                                         (sGroup.Length = 0 OrElse String.Equals(f.Group, sGroup, StringComparison.OrdinalIgnoreCase)))
    End Function

End Class

''' <summary>One editable client setting and its current value.</summary>
Public NotInheritable Class ConfigField
    Public Property Name As String = ""
    Public Property Group As String = ""
    Public Property Label As String = ""
    Public Property Hint As String = ""
    Public Property Value As String = ""
    Public Property Choices As New List(Of ConfigChoice)
    Public Property Minimum As Double?
    Public Property Maximum As Double?

    ''' <summary>The value as a whole number, or iFallback when it is not one.</summary>
    Public Function IntValue(ByVal iFallback As Integer) As Integer
        Dim iValue As Integer
        If Integer.TryParse(Value, NumberStyles.Integer, CultureInfo.InvariantCulture, iValue) Then Return iValue
        Return iFallback
    End Function

    ''' <summary>True when dValue lies within the declared bounds (a missing bound
    ''' does not limit).</summary>
    Public Function InRange(ByVal dValue As Double) As Boolean
        Return (Not Minimum.HasValue OrElse dValue >= Minimum.Value) AndAlso
               (Not Maximum.HasValue OrElse dValue <= Maximum.Value)
    End Function
End Class

''' <summary>One allowed value of a choice field and the label shown for it.</summary>
Public NotInheritable Class ConfigChoice
    Public Property Value As String = ""
    Public Property Label As String = ""

    Public Overrides Function ToString() As String
        Return Label
    End Function
End Class
