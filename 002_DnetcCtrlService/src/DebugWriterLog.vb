''' <summary>
''' File log for the service, written through <see cref="DebugWriter"/>.
''' Every call that writes or releases the file happens under <c>_sync</c>,
''' so threads sharing this log do not interleave their writes.
''' </summary>
Public NotInheritable Class DebugWriterLog
    Implements IServiceLog

    ' All writes and releases funnel through this lock.
    Private ReadOnly _writer As DebugWriter
    ''' <summary>
    ''' The lock object is private, so no outside code can hold it and block logging.
    ''' </summary>
    Private ReadOnly _sync As New Object

    ''' <param name="logName">
    ''' Name of the log to write to, passed on to <see cref="DebugWriter"/>.
    ''' </param>
    Public Sub New(logName As String)
        _writer = New DebugWriter(logName)
    End Sub

    ''' <summary>The file currently being written to.</summary>
    Public ReadOnly Property Filename As String Implements IServiceLog.Filename
        Get
            ' This read is not under _sync. A failure yields an empty string, the same value
            ' TraceLog always returns.
            Try
                Return _writer.Filename
            Catch ex As Exception
                Trace.WriteLine("ServiceLog.Filename: " & ex.Message)
                Return String.Empty
            End Try
        End Get
    End Property

    Public Sub Write(message As String) Implements IServiceLog.Write
        SyncLock _sync
            Try
                ' Write never throws to its caller. On failure the message still reaches trace
                ' output.
                _writer.WriteLine(message)
            Catch ex As Exception
                Trace.WriteLine("ServiceLog.Write failed: " & ex.Message & " | " & message)
            End Try
        End SyncLock
    End Sub

    Public Sub WriteError(ex As Exception, context As String) Implements IServiceLog.WriteError
        SyncLock _sync
            Try
                _writer.DumpStringTofile(ex, context, "")
            Catch dumpFailure As Exception
                ' Both the dump failure and the original error are kept, so neither is lost.
                Trace.WriteLine("ServiceLog.Error failed: " & dumpFailure.Message &
                                " | original: " & context & " " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>Release the handle so no stream is left open across a shutdown.</summary>
    Public Sub CloseFile() Implements IServiceLog.CloseFile
        SyncLock _sync
            Try
                ' Close errors are only traced, so a shutdown that calls this continues.
                _writer.Close()
            Catch ex As Exception
                Trace.WriteLine("ServiceLog.Suspend: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>Reopen after <see cref="CloseFile"/>.</summary>
    Public Sub ReopenFile() Implements IServiceLog.ReopenFile
        SyncLock _sync
            Try
                _writer.ReOpen()
            Catch ex As Exception
                Trace.WriteLine("ServiceLog.Resume: " & ex.Message)
            End Try
        End SyncLock
    End Sub

End Class
