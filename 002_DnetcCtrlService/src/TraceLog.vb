''' <summary>
''' Log that writes to the trace listeners instead of a file.
''' </summary>
Public NotInheritable Class TraceLog
    Implements IServiceLog

    ''' <summary>
    ''' Always empty, because this log writes to the trace listeners and has no file behind it.
    ''' </summary>
    Public ReadOnly Property Filename As String Implements IServiceLog.Filename
        Get
            Return String.Empty
        End Get
    End Property

    Public Sub Write(message As String) Implements IServiceLog.Write
        Trace.WriteLine(message)
    End Sub

    Public Sub WriteError(ex As Exception, context As String) Implements IServiceLog.WriteError
        ' Puts the context first, then the exception's full text with its stack trace, on one
        ' trace line.
        Trace.WriteLine($"{context}: {ex.ToString}")
    End Sub

    ''' <summary>
    ''' Empty, since there is no file handle to release here or reopen later.
    ''' </summary>
    Public Sub CloseFile() Implements IServiceLog.CloseFile
    End Sub

    Public Sub ReopenFile() Implements IServiceLog.ReopenFile
    End Sub

End Class
