' Serves the status page and the JSON document it polls for. BuildPage returns fixed HTML whose
' script fetches '?data' on a timer and fills three tables. BuildData answers each poll by copying
' the shared modLogParser arrays, the tune limits from the context and an info block into one JSON
' object. AllowPoll and ForgetIdleClients share the per-IP timestamp dictionary: the first admits
' or rejects a poll, the second prunes old entries. BuildData also writes empty strings back into
' modLogParser's arrays, so it changes state that other code reads.
Option Explicit On
Option Infer Off

Imports System.Collections.Concurrent
Imports System.Text
Imports Newtonsoft.Json

' The data-driven client page. It does NOT pre-render log content or
' control lists: the browser asks for a JSON document through '?data'
' every five seconds and re-draws only the three fixed tables.
Public NotInheritable Class HtmlPresenter

    ''' <summary>
    ''' One constant sets both the server's rate window and the browser's polling interval (one
    ''' second longer, so timer jitter never lands inside the window), keeping the two in step.
    ''' </summary>
    Public Const ClientTimeoutSeconds As Integer = 5
    ''' <summary>
    ''' Friend keeps the status value visible only within this assembly, for the code that answers a
    ''' rejected poll.
    ''' </summary>
    Friend Const TooManyRequests As Integer = 429

    Private ReadOnly _context As IControllerContext
    ''' <summary>
    ''' Maps a client IP, compared ordinal and case-insensitive, to the time of its last admitted
    ''' poll. The concurrent type lets simultaneous requests read and write it, and entries stay
    ''' until ForgetIdleClients removes them.
    ''' </summary>
    Private ReadOnly _lastActivity As New ConcurrentDictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(context As IControllerContext)
        _context = context
    End Sub

    ' Builds the JSON carrying all three data blocks.
    '
    ' Rate-limited per client IP: a caller polling inside the
    ' window returns a Nothing so the listener answers 429.
    Public Function BuildData(clientIp As String) As String
        ' The rate check runs before anything else, so a rejected poll neither reads nor rewrites
        ' the parser arrays.
        If Not AllowPoll(clientIp) Then
            Return Nothing
        End If

        ' Set when any slot in either array is Nothing during this call.
        Dim partialData As Boolean = False

        ' Parsed: missing values are stored as empty strings.
        Dim parsed As New Dictionary(Of String, String)()
        For slot As Integer = 0 To modLogParser.Parsed.Length - 1
            ' A null slot is replaced in the shared array itself, not only in the copy. The next
            ' poll therefore sees "" and reports that slot as partial only if the parser sets it
            ' back to Nothing.
            If modLogParser.Parsed(slot) Is Nothing Then
                modLogParser.Parsed(slot) = ""
                partialData = True
            End If

            ' Keys carry the slot index, so slot 3 becomes "Parsed(3)". The invariant culture
            ' keeps the digits plain.
            parsed($"Parsed({slot.ToString(Globalization.CultureInfo.InvariantCulture)})") = modLogParser.Parsed(slot)
        Next

        parsed("CoreId") = modLogParser.CoreId.ToString(Globalization.CultureInfo.InvariantCulture)

        ' The tune limits.
        parsed("MaxDoneWu") = _context.MaxDoneWu.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The tune limits are mixed into the parsed block, so the page shows them in the same
        ' table as the parsed slots.
        parsed("MaxTodoWu") = _context.MaxTodoWu.ToString(Globalization.CultureInfo.InvariantCulture)
        parsed("MaxDoneSu") = _context.MaxDoneSu.ToString(Globalization.CultureInfo.InvariantCulture)
        parsed("MaxTodoSu") = _context.MaxTodoSu.ToString(Globalization.CultureInfo.InvariantCulture)

        ' WorkLines: verbatim, missing values stored as empty strings.
        Dim workLines As New Dictionary(Of String, String)()
        ' Same null handling as the Parsed loop, including the write-back into
        ' modLogParser.WorkLines.
        For slot As Integer = 0 To modLogParser.WorkLines.Length - 1
            If modLogParser.WorkLines(slot) Is Nothing Then
                modLogParser.WorkLines(slot) = ""
                partialData = True
            End If

            ' The key prefix is the singular "Workline(n)", while the JSON block itself is named
            ' "worklines".
            workLines($"Workline({slot.ToString(Globalization.CultureInfo.InvariantCulture)})") = modLogParser.WorkLines(slot)
        Next

        ' Stamps the update time and flags possible partial data into the
        ' response: "Error" (empty = ok).
        Dim dataTimeStamp As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        ' "Partial Data" if either loop met a null slot on this call, otherwise an empty string.
        Dim errorString As String = If(partialData, "Partial Data", "")

        ' Both blocks get the same Error and LastUpdate rows, and the page script paints Error red
        ' only when it is non-empty.
        parsed("Error") = errorString
        parsed("LastUpdate") = dataTimeStamp
        workLines("Error") = errorString
        workLines("LastUpdate") = dataTimeStamp

        ' The top-level keys must match the tbody ids the script fills ("infoBody", "parsedBody",
        ' "worklinesBody"). Object values let the nested dictionaries serialize as JSON objects.
        Return JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
            {"info", BuildInfo()},
            {"parsed", parsed},
            {"worklines", workLines}
        })
    End Function

    ' The Info object.
    Private Function BuildInfo() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"Version", modInfo.VersionX(True)},
            {"Core", DnetcLogParser.CoreVersion},
            {"Name", Environment.MachineName},
            {"DataVersion", "2"},
            {"DNET_Path", _context.ClientPath},
            {"DNET_Id", _context.Ini.Read(_context.ClientIniPath, "parameters", "id", "")},
            {"DNET_ExeName", _context.ClientExeName},
            {"DNET_Version", ClientVersion()},
            {"DNET_State", modLogParser.DnetState()},
            {"CtrlRunning", "False"},
            {"ProjectType", CInt(_context.Project).ToString(Globalization.CultureInfo.InvariantCulture)},
            {"Hosted", If(Environment.UserInteractive, "user", "service")},
            {"CountsFrom", If(_context.Parser.Snapshot.TodoOrigin = CountOrigin.BufferFile, "buffers", "log")}
            }
    End Function

    ' Derived from modLogParser.Parsed(28), else from the client executable.
    Private Function ClientVersion() As String
        ' Parsed slot 28 wins unless it is empty, "0" or "N/A". In those cases the executable's
        ' version resource is tried instead.
        Dim version As String = modLogParser.Parsed(28)

        If Not String.IsNullOrEmpty(version) AndAlso version <> "0" AndAlso version <> "N/A" Then Return version

        ' Path and file errors are logged and end in "N/A" instead of failing the whole data
        ' request.
        Try
            Dim exePath As String = IO.Path.Combine(_context.ClientPath, $"{_context.ClientExeName}.exe")

            If IO.File.Exists(exePath) Then
                ' FileVersion can be Nothing when the executable has no version resource, and the
                ' If maps that to "N/A".
                Return If(Diagnostics.FileVersionInfo.GetVersionInfo(exePath).FileVersion, "N/A")

            End If

        Catch ex As Exception
            _context.Log.Write($"{NameOf(HtmlPresenter)}: reading client version: {ex.Message}")
        End Try

        Return "N/A"
    End Function

    ' Per-client rate cap: a single Date.Now stamps both the new and the
    ' refresh slot so a first poll is never treated as a repeat.
    Private Function AllowPoll(clientIp As String) As Boolean
        Dim stamp As Date = Date.Now
        ' For a new IP, GetOrAdd stores and returns this same stamp, which is how the equality
        ' test below recognises a first poll.
        Dim lastRefresh As Date = _lastActivity.GetOrAdd(clientIp, stamp)

        If lastRefresh = stamp Then Return True

        ' Example: admitted at 10:00:00, a poll at 10:00:04 gives 4 < 5 and is refused, leaving
        ' the stored time unchanged. A poll at 10:00:06 gives 6 ≥ 5 and is admitted. Refused polls
        ' never push the window forward.
        If stamp.Subtract(lastRefresh).TotalSeconds < ClientTimeoutSeconds Then Return False

        ' Only admitted polls move the stored time, so the 6-second browser cadence always clears
        ' the 5-second window.
        _lastActivity(clientIp) = stamp
        Return True
    End Function

    ''' <summary>
    ''' Drops IPs whose last admitted poll is older than now minus olderThan. A dropped IP is
    ''' treated as new on its next poll.
    ''' </summary>
    Public Sub ForgetIdleClients(olderThan As TimeSpan)
        Dim cutoff As Date = Date.Now.Subtract(olderThan)

        ' ToArray takes a snapshot, so removing entries while looping is allowed even if polls
        ' arrive at the same time.
        For Each activity As KeyValuePair(Of String, Date) In _lastActivity.ToArray()
            ' An entry stamped exactly at the cutoff is kept.
            If activity.Value >= cutoff Then Continue For

            _lastActivity.TryRemove(activity.Key, New Date)
        Next
    End Sub

    ' The page: header + the three empty tables + the polling script.
    Public Function BuildPage() As String
        ' The page carries no data of its own, so its markup is identical on every request.
        Dim base As New StringBuilder()

        base.AppendLine("<!DOCTYPE html><html>")
        base.AppendLine("<head>")
        base.AppendLine("    <meta charset=""utf-8"">")
        base.AppendLine("    <meta name=""viewport"" content=""width=device-width, initial-scale=1"">")
        base.AppendLine("    <title>Example-Host :: DnetC Ctrl Service</title>")
        base.AppendLine("    <style>")
        base.AppendLine("        body { font-family: Arial, sans-serif; background-color: #2a2a2a; color: #e0e0e0; margin: 20px; }")
        base.AppendLine("        h1 { color: #4fc3f7; text-align: center; }")
        base.AppendLine("        .container { max-width: 1200px; margin: 0 auto; }")
        base.AppendLine("        .section { margin-bottom: 30px; background-color: #1e1e1e; padding: 20px; border-radius: 8px; box-shadow: 0 2px 10px rgba(0,0,0,0.3); }")
        base.AppendLine("        .section h2 { color: #81c784; margin-top: 0; border-bottom: 1px solid #444; padding-bottom: 10px; }")
        base.AppendLine("        table { width: 100%; border-collapse: collapse; }")
        base.AppendLine("        th, td { padding: 10px; text-align: left; border-bottom: 1px solid #444; }")
        base.AppendLine("        th { background-color: #3a3a3a; color: #fff; font-weight: bold; }")
        base.AppendLine("        tr:hover { background-color: #2d2d2d; }")
        base.AppendLine("        .error { color: #e57373; font-weight: bold; }")
        base.AppendLine("        .refresh-info { text-align: center; color: #888; font-size: 0.9em; margin: 10px 0; }")
        base.AppendLine("        .stale { opacity: 0.55; }")
        base.AppendLine("    </style>")
        base.AppendLine("</head>")
        base.AppendLine("<body>")
        base.AppendLine("    <div class='container'>")
        base.AppendLine("        <h1>Example-Host :: DnetC Ctrl Service</h1>")
        ' The shown interval is ClientTimeoutSeconds + 1, which is 6 seconds, the same figure the
        ' script's timer uses.
        base.AppendLine($"        <div class='refresh-info'>Auto-refreshes every {(ClientTimeoutSeconds + 1).ToString(Globalization.CultureInfo.InvariantCulture)} seconds | <a href='javascript:void(0)' onclick='refreshData()' style='color: #4fc3f7;'>Refresh Now</a> <span id='status'></span></div>")

        ' The first element becomes the tbody id with "Body" appended, and the second is the
        ' heading. The ids must match the JSON keys and the updateTable calls.
        Dim sections As String()() = {
            New String() {"info", "General information"},
            New String() {"parsed", "Parsed Data"},
            New String() {"worklines", "Work Lines"}
        }

        For Each section As String() In sections
            base.AppendLine("        <div class='section'>")
            base.AppendLine($"            <h2>{section(1)}</h2>")
            base.AppendLine("            <table>")
            base.AppendLine("                <thead><tr><th width=""20%"">Variable</th><th>Value</th></tr></thead>")
            base.AppendLine($"                <tbody id='{section(0)}Body'></tbody>")
            base.AppendLine("            </table>")
            base.AppendLine("        </div>")
        Next

        base.AppendLine("    </div>")
        ' The script goes after the tables and runs its first fetch on DOMContentLoaded, so the
        ' tbody elements exist before they are filled.
        base.AppendLine(BuildScript())
        base.AppendLine("</body>")
        base.AppendLine("</html>")

        Return base.ToString()
    End Function

    Private Shared Function BuildScript() As String
        Dim script As New StringBuilder()

        script.AppendLine("    <script>")
        ' A refresh started while a fetch is outstanding is dropped. Without this, a "Refresh Now"
        ' click could overlap a timer poll and draw a 429.
        script.AppendLine("        var inFlight = false;")
        script.AppendLine("        function setStale(on) {")
        script.AppendLine("            document.querySelectorAll('tbody').forEach(function (b) {")
        script.AppendLine("                b.classList.toggle('stale', on);")
        script.AppendLine("            });")
        script.AppendLine("            document.getElementById('status').textContent = on ? '(reconnecting)' : '';")
        script.AppendLine("        }")
        script.AppendLine("        function refreshData() {")
        script.AppendLine("            if (inFlight) { return; }")
        script.AppendLine("            inFlight = true;")
        script.AppendLine("            fetch('?data')")
        script.AppendLine("                .then(function (response) {")
        ' A non-OK reply such as 429 dims the old rows and keeps them, instead of clearing the
        ' tables.
        script.AppendLine("                    if (!response.ok) { setStale(true); return null; }")
        script.AppendLine("                    return response.json();")
        script.AppendLine("                })")
        script.AppendLine("                .then(function (data) {")
        script.AppendLine("                    if (!data) { return; }")
        script.AppendLine("                    setStale(false);")
        script.AppendLine("                    updateTable('parsedBody', data.parsed);")
        script.AppendLine("                    updateTable('worklinesBody', data.worklines);")
        script.AppendLine("                    updateTable('infoBody', data.info);")
        script.AppendLine("                })")
        script.AppendLine("                .catch(function (error) {")
        script.AppendLine("                    setStale(true);")
        script.AppendLine("                    console.error('Error fetching data:', error);")
        script.AppendLine("                })")
        ' This runs after both success and the catch, so the guard is always released.
        script.AppendLine("                .then(function () { inFlight = false; });")
        script.AppendLine("        }")
        script.AppendLine("        function updateTable(tbodyId, data) {")
        script.AppendLine("            var tbody = document.getElementById(tbodyId);")
        ' Rows are rebuilt from scratch. Values go in through textContent, so they appear as text
        ' and are never parsed as HTML.
        script.AppendLine("            tbody.innerHTML = '';")
        script.AppendLine("            if (!data || Object.keys(data).length === 0) {")
        script.AppendLine("                var empty = tbody.insertRow().insertCell(0);")
        script.AppendLine("                empty.colSpan = 2;")
        script.AppendLine("                empty.textContent = 'No data available';")
        script.AppendLine("                return;")
        script.AppendLine("            }")
        script.AppendLine("            for (var key in data) {")
        script.AppendLine("                var row = tbody.insertRow();")
        script.AppendLine("                row.insertCell(0).textContent = key;")
        script.AppendLine("                var cell = row.insertCell(1);")
        script.AppendLine("                cell.textContent = data[key];")
        script.AppendLine("                if (key === 'Error' && data[key]) { cell.className = 'error'; }")
        script.AppendLine("            }")
        script.AppendLine("        }")

        ' 1000 × (5 + 1) gives 6000 ms between polls.
        script.AppendLine($"        setInterval(refreshData, {(1000 * (ClientTimeoutSeconds + 1)).ToString(Globalization.CultureInfo.InvariantCulture)});")
        ' setInterval's first tick comes only after 6000 ms, so this listener supplies the
        ' immediate first load.
        script.AppendLine("        document.addEventListener('DOMContentLoaded', refreshData);")
        script.AppendLine("    </script>")

        Return script.ToString()
    End Function

End Class
