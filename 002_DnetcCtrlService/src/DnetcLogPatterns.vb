Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' The compiled regular expressions used to decode lines in a client
''' log so that <see cref="DnetcLogParser"/> can ingest what it finds there.
''' One home for the patterns keeps the parser readable and means the
''' patterns can be unit-tested in isolation.
''' </summary>
''' <remarks>
''' The work-unit pattern accepts both RC5-72 and OGR-NG lines. Time stamps
''' are assumed to be present at the start of every line that carries
''' meaning.
''' </remarks>
Friend NotInheritable Class DnetcLogPatterns

    ''' <summary>
    ''' ExplicitCapture makes unnamed groups non-capturing, so only the named groups below can be
    ''' read from a Match.
    ''' </summary>
    Private Const Opts As RegexOptions =
        RegexOptions.ExplicitCapture Or
        RegexOptions.Compiled Or
        RegexOptions.CultureInvariant

    ' The three-letter month and the day of the month, followed by a clock
    ' time and the literal UTC that closes every stamp.

    Friend Shared ReadOnly Stamp As Regex = New Regex(
        "^\[(?<stamp>(?<date>[A-Za-z]{3}\s+\d{1,2})\s+\d{2}:\d{2}:\d{2}\s+UTC)\]\s*",
        Opts)

    ' A packet count is spelled "NUMBER packets"; the parse searches for that
    ' phrase without caring about what precedes it.

    Friend Shared ReadOnly Packets As Regex = New Regex(
        "(?<n>\d[\d.,]*)\s+packets?\b",
        Opts)

    ''' <summary> The stats units figure in parentheses, e.g. "(12.00 stats units)". </summary>

    Friend Shared ReadOnly StatsUnits As Regex = New Regex(
        "\(\s*(?<n>\d[\d.,]*)\s+stats\s+units?\s*\)",
        Opts)

    ''' <summary> The core the client selected, with its number and name. </summary>

    Friend Shared ReadOnly UsingCore As Regex = New Regex(
        "using\s+core\s+#(?<id>\d+)\s*\((?<name>[^)]*)\)",
        Opts)

    ''' <summary> The processor named by the client's automatic detection. </summary>

    Friend Shared ReadOnly ProcessorDetected As Regex = New Regex(
        "Automatic\s+processor\s+(?:type\s+)?detection\s+found\s+(?:an?\s+)?(?<cpu>.+?)\s+processor",
        Opts)

    ''' <summary> The number of crunchers the client started. </summary>

    Friend Shared ReadOnly Crunchers As Regex = New Regex(
        "(?<n>\d+)\s+crunchers?\b",
        Opts)

    ''' <summary> A rate line of the form "TIME - [RATE]". </summary>

    Friend Shared ReadOnly RateLine As Regex = New Regex(
        "^\s*(?<time>[^\[\]]*?)\s*-\s*\[\s*(?<rate>[^\]]+?)\s*\]\s*$",
        Opts)

    ''' <summary> The time given after "completion:". </summary>

    Friend Shared ReadOnly Completion As Regex = New Regex(
        "completion:\s*(?<time>\S+)",
        Opts)

    ''' <summary> The percentage in parentheses, e.g. "(42.5% done)". </summary>

    Friend Shared ReadOnly PercentDone As Regex = New Regex(
        "\(\s*(?<pct>[\d.,]+\s*%)\s+done\s*\)",
        Opts)

    ' A work-unit line: the verb, an optional project name and core tag, then
    ' the unit id up to the opening parenthesis of the trailing report. The
    ' magnitude inside an RC5-72 id is split off by SplitWorkUnitId.

    Friend Shared ReadOnly WorkUnit As Regex = New Regex(
        "\b(?<verb>Loaded|Saved|Completed)\s+(?:(?:RC5-72|OGR-NG)\s+)?(?:#(?<core>[A-Za-z][^:\s]*):)?(?<id>[^()]+?)\s*(?:\(|$)",
        Opts)

    ''' <summary> The magnitude trait embedded within a RC5-72 work unit ID. </summary>

    Friend Shared ReadOnly Rc5Magnitude As Regex = New Regex(
        ":(?<su>\d+)\s*\*\s*2\^32",
        Opts)

    ' The client's version banner. The flavour before "on" is optional.

    Friend Shared ReadOnly VersionDescriptor As Regex = New Regex(
        "dnetc\s+v(?<version>\S+)\s+for\s+(?:(?<flavour>.+?)\s+on\s+)?(?<platform>[^(]+?)\s*\(",
        Opts)

    ''' <summary> One or two trailing zero decimals. </summary>
    Friend Shared ReadOnly TrailingZeros As Regex = New Regex(
        "\.0{1,2}$",
        Opts)

    ''' <summary> A leading zero-day prefix "0.". </summary>
    Friend Shared ReadOnly LeadingZeroDay As Regex = New Regex(
        "^0\.",
        Opts)

    ''' <summary>
    ''' English three-letter abbreviations, compared ignoring case by IsMonthName.
    ''' </summary>
    Private Shared ReadOnly MonthNames() As String = {
        "Jan", "Feb", "Mar", "Apr", "May", "Jun",
        "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}

    ''' <summary>
    ''' Shared members only; the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Split a work unit id. When it contains an RC5-72 magnitude, the
    ''' magnitude is returned through <paramref name="magnitude"/> and the id
    ''' is returned without it.
    ''' </summary>

    Friend Shared Function SplitWorkUnitId(
            rawId As String,
            ByRef magnitude As Decimal) As String

        ' Set before any return, so the caller always gets zero unless a magnitude is found.
        magnitude = 0D
        If String.IsNullOrEmpty(rawId) Then
            Return String.Empty
        End If

        ' Only the first match counts, and m.Index is the colon. For example, "X:16 * 2^32" gives
        ' id "X" and magnitude 16.
        Dim m As Match = Rc5Magnitude.Match(rawId)
        If Not m.Success Then
            Return rawId.Trim()
        End If

        magnitude = ParseNumber(m.Groups("su").Value)
        ' Everything from the colon onward is dropped, including any text after "2^32".
        Return rawId.Substring(0, m.Index).Trim()

    End Function

    ''' <summary>
    ''' Parse a number from a numeric string using the invariant culture,
    ''' with commas removed. A parse failure reads as zero.
    ''' </summary>

    Friend Shared Function ParseNumber(text As String) As Decimal

        If String.IsNullOrWhiteSpace(text) Then
            Return 0D
        End If
        Dim result As Decimal
        ' Float accepts a sign, a decimal point and an exponent but no group separator, hence the
        ' removal. A comma is never a decimal point: "12,5" reads as 125.
        If Decimal.TryParse(
                text.Replace(",", "").Trim(),
                NumberStyles.Float,
                CultureInfo.InvariantCulture,
                result) Then
            Return result
        End If
        ' Unreadable text and text beyond the Decimal range both read as zero, the same as a real
        ' "0".
        Return 0D

    End Function

    ''' <summary>
    ''' Read the stats units figure found on a log line.
    ''' </summary>

    Friend Shared Function ExtractStatsUnits(line As String) As Decimal

        If String.IsNullOrEmpty(line) Then
            Return 0D
        End If
        ' Only the first parenthesised figure on the line is read.
        Dim m As Match = StatsUnits.Match(line)
        If Not m.Success Then
            Return 0D
        End If
        Return ParseNumber(m.Groups("n").Value)

    End Function

    ''' <summary>
    ''' Count the packets reported on a given log line. Zero means the
    ''' phrase is absent.
    ''' </summary>

    Friend Shared Function ExtractPackets(line As String) As Long

        If String.IsNullOrEmpty(line) Then
            Return 0
        End If
        Dim m As Match = Packets.Match(line)
        If Not m.Success Then
            Return 0
        End If
        ' The fraction is dropped: "1,234.9 packets" gives 1234. A count beyond the Long range
        ' makes CLng throw OverflowException.
        Return CLng(Math.Truncate(ParseNumber(m.Groups("n").Value)))

    End Function

    ''' <summary>
    ''' Trim a duration and strip trailing zero decimals and a leading
    ''' zero-day prefix.
    ''' </summary>

    Friend Shared Function TidyDuration(text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return String.Empty
        End If
        Dim d As String = text.Trim()
        ' Order matters. For "0.00", removing ".00" first leaves "0"; removing "0." first would
        ' leave "00".
        d = TrailingZeros.Replace(d, String.Empty)
        ' Only a leading "0." is removed: " 0.01:23:45.00 " becomes "01:23:45".
        d = LeadingZeroDay.Replace(d, String.Empty)
        Return d
    End Function

    ''' <summary>
    ''' Convert a log timestamp to a date in the given year, or the current
    ''' year when none is given. Returns the minimum date when it cannot be
    ''' read.
    ''' </summary>

    Friend Shared Function ToDate(
            stamp As String,
            Optional year As Integer = -1) As Date

        Dim result As Date
        If TryToDate(stamp, result, year) Then
            Return result
        End If
        ' Nothing for a Date is Date.MinValue.
        Return Nothing

    End Function

    ''' <summary>
    ''' Try to convert a given log timestamp to a date.
    ''' </summary>

    Friend Shared Function TryToDate(
            stamp As String,
            ByRef result As Date,
            Optional year As Integer = -1) As Boolean

        ' d.net timestamps do not declare a year, so any year is taken as
        ' the current year unless one is supplied by the caller.

        result = Nothing
        If String.IsNullOrWhiteSpace(stamp) Then
            Return False
        End If

        ' A year of -1 means the current UTC year, so a stamp from an earlier year is read in this
        ' year unless the caller passes that year.
        Dim y As Integer = If(year = -1, Date.UtcNow.Year, year)
        ' Stripping the brackets and "UTC" lets both a whole stamp and its bare date group be
        ' parsed. The result's Kind is Unspecified even though the text is UTC.
        Dim body As String = stamp.Replace("UTC", String.Empty).Replace("[", String.Empty).Replace("]", String.Empty).Trim()

        ' Time-bearing formats are tried first. The date-only ones serve the "date" group of
        ' Stamp. "Feb 29" fails in a non-leap year.
        For Each probe As String In {"MMM d HH:mm:ss", "MMM dd HH:mm:ss", "MMM d", "MMM dd"}
            Dim format As String = "yyyy " & probe
            If Date.TryParseExact(
                    y.ToString(CultureInfo.InvariantCulture) & " " & body,
                    format,
                    CultureInfo.InvariantCulture,
                        DateTimeStyles.None,
                        result) Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' True when the token is a three-letter month abbreviation in any case. Null or empty gives
    ''' False.
    ''' </summary>
    Friend Shared Function IsMonthName(token As String) As Boolean
        If String.IsNullOrEmpty(token) Then
            Return False
        End If
        Return MonthNames.Any(Function(m) String.Equals(m, token, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
