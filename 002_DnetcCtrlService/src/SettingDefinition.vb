' Describes one controller setting and normalises user input for it. Validate switches on Kind and
' rewrites the ByRef value into a canonical text form. It returns Nothing on success, or a message
' prefixed with Label on failure, in which case value is left as it was. SettingsRegistry builds
' these definitions and stores values as plain text.
Imports System.Globalization

Public NotInheritable Class SettingDefinition
    Public Enum ValueKind
        Bool
        Number
        Text
        DateValue
    End Enum

    Public Property Name As String
    Public Property IniKey As String
    Public Property Label As String
    Public Property Kind As ValueKind
    Public Property DefaultValue As String
    Public Property Minimum As Long
    Public Property Maximum As Long
    Public Property MaxLength As Integer

    ''' <summary>
    ''' Nothing is treated as empty text. For example, Bool " Yes " becomes "1", Number " 042"
    ''' becomes "42", and DateValue "2099-12-23" becomes "23/12/2099".
    ''' </summary>
    Public Function Validate(ByRef value As String) As String
        Select Case Kind
            Case ValueKind.Bool
                Select Case If(value, String.Empty).Trim().ToLowerInvariant()
                    Case "1", "true", "yes", "on"
                        value = "1"
                        Return Nothing
                    Case "0", "false", "no", "off"
                        value = "0"
                        Return Nothing
                    Case Else
                        Return Label & ": Value not right, must be a boolean (0,1,false,true)"
                End Select

            Case ValueKind.Number
                Dim number As Long
                ' NumberStyles.Integer allows surrounding spaces and a sign, so "-5" parses here
                ' and is then rejected by the inclusive Minimum..Maximum check below, with the
                ' same message.
                If Not Long.TryParse(If(value, String.Empty).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
                    Return Label & ": Value not right, must be a number between " & Minimum.ToString(CultureInfo.InvariantCulture) & " and " & Maximum.ToString(CultureInfo.InvariantCulture)
                End If

                If number < Minimum OrElse number > Maximum Then
                    Return Label & ": Value not right, must be a number between " & Minimum.ToString(CultureInfo.InvariantCulture) & " and " & Maximum.ToString(CultureInfo.InvariantCulture)
                End If

                value = number.ToString(CultureInfo.InvariantCulture)
                Return Nothing

            Case ValueKind.DateValue
                Dim parsedDate As Date
                ' Read as day/month/year (or year-month-day) whatever the culture, and written as
                ' day/month/year, e.g. "23/12/2099".
                If Not Date.TryParseExact(If(value, String.Empty).Trim(), {"d/M/yyyy", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                    Return Label & ": Your date isn't parsed as a date try day/month/year (dd/mm/yyyy i.e. 23/12/2099)"
                End If

                value = parsedDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                Return Nothing

            Case Else
                ' Text and any other kind: the value is trimmed first. A MaxLength of 0 or less
                ' means no limit, while siteping, for example, allows at most 100 characters after
                ' trimming.
                Dim text = If(value, String.Empty).Trim()
                If MaxLength > 0 AndAlso text.Length > MaxLength Then
                    Return Label & ": value is to long"
                End If
                value = text
                Return Nothing
        End Select
    End Function
End Class
