Imports System.Globalization
Imports System.IO


''' <summary>
''' The WebUI config panel: its field catalog, its read of the client ini and
''' its validated write back.
''' </summary>
Public NotInheritable Class ClientConfigPanel

    ''' <summary>
    ''' The catalogue is filled once, by the constructor, so the core lists reflect the client
    ''' type detected at construction time.
    ''' </summary>
    Private ReadOnly _context As IControllerContext 'The controller's accessors
    Private ReadOnly _fields As New List(Of ClientConfigField)

    Public Sub New(context As IControllerContext)
        _context = context
        ' Build runs the client-type detection twice, once per core field; a panel built
        ' before the client is in place offers only the fallback cores.
        Build()
    End Sub

    Private ReadOnly Property Log As IServiceLog
        Get
            Return _context.Log
        End Get
    End Property

    Private ReadOnly Property IniPath As String
        Get
            Return _context.ClientIniPath
        End Get
    End Property

#Region " Catalogue "

    'The single catalogue of settings the panel offers. Group levels are a fixed
    'project or a detected core, so the catalogue is static but the read of one
    'core varies with what the client reports.
    Private Sub Build()
        ' An empty default means an absent id key reads back as an empty string.
        _fields.Add(New ClientConfigField With {.Name = "id", .Group = "Identity", .Label = "Email address", .Hint = "The address your work is credited to.", .Section = "parameters", .Key = "id",
                                    .Kind = ClientConfigField.FieldKind.Email, .DefaultValue = ""})

        _fields.Add(New ClientConfigField With {.Name = "progress", .Group = "Display", .Label = "Progress indicator", .Hint = "How the cruncho-meter reports progress.", .Section = "display", .Key = "progress-indicator",
                                    .Kind = ClientConfigField.FieldKind.Choice, .DefaultValue = "auto-sense", .Choices = New List(Of ClientConfigChoice) From {
                                          New ClientConfigChoice("auto-sense", "Auto sense"), New ClientConfigChoice("off", "Off"), New ClientConfigChoice("absolute", "Absolute"), New ClientConfigChoice("relative", "Relative"), New ClientConfigChoice("rate", "Rate")}})

        _fields.Add(New ClientConfigField With {.Name = "log-file-type", .Group = "Logging", .Label = "Log file type", .Hint = "How the log grows. Rotate starts a new file per day.", .Section = "logging", .Key = "log-file-type",
                                    .Kind = ClientConfigField.FieldKind.Choice, .DefaultValue = "none", .Choices = New List(Of ClientConfigChoice) From {
                                          New ClientConfigChoice("none", "None"), New ClientConfigChoice("nolimit", "No limit"), New ClientConfigChoice("restart", "Restart"), New ClientConfigChoice("fifo", "FIFO"), New ClientConfigChoice("rotate", "Rotate")}})
        _fields.Add(New ClientConfigField With {.Name = "log-file", .Group = "Logging", .Label = "Log file", .Hint = "With rotate this is a prefix; the client appends the date.", .Section = "logging", .Key = "log-file",
                                    .Kind = ClientConfigField.FieldKind.FilePath, .DefaultValue = "dnetc.log"})

        ' The RC5-72 and OGR-NG core fields share the key "core" and differ only by section,
        ' so their Names must stay distinct for Find.
        _fields.Add(BuildCoreField(CrunchType.rc5_72, "core_rc5", "RC5-72"))
        _fields.Add(BuildCoreField(CrunchType.ogr_ng, "core_ogr", "OGR-NG"))

        _fields.Add(New ClientConfigField With {.Name = "rc5_blocksize", .Group = "RC5-72", .Label = "Preferred packet size", .Hint = "Power of two, as 2^32 keys. Larger packets take longer each.", .Section = "rc5-72", .Key = "preferred-blocksize",
                                    .Kind = ClientConfigField.FieldKind.Number, .DefaultValue = "128", .Minimum = 1, .Maximum = 512, .AppliesTo = CrunchType.rc5_72})
        _fields.Add(New ClientConfigField With {.Name = "rc5_threshold", .Group = "RC5-72", .Label = "Fetch work threshold", .Hint = "Fetch more work when the in-buffer drops below this many units.", .Section = "rc5-72", .Key = "fetch-workunit-threshold",
                                    .Kind = ClientConfigField.FieldKind.Number, .DefaultValue = "500", .Minimum = 1, .Maximum = 10000, .AppliesTo = CrunchType.rc5_72})

        ' Same key as the RC5-72 threshold but in the ogr-ng section, with a higher ceiling of
        ' 100000.
        _fields.Add(New ClientConfigField With {.Name = "ogr_threshold", .Group = "OGR-NG", .Label = "Fetch work threshold", .Hint = "Fetch more work when the in-buffer drops below this many units.", .Section = "ogr-ng", .Key = "fetch-workunit-threshold",
                                    .Kind = ClientConfigField.FieldKind.Number, .DefaultValue = "500", .Minimum = 1, .Maximum = 100000, .AppliesTo = CrunchType.ogr_ng})
    End Sub

    'A core field per project: the "Auto select" entry plus one choice per core
    'the client reports, labelled "<index> - <core name>".
    Private Function BuildCoreField(project As CrunchType, name As String, label As String) As ClientConfigField
        ' If detection throws, cpu is used so the panel still builds.
        Dim clientType As ProcessingUnitType = ProcessingUnitType.cpu
        Dim raw As String = ""
        Try
            clientType = New ClientVersionCatalog(_context).Detect(raw)
        Catch ex As Exception
            Log.Write("ClientConfigPanel: detecting client type: " & ex.Message)
        End Try
        ' "Auto select" always comes first, so the list is never empty, even when every core
        ' reports n/a.
        Dim choices As New List(Of ClientConfigChoice) From {New ClientConfigChoice("-1", "Auto select")}
        For coreNr As Integer = 0 To 5
            ' Core numbers 0 to 5 are probed, and any that report "n/a" are left out. For
            ' example, core 2 yields value "2" and label "2 - <name>".
            Dim coreName As String = DnetcLogParser.CoreName(coreNr, project, clientType)
            If Not String.Equals(coreName, "n/a", StringComparison.OrdinalIgnoreCase) Then
                ' The invariant culture keeps the value as plain digits, matching what the ini
                ' holds.
                choices.Add(New ClientConfigChoice(coreNr.ToString(CultureInfo.InvariantCulture), coreNr & " - " & coreName))
            End If
        Next

        ' Any project other than rc5_72 maps to the ogr-ng section.
        Return New ClientConfigField With {.Name = name, .Group = label, .Label = "Core", .Hint = "Which core to crunch with. Auto select benchmarks and decides.",
                    .Section = If(project = CrunchType.rc5_72, "rc5-72", "ogr-ng"), .Key = "core", .Kind = ClientConfigField.FieldKind.Choice,
                    .DefaultValue = "-1", .Choices = choices, .AppliesTo = project}
    End Function

    Public Function Find(name As String) As ClientConfigField
        ' The match ignores case and takes the first field with that Name; an unknown name
        ' returns Nothing.
        Return _fields.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    'Read view for the browser: every setting this controller's project offers,
    'with its current value read back from the ini.
    Public Function ReadPanel() As Object
        Dim project As CrunchType = _context.Project
        ' Kind is sent lowercased, e.g. Choice becomes "choice".
        Dim fields = _fields.Where(Function(f) f.AppliesTo = CrunchType.all OrElse f.AppliesTo = project).Select(Function(f) New With {f.Name, f.Group, f.Label, f.Hint, .kind = f.Kind.ToString.ToLowerInvariant, .value = ReadValue(f), .default_value = f.DefaultValue, .choices = f.Choices.Select(Function(c) New With {c.Value, c.Label}), f.Minimum, f.Maximum, .step_size = f.Stepping}).ToList
        ' appliesOnRestart is the inverse of the trigger check; Error stays empty while the
        ' ini exists.
        Return New With {fields, IniPath, .project = project.ToString, .appliesOnRestart = Not AutoReloadsConfig(), .[Error] = If(File.Exists(IniPath), "", "Client ini not found: " & IniPath)}
    End Function

    'The stored value of one field; a default while the ini or key is absent.
    Public Function ReadValue([field] As ClientConfigField) As String
        ' An empty IniPath returns the default without touching the ini.
        Return If(IniPath.Length = 0, [field].DefaultValue, _context.Ini.Read(IniPath, [field].Section, [field].Key, [field].DefaultValue))
    End Function

    'True when the client re-reads its ini by itself (restart-on-config-file-change
    'in the triggers section), so a saved value needs no restart.
    Private Function AutoReloadsConfig() As Boolean
        If IniPath.Length = 0 Then Return False
        Dim trigger As String = _context.Ini.Read(IniPath, "triggers", "restart-on-config-file-change", "no")
        ' Only "yes" (any case) or "1", after trimming, counts; the default "no" or anything
        ' else means a restart is needed.
        Return String.Equals(trigger.Trim, "yes", StringComparison.OrdinalIgnoreCase) OrElse trigger.Trim = "1"
    End Function

#End Region

#Region " Write "

    'Accepts a set of setting changes, validates every value before writing the
    'first, and applies only the real changes to the client ini.
    Public Function Save(values As Dictionary(Of String, String), clientIp As String) As SaveOutcome
        ' Decided from the trigger before any write; cleared later if nothing changed.
        Dim outcome As New SaveOutcome With {.RestartNeeded = Not AutoReloadsConfig()}
        If IniPath.Length = 0 OrElse Not File.Exists(IniPath) Then
            ' The empty key marks a file-level fault, apart from any field Name.
            outcome.Rejected("") = "Client ini not found: " & IniPath
            Return outcome
        End If

        'Validate everything first, so a bad value writes nothing.
        Dim valid As New Dictionary(Of ClientConfigField, String)
        ' Every entry is checked even after a failure, so all bad values are reported in one
        ' reply.
        For Each item In values
            Dim [field] As ClientConfigField = Find(item.Key)
            If [field] Is Nothing Then
                outcome.Rejected(item.Key) = "Unknown setting"
                Continue For
            End If
            Dim value As String = item.Value
            Dim fault As String = [field].Validate(value)
            If fault IsNot Nothing Then
                outcome.Rejected(item.Key) = fault
                Continue For
            End If
            ' Keyed by field, so "ID" and "id" resolve to the same field and the later value
            ' wins.
            valid([field]) = value
        Next
        ' Any rejection returns before the first write.
        If outcome.Rejected.Count > 0 Then Return outcome

        For Each setting In valid
            ' Compares against the stored value, or the default when the key is absent, so
            ' saving the default for a missing key writes nothing.
            Dim current As String = ReadValue(setting.Key)
            If String.Equals(current, setting.Value, StringComparison.Ordinal) Then Continue For 'a save of an unchanged value writes nothing
            ' A failed write does not stop the rest; earlier writes stay, and the outcome
            ' lists both.
            Try
                _context.Ini.Write(IniPath, setting.Key.Section, setting.Key.Key, setting.Value)
                outcome.Applied.Add(setting.Key.Name)
                Log.Write(clientIp & " :: config " & setting.Key.Section & "/" & setting.Key.Key & ": '" & current & "' -> '" & setting.Value & "'")
            Catch ex As Exception
                outcome.Rejected(setting.Key.Name) = ex.Message
                Log.WriteError(ex, "ClientConfigPanel: writing " & setting.Key.Key)
            End Try
        Next

        If outcome.Applied.Count = 0 Then outcome.RestartNeeded = False 'nothing was a real change
        Return outcome
    End Function

    'What a save achieved: the settings written, the ones rejected with the
    'reason why, and whether the client needs a restart for them to take.
    Public NotInheritable Class SaveOutcome
        Public Property Applied As New List(Of String)
        ''' <summary>
        ''' Keyed by the submitted name for validation faults and by field Name for write
        ''' faults.
        ''' </summary>
        Public Property Rejected As New Dictionary(Of String, String)
        Public Property RestartNeeded As Boolean
    End Class

#End Region

End Class 'ClientConfigPanel
