' Keeps a per-day log file in a logs folder beside the application and writes timestamped lines
' and exception dumps to it through a trace listener. The constructor starts a half-second timer
' and opens the first file. On each tick where the UTC minute has changed, ReOpen closes the
' current file, deletes it if empty, and opens the file for the current UTC date. Writes take the
' same lock as ReOpen, are skipped while no file is open, and first reopen the file if the date
' has changed. Open, close and write failures go to a message box or standard error instead of
' being thrown.
Imports System.IO
Public Class DebugWriter
    Private ReadOnly LogPath As String = Path.Combine(BaseFolder(), "logs")

    Private ReadOnly Tracer As New TextWriterTraceListener()
    Private Fs As FileStream
    ''' <summary>
    ''' Day stamp of the open file, with day, month and year joined by dots. It is empty until the
    ''' first ReOpen, so the constructor's NewLogFile always sees a mismatch and opens a file.
    ''' </summary>
    Private LastDateNow As String = ""
    Private Loaded As Boolean = False ' If the file is not open yet.
    ' The minute timer reopens the file on its own thread, so reopening and writing take turns.
    Private ReadOnly Gate As New Object

    Private BasicLogName As String = "Log"
    Public Property Logname As String
        Get
            Return Me.BasicLogName
        End Get
        Set(value As String)
            Me.BasicLogName = value
        End Set
    End Property

    ''' <summary>
    ''' Built from the same parts as ReOpen's first attempt, with no .N suffix.
    ''' </summary>
    ReadOnly Property Filename As String
        Get
            Return Path.Combine(LogPath, BasicLogName & "_" & LastDateNow & ".log")
        End Get
    End Property

    Public Sub New(Optional ByVal LogFileName As String = "")
        If LogFileName <> "" Then BasicLogName = LogFileName

        AutoWriteTimer.AutoReset = True ' Check if minute has changed...
        AddHandler AutoWriteTimer.Elapsed, AddressOf TimerElapsed
        ' The timer runs before the first file opens; ReOpen stops it through Close and restarts
        ' it when done.
        AutoWriteTimer.Start()
        NewLogFile()
    End Sub

    ' Timer that checks if log-file need to be re-created when needed.
    Private ReadOnly AutoWriteTimer As New System.Timers.Timer(500)
    ''' <summary>
    ''' Starts at zero, so the first tick in any minute other than zero reopens the file once more.
    ''' </summary>
    Private LastMinute As Integer
    Public Sub TimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        '  Check by minutes...( Faster than by hour. )
        Select Case DateTime.UtcNow.Minute - LastMinute
            ' A negative difference covers the wrap at the hour: minute 59 recorded and now 0
            ' gives -59.
            Case Is >= 1, Is < 0
                LastMinute = DateTime.UtcNow.Minute
                ReOpen()
        End Select
    End Sub

    Private Shared Function BaseFolder() As String
        Try
            ' If reading the Windows Forms startup folder throws, the app domain base directory is
            ' used.
            Return Application.StartupPath
        Catch
            Return AppDomain.CurrentDomain.BaseDirectory
        End Try
    End Function

    Private Sub NewLogFile()
        ' Create the file.
        If Directory.Exists(LogPath) <> True Then Directory.CreateDirectory(LogPath)
        ' Only a change of UTC date reopens here; minute changes are left to the timer.
        If LastDateNow <> DateTime.UtcNow.ToString("dd.MM.yyyy") Then
            ReOpen()
        End If
    End Sub

    Public Sub ReOpen()
        SyncLock Gate
            ' Close removes the listener first, so adding it again below never registers it twice.
            Close()
            ' If Previous file is only 0 bytes, delete it.
            Try
                ' Cleanup unwanted zero-bytes log.
                Dim detFile As New FileInfo(Path.Combine(LogPath, BasicLogName & "_" & LastDateNow & ".log"))
                ' The name uses the previous day stamp and no suffix; on the first open that stamp
                ' is empty.
                If detFile.Exists AndAlso detFile.Length = 0 Then
                    detFile.Delete()
                End If
            Catch ex As Exception
            End Try

            LastDateNow = DateTime.UtcNow.ToString("dd.MM.yyyy")
            Dim Attempts As Integer = 0
            Do
                Try
                    ' Attempt 0 opens the plain name, and attempts 1 to 9 put .1 to .9 before
                    ' .log. Append mode keeps earlier lines of the same day.
                    Fs = New FileStream(Path.Combine(LogPath, BasicLogName & "_" & LastDateNow & If(Attempts > 0, "." & Attempts, "") & ".log"), FileMode.Append, FileAccess.Write)
                    Exit Do
                Catch ex As Exception
                    Attempts += 1
                    ' When the suffixed names .1 to .9 fail too, nothing is logged until the next
                    ' minute's ReOpen tries again.
                    If Attempts > 9 Then
                        ' Loaded stays False from Close, so writes are skipped.
                        ReportLoggingError(ex, NameOf(ReOpen) & "()")
                        AutoWriteTimer.Start()
                        Return
                    End If
                End Try
            Loop
            Tracer.Writer = New StreamWriter(Fs)
            ' Setup:
            Debug.AutoFlush = True
            ' Trace.Listeners is process-wide, so Trace output from elsewhere in the program also
            ' lands in this file.
            Trace.Listeners.Add(Tracer)
            AutoWriteTimer.Start()
            Loaded = True
        End SyncLock
    End Sub

    Public Sub Close()
        ' Stopping the timer first keeps a tick from reopening while the file is closed.
        AutoWriteTimer.Stop()
        Try
            If Tracer IsNot Nothing Then
                Trace.Listeners.Remove(Tracer)
                Tracer.Dispose()
            End If
            If Fs IsNot Nothing Then
                Fs.Close()
                Fs.Dispose()
            End If
        Catch ex As Exception
            ReportLoggingError(ex, NameOf(Close) & "()")
        End Try
        Loaded = False
    End Sub

    Public Sub DumpStringTofile(ByVal ex As Exception, ByVal text As String, Optional ByVal ErrPart As String = "")
        SyncLock Gate
            ' Skipped without any report when no file is open.
            If Loaded Then
                NewLogFile()
                Try
                    With Tracer
                        .WriteLine("###############")
                        .WriteLine("#BEGIN OF DUMP#")
                        .WriteLine("[" & DateTime.UtcNow.ToString & " UTC] The exception:")
                        .WriteLine("----------------------------------------")
                        .WriteLine(ex.ToString)
                        .WriteLine("")
                        .WriteLine("The input:")
                        .WriteLine("----------")
                        .WriteLine(text)
                        ' An empty or one-character ErrPart leaves out the error section.
                        If ErrPart.Length > 1 Then
                            .WriteLine("")
                            .WriteLine("The Error part:")
                            .WriteLine("----------")
                            .WriteLine(ErrPart)
                        End If
                        .WriteLine("#END OF DUMP#")
                        .WriteLine("#############")
                        .WriteLine("")
                        .Flush()
                    End With
                Catch ex2 As Exception
                    ReportLoggingError(ex2, "DumpStringToFile()")
                End Try
            End If
        End SyncLock
    End Sub

    Public Sub WriteLine(ByVal Message As String)
        SyncLock Gate
            If Loaded Then
                NewLogFile()
                Try
                    ' The timestamp is the UTC time in the current culture's default format.
                    Tracer.WriteLine("[" & DateTime.UtcNow.ToString & " UTC] " & Message)
                    Tracer.Flush()
                Catch ex As Exception
                    ReportLoggingError(ex, NameOf(WriteLine) & "()")
                End Try
            End If
        End SyncLock
    End Sub

    Private Shared Sub ReportLoggingError(ex As Exception, where As String)
        ' Non-interactive runs, such as a service, and a message box that throws both fall through
        ' to standard error.
        If Environment.UserInteractive Then
            Try
                MessageBox.Show(ex.Message, "Logging error: " & where)
                Return
            Catch
            End Try
        End If
        Console.Error.WriteLine("Logging error: " & where & ": " & ex.Message)
    End Sub
End Class
