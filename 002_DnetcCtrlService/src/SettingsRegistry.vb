' Holds the fixed catalogue of controller settings and reads and writes their values in the
' Setting section of one INI file. The constructor registers each definition in a dictionary keyed
' by Name, ignoring case, and every lookup goes through Find, which trims the name. Values are
' read fresh from IIniFile on each call, with the definition's DefaultValue as the fallback, so
' nothing is cached here. The typed helpers turn the stored text into values, and an unknown name
' gives a neutral default (False, 0, an empty string or rc5_72) rather than an error.
Imports System.Globalization

Public NotInheritable Class SettingsRegistry
    Public Const Section As String = "Setting"

    Private ReadOnly _settings As New Dictionary(Of String, SettingDefinition)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _iniPath As String
    Private ReadOnly _ini As IIniFile

    Public Sub New(iniPath As String, ini As IIniFile)
        _iniPath = iniPath
        _ini = ini
        Register()
    End Sub

    Private Sub Add(definition As SettingDefinition)
        ' A second definition with the same Name, in any letter case, replaces the first.
        _settings(definition.Name) = definition
    End Sub

    Private Sub Register()
        ' These local aliases only shorten the definitions below. [Date] is bracketed because Date
        ' is a VB keyword.
        Dim Bool As SettingDefinition.ValueKind = SettingDefinition.ValueKind.Bool
        Dim Number As SettingDefinition.ValueKind = SettingDefinition.ValueKind.Number
        Dim Text As SettingDefinition.ValueKind = SettingDefinition.ValueKind.Text
        Dim [Date] As SettingDefinition.ValueKind = SettingDefinition.ValueKind.DateValue

        Add(New SettingDefinition With {.Name = "backup", .IniKey = "BackUp", .Label = "BackUp", .Kind = Bool, .DefaultValue = "0"})
        Add(New SettingDefinition With {.Name = "backuptime", .IniKey = "BackUpTime", .Label = "BackUpTime", .Kind = Number, .DefaultValue = "2", .Minimum = 2, .Maximum = 99})
        Add(New SettingDefinition With {.Name = "cleanlog", .IniKey = "CleanLog", .Label = "CleanLog", .Kind = Bool, .DefaultValue = "0"})
        Add(New SettingDefinition With {.Name = "fetchlvl", .IniKey = "FetchLvl", .Label = "FetchLvl", .Kind = Number, .DefaultValue = "10", .Minimum = 3, .Maximum = 100})
        Add(New SettingDefinition With {.Name = "lowbuffer", .IniKey = "LowBuffer", .Label = "LowBuffer", .Kind = Bool, .DefaultValue = "1"})
        Add(New SettingDefinition With {.Name = "autoflush", .IniKey = "AutoFlush", .Label = "AutoFlush", .Kind = Bool, .DefaultValue = "0"})
        Add(New SettingDefinition With {.Name = "autoflushval", .IniKey = "AutoFlushVal", .Label = "AutoFlushVal", .Kind = Number, .DefaultValue = "1000", .Minimum = 100, .Maximum = 1000000})
        Add(New SettingDefinition With {.Name = "megaflush", .IniKey = "MegaFlush", .Label = "MegaFlush", .Kind = Bool, .DefaultValue = "0"})
        ' The default is computed when the registry is built, so an unset MegaFlushdate reads as
        ' the UTC date at construction, in dd/MM/yyyy form.
        Add(New SettingDefinition With {.Name = "megaflushdate", .IniKey = "MegaFlushdate", .Label = "MegaFlushdate", .Kind = [Date], .DefaultValue = DateTime.UtcNow.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)})
        Add(New SettingDefinition With {.Name = "megaflushout", .IniKey = "MegaFlushOut", .Label = "MegaFlushOut", .Kind = Number, .DefaultValue = "5", .Minimum = 1, .Maximum = 20})
        ' Name, IniKey and Label differ here. Find uses megaflushouten, the INI key is
        ' MegaFlushOutEnable, and ReadAll reports the value under MegaFlushOutEn.
        Add(New SettingDefinition With {.Name = "megaflushouten", .IniKey = "MegaFlushOutEnable", .Label = "MegaFlushOutEn", .Kind = Bool, .DefaultValue = "0"})
        Add(New SettingDefinition With {.Name = "datarefresh", .IniKey = "DataRefresh", .Label = "DataRefresh", .Kind = Number, .DefaultValue = "0", .Minimum = 30, .Maximum = 600})
        Add(New SettingDefinition With {.Name = "siteping", .IniKey = "SitePing", .Label = "SitePing", .Kind = Text, .DefaultValue = "", .MaxLength = 100})
        Add(New SettingDefinition With {.Name = "project", .IniKey = "Project", .Label = "Project", .Kind = Text, .DefaultValue = "rc5-72", .MaxLength = 16})
        Add(New SettingDefinition With {.Name = "clientpath", .IniKey = "ClientPath", .Label = "ClientPath", .Kind = Text, .DefaultValue = "", .MaxLength = 260})
        Add(New SettingDefinition With {.Name = "clientexe", .IniKey = "ClientExe", .Label = "ClientExe", .Kind = Text, .DefaultValue = "", .MaxLength = 64})
    End Sub

    Public Function ReadProject() As CrunchType
        Dim definition = Find("project")
        If definition Is Nothing Then Return CrunchType.rc5_72
        ' Matching ignores case and surrounding spaces. "OGR" gives ogr_ng and "-1" gives all,
        ' while "rc5-72", empty text or anything unknown such as "xyz" gives rc5_72.
        Select Case ReadValue(definition).Trim().ToLowerInvariant()
            Case "ogr-ng", "ogr", "og2", "1"
                Return CrunchType.ogr_ng
            Case "auto", "-1"
                Return CrunchType.all
            Case Else
                Return CrunchType.rc5_72
        End Select
    End Function

    Public Function ReadClientPath() As String
        Dim definition = Find("clientpath")
        Return If(definition Is Nothing, "", ReadValue(definition).Trim())
    End Function

    Public Function ReadClientExeName() As String
        Dim definition = Find("clientexe")
        Return If(definition Is Nothing, "", ReadValue(definition).Trim())
    End Function

    Public ReadOnly Property Names As IEnumerable(Of String)
        Get
            ' Sorted with the default comparer, so HelpText lists the names in a stable order.
            Return _settings.Keys.OrderBy(Function(k) k)
        End Get
    End Property

    Public Function Find(name As String) As SettingDefinition
        Dim definition As SettingDefinition = Nothing
        ' A Nothing name becomes empty text, which matches no key and leaves definition as
        ' Nothing.
        _settings.TryGetValue(If(name, String.Empty).Trim(), definition)
        Return definition
    End Function

    Public Function ReadValue(definition As SettingDefinition) As String
        Return _ini.Read(_iniPath, Section, definition.IniKey, definition.DefaultValue)
    End Function

    Public Function ReadBool(name As String) As Boolean
        Dim definition = Find(name)
        If definition Is Nothing Then Return False
        ' Only "1" or "true" (in any case) count as True, so a hand-written "yes" reads as False.
        ' ReadValue performs a second INI read whenever the first value is not "1".
        Return ReadValue(definition) = "1" OrElse String.Equals(ReadValue(definition), "true", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function ReadNumber(name As String) As Long
        Dim definition = Find(name)
        If definition Is Nothing Then Return 0
        Dim value As Long
        ' Unparseable text such as "abc" gives 0, exactly like an unknown name. The
        ' Minimum..Maximum range is not checked here.
        If Long.TryParse(ReadValue(definition), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
            Return value
        End If
        Return 0
    End Function

    Public Sub WriteValue(definition As SettingDefinition, value As String)
        ' The text is written exactly as given. Validate is not called on this path.
        _ini.Write(_iniPath, Section, definition.IniKey, value)
    End Sub

    Public Function ReadAll() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)()

        For Each definition In _settings.Values.OrderBy(Function(d) d.Name)
            ' Keys are Labels rather than Names, and the loop runs in Name order.
            result(definition.Label) = ReadValue(definition)
        Next

        result("Error") = ""
        Return result
    End Function

    Public Function HelpText() As String
        Return "Possible settings are: " & String.Join(", ", Names) & " and all. Example: -setting s:datarefresh=60"
    End Function
End Class
