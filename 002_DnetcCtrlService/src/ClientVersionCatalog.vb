Imports System.IO

''' <summary>
''' Reads the client version off the executable's file metadata and maps
''' it to the processing unit type. An unknown version is assumed to be
''' CPU and a notice is written into the log, once, so it can be corrected.
'''
''' The version comes straight from the file, so no elevation is needed.
''' </summary>
Public NotInheritable Class ClientVersionCatalog

    Private Const IniSection As String = "ClientVersions"

    ''' <summary>
    ''' Known versions. Other versions can be added in the [ClientVersions]
    ''' section of dnetc_ctrl.ini.
    ''' </summary>
    Private Shared ReadOnly BuiltIn As New Dictionary(Of String, ProcessingUnitType)(StringComparer.OrdinalIgnoreCase) From {
        {"2.9112.521", ProcessingUnitType.gpu},
        {"2.9116.525", ProcessingUnitType.cpu}}

    Private ReadOnly _context As IControllerContext
    Private ReadOnly _sync As New Object
    ''' <summary>
    ''' Only the last warned version is kept, so two unknown versions seen in turn are each
    ''' logged every time.
    ''' </summary>
    Private _warnedFor As String = ""

    Public Sub New(context As IControllerContext)
        _context = context
    End Sub

    ''' <summary>
    ''' The processing unit type of the active client. Never fails the
    ''' controller, an unknown version assumes CPU and writes a notice
    ''' about it in the log, once per version. How the type was found is
    ''' returned in reason.
    ''' </summary>
    Public Function Detect(ByRef reason As String) As ProcessingUnitType

        Dim version As String = Me.ReadFileVersion()

        ' No readable version skips both the ini and the unknown-version notice.
        If version.Length = 0 Then
            reason = "client version unreadable"
            Return ProcessingUnitType.cpu
        End If

        ' The ini is read before the built-in table, so it can also change the type of a known
        ' version.
        Dim override As ProcessingUnitType? = Me.ReadIniOverride(version)

        If override.HasValue Then
            reason = "v" & version & " from dnetc_ctrl.ini"
            Return override.Value
        End If

        Dim [type] As ProcessingUnitType

        If BuiltIn.TryGetValue(version, [type]) Then
            reason = "v" & version
            Return [type]
        End If

        Me.WarnUnknown(version)
        reason = "v" & version & " not in the catalog, assuming CPU"
        Return ProcessingUnitType.cpu

    End Function

    Private Function ReadFileVersion() As String
        ' "2.9.112.521-cc" reads as 2.9.112
        Try
            Dim sExePath As String = Me.ExePath()

            ' No exe means no version, and Detect then assumes CPU.
            If sExePath.Length = 0 OrElse Not File.Exists(sExePath) Then Return ""

            Dim fileVersion As String = If(FileVersionInfo.GetVersionInfo(sExePath).FileVersion, "").Trim()
            If fileVersion.Length = 0 Then Return ""

            ' 2.9116.525.0 gives 2.9116.525, which matches a built-in key.
            Dim sMaybeFullVersion As String = fileVersion.Replace("-"c, "."c)
            Dim sSeparateValues As String() = sMaybeFullVersion.Split("."c)
            Dim digits As String() = sSeparateValues.Where(Function(part As String) part.Length > 0).ToArray()
            ' Empty parts are dropped, the first three parts make the version.
            If digits.Length >= 3 Then Return String.Join(".", digits.Take(3))

            ' With fewer than three parts the text is returned with dashes turned into dots,
            ' and it then matches no built-in key.
            Return sMaybeFullVersion

        Catch ex As Exception
            Me._context.Log.Write("ClientVersionCatalog: reading file version: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads the type given for this version in the [ClientVersions]
    ''' section of dnetc_ctrl.ini.
    ''' </summary>
    ''' <returns>Nothing when the ini has no valid entry for the version.</returns>
    Private Function ReadIniOverride(version As String) As ProcessingUnitType?

        Try
            Dim value As String = Me._context.Ini.Read(Me._context.ControllerIniPath, ClientVersionCatalog.IniSection, version, "")

            If value.Length = 0 Then Return Nothing

            ' Values are trimmed and compared case-insensitively. opencl and cl are aliases
            ' for gpu.
            Select Case value.Trim().ToLowerInvariant()
                Case "gpu", "opencl", "cl"
                    Return ProcessingUnitType.gpu

                Case "cuda"
                    Return ProcessingUnitType.cuda

                Case "stream"
                    Return ProcessingUnitType.stream

                Case "cpu"
                    Return ProcessingUnitType.cpu
                Case Else
                    ' An invalid entry is logged on every call, and Detect falls back to the
                    ' built-in table.
                    Me._context.Log.Write("ClientVersionCatalog: [" & ClientVersionCatalog.IniSection & "] " & version & "=" & value & " is not one of cpu/gpu/cuda/stream")

                    Return Nothing
            End Select

        Catch ex As Exception
            Me._context.Log.Write("ClientVersionCatalog: reading ini override: " & ex.Message)
            Return Nothing

        End Try
    End Function

    Private Sub WarnUnknown(version As String)

        ' Dedupe: avoid writing the same notice to the log multiple times.
        SyncLock Me._sync
            ' The check and the update share the lock. The write itself happens after it.
            If String.Equals(version, Me._warnedFor, StringComparison.Ordinal) Then Return
            Me._warnedFor = version
        End SyncLock

        ' The suggested line always says gpu. It is only a template for the user to edit.
        Me._context.Log.Write("ClientVersionCatalog: unknown client v" & version & ", assuming CPU. To correct it, add to dnetc_ctrl.ini:" & Environment.NewLine &
                              "  [" & ClientVersionCatalog.IniSection & "]" & Environment.NewLine &
                              "  " & version & "=gpu")
    End Sub

    Private Function ExePath() As String
        If Me._context.ClientPath.Length = 0 OrElse Me._context.ClientExeName.Length = 0 Then
            Return ""
        End If

        Return Path.Combine(Me._context.ClientPath, Me._context.ClientExeName & ".exe")
    End Function

End Class
