' Copies the current project's out buffer and then its in buffer beside themselves, both under one
' time-stamped suffix. When at least one copy succeeds, it stores the snapshot's done count in the
' controller ini. Run stops overlapping calls with an interlocked flag, reads the buffer base
' names from the client ini and hands each file to CopyAside.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Copies the client's in and out buffers to time-stamped backup files in the client folder.
''' </summary>
Public NotInheritable Class BufferBackup

    Private ReadOnly _context As IControllerContext

    ' 1 while a backup is running; a second call meanwhile returns at once.
    Private _running As Integer

    Public Sub New(context As IControllerContext)
        _context = context
    End Sub

    Public Function Run() As Boolean
        ' Sets the flag only if it was 0, so a second call made meanwhile returns False without
        ' copying. Finally clears the flag on every exit, including the early returns.
        If Threading.Interlocked.CompareExchange(_running, 1, 0) <> 0 Then Return False
        Try
            Dim clientPath = _context.ClientPath
            If clientPath.Length = 0 OrElse Not Directory.Exists(clientPath) Then
                _context.Log.Write("Back_Up: client path not set or missing")
                Return False
            End If

            Dim extension = ProjectExtension()
            Dim ini = _context.ClientIniPath
            Dim inBase = _context.Ini.Read(ini, "buffers", "buffer-file-basename", "buff-in")
            Dim outBase = _context.Ini.Read(ini, "buffers", "output-file-basename", "buff-out")

            ' The suffix is "_backup_" plus a local yyyyMMdd-HHmmss stamp plus the extension, so
            ' both copies of one run carry the same stamp.
            Dim suffix = "_backup_" & DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture) & extension
            Dim copied = CopyAside(clientPath, outBase, extension, suffix)
            ' The copy call stays before OrElse so the in buffer is still copied after a
            ' successful out copy; with the operands swapped it would be skipped.
            copied = CopyAside(clientPath, inBase, extension, suffix) OrElse copied
            If copied Then
                ' HandleBackup subtracts this LastDone value from the current done count to decide
                ' when the next backup is due.
                _context.Ini.Write(_context.ControllerIniPath, "Default", "LastDone",
                                   _context.Parser.Snapshot.WorkUnitsDone.ToString(CultureInfo.InvariantCulture))
            End If
            Return copied
        Catch ex As Exception
            _context.Log.WriteError(ex, "Back_Up")
            Return False
        Finally
            Threading.Interlocked.Exchange(_running, 0)
        End Try
    End Function

    Private Function CopyAside(clientPath As String, baseName As String, extension As String, suffix As String) As Boolean
        If String.IsNullOrEmpty(baseName) Then Return False
        Dim source = Path.Combine(clientPath, baseName & extension)
        Dim destination = Path.Combine(clientPath, baseName & suffix)
        If Not File.Exists(source) Then
            _context.Log.Write("Back_Up: nothing to copy at " & source)
            Return False
        End If
        Try
            ' Overwriting lets a second backup within the same second replace the earlier copy.
            File.Copy(source, destination, True)
            _context.Log.Write("Back_Up: " & Path.GetFileName(source) & " -> " & Path.GetFileName(destination))
            Return True
        Catch ex As Exception
            _context.Log.WriteError(ex, "Back_Up: copying " & source)
            Return False
        End Try
    End Function

    Private Function ProjectExtension() As String
        Dim extension = _context.Parser.Snapshot.ProjectExtension
        If Not String.IsNullOrEmpty(extension) Then Return extension
        ' With no extension in the snapshot, ogr_ng gets .og2 and every other project gets .r72.
        Return If(_context.Project = CrunchType.ogr_ng, ".og2", ".r72")
    End Function

End Class
