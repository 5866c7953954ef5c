Option Explicit On
Option Strict On
Option Infer On

Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' The read only side of the controller: everything that reports back
''' (ReturnData, ReturnDebug, GiveInfo, the buffer listings, the logs). It
''' works on the shared state held by the IControllerContext and takes no
''' snapshot of its own.
''' </summary>
Public NotInheritable Class QueryCommands
  Private ReadOnly _context As IControllerContext

  Private ReadOnly Property Log As IServiceLog
    Get
      Return _context.Log
    End Get
  End Property

  '#How long the reporting calls wait for the parser to complete when they are asked for data just read;
  ' shorter than the 15 s a GUI waits for a reply, so stale data arrives before it gives up
  Private Shared ReadOnly ParserWait As TimeSpan = TimeSpan.FromSeconds(10)

  ''' <summary>__init__</summary>
  Public Sub New(context As IControllerContext)
    _context = context
  End Sub

  ''' <summary>Retrieve/Return Data to remote location</summary>
  Public Sub ReturnData(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return data")

    '#wait up to 10 secs for the parser to idle, if it does not the data may be stale
    Dim parserCompletedInTime As Boolean = _context.WaitForParserIdle(ParserWait)
    Try
      Dim containsNothing As Boolean = False
      Dim json As New Dictionary(Of String, String)
      For i As Integer = 0 To Parsed.Length - 1
        ' Nothing entries are replaced in Parsed itself, not only in this reply, so later readers
        ' see an empty string.
        If Parsed(i) Is Nothing Then
          Parsed(i) = ""
          containsNothing = True
        End If
        ' Keys run Parsed(0), Parsed(1) and so on. Every number in this reply is formatted
        ' invariant.
        json($"Parsed({ i.ToString(CultureInfo.InvariantCulture)})") = Parsed(i)
      Next

      json("CoreId") = CoreId.ToString(CultureInfo.InvariantCulture)

      json("MaxDoneWu") = _context.MaxDoneWu.ToString(CultureInfo.InvariantCulture)
      json("MaxTodoWu") = _context.MaxTodoWu.ToString(CultureInfo.InvariantCulture)
      json("MaxDoneSu") = _context.MaxDoneSu.ToString(CultureInfo.InvariantCulture)
      json("MaxTodoSu") = _context.MaxTodoSu.ToString(CultureInfo.InvariantCulture)

      Dim message As String = ""
      If containsNothing Then
        message = "Partial Data"
      End If
      ' This check comes after the partial test, so the stale message replaces "Partial Data" when
      ' both apply.
      If Not parserCompletedInTime Then
        '#the data may be stale
        message = "Parser still running, data may be stale"
      End If

      ' A warning, not an error: the data is still delivered.
      json("Warning") = message
      json("Error") = ""

      ctx.SendObject(json)

    Catch exc As Exception
      Log.WriteError(exc, "ReturnData")
      ' Any failure is answered as 404 with the exception text.
      ctx.SendError(exc.Message, HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Retrieve/Return WL Data to remote location</summary>
  Public Sub ReturnWorkLines(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return WorkLines")

    Try
      Dim containsNothing As Boolean = False
      Dim json As New Dictionary(Of String, String)
      For i As Integer = 0 To WorkLines.Length - 1
        ' As in ReturnData, Nothing entries are replaced in the shared WorkLines array itself.
        If WorkLines(i) Is Nothing Then
          WorkLines(i) = ""
          containsNothing = True
        End If
        json($"Workline({ i.ToString(CultureInfo.InvariantCulture)})") = WorkLines(i)
      Next
      json("Warning") = If(containsNothing, "Partial Data", "")
      json("Error") = ""

      ctx.SendObject(json)

    Catch exc As Exception
      Log.WriteError(exc, "ReturnWorkLines")
      ctx.SendError(exc.Message, HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Retrieve/Return debug information</summary>
  Public Sub ReturnDebug(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return debug information")

    Try
      ' Discovery fields are reported from the last attempt whether or not it found a client.
      Dim discovery As ClientDiscovery.Result = _context.LastDiscoveryAttempt
      ctx.Send(
        JsonConvert.SerializeObject(New With {
          .Clients = _context.Processes.All(),
          .BufferWarning = _context.Parser.Snapshot.BufferWarning,
          .CountsFromBuffers = (_context.Parser.Snapshot.TodoOrigin = CountOrigin.BufferFile),
          .ParserError = _context.Parser.Snapshot.ErrorMessage,
          .DiscoveryFound = discovery.Found,
          .DiscoveryProblem = discovery.Problem,
          .DiscoveryClientPath = discovery.ClientPath,
          .DiscoveryExeName = discovery.ExeName,
          .DiscoveryLogPath = discovery.LogPath,
          .ConfiguredClientPath = _context.Settings.ReadClientPath(),
          .ConfiguredClientExe = _context.Settings.ReadClientExeName(),
          .[Error] = ""
        },
        Formatting.Indented),
        HttpStatusCode.OK,
        ControllerContentType.JSON)

    Catch exc As Exception
      Log.WriteError(exc, "ReturnDebug")
      ' Unlike the other reports, a failure here answers 503.
      ctx.SendError(exc.Message, HttpStatusCode.ServiceUnavailable)
    End Try
  End Sub

  ''' <summary>Returns the filenames of all Buffer files</summary>
  Public Sub ReturnBufferFilenames(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Returning buffer filenames")
    Try
      Dim ext As String = _context.Parser.Snapshot.ProjectExtension
      ' Until the parser has seen the real extension, ogr_ng uses .og2 and every other project
      ' uses .r72.
      If ext.Length = 0 Then
        '#ext not yet known, then guess
        ext = If(_context.Project = CrunchType.ogr_ng, ".og2", ".r72")
      End If

      Dim json As New Dictionary(Of String, String)
      Dim i As Integer = 0
      ' Only the top folder is searched, with the pattern "*" plus the extension, e.g. "*.r72".
      For Each bufferFile As String In
          Directory.GetFiles(_context.ClientPath, "*" & ext, SearchOption.TopDirectoryOnly)

        i += 1
        ' Keys start at File_1 and the extension is dropped. Three buffers give File_1 to File_3
        ' and Files=3.
        json("File_" & i.ToString(CultureInfo.InvariantCulture)) = Path.GetFileNameWithoutExtension(bufferFile)
      Next
      json("Files") = i.ToString(CultureInfo.InvariantCulture)
      json("Error") = ""

      ctx.SendObject(json)

    Catch exc As Exception
      Log.WriteError(exc, "ReturnBufferFilenames")
      ctx.SendError(exc.Message, HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Send client's logfile</summary>
  Public Sub ReturnClientLog(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return DNETc log")

    ' A path that is not known yet gives a JSON 404 instead of a file.
    SendOrExplain(ctx, _context.ClientLogPath)
  End Sub

  ''' <summary>Send the client's INI file</summary>
  Public Sub ReturnClientIni(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return DNETc ini file")

    SendOrExplain(ctx, _context.ClientIniPath)
  End Sub

  ''' <summary>Send the service's own logfile, the log is closed while it is sent</summary>
  Public Sub ReturnServiceLog(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return Service log")

    Dim sLogFile As String = Log.Filename
    ' The log is closed so it can be copied while nothing writes to it. The Finally reopens it
    ' even if sending fails.
    Log.CloseFile()
    Try
      SendOrExplain(ctx, sLogFile)
    Finally
      Log.ReopenFile()
    End Try
  End Sub

  ''' <summary>Sends the file, or a little JSON explaining why it can not be sent</summary>
  Private Sub SendOrExplain(ctx As RequestContext, sPath As String)
    If String.IsNullOrEmpty(sPath) Then
      ctx.SendObject(New Dictionary(Of String, String) From {
        {"Filename", ""},
        {"Error", "Path not known yet"}},
        HttpStatusCode.NotFound)
      Return
    End If
    Try
      ' SendFile answers a missing file itself. This catch covers only what it lets escape.
      ctx.SendFile(sPath)
    Catch exc As Exception
      Log.WriteError(exc, "SendOrExplain: " & sPath)
      ctx.SendObject(New Dictionary(Of String, String) From {
        {"Filename", sPath},
        {"Error", exc.Message}},
        HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Sends the whole DnetcSnapshot</summary>
  Public Sub ReturnSnapshot(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: Return full snapshot")
    Try
      Dim snapshot As DnetcSnapshot = _context.Parser.Snapshot

      ctx.Send(
        JsonConvert.SerializeObject(
          snapshot,
          Formatting.Indented),
        HttpStatusCode.OK,
        ControllerContentType.JSON)

    Catch exc As Exception
      Log.WriteError(exc, "ReturnSnapshot")
      ctx.SendError(exc.Message, HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Writes the whole DnetcSnapshot to the logbook</summary>
  Public Sub LogSnapshot(ctx As RequestContext)
    Try
      Dim snapshot As String = JsonConvert.SerializeObject(_context.Parser.Snapshot, Formatting.Indented)
      Log.Write("SNAPSHOT :: requested by " & ctx.ClientIp)
      Log.Write(snapshot)
      ' The caller only gets a confirmation. The snapshot itself goes to the logbook.
      ctx.SendPair("Message", "Snapshot written to the log")
    Catch exc As Exception
      Log.WriteError(exc, "LogSnapshot")
      ctx.SendError(exc.Message, HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Sends basic client details</summary>
  Public Sub GiveInfo(ctx As RequestContext)
    Log.Write(ctx.ClientIp & " :: GiveInfo")

    Try
      ' All values go out as strings. ProjectType is the numeric value of the project enum.
      ctx.SendObject(New Dictionary(Of String, String) From {
        {"Version", VersionX(True)},
        {"Core", DnetcLogParser.CoreVersion},
        {"Name", Environment.MachineName},
        {"DataVersion", "2"},
        {"DNET_Path", _context.ClientPath},
        {"DNET_Id", _context.Ini.Read(_context.ClientIniPath, "parameters", "id", "")},
        {"DNET_ExeName", _context.ClientExeName},
        {"DNET_Version", ClientVersion()},
        {"DNET_State", DnetState()},
        {"CtrlRunning", "False"},
        {"ProjectType", (CInt(_context.Project)).ToString(CultureInfo.InvariantCulture)},
        {"Hosted", If(Environment.UserInteractive, "user", "service")},
        {"Error", ""}},
        HttpStatusCode.OK)

    Catch exc As Exception
      Log.WriteError(exc, "GiveInfo")
      ctx.SendError(exc.Message, HttpStatusCode.NotFound)
    End Try
  End Sub

  ''' <summary>Returns the version of the dnetc client that is being run by this controller</summary>
  Private Function ClientVersion() As String

    '#From the snapshot if known
    Dim version As String = _context.Parser.Snapshot.ClientVersion
    ' "N/A" counts as unknown, the same as empty, so the executable is asked next.
    If Not String.IsNullOrEmpty(version) AndAlso version <> "N/A" Then Return version

    '#Otherwise from the executable itself
    Try
      Dim exePath As String = Path.Combine(_context.ClientPath, _context.ClientExeName & ".exe")
      ' FileVersion is Nothing for a file without version info, and that also becomes N/A.
      If File.Exists(exePath) Then Return (If(FileVersionInfo.GetVersionInfo(exePath).FileVersion, "N/A"))
    Catch exc As Exception
      ' A failure here is only logged. GiveInfo still replies, with N/A.
      Log.Write("GiveInfo: reading client version: " & exc.Message)
    End Try
    Return "N/A"
  End Function

End Class
