' Converts the text output of the distributed key-cracking client into numbers and back: key-rate
' strings become keys per second, rates become display strings or daily unit counts, and
' month-named timestamps become dates. ParseRateToKeysPerSecond feeds FormatKeyRate,
' KeyRateToKeysps and KeysToSusDayText, and relies on NormaliseNumberToken to decide which
' separator is decimal. The module also holds the shared client registry, where CurrentClient
' selects whose WorkLines are exposed.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text

Public Module ModServiceFunctions

    ''' <summary>
    ''' WorkLines reads through this field on each access, so reassigning CurrentClient switches the
    ''' exposed list.
    ''' </summary>
    Public CurrentClient As ServiceClient = New ServiceClient()
    Public ReadOnly DNETClients As New List(Of ServiceClient)

    Public ReadOnly Property WorkLines As List(Of String)
        Get
            Return CurrentClient.WorkLines
        End Get
    End Property

    Public Function GetOrAddClient(sHost As String) As ServiceClient
        ' The lookup and the add run under one lock, so callers that lock DNETClients get a single
        ' ServiceClient per host, with IP matched case-insensitively.
        SyncLock DNETClients
            Dim existing = DNETClients.FirstOrDefault(Function(c) String.Equals(c.IP, sHost, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then Return existing

            Dim newClient = New ServiceClient With {.IP = sHost}
            DNETClients.Add(newClient)
            Return newClient
        End SyncLock
    End Function

    ''' <summary>
    ''' Array index plus one is the month number; all entries are three letters, which the Remove in
    ''' TryParseDnetcTime relies on.
    ''' </summary>
    Private ReadOnly _monthNames As String() = {"jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"}

    ''' <summary>
    ''' Parses a DNETC key-rate string (e.g. "1.06 MKeys/s", "0.00 $$", "65MKeys/s")
    ''' and returns a raw keys-per-second value.
    ''' </summary>
    Public Function ParseRateToKeysPerSecond(sRate As String) As Double
        If String.IsNullOrWhiteSpace(sRate) Then
            Return 0
        End If

        Dim sRaw = sRate.Trim().ToLowerInvariant()

        ' Treat sentinels as zero-rate and exit early
        If sRaw = "n/a" OrElse sRaw = "$$" OrElse sRaw = "-" Then
            Return 0
        End If

        ' Canonicalise the separator words so the engine only needs
        ' to cope with "keys/s"
        sRaw = sRaw.Replace("keys/sec", "keys/s").
                    Replace("keys / s", "keys/s").
                    Replace("keys per second", "keys/s")

        ' ── Magnitude detection ──────────────────────────────────────
        Dim dMultiplier As Double = 1
        Dim bHasMagnitude = False
        ' The magnitude letter must sit directly before "keys/s": in "1.06 mkeys/s" the 'm' at
        ' index 5 gives 1e6 and the text is cut to "1.06 ", while a space before "keys" means no
        ' multiplier.
        Dim iKeysPos = sRaw.IndexOf("keys/s", StringComparison.Ordinal)

        If iKeysPos >= 0 Then
            If iKeysPos > 0 Then
                Select Case sRaw(iKeysPos - 1)
                    Case "k"c : dMultiplier = 1_000 : bHasMagnitude = True
                    Case "m"c : dMultiplier = 1_000_000 : bHasMagnitude = True
                    Case "g"c : dMultiplier = 1_000_000_000 : bHasMagnitude = True
                    Case "t"c : dMultiplier = 1_000_000_000_000 : bHasMagnitude = True
                    Case "p"c : dMultiplier = 1_000_000_000_000_000 : bHasMagnitude = True
                    Case "e"c : dMultiplier = 1_000_000_000_000_000_000 : bHasMagnitude = True
                End Select
            End If

            ' Strip the units suffix (and optional magnitude prefix)
            sRaw = sRaw.Substring(0, If(bHasMagnitude, iKeysPos - 1, iKeysPos))
        End If

        ' Remove whitespace / no-break spaces / plus signs
        sRaw = sRaw.Replace(" ", "").Replace(ChrW(&HA0).ToString(), "").Replace("+", "")

        If sRaw.Length = 0 Then Return 0

        ' Preserve digits, dots, commas, and a leading minus sign
        Dim sb As New StringBuilder(sRaw.Length)
        For Each ch As Char In sRaw
            Dim bKeep = Char.IsDigit(ch) OrElse ch = "."c OrElse ch = ","c
            ' A minus survives only as the first kept character; plus signs were already removed.
            If ch = "-"c AndAlso sb.Length = 0 Then bKeep = True
            If bKeep Then sb.Append(ch)
        Next

        sRaw = sb.ToString()
        If sRaw.Length = 0 Then Return 0

        ' ── Locale-safe number parsing ──────────────────────────────────────────
        Dim sNormNum = NormaliseNumberToken(sRaw, bHasMagnitude)

        ' Example: "1.06 MKeys/s" reaches here as "1.06" and returns 1.06 × 1,000,000 = 1,060,000.
        Dim dMantissa As Double
        If Not Double.TryParse(sNormNum, NumberStyles.Float,
                            CultureInfo.InvariantCulture, dMantissa) Then
            Return 0
        End If

        Return dMantissa * dMultiplier
    End Function

    ''' <summary>
    ''' Decides which separator is decimal: with both present the last one wins ("1,234.5" and
    ''' "1.234,5" both give "1234.5"); a repeated single separator is a thousands mark ("1,234,567"
    ''' gives "1234567").
    ''' </summary>
    Public Function NormaliseNumberToken(sToken As String, bHasMagnitude As Boolean) As String
        Dim iDots = sToken.Count(Function(c) c = "."c)
        Dim iCommas = sToken.Count(Function(c) c = ","c)

        If iDots = 0 AndAlso iCommas = 0 Then Return sToken

        If iDots > 0 AndAlso iCommas > 0 Then
            Dim bLastIsDot = sToken.LastIndexOf("."c) > sToken.LastIndexOf(","c)
            If bLastIsDot Then
                Return sToken.Replace(",", "")
            Else
                Return sToken.Replace(".", "").Replace(","c, "."c)
            End If
        End If

        Dim sSingleSep As Char = If(iDots > 0, "."c, ","c)
        Dim iSepCount = If(iDots > 0, iDots, iCommas)

        Dim iLastPos = sToken.LastIndexOf(sSingleSep)
        Dim iDecimals = sToken.Length - iLastPos - 1

        If iSepCount > 1 Then Return sToken.Replace(sSingleSep.ToString(), "")
        ' One separator not followed by exactly three digits is decimal: "1,5" becomes "1.5".
        If iDecimals <> 3 Then Return sToken.Replace(sSingleSep, "."c)
        ' Exactly three trailing digits are ambiguous, so a magnitude prefix makes them decimal
        ' ("2.500 MKeys/s" is 2.5e6) and otherwise they are thousands ("2.500 keys/s" is 2500).
        Return If(bHasMagnitude, sToken.Replace(sSingleSep, "."c), sToken.Replace(sSingleSep.ToString(), ""))
    End Function

    Public Function ParseKeyRate(dKeysPs As Double) As String
        Return FormatKeyRate(dKeysPs, "k")
    End Function

    Public Function ParseKeyRate(sKeyrate As String) As String
        Return FormatKeyRate(ParseRateToKeysPerSecond(sKeyrate), "k")
    End Function

    Public Function ParseKeyRate(sKeyrate As String, sMinKeyrate As String) As String
        Return FormatKeyRate(ParseRateToKeysPerSecond(sKeyrate), sMinKeyrate)
    End Function

    Public Function FormatKeyRate(dKeysPs As Double, Optional sMinMagnitude As String = "k") As String
        If Double.IsNaN(dKeysPs) OrElse Double.IsInfinity(dKeysPs) OrElse dKeysPs <= 0 Then
            Return "0 keys/s"
        End If

        Dim iMinIndex As Integer
        ' Only the first letter of the minimum magnitude counts, case-insensitively; an
        ' unrecognised letter falls back to kilo.
        Select Case If(String.IsNullOrEmpty(sMinMagnitude), "k", sMinMagnitude.Substring(0, 1).ToLowerInvariant())
            Case "e" : iMinIndex = 6
            Case "p" : iMinIndex = 5
            Case "t" : iMinIndex = 4
            Case "g" : iMinIndex = 3
            Case "m" : iMinIndex = 2
            Case Else : iMinIndex = 1
        End Select

        Dim prefixes = {"", "k", "M", "G", "T", "P", "E"}
        ' Scans from exa downward so the largest fitting prefix wins: 1,060,000 first meets its
        ' threshold at index 2 and prints "1.06 Mkeys/s".
        For iIdx = 6 To iMinIndex Step -1
            Dim dThreshold = CDbl(1000 ^ iIdx)
            If dKeysPs >= dThreshold Then
                Return (dKeysPs / dThreshold).ToString("#,##0.00", CultureInfo.CurrentCulture) & " " & prefixes(iIdx) & "keys/s"
            End If
        Next

        ' Reached when the rate is below the minimum magnitude's threshold, e.g. 5,000 with
        ' minimum "m" prints "5,000 keys/s".
        Return dKeysPs.ToString("#,##0", CultureInfo.CurrentCulture) & " keys/s"
    End Function

    Public Function KeyRateToKeysps(sKeyrate As String) As Long
        Dim dKeysPs = ParseRateToKeysPerSecond(sKeyrate)
        If dKeysPs <= 0 Then Return 0
        ' Values beyond the Long range are clamped rather than converted.
        If dKeysPs >= Long.MaxValue Then Return Long.MaxValue
        Return CLng(dKeysPs)
    End Function

    Public Function SusPerDay(dKeysPs As Double) As Double
        If dKeysPs <= 0 Then Return 0
        ' Keys in a day (86,400 seconds) divided by 2^32 keys per unit: 1,060,000 keys/s gives
        ' about 21.3.
        Return (86_400 * dKeysPs) / 4_294_967_296
    End Function

    Public Function KeysToSusDayText(sKeyrate As String) As String
        Return "SU's a day: " & SusPerDay(ParseRateToKeysPerSecond(sKeyrate)).ToString("#,##0", CultureInfo.CurrentCulture)
    End Function

    Public Function TryParseDnetcTime(sToParse As String, ByRef dtResult As Date, Optional iYear As Integer = -1) As Boolean
        dtResult = Date.MinValue

        If String.IsNullOrWhiteSpace(sToParse) Then Return False

        Dim sWork = sToParse.Trim()
        ' With no year given the current UTC year is used, which also decides whether 29 February
        ' is valid.
        Dim iUseYear = If(iYear = -1, Date.UtcNow.Year, iYear)
        Dim iMonth = -1

        For iIdx = 0 To _monthNames.Length - 1
            ' Takes the first month abbreviation found anywhere in the text, searching in calendar
            ' order, then deletes it so only numbers remain.
            If sWork.IndexOf(_monthNames(iIdx), StringComparison.OrdinalIgnoreCase) >= 0 Then
                iMonth = iIdx + 1
                sWork = sWork.Remove(sWork.IndexOf(_monthNames(iIdx), StringComparison.OrdinalIgnoreCase), 3)
                Exit For
            End If
        Next

        If iMonth < 1 Then Return False

        ' Example: "Jan 05 14:32:10" leaves " 05 14:32:10", split into day 5, hour 14, minute 32,
        ' second 10.
        Dim vParts = sWork.Split(New Char() {" "c, ":"c, "/"c, "-"c}, StringSplitOptions.RemoveEmptyEntries)
        If vParts.Length = 0 Then Return False

        Dim iDay As Integer
        If Not Integer.TryParse(vParts(0), NumberStyles.Integer, CultureInfo.InvariantCulture, iDay) Then Return False
        If iDay < 1 OrElse iDay > DateTime.DaysInMonth(iUseYear, iMonth) Then Return False

        Dim iHour = 0, iMinute = 0, iSecond = 0
        ' Time parts are optional; an unparsable part becomes 0 because TryParse sets its output
        ' to 0 on failure.
        If vParts.Length > 1 Then Integer.TryParse(vParts(1), iHour)
        If vParts.Length > 2 Then Integer.TryParse(vParts(2), iMinute)
        If vParts.Length > 3 Then Integer.TryParse(vParts(3), iSecond)
        If iHour > 23 OrElse iMinute > 59 OrElse iSecond > 59 Then Return False

        Try
            dtResult = New Date(iUseYear, iMonth, iDay, iHour, iMinute, iSecond)
            Return True
        Catch ex As ArgumentOutOfRangeException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Date.MinValue is the failure value, the same value TryParseDnetcTime stores before it
    ''' parses.
    ''' </summary>
    Public Function ParseDnetcTime(sToParse As String, Optional iYear As Integer = -1) As Date
        Dim dtResult As Date

        If TryParseDnetcTime(sToParse, dtResult, iYear) Then
            Return dtResult
        End If

        Return Date.MinValue
    End Function

End Module
