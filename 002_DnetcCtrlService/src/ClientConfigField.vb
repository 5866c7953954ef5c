Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' One client setting shown on the Configuration tab: its ini section and key, the kind of editor,
''' and the choices or range that a value must meet.
''' </summary>
Public NotInheritable Class ClientConfigField

    Public Enum FieldKind
        Text
        Email
        Choice
        Number
        FilePath
    End Enum

    ''' <summary>
    ''' Name of the field.
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' The group the field is shown in.
    ''' </summary>
    Public Property Group As String

    Public Property Label As String
    Public Property Hint As String = ""

    ''' <summary>
    ''' The ini section that holds the setting and the key within it.
    ''' </summary>
    Public Property Section As String
    Public Property Key As String

    Public Property Kind As FieldKind

    ''' <summary>
    ''' Value used when the setting is not present.
    ''' </summary>
    Public Property DefaultValue As String = ""

    ''' <summary>
    ''' The allowed values of a Choice field.
    ''' </summary>
    Public Property Choices As New List(Of ClientConfigChoice)

    ''' <summary>
    ''' Inclusive bounds for Number fields; both default to 0, so a Number field without them
    ''' accepts only 0.
    ''' </summary>
    Public Property Minimum As Long
    Public Property Maximum As Long
    Public Property Stepping As Long = 1

    ''' <summary>
    ''' The project the field applies to.
    ''' </summary>
    Public Property AppliesTo As CrunchType = CrunchType.all

    ''' <summary>
    ''' Checks and normalises a value for this field. Returns an error message, or <c>Nothing</c>
    ''' when the value is valid.
    ''' </summary>
    Public Function Validate(ByRef value As String) As String
        ' A Nothing value is treated as empty and every kind is trimmed first; on an error, value
        ' is left as it was passed in.
        Dim candidate = If(value, "").Trim()
        Select Case Kind
            Case FieldKind.Email
                ' An empty email is valid and stored as empty.
                If candidate.Length = 0 Then
                    value = ""
                    Return Nothing
                End If
                If Not Regex.IsMatch(candidate, "^[^@\s]+@[^@\s]+\.[^@\s]+$") Then
                    Return Label & ": that does not look like an email address"
                End If
                value = candidate
            Case FieldKind.Choice
                For Each choice In Choices
                    ' Matching ignores case, and the choice's own spelling replaces the input:
                    ' HIGH becomes high when the choice is high.
                    If String.Equals(choice.Value, candidate, StringComparison.OrdinalIgnoreCase) Then
                        value = choice.Value
                        Return Nothing
                    End If
                Next
                ' With no Choices every value fails.
                Return Label & ": must be one of " & String.Join(", ", Choices.Select(Function(c) c.Value))
            Case FieldKind.Number
                Dim number As Long
                If Not Long.TryParse(candidate, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
                    Return Label & ": must be a whole number between " & Minimum & " and " & Maximum
                End If
                If number < Minimum OrElse number > Maximum Then
                    Return Label & ": must be between " & Minimum & " and " & Maximum
                End If
                ' The number is written back in plain form: " 007 " becomes "7".
                value = number.ToString(CultureInfo.InvariantCulture)
            Case FieldKind.FilePath
                ' Only these four characters are rejected; anything else passes.
                If candidate.IndexOfAny({"<"c, ">"c, "|"c, """"c}) >= 0 Then
                    Return Label & ": contains characters that are not valid in a path"
                End If
                value = candidate
            Case Else
                value = candidate
        End Select
        Return Nothing
    End Function

End Class
