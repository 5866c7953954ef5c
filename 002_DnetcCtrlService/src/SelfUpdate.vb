Option Explicit On
Option Strict On
Option Infer On

Imports System.IO
Imports System.Net

''' <summary>
''' Self updating, in two parts.
''' 
''' The running .exe can not replace itself, so the new build is staged into
''' the temp folder, verified there and started as a short lived helper with
''' the --update switch. That helper waits until the target is no longer in
''' use, copies the staged file over it, removes the staged file and restarts
''' the target as a service, falling back to a direct start.
''' 
''' The command that initiates an update replies that it is started and
''' then ends the main process, so the old service is gone before the
''' helper restarts it.
''' </summary>
Public Module SelfUpdate

  '#Name of the staged binary in the temp folder
  Public Const UpdateFileName As String = "Dnetc_Ctrl_Service_Update.exe"

  '#How long the helper waits for the target to become writable
  Private ReadOnly ReleaseTimeout As TimeSpan = TimeSpan.FromSeconds(30)

  ''' <summary>Full path of the staged update</summary>
  Public ReadOnly Property StagedUpdatePath As String
    Get
      ' The helper is started from this process, so it resolves the same temp folder in which the
      ' staged file was verified.
      Return (Path.Combine(Path.GetTempPath, UpdateFileName))
    End Get
  End Property

#Region "Replacement run"

  ''' <summary>
  ''' Entry point of the --update helper run: replaces the file at
  ''' originalExePath by the staged file and restarts it.
  ''' </summary>
  ''' <returns>Exit code, 0 on success. A nonzero result keeps the staged file for another try.</returns>
  Public Function ReplaceAndRestart(originalExePath As String) As Integer
    Try
      If String.IsNullOrWhiteSpace(originalExePath) Then
        Console.Error.WriteLine("Update: no target path given.")
        ' Exit codes: 2 means nothing to do, 3 means the target is still locked, 1 means an
        ' unexpected failure. Only a finished copy returns 0.
        Return (2)
      End If

      Dim staged As String = StagedUpdatePath
      If Not File.Exists(staged) Then
        Console.Error.WriteLine("Update: staged file missing: " & staged)
        Return (2)
      End If

      If Not WaitForWritable(originalExePath, ReleaseTimeout) Then
        Console.Error.WriteLine("Update: " & originalExePath & " is still locked after " & CInt(ReleaseTimeout.TotalSeconds) & "s, aborting.")
        Return (3)
      End If

      ' The target keeps its path, so RestartTarget starts the new build from the same place.
      File.Copy(staged, originalExePath, True)
      Try
        File.Delete(staged)
      Catch exc As Exception
        '#Harmless, the next update overwrites it
        Console.Error.WriteLine("Update: could not remove " & staged & ": " & exc.Message)
      End Try

      RestartTarget(originalExePath)
      Return (0)

    Catch exc As Exception
      Console.Error.WriteLine("Update replacement failed: " & exc.ToString)
      Return (1)
    End Try
  End Function

  ''' <summary>True if the file at sPath can be opened for writing within the timeout</summary>
  Private Function WaitForWritable(sPath As String, timeout As TimeSpan) As Boolean
    ' A missing target counts as writable, and the copy then creates it.
    If Not File.Exists(sPath) Then Return True

    Dim deadline As DateTime = DateTime.UtcNow.Add(timeout)
    Do While DateTime.UtcNow < deadline
      Try
        ' FileShare.None fails with an IOException while any other handle on the file is open.
        Using File.Open(sPath, FileMode.Open, FileAccess.Write, FileShare.None)
          Return True
        End Using
      Catch exc As IOException
        '#Still in use, try again in a moment
        Threading.Thread.Sleep(250)
      Catch exc As UnauthorizedAccessException
        ' Access denied does not go away by waiting, so the loop gives up at once.
        Return False
      End Try
    Loop
    Return False
  End Function

  ''' <summary>Starts the replaced exe again, preferring the service over the direct start</summary>
  Private Sub RestartTarget(originalExePath As String)
    Try
      Dim service As New ServiceProcess.ServiceController(ServiceMain.ServiceName)
      ' Reading Status throws when no such service exists, which leads to the direct start below.
      Dim status As ServiceProcess.ServiceControllerStatus = service.Status
      service.Start()
      Return
    Catch exc As Exception
      '#Not installed as a service (or start failed): start it directly
    End Try

    Try
      Process.Start(New ProcessStartInfo With {
        .FileName = originalExePath,
        .UseShellExecute = False,
        .WorkingDirectory = Path.GetDirectoryName(originalExePath)})
    Catch exc As Exception
      Console.Error.WriteLine("Update: could not restart " & originalExePath & ": " & exc.Message)
    End Try
  End Sub

#End Region

#Region "Staging and starting it"

  ''' <summary>
  ''' Starts the staged file as a separate process and shuts this one down.
  ''' The staged file is checked with the update package first.
  ''' </summary>
  Public Sub BeginUpdate(ctx As RequestContext, log As IServiceLog, package As UpdatePackage)
    log.Write(ctx.ClientIp & " :: UpdateMe")

    Dim staged As String = StagedUpdatePath
    If Not File.Exists(staged) Then
      log.Write("UpdateMe: nothing staged at " & staged)
      ctx.SendError("No update staged at " & staged)
      Return
    End If

    ' A rejected file is never started, and this service keeps running.
    Dim rejection As String = package.Verify(staged, "")
    If rejection IsNot Nothing Then
      log.Write("UpdateMe: staged file rejected: " & rejection)
      ctx.SendError("Staged update failed verification: " & rejection, HttpStatusCode.BadRequest)
      Return
    End If

    ' This is the file the helper will overwrite once this process has exited.
    Dim selfPath As String = Reflection.Assembly.GetEntryAssembly()?.Location
    If String.IsNullOrEmpty(selfPath) Then
      ctx.SendError("Cannot determine own location", HttpStatusCode.InternalServerError)
      Return
    End If

    Try
      Process.Start(New ProcessStartInfo With {
        .FileName = staged,
        .Arguments = "--update """ & selfPath & """",
        .UseShellExecute = False,
        .WorkingDirectory = Path.GetTempPath()})
    Catch exc As Exception
      log.WriteError(exc, "UpdateMe: launching staged copy")
      ctx.SendError("Could not start the update, check log book", HttpStatusCode.InternalServerError)
      Return
    End Try

    ' The reply must go out before the exit, because nothing can answer afterwards.
    ctx.SendPair("Message", "Update started, the service will restart shortly")
    log.Write("SERVICE :: exiting for update")
    ' The log is closed here because Exit ends the process without returning to any caller.
    log.CloseFile()
    Environment.Exit(0)
  End Sub

#End Region

End Module
