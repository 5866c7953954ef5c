' Holds one command's reply from a host: the transport outcome, HTTP status, raw body and parsed
' key/value pairs, and reads those values as typed data. Ok and Failure reduce this to one
' verdict, and a service-reported error takes precedence over transport details in the message.
' All typed readers go through sValue, so a missing key or a null value falls back. Numbers are
' parsed leniently, booleans accept several words, and dates try a fixed day-first form and then
' two cultures.
Option Explicit On
Option Strict On

Imports System.Text

Public NotInheritable Class ServiceReply
    Public Property Host As String = ""
    Public Property Command As String = ""
    Public Property Transport As TransportStatus = TransportStatus.Ok
    Public Property HttpStatus As Integer
    Public Property Body As String = ""
    Public Property ServiceError As String = ""
    ''' <summary>
    ''' Keys are matched without regard to case, so "Rate" and "rate" find the same entry.
    ''' </summary>
    Public Property Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property TransportError As String = ""

    Public ReadOnly Property Ok As Boolean
        Get
            Return Me.Transport = TransportStatus.Ok AndAlso String.IsNullOrEmpty(ServiceError)
        End Get
    End Property

    Public ReadOnly Property Failure As String
        Get
            If Ok Then Return ""
            ' A service error wins over the transport-specific texts; for example, Command "stop"
            ' with ServiceError "busy" gives "stop: busy".
            If Not String.IsNullOrEmpty(ServiceError) Then
                Return $"{Command}: {ServiceError}"
            End If

            Select Case Me.Transport
                Case TransportStatus.Timeout
                    Return $"{Command}: no answer from {Me.Host} (timeout)"
                Case TransportStatus.Unreachable
                    ' The extra transport detail is appended after " - " only when it is not
                    ' empty.
                    Return $"{Command}: cannot reach {Me.Host}{If(TransportError = "", "", " - " & TransportError)}"
                Case TransportStatus.HttpError
                    Return $"{Command}: HTTP {HttpStatus} from {Me.Host}"
                Case TransportStatus.BadPayload
                    Return $"{Command}: unreadable reply from {Me.Host}{If(TransportError = "", "", " - " & TransportError)}"
                Case TransportStatus.Cancelled
                    Return $"{Command}: cancelled"
                Case Else
                    Return $"{Command}: failed"
            End Select
        End Get
    End Property

    Public Function [Has](sName As String) As Boolean
        ' True even when the stored value is null, whereas sValue treats a null value as missing
        ' and returns the fallback.
        Return Values IsNot Nothing AndAlso Values.ContainsKey(sName)
    End Function

    Public Function sValue(sName As String, Optional sFallback As String = "") As String
        Dim sResult As String = Nothing
        If Values IsNot Nothing AndAlso Values.TryGetValue(sName, sResult) AndAlso sResult IsNot Nothing Then
            Return sResult
        End If
        Return sFallback
    End Function

    Public Function iValue(sName As String, Optional iFallback As Integer = 0) As Integer
        Dim dblValue As Double
        If Not TryReadNumber(Me.sValue(sName), dblValue) Then Return iFallback

        ' Out-of-range values clamp instead of overflowing, so "5000000000" gives
        ' Integer.MaxValue; CInt rounds a fraction to the nearest even number, so 2.5 gives 2.
        If dblValue >= Integer.MaxValue Then Return Integer.MaxValue
        If dblValue <= Integer.MinValue Then Return Integer.MinValue
        Return CInt(dblValue)
    End Function

    Public Function lValue(sName As String, Optional lFallback As Long = 0) As Long
        Dim dblValue As Double
        If Not TryReadNumber(Me.sValue(sName), dblValue) Then Return lFallback

        ' The comparison is made in Double, where Long.MaxValue becomes 2^63, so values at that
        ' size clamp before CLng could overflow.
        If dblValue >= Long.MaxValue Then Return Long.MaxValue
        If dblValue <= Long.MinValue Then Return Long.MinValue
        Return CLng(dblValue)
    End Function

    Private Shared Function TryReadNumber(sRaw As String, ByRef dblResult As Double) As Boolean
        dblResult = 0
        If String.IsNullOrWhiteSpace(sRaw) Then Return False

        Dim sValue As String = sRaw.Trim()
        Dim lngResult As Long
        ' Plain integers take this exact path first, so large whole numbers are not routed through
        ' the character filter below.
        If Long.TryParse(sValue, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lngResult) Then
            dblResult = lngResult
            Return True
        End If

        ' Keeps only digits, dots and commas, plus a minus sign when nothing has been kept yet;
        ' "12.5 keys/s" becomes "12.5", and "a-3" becomes "-3" because the letter is dropped.
        Dim shResult As New Text.StringBuilder(sValue.Length)
        For Each chChar As Char In sValue
            If Char.IsDigit(chChar) OrElse chChar = "."c OrElse chChar = ","c Then
                shResult.Append(chChar)
            ElseIf chChar = "-"c AndAlso shResult.Length = 0 Then
                shResult.Append(chChar)
            End If
        Next

        If shResult.Length = 0 Then Return False
        ' The filtered token is passed through ModServiceFunctions.NormaliseNumberToken and then
        ' parsed with the invariant culture and Float style, so the final text is read with a dot
        ' as the decimal separator.
        Return Double.TryParse(ModServiceFunctions.NormaliseNumberToken(shResult.ToString(), False), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblResult)
    End Function

    Public Function bValue(sName As String, Optional bFallback As Boolean = False) As Boolean
        Dim sValue As String = Me.sValue(sName, "").Trim()
        If sValue.Length = 0 Then Return bFallback

        Dim blnValue As Boolean
        ' Boolean.TryParse accepts "true" and "false" in any case; the short words below are tried
        ' next, and unknown text such as "maybe" returns the fallback.
        If Boolean.TryParse(sValue, blnValue) Then Return blnValue

        Select Case sValue.ToLowerInvariant()
            Case "1", "yes", "y", "on"
                Return True
            Case "0", "no", "n", "off"
                Return False
            Case Else
                Return bFallback
        End Select
    End Function

    Public Function dtValue(sName As String, Optional dtFallback As Date = Nothing) As Date
        Dim sValue As String = Me.sValue(sName, "").Trim()
        If sValue.Length > 0 Then
            Dim dtParsed As Date
            ' The node's own day/month/year form first, then the invariant culture, then the current one.
            If Date.TryParseExact(sValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtParsed) Then
                Return dtParsed
            End If
            ' Reached only when the exact day/month/year form fails, for example when the text
            ' carries a time part.
            If Date.TryParse(sValue, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtParsed) Then
                Return dtParsed
            End If

            If Date.TryParse(sValue, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dtParsed) Then
                Return dtParsed
            End If
        End If

        ' An omitted fallback leaves the default Date, so today is returned; an explicit fallback
        ' equal to that default value is treated the same way.
        If dtFallback = Nothing Then Return Date.Today
        Return dtFallback
    End Function

End Class
