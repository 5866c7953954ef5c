Imports System.Globalization

''' <summary>The control's settings, held in memory. They are seeded from the ini
''' file by <see cref="Load" /> and written back by <see cref="Save" />. This class
''' is pure state and file access - it touches no widgets.</summary>
Public NotInheritable Class CtrlSettings

#Region "storage primitives"

    ''' <summary>
    ''' Section and key names are the file format; renaming one orphans the values already stored
    ''' under the old name.
    ''' </summary>
    Private Const SecMain As String = "Main"   'window-position section
    Private Const SecSetting As String = "Setting"
    Private Const SecNetPc As String = "NetPC"

    'The ini file, set by Load.
    Private Shared _iniFile As String = ""

    ''' <summary>
    ''' Every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region


#Region "loaded / file line"

    ''' <summary>
    ''' Never reset to False here, so a second Load leaves it True throughout.
    ''' </summary>
    Private Shared _loaded As Boolean

    ''' <summary>True once Load has seeded the in-memory settings. False before
    ''' that.</summary>
    Public Shared ReadOnly Property IsLoaded() As Boolean
        Get
            Return _loaded
        End Get
    End Property

    ''' <summary>The ini file these settings were loaded from, or empty if none yet.</summary>
    Public Shared ReadOnly Property IniFile() As String
        Get
            Return _iniFile
        End Get
    End Property

#End Region


#Region "main window position and usage"

    Private Shared _PosX As Integer
    Private Shared _PosY As Integer
    Private Shared _UseCount As Integer
    Private Shared _FirstRunDone As Boolean

    ''' <summary>Last recorded window left position.</summary>
    Public Shared Property PosX() As Integer
        Get
            Return _PosX
        End Get
        Set(ByVal iValue As Integer)
            _PosX = iValue
        End Set
    End Property

    ''' <summary>Last recorded window top position.</summary>
    Public Shared Property PosY() As Integer
        Get
            Return _PosY
        End Get
        Set(ByVal iValue As Integer)
            _PosY = iValue
        End Set
    End Property

    ''' <summary>Number of times the control has been started.</summary>
    Public Shared Property UseCount() As Integer
        Get
            Return _UseCount
        End Get
        Set(ByVal iValue As Integer)
            _UseCount = iValue
        End Set
    End Property

    ''' <summary>True once the settings have been saved at least once.</summary>
    Public Shared Property FirstRunDone() As Boolean
        Get
            Return _FirstRunDone
        End Get
        Set(ByVal bValue As Boolean)
            _FirstRunDone = bValue
        End Set
    End Property

#End Region


#Region "general preferences"

    Private Shared _AutoStart As Boolean
    Private Shared _StartMinimised As Boolean
    Private Shared _ShowBalloon As Boolean
    ''' <summary>
    ''' These initial values equal Load's fallbacks, so they apply until Load runs.
    ''' </summary>
    Private Shared _BalloonEveryWus As Integer = 10
    Private Shared _BalloonSeconds As Integer = 5
    Private Shared _RefreshAllPcs As Boolean
    Private Shared _MegaFlushWarning As Boolean
    Private Shared _DataRefreshSeconds As Integer = 60

    Public Shared Property AutoStart() As Boolean
        Get
            Return _AutoStart
        End Get
        Set(ByVal bValue As Boolean)
            _AutoStart = bValue
        End Set
    End Property

    ''' <summary>Start minimised.</summary>
    Public Shared Property StartMinimised() As Boolean
        Get
            Return _StartMinimised
        End Get
        Set(ByVal bValue As Boolean)
            _StartMinimised = bValue
        End Set
    End Property

    ''' <summary>Show the completion balloon every <see cref="BalloonEveryWus" />
    ''' works.</summary>
    Public Shared Property ShowBalloon() As Boolean
        Get
            Return _ShowBalloon
        End Get
        Set(ByVal bValue As Boolean)
            _ShowBalloon = bValue
        End Set
    End Property

    ''' <summary>How many works pass between completion balloons.</summary>
    Public Shared Property BalloonEveryWus() As Integer
        Get
            Return _BalloonEveryWus
        End Get
        Set(ByVal iValue As Integer)
            _BalloonEveryWus = iValue
        End Set
    End Property

    ''' <summary>How long (seconds) the completion balloon is displayed.</summary>
    Public Shared Property BalloonSeconds() As Integer
        Get
            Return _BalloonSeconds
        End Get
        Set(ByVal iValue As Integer)
            _BalloonSeconds = iValue
        End Set
    End Property

    ''' <summary>Refresh every NetPC rather than only the focused one.</summary>
    Public Shared Property RefreshAllPcs() As Boolean
        Get
            Return _RefreshAllPcs
        End Get
        Set(ByVal bValue As Boolean)
            _RefreshAllPcs = bValue
        End Set
    End Property

    ''' <summary>Warn before approaching a MEGA FLUSH date.</summary>
    Public Shared Property MegaFlushWarning() As Boolean
        Get
            Return _MegaFlushWarning
        End Get
        Set(ByVal bValue As Boolean)
            _MegaFlushWarning = bValue
        End Set
    End Property

    ''' <summary>How often the service is polled for data, in seconds (30..600).</summary>
    Public Shared Property DataRefreshSeconds() As Integer
        Get
            Return _DataRefreshSeconds
        End Get
        Set(ByVal iValue As Integer)
            ' The 30..600 range is applied only by Load; this setter stores any value, and Save
            ' writes it as given.
            _DataRefreshSeconds = iValue
        End Set
    End Property

#End Region


#Region "html output"

    Private Shared _HtmlPath As String = ""
    Private Shared _WriteHtml As Boolean

    ''' <summary>Path the HTML report is written to.</summary>
    Public Shared Property HtmlPath() As String
        Get
            Return _HtmlPath
        End Get
        Set(ByVal sValue As String)
            _HtmlPath = sValue
        End Set
    End Property

    ''' <summary>Write an HTML report.</summary>
    Public Shared Property WriteHtml() As Boolean
        Get
            Return _WriteHtml
        End Get
        Set(ByVal bValue As Boolean)
            _WriteHtml = bValue
        End Set
    End Property

#End Region


#Region "background tasks"

    Private Shared _AutoFlush As Boolean
    Private Shared _AutoFlushVal As Integer = 1000
    Private Shared _BackUp As Boolean
    Private Shared _BackUpTime As Integer = 2
    Private Shared _CleanLog As Boolean
    Private Shared _FetchLevel As Integer = 5
    Private Shared _LowBuffer As Boolean = True

    ''' <summary>Flush completed works automatically once their count reaches
    ''' <see cref="AutoFlushVal" />.</summary>
    Public Shared Property AutoFlush() As Boolean
        Get
            Return _AutoFlush
        End Get
        Set(ByVal bValue As Boolean)
            _AutoFlush = bValue
        End Set
    End Property

    ''' <summary>The completed-work count at which auto flush acts (100..1000000).</summary>
    Public Shared Property AutoFlushVal() As Integer
        Get
            Return _AutoFlushVal
        End Get
        Set(ByVal iValue As Integer)
            _AutoFlushVal = iValue
        End Set
    End Property

    ''' <summary>Make periodic backups.</summary>
    Public Shared Property BackUp() As Boolean
        Get
            Return _BackUp
        End Get
        Set(ByVal bValue As Boolean)
            _BackUp = bValue
        End Set
    End Property

    ''' <summary>Interval between automatic backups (never below 2).</summary>
    Public Shared Property BackUpTime() As Integer
        Get
            Return _BackUpTime
        End Get
        Set(ByVal iValue As Integer)
            _BackUpTime = iValue
        End Set
    End Property

    ''' <summary>Clean the log.</summary>
    Public Shared Property CleanLog() As Boolean
        Get
            Return _CleanLog
        End Get
        Set(ByVal bValue As Boolean)
            _CleanLog = bValue
        End Set
    End Property

    ''' <summary>Fetch level (never below 5).</summary>
    Public Shared Property FetchLevel() As Integer
        Get
            Return _FetchLevel
        End Get
        Set(ByVal iValue As Integer)
            _FetchLevel = iValue
        End Set
    End Property

    ''' <summary>Keep the client's work buffer low rather than full.</summary>
    Public Shared Property LowBuffer() As Boolean
        Get
            Return _LowBuffer
        End Get
        Set(ByVal bValue As Boolean)
            _LowBuffer = bValue
        End Set
    End Property

#End Region


#Region "mega flush"

    Private Shared _MegaFlush As Boolean
    ''' <summary>
    ''' Until Load runs this is today; Load's fallback for a missing key is today plus 90 days.
    ''' </summary>
    Private Shared _MegaFlushDate As Date = Date.Today
    Private Shared _MegaFlushOutEnabled As Boolean
    Private Shared _MegaFlushOut As Integer = 5

    ''' <summary>MEGA FLUSH enabled.</summary>
    Public Shared Property MegaFlush() As Boolean
        Get
            Return _MegaFlush
        End Get
        Set(ByVal bValue As Boolean)
            _MegaFlush = bValue
        End Set
    End Property

    ''' <summary>The date a MEGA FLUSH is due.</summary>
    Public Shared Property MegaFlushDate() As Date
        Get
            Return _MegaFlushDate
        End Get
        Set(ByVal dtValue As Date)
            _MegaFlushDate = dtValue
        End Set
    End Property

    ''' <summary>MEGA FLUSH out value enabled.</summary>
    Public Shared Property MegaFlushOutEnabled() As Boolean
        Get
            Return _MegaFlushOutEnabled
        End Get
        Set(ByVal bValue As Boolean)
            _MegaFlushOutEnabled = bValue
        End Set
    End Property

    ''' <summary>MEGA FLUSH out value (1..10).</summary>
    Public Shared Property MegaFlushOut() As Integer
        Get
            Return _MegaFlushOut
        End Get
        Set(ByVal iValue As Integer)
            _MegaFlushOut = iValue
        End Set
    End Property

#End Region


#Region "netpc list"

    ''' <summary>
    ''' ReadOnly keeps one list instance for the program's life. LoadNetPcs clears and refills it in
    ''' place, so callers' references stay current, and SaveNetPcs writes whatever callers have put
    ''' in it.
    ''' </summary>
    Private Shared ReadOnly _netPcs As New List(Of NetPcEntry)

    ''' <summary>The configured NetPCs and their paths.</summary>
    Public Shared ReadOnly Property NetPcs() As List(Of NetPcEntry)
        Get
            Return _netPcs
        End Get
    End Property

#End Region


#Region "load / save"

    ''' <summary>The most NetPCs read from the file.</summary>
    Public Const MaxNetPcs As Integer = 100

    ''' <summary>Read all the settings, and the NetPC list, from the ini file and
    ''' make them current.</summary>
    Public Shared Sub Load(ByVal sIniFile As String)

        ' Must come first: every read returns its fallback while the file name is empty, so an
        ' empty path makes Load yield all defaults.
        _iniFile = sIniFile

        'Main section
        PosX = ReadInt(SecMain, "PosX", 0)
        PosY = ReadInt(SecMain, "PosY", 0)
        UseCount = ReadInt(SecMain, "Use", 0)

        'Setting section
        FirstRunDone = ReadBool(SecSetting, "First", False)
        AutoStart = ReadBool(SecSetting, "AutoStart", False)
        StartMinimised = ReadBool(SecSetting, "StartMin", False)
        ShowBalloon = ReadBool(SecSetting, "Balloon", False)
        BalloonEveryWus = Clamp(ReadInt(SecSetting, "BalloonTip", 10), 5, 1000)
        BalloonSeconds = Clamp(ReadInt(SecSetting, "TTT", 5), 1, 10)
        RefreshAllPcs = ReadBool(SecSetting, "RefreshAll", False)
        MegaFlushWarning = ReadBool(SecSetting, "MegaFlushWarning", False)
        DataRefreshSeconds = Clamp(ReadInt(SecSetting, "DataRefresh", 60), 30, 600)
        HtmlPath = ReadString(SecSetting, "Html_Path", "")
        WriteHtml = ReadBool(SecSetting, "ToHtml", False)
        AutoFlush = ReadBool(SecSetting, "AutoFlush", False)
        ' The range is the settings slider's, 100..1000000: a stored 50 reads back as 100.
        AutoFlushVal = Clamp(ReadInt(SecSetting, "AutoFlushVal", 1000), 100, 1000000)
        BackUp = ReadBool(SecSetting, "BackUp", False)
        ' Only a floor: a stored 0 becomes 2, and any larger value is kept.
        BackUpTime = Math.Max(2, ReadInt(SecSetting, "BackUpTime", 2))
        CleanLog = ReadBool(SecSetting, "CleanLog", False)
        FetchLevel = Math.Max(5, ReadInt(SecSetting, "FetchLvl", 5))
        LowBuffer = ReadBool(SecSetting, "LowBuffer", True)
        MegaFlush = ReadBool(SecSetting, "MegaFlush", False)
        ' A missing or unparsable date becomes today plus 90 days, recomputed on every Load until
        ' Save writes one.
        MegaFlushDate = ReadDate(SecSetting, "MegaFlushDate", Date.Today.AddDays(90))
        MegaFlushOutEnabled = ReadBool(SecSetting, "MegaFlushOutEn", False)
        MegaFlushOut = Clamp(ReadInt(SecSetting, "MegaFlushOut", 5), 1, 10)

        'NetPC section
        LoadNetPcs()

        ' Set last, so IsLoaded turns True only after every value and the NetPC list are in place.
        _loaded = True

    End Sub

    ''' <summary>Read the NetPC list from the file into <see cref="NetPcs" />.</summary>
    Public Shared Sub LoadNetPcs()

        ' Cleared first, so a missing or zero count leaves the list empty rather than keeping
        ' stale entries.
        NetPcs.Clear()

        Dim iCount As Integer = ReadInt(SecNetPc, "MaxNetPc", 0)
        If iCount <= 0 Then Exit Sub
        ' Indices 100 and above are never read; a later SaveNetPcs deletes them, because the
        ' stored count still exceeds the list.
        If iCount > MaxNetPcs Then iCount = MaxNetPcs

        For i As Integer = 0 To iCount - 1
            Dim sName As String = ReadString(SecNetPc, "Name" & CStr(i), "")
            Dim sHost As String = ReadString(SecNetPc, "Path" & CStr(i), "")
            ' An index with a blank name or path is skipped and the list closes up. With Name0 and
            ' Name2 present and Name1 missing, the list has two entries, which SaveNetPcs rewrites
            ' as indices 0 and 1.
            If sName.Length > 0 AndAlso sHost.Length > 0 Then
                NetPcs.Add(New NetPcEntry(sName, sHost))
            End If
        Next

    End Sub

    ''' <summary>Write every setting from memory out to the ini file.</summary>
    Public Shared Sub Save()

        'Setting section
        WriteValue(SecSetting, "First", True)
        ' Values go out as held in memory, and the range limits apply only when Load reads them
        ' back. Window position and use count have their own methods, and the NetPC list is
        ' written by SaveNetPcs.
        WriteValue(SecSetting, "AutoStart", AutoStart)
        WriteValue(SecSetting, "StartMin", StartMinimised)
        WriteValue(SecSetting, "Balloon", ShowBalloon)
        WriteValue(SecSetting, "BalloonTip", BalloonEveryWus)
        WriteValue(SecSetting, "TTT", BalloonSeconds)
        WriteValue(SecSetting, "RefreshAll", RefreshAllPcs)
        WriteValue(SecSetting, "MegaFlushWarning", MegaFlushWarning)
        WriteValue(SecSetting, "DataRefresh", DataRefreshSeconds)
        WriteValue(SecSetting, "Html_Path", HtmlPath)
        WriteValue(SecSetting, "ToHtml", WriteHtml)
        WriteValue(SecSetting, "AutoFlush", AutoFlush)
        WriteValue(SecSetting, "AutoFlushVal", AutoFlushVal)
        WriteValue(SecSetting, "BackUp", BackUp)
        WriteValue(SecSetting, "BackUpTime", BackUpTime)
        WriteValue(SecSetting, "CleanLog", CleanLog)
        WriteValue(SecSetting, "FetchLvl", FetchLevel)
        WriteValue(SecSetting, "LowBuffer", LowBuffer)
        WriteValue(SecSetting, "MegaFlush", MegaFlush)
        ' Written with the invariant culture, so ReadDate's first, invariant parse reads it back
        ' the same under any locale.
        WriteValue(SecSetting, "MegaFlushDate", MegaFlushDate.ToString("yyyy-MM-dd",
                   CultureInfo.InvariantCulture))
        WriteValue(SecSetting, "MegaFlushOutEn", MegaFlushOutEnabled)
        WriteValue(SecSetting, "MegaFlushOut", MegaFlushOut)
        ' Set even when no ini file is set and nothing was written, because WriteValue then does
        ' nothing.
        FirstRunDone = True

    End Sub

    ''' <summary>Record the main window position in memory and in the file.</summary>
    Public Shared Sub SaveWindowPosition(ByVal iLeft As Integer, ByVal iTop As Integer)

        ' Memory is updated even if the file write fails or no file is set, since write failures
        ' are swallowed.
        PosX = iLeft
        PosY = iTop
        WriteValue(SecMain, "PosX", iLeft)
        WriteValue(SecMain, "PosY", iTop)

    End Sub

    ''' <summary>Record that the control has been started once more, in memory and
    ''' in the file.</summary>
    Public Shared Sub BumpUseCount()

        ' Incremented in memory even when the write does nothing.
        UseCount += 1
        WriteValue(SecMain, "Use", UseCount)

    End Sub

    ''' <summary>Make the ini file's NetPC section agree with the in-memory
    ''' <see cref="NetPcs" /> list.</summary>
    Public Shared Sub SaveNetPcs()

        ' Read before anything is written, because MaxNetPc is overwritten at the end and the old
        ' count is needed to find trailing indices. With an old count of 5 and a list of 3,
        ' indices 3 and 4 are deleted.
        Dim OldMaxNetPcs As Integer = ReadInt(SecNetPc, "MaxNetPc", 0)

        'List structure is reflected directly, so 'Index' is the NetPC number
        For i As Integer = 0 To NetPcs.Count - 1
            ' Indices follow list order, so reordering or removing list items renumbers the stored
            ' entries.
            WriteValue(SecNetPc, "Name" & i, NetPcs(i).Name)
            WriteValue(SecNetPc, "Path" & i, NetPcs(i).Host)
        Next

        'Clean up entries left over from a longer list
        If OldMaxNetPcs > NetPcs.Count Then
            For j As Integer = NetPcs.Count To OldMaxNetPcs - 1
                DeleteValue(SecNetPc, "Name" & j)
                DeleteValue(SecNetPc, "Path" & j)
                ' Data keys are removed only beyond the new count; one at a kept index stays with
                ' whichever entry now holds that index.
                DeleteValue(SecNetPc, "Data" & j)  'Delete data entry, if any exists
            Next
        End If

        ' Written last, after the entries it counts exist.
        WriteValue(SecNetPc, "MaxNetPc", NetPcs.Count)

    End Sub

#End Region


#Region "file access"

    ''' <summary>Read a single string value from the ini file.</summary>
    Public Shared Function ReadString(ByVal sSection As String, ByVal sKey As String,
                                       ByVal sFallback As String) As String

        ' With no file set, every read yields the fallback.
        If String.IsNullOrEmpty(_iniFile) Then Return sFallback
        Try
            Dim val As String = MyINI.INIRead(_iniFile, sSection, sKey, sFallback)
            If val Is Nothing Then Return sFallback
            Return val
        Catch ex As Exception
            ' Any failure while reading gives the fallback, so an unreadable file reads as all
            ' defaults.
            Return sFallback
        End Try

    End Function

    ''' <summary>Read a single integer value from the ini file.</summary>
    Public Shared Function ReadInt(ByVal sSection As String, ByVal sKey As String,
                                    ByVal iFallback As Integer) As Integer

        ' An empty or whitespace-only value counts as missing.
        Dim sVal As String = ReadString(sSection, sKey, "").Trim()
        If sVal.Length = 0 Then Return iFallback
        ' NumberStyles.Integer allows a sign and surrounding spaces but no group separators, so
        ' "1,000" falls through to the fallback.
        Dim iVal As Integer

        'Accept either an invariant or a current-culture integer
        If Integer.TryParse(sVal, NumberStyles.Integer, CultureInfo.InvariantCulture, iVal) Then
            Return iVal
        ElseIf Integer.TryParse(sVal, NumberStyles.Integer, CultureInfo.CurrentCulture, iVal) Then
            Return iVal
        End If
        ' Also reached for values outside the Integer range, such as "3000000000".
        Return iFallback

    End Function

    ''' <summary>Read a single boolean value from the ini file.</summary>
    Public Shared Function ReadBool(ByVal sSection As String, ByVal sKey As String,
                                     ByVal bFallback As Boolean) As Boolean

        Dim sVal As String = ReadString(sSection, sKey, "").Trim()
        If sVal.Length = 0 Then Return bFallback
        Dim bVal As Boolean

        'Besides "True"/"False", accept a handful of other spellings
        If Boolean.TryParse(sVal, bVal) Then Return bVal

        ' Boolean.TryParse above is case-insensitive. Here "-1" counts as True alongside "1", and
        ' any other number, such as "2", gives the fallback.
        Select Case sVal.ToLowerInvariant()
            Case "1", "-1", "yes", "y", "on" : Return True
            Case "0", "no", "n", "off" : Return False
            Case Else : Return bFallback
        End Select

    End Function

    ''' <summary>Read a single date value from the ini file.</summary>
    Public Shared Function ReadDate(ByVal sSection As String, ByVal sKey As String,
                                     ByVal dtFallback As Date) As Date

        Dim sVal As String = ReadString(sSection, sKey, "").Trim()
        If sVal.Length = 0 Then Return dtFallback
        Dim dtVal As Date

        'Accept either an invariant or a current-culture date
        If Date.TryParse(sVal, CultureInfo.InvariantCulture, DateTimeStyles.None,
                         dtVal) Then Return dtVal
        ' Invariant is tried first, so an ambiguous day/month text is read month first.
        If Date.TryParse(sVal, CultureInfo.CurrentCulture, DateTimeStyles.None,
                         dtVal) Then Return dtVal
        Return dtFallback

    End Function

    ''' <summary>Write a single value to the ini file.</summary>
    Public Shared Sub WriteValue(ByVal sSection As String, ByVal sKey As String,
                                  ByVal oValue As Object)

        ' With no file set, nothing is written and nothing reports it.
        If String.IsNullOrEmpty(_iniFile) Then Exit Sub
        Try
            ' Write errors are swallowed, so callers cannot tell when a value was not stored.
            MyINI.INIWrite(_iniFile, sSection, sKey, DnetcServiceClient.FormatSettingValue(oValue))
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>Delete a single line from the ini file.</summary>
    Public Shared Sub DeleteValue(ByVal sSection As String, ByVal sKey As String)

        If String.IsNullOrEmpty(_iniFile) Then Exit Sub
        ' Delete errors are swallowed like write errors.
        Try : MyINI.INIDelete(_iniFile, sSection, sKey) : Catch ex As Exception : End Try

    End Sub

    ''' <summary>
    ''' Assumes iLow &lt;= iHigh; for example, Clamp(3, 5, 1000) gives 5 and Clamp(2000, 5, 1000)
    ''' gives 1000.
    ''' </summary>
    Private Shared Function Clamp(ByVal iValue As Integer, ByVal iLow As Integer,
                                   ByVal iHigh As Integer) As Integer

        If iValue < iLow Then Return iLow
        If iValue > iHigh Then Return iHigh
        Return iValue

    End Function

#End Region

End Class
