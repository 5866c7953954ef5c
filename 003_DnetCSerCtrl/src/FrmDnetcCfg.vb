Imports System.Globalization
Imports System.Text
Imports System.Threading

Public Partial Class FrmDnetcCfg

    ''' <summary>
    ''' This stays Nothing until LoadSchemaAsync parses a reply. CollectChanges and FormClosing
    ''' check it before use.
    ''' </summary>
    Private _schema As ClientConfigSchema
    ''' <summary>
    ''' Cancelled when the form goes away so an in-flight get/set cannot touch
    ''' a disposed window.
    ''' </summary>
    Private _cancel As New CancellationTokenSource()

    ''' <summary>
    ''' While this is set the event handlers must not treat the change as the
    ''' user's doing - populating the editors is not an edit.
    ''' </summary>
    Private _loading As Boolean = True

    ''' <summary>
    ''' Numeric values in the client's ini that fall outside what these
    ''' controls can represent. Collected during binding so the user gets one
    ''' warning instead of having values silently shifted.
    ''' </summary>
    Private ReadOnly _outOfRange As New List(Of String)

    ''' <summary>
    ''' One ToolTip reused for every control, so the hint behind each field is
    ''' reachable on hover. It is disposed with the form (see
    ''' FrmDnetcCfg_FormClosed).
    ''' </summary>
    Private ReadOnly _tips As New ToolTip()

    ''' <summary>
    ''' Each editor bound to its field, and the raw (string) value it started
    ''' with, so dirty tracking can do a plain string compare and the save can
    ''' send exactly what to write back.
    ''' </summary>
    Private ReadOnly _bound As New Dictionary(Of Control, ConfigField)
    ''' <summary>
    ''' Keyed by field name, ignoring case, to match how CollectChanges keys its batch.
    ''' </summary>
    Private ReadOnly _original As New Dictionary(Of String, String)(
        StringComparer.OrdinalIgnoreCase)


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub FrmDnetcCfg_Load(ByVal sender As Object, ByVal e As EventArgs) _
        Handles MyBase.Load

        Me.Location = FrmMain.Location
        Me.ToolStripStatusLabel1.Text = CurrentClient.IP
        _tips.AutoPopDelay = 15000
        ' Editors stay disabled until the schema arrives. Each Bind call re-enables only the
        ' controls it binds.
        SetEditorsEnabled(False)
        btnSave.Enabled = False

        ' Nothing to wait for here: get the schema asynchronously and bind
        ' the editors when it arrives. The call returns immediately, so the
        ' window is draggable and closable while the client is being read.
        UiHelpers.Observe(LoadSchemaAsync(),
                          Sub(ex) FrmMain.Logging.DumpStringTofile(ex,
                                                                   "FrmDnetcCfg: LoadSchemaAsync", ""))

    End Sub

    Private Sub FrmDnetcCfg_FormClosed(ByVal sender As Object,
                                       ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed

        ' Stop an in-flight get/set before the window disappears under it.
        Try
            ' Cancelling first makes any pending get or set stop before the ToolTip below is
            ' disposed.
            _cancel.Cancel()
        Catch ex As ObjectDisposedException
        End Try

        _tips.Dispose()

    End Sub

    ''' <summary>
    ''' Walk the schema, bind each control we know about (by config name) to
    ''' its field, and leave the rest alone. Also drops any editors left over
    ''' from an earlier binding.
    ''' </summary>
    Private Sub BindAll()

        ' Clearing first means a rebind leaves no stale editors, originals or warnings behind.
        _bound.Clear()
        _original.Clear()
        _outOfRange.Clear()

        ' The identity.
        BindText(txtId, "id", "Identity")

        ' Log options.
        BindText(txtLogFile, "log-file", "Logging")

        BindChoice(cmbCrunchoMeter, "progress", "Display",
                   New String() {"auto-sense", "off", "absolute", "relative",
                                 "rate"})
        BindChoice(cmbLogType, "log-file-type", "Logging",
                   New String() {"", "nolimit", "restart", "fifo", "rotate"})

        ' Cores.
        BindChoice(cmbOgrCore, "core_ogr", "OGR-NG",
                   New String() {"-1", "0", "1", "2", "3"})
        BindChoice(cmbRc5Core, "core_rc5", "RC5-72", Nothing)

        ' RC5.
        BindScroll(hsbRc5Wus, lblRc5Wus, "Wu's ", "rc5_threshold", "RC5-72")
        BindScroll(hsbRc5PacketSize, lblRc5PacketSize, "Packet size ",
                   "rc5_blocksize", "RC5-72")

        ' OGR.
        BindScroll(hsbOgrWus, lblOgrWus, "Wu's ", "ogr_threshold", "OGR-NG")

        ' All clamped values are gathered first so one message covers the whole binding.
        If _outOfRange.Count > 0 Then
            MessageBox.Show("These values are outside the range this panel can show, so the sliders were clamped:" & Environment.NewLine & Environment.NewLine &
                            String.Join(Environment.NewLine, _outOfRange) & Environment.NewLine & Environment.NewLine &
                            "They are left alone unless you move the slider yourself.",
                            "Client config", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' Nothing written yet. Save only lights up when something really changes.
        btnSave.Enabled = False

    End Sub

    ''' <summary>
    ''' Bind a plain text-style editor (also used for the log file name).
    ''' </summary>
    Private Sub BindText(ByVal oBox As TextBox, ByVal sName As String,
                         ByVal sGroup As String)

        Dim oField = _schema.Find(sName, sGroup)
        If oField Is Nothing Then
            ' An unoffered field is never added to _bound, so it is never sent and never
            ' re-enabled.
            oBox.Enabled = False
            Return
        End If

        _bound(oBox) = oField
        _original(oField.Name) = oField.Value
        oBox.Text = oField.Value
        oBox.Enabled = True
        SetHint(oBox, oField)

    End Sub

    ''' <summary>
    ''' Bind a select-one combo to a field. The service advertises its choices
    ''' already labelled. When it does not, the designer's list is used as a
    ''' fallback if it has as many entries as there are fallback values,
    ''' matched against the service's own value codes so the save still sends
    ''' the right thing.
    ''' </summary>
    Private Sub BindChoice(ByVal oBox As ComboBox, ByVal sName As String,
                           ByVal sGroup As String,
                           ByVal sFallbackValues As String())

        Dim oField = _schema.Find(sName, sGroup)
        If oField Is Nothing Then
            oBox.Enabled = False
            Return
        End If

        Dim oChoices As New List(Of ConfigChoice)
        If oField.Choices.Count > 0 Then
            oChoices.AddRange(oField.Choices)
        ElseIf (sFallbackValues IsNot Nothing) AndAlso
               (oBox.Items.Count = sFallbackValues.Length) Then

            ' Give the designer's labels the service's own values, in order.
            For nIndex = 0 To sFallbackValues.Length - 1
                ' Labels and codes are paired by position only, so the designer's item order must
                ' match sFallbackValues. For example, "None" maps to "" and "No limit" maps to
                ' "nolimit".
                oChoices.Add(New ConfigChoice() With {
                    .Value = sFallbackValues(nIndex),
                    .Label = Convert.ToString(oBox.Items(nIndex))
                })
            Next
        Else
            oBox.Enabled = False
            Return
        End If

        _bound(oBox) = oField
        _original(oField.Name) = oField.Value

        oBox.BeginUpdate()
        Try
            oBox.Items.Clear()
            For Each oChoice In oChoices
                oBox.Items.Add(oChoice)
            Next
        Finally
            oBox.EndUpdate()
        End Try

        ' DropDownList stops free typing. ValueOf only reads a ConfigChoice from SelectedItem, so
        ' typed text would come back as "".
        oBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' An unknown value selects the first entry. ValueOf then returns that entry's code, which
        ' differs from _original, so the field counts as changed as soon as any edit is checked.
        oBox.SelectedIndex = IndexOfValue(oChoices, oField.Value)
        oBox.Enabled = True
        SetHint(oBox, oField)

    End Sub

    ''' <summary>
    ''' Codes match ignoring case. -1 is returned only for an empty list, which leaves nothing
    ''' selected.
    ''' </summary>
    Private Shared Function IndexOfValue(ByVal oItems As List(Of ConfigChoice),
                                         ByVal sValue As String) As Integer

        For nIndex = 0 To oItems.Count - 1
            If String.Equals(oItems(nIndex).Value, sValue,
                             StringComparison.OrdinalIgnoreCase) Then
                Return nIndex
            End If
        Next

        ' A value nothing knows about falls back to the first entry.
        Return If(oItems.Count > 0, 0, -1)

    End Function

    ''' <summary>
    ''' Bind an hscrollbar to a numeric field. The declared range is applied
    ''' first, but only when it tightens the control (never the other way), so
    ''' the slider cannot offer something the client refuses. Anything left
    ''' outside that window is clamped for display and reported once.
    ''' </summary>
    Private Sub BindScroll(ByVal oBar As HScrollBar,
                           ByVal oLabel As System.Windows.Forms.Label,
                           ByVal sPrefix As String, ByVal sName As String,
                           ByVal sGroup As String)

        Dim oField = _schema.Find(sName, sGroup)
        If oField Is Nothing Then
            oBar.Enabled = False
            ' The label shows that the service lacks this field rather than leaving a stale
            ' number.
            oLabel.Text = sPrefix & "(not offered)"
            Return
        End If

        _bound(oBar) = oField
        _original(oField.Name) = oField.Value

        ' Only take a declared bound when it tightens the control. A bound way
        ' outside the control is ignored; values outside it are reported and
        ' clamped instead of being made reachable.
        If oField.Minimum.HasValue Then
            Dim nDeclared = CInt(Math.Max(CDbl(oBar.Minimum),
                Math.Ceiling(oField.Minimum.Value)))
            ' The declared minimum is taken only when it lies strictly inside the current range. A
            ' declared 2.5 rounds up to 3. A bound at or past the other end is ignored, so the
            ' range can never invert.
            If nDeclared > oBar.Minimum AndAlso nDeclared < oBar.Maximum Then
                oBar.Minimum = nDeclared
            End If
        End If

        If oField.Maximum.HasValue Then
            Dim nDeclared = CInt(Math.Min(CDbl(oBar.Maximum),
                Math.Floor(oField.Maximum.Value) + oBar.LargeChange - 1))
            ' The same rule as the minimum applies here. hsbRc5PacketSize (Maximum 512,
            ' LargeChange 20) with a declared 500 computes min(512, 519) = 512, which is not below
            ' 512, so its Maximum stays as it is.
            If nDeclared > oBar.Minimum AndAlso nDeclared < oBar.Maximum Then
                oBar.Maximum = nDeclared
            End If
        End If

        ' A False return from SetValueClamped is treated as the value having been clamped to fit.
        Dim nRawValue = oField.IntValue(oBar.Minimum)
        If Not UiHelpers.SetValueClamped(oBar, nRawValue) Then
            ' The reported upper limit is the usable maximum, not Maximum, because that is the
            ' highest value the user can actually reach.
            _outOfRange.Add("  " & oField.Name & " = " & nRawValue &
                            " (panel accepts " & oBar.Minimum & " to " &
                            UiHelpers.UsableMaximum(oBar) & ")")
            ' The clamped position stands for the stored value, so only a move of the slider sends it.
            _original(oField.Name) = oBar.Value.ToString(CultureInfo.InvariantCulture)
        End If

        ' The label is set here directly because assigning an unchanged Value raises no
        ' ValueChanged, which would leave the designer text showing.
        oLabel.Text = sPrefix & oBar.Value
        oBar.Enabled = True
        SetHint(oBar, oField)

    End Sub

    Private Sub SetHint(ByVal oControl As Control, ByVal oField As ConfigField)

        Dim oTip As New StringBuilder()
        If oField.Label.Length > 0 Then
            oTip.AppendLine(oField.Label)
        End If
        If oField.Hint.Length > 0 Then
            oTip.AppendLine(oField.Hint)
        End If
        ' The group and name are always shown, so a field without label or hint still identifies
        ' itself.
        oTip.Append("[" & oField.Group & "] " & oField.Name)
        If oField.Minimum.HasValue OrElse oField.Maximum.HasValue Then
            oTip.Append("  (" &
                (If(oField.Minimum.HasValue,
                    oField.Minimum.Value.ToString(CultureInfo.InvariantCulture),
                    "?")) & " to " &
                (If(oField.Maximum.HasValue,
                    oField.Maximum.Value.ToString(CultureInfo.InvariantCulture),
                    "?")) & ")")
        End If
        ' A failed tooltip does not undo the binding. The control stays bound without a hint.
        Try
            _tips.SetToolTip(oControl, oTip.ToString())
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>Disabling takes every editor; enabling only brings back the
    ''' editors that are bound to a field.</summary>
    Private Sub SetEditorsEnabled(ByVal bEnabled As Boolean)

        Dim aControls() As Control = {txtId, txtLogFile, cmbCrunchoMeter,
            cmbLogType, cmbRc5Core, cmbOgrCore, hsbRc5Wus,
            hsbRc5PacketSize, hsbOgrWus}
        For Each oControl In aControls

            ' Editors whose field the service did not offer stay disabled after a save re-enables
            ' the form.
            If Not bEnabled OrElse _bound.ContainsKey(oControl) Then
                oControl.Enabled = bEnabled
            End If
        Next

    End Sub


    Private Sub HsbRc5Wus_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles hsbRc5Wus.ValueChanged

        ' This prefix must match the one passed to BindScroll, or the label changes wording on the
        ' first move.
        lblRc5Wus.Text = "Wu's " & hsbRc5Wus.Value
        MarkDirty()

    End Sub

    Private Sub HsbRc5PacketSize_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles hsbRc5PacketSize.ValueChanged

        lblRc5PacketSize.Text = "Packet size " & hsbRc5PacketSize.Value
        MarkDirty()

    End Sub

    Private Sub HsbOgrWus_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles hsbOgrWus.ValueChanged

        lblOgrWus.Text = "Wu's " & hsbOgrWus.Value
        MarkDirty()

    End Sub

    Private Sub TxtId_TextChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles txtId.TextChanged

        MarkDirty()

    End Sub

    Private Sub TxtLogFile_TextChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles txtLogFile.TextChanged

        MarkDirty()

    End Sub

    Private Sub Combo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles cmbCrunchoMeter.SelectedIndexChanged, cmbLogType.SelectedIndexChanged,
            cmbRc5Core.SelectedIndexChanged, cmbOgrCore.SelectedIndexChanged

        MarkDirty()

    End Sub

    Private Sub MarkDirty()

        If Not _loading Then
            ' This is recomputed on every change, so reverting a field to its read value greys
            ' Save out again.
            btnSave.Enabled = (CollectChanges().Count > 0)
        End If

    End Sub

    ''' <summary>
    ''' The raw value an editor holds now, in the same string form the service
    ''' gave it (and so the same form it expects back): a choice's value, a
    ''' box's text, a slider's int.
    ''' </summary>
    Private Function ValueOf(ByVal oControl As Control) As String

        Select Case True
            Case TypeOf oControl Is TextBox
                ' The trimmed text is compared with the untrimmed original, so an original value
                ' with surrounding spaces counts as changed.
                Return DirectCast(oControl, TextBox).Text.Trim()
            Case TypeOf oControl Is ComboBox
                Dim oChoice = TryCast(DirectCast(oControl, ComboBox).SelectedItem,
                                      ConfigChoice)
                Return If(oChoice Is Nothing, "", oChoice.Value)
            Case TypeOf oControl Is ScrollBar
                Return DirectCast(oControl, ScrollBar).Value.ToString(
                    CultureInfo.InvariantCulture)
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Every bound editor whose value no longer matches what was read - the
    ''' exact batch a save will send back.
    ''' </summary>
    Private Function CollectChanges() As Dictionary(Of String, String)

        Dim oChanges As New Dictionary(Of String, String)(
            StringComparer.OrdinalIgnoreCase)

        If _schema Is Nothing Then
            Return oChanges
        End If

        For Each oEntry In _bound

            Dim sValue = ValueOf(oEntry.Key)
            Dim sOriginal As String = ""
            ' Every bound field gets an _original entry at bind time, so this lookup finds one for
            ' each editor in _bound.
            _original.TryGetValue(oEntry.Value.Name, sOriginal)

            ' The comparison is case-sensitive, so a change of case alone counts as an edit, while
            ' field names match ignoring case.
            If Not String.Equals(sValue, sOriginal, StringComparison.Ordinal) Then
                oChanges(oEntry.Value.Name) = sValue
            End If
        Next

        Return oChanges

    End Function

    Private Sub BtnClose_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnClose.Click

        Me.Close()

    End Sub

    Private Sub FrmDnetcCfg_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) _
        Handles Me.FormClosing

        ' Only bother when someone changed something.
        If (Not _loading) AndAlso (_schema IsNot Nothing) AndAlso
           (CollectChanges().Count > 0) Then

            If MessageBox.Show("There are unsaved changes. Close anyway?",
                               "Client config", MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = DialogResult.No Then

                e.Cancel = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Get the client's editable fields and wire the editors up once they
    ''' arrive. Closing the window cancels the request.
    ''' </summary>
    Private Async Function LoadSchemaAsync() As Task

        ' Binding sets Text, SelectedIndex and Value, which raise change events. This flag keeps
        ' MarkDirty from acting on them.
        _loading = True
        Try
            Dim sRaw = Await DnetcServiceClient.GetConfigAsync(
                CurrentClient.IP, _cancel.Token)

            ' The await resumes on the UI thread, but the form may have closed meanwhile, so
            ' nothing is touched once cancelled or disposed.
            If _cancel.IsCancellationRequested OrElse Me.IsDisposed Then
                Return
            End If

            Me._schema = ClientConfigSchema.Parse(sRaw)

            If Not _schema.Ok Then

                Dim sIssue = _schema.ParseError
                ' The parse error is preferred, then the service's error, then a generic text, so
                ' the message is never blank.
                If sIssue.Length = 0 Then
                    sIssue = _schema.ErrorText
                End If
                If sIssue.Length = 0 Then
                    sIssue = "The service returned no fields."
                End If

                MessageBox.Show("Could not read the config panel from " & CurrentClient.IP & ":" & Environment.NewLine &
                                sIssue & Environment.NewLine &
                                Environment.NewLine &
                                "The service needs to support the 'config' command (DataVersion " &
                                ServiceCapabilities.ConfigPanelVersion & ").",
                                "Client config", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Return
            End If

            BindAll()

        Finally
            ' This is cleared in Finally so the change handlers start marking edits even when
            ' loading fails.
            _loading = False
        End Try

    End Function

    Private Async Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnSave.Click

        Dim oChanges = CollectChanges()
        If oChanges.Count = 0 Then
            Return
        End If

        ' Catch a bad value before it goes anywhere. (The service applies the
        ' range too, so this is courtesy, not the only guard.)
        Dim oBadValues As New List(Of String)
        For Each oChange In oChanges

            Dim oField = _schema.Find(oChange.Key, "")
            Dim nValue As Double
            ' Values that do not parse as numbers, such as text and choice codes, skip the range
            ' check.
            If (oField IsNot Nothing) AndAlso
               Double.TryParse(oChange.Value, NumberStyles.Float,
                               CultureInfo.InvariantCulture, nValue) AndAlso
               (Not oField.InRange(nValue)) Then

                oBadValues.Add("  " & oField.Name & " = " & oChange.Value &
                               " (allowed " &
                               (If(oField.Minimum.HasValue,
                                   oField.Minimum.Value.ToString(CultureInfo.InvariantCulture),
                                   "?")) & " to " &
                               (If(oField.Maximum.HasValue,
                                   oField.Maximum.Value.ToString(CultureInfo.InvariantCulture),
                                   "?")) & ")")
            End If
        Next

        If oBadValues.Count > 0 Then
            MessageBox.Show("These values are outside what the client accepts:" &
                            Environment.NewLine & Environment.NewLine &
                            String.Join(Environment.NewLine, oBadValues),
                            "Client config", MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return
        End If

        ' An empty value is spelled out as "(empty)" so a cleared field is visible in the
        ' confirmation.
        Dim sList = String.Join(Environment.NewLine,
            oChanges.Select(Function(oPair) "  " & oPair.Key & " -> " &
                            (If(oPair.Value.Length = 0, "(empty)", oPair.Value))))
        If MessageBox.Show("Write these " & oChanges.Count & " change" &
                           If(oChanges.Count = 1, "", "s") & " to the client on " &
                           CurrentClient.IP & "?" & Environment.NewLine & Environment.NewLine &
                           sList & Environment.NewLine & Environment.NewLine &
                           "This rewrites the client ini and cannot be undone.",
                           "DNET client config save", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Exclamation) = DialogResult.No Then
            Return
        End If

        ' Nothing else while the write is out, so a second click cannot
        ' outrace the reply.
        btnSave.Enabled = False
        ' The editors are frozen during the write, so values changed mid-save cannot mix with the
        ' batch being sent.
        SetEditorsEnabled(False)

        Try
            Dim oReply = Await DnetcServiceClient.SaveConfigAsync(
                CurrentClient.IP, oChanges, _cancel.Token)

            If _cancel.IsCancellationRequested OrElse Me.IsDisposed Then
                Return
            End If

            ' A BadPayload reply still goes on to ConfigSaveResult.Parse. Only other transport
            ' states stop here.
            If (oReply.Transport <> TransportStatus.Ok) AndAlso
               (oReply.Transport <> TransportStatus.BadPayload) Then

                MessageBox.Show("The service did not accept the request:" &
                                Environment.NewLine & oReply.Failure,
                                "DNET client config save", MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Return
            End If

            Dim oResult = ConfigSaveResult.Parse(oReply.Body)

            If Not oResult.Saved Then
                ' When no per-field reason is given, the service's general error text is shown
                ' instead.
                Dim sWhy As String = oResult.DescribeRejections()
                If sWhy.Length = 0 Then
                    sWhy = "  " & oResult.ErrorText
                End If
                MessageBox.Show("Nothing was written - the service refused the batch:" &
                                Environment.NewLine & Environment.NewLine & sWhy &
                                Environment.NewLine & Environment.NewLine &
                                "configsave is all or nothing, so the other fields " &
                                "are unchanged too.",
                                "DNET client config save", MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
                Return
            End If

            ' The working state is now the saved state, so a second save sends
            ' only what changed after this one.
            For Each oChange In oChanges
                ' Without this, the next CollectChanges would compare against the pre-save values
                ' and resend this batch.
                Me._original(oChange.Key) = oChange.Value
            Next

            If oResult.RestartNeeded Then
                If MessageBox.Show("Saved. The client has to be restarted to pick these up." &
                                   Environment.NewLine & "Restart it now?",
                                   "DNET client config save", MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Question) = DialogResult.Yes Then

                    ' A cancel during the restart ends up in the OperationCanceledException branch
                    ' below.
                    Await DnetcServiceClient.CommandAsync(
                        CurrentClient.IP, "restart", _cancel.Token)
                End If
            Else
                MessageBox.Show("Saved. The client picks these up on its own.",
                                "DNET client config save", MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            End If

        Catch ex As OperationCanceledException
            ' The window went away and cancelled this. The finally block does
            ' not touch a disposed window.
        Catch ex As Exception
            FrmMain.Logging.DumpStringTofile(ex, "FrmDnetcCfg: Save", "")
            MessageBox.Show("Could not save the client config:" &
                            Environment.NewLine & ex.Message,
                            "DNET client config save", MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Finally
            ' After a successful save MarkDirty turns Save off. After a refusal or error the edits
            ' remain, so Save lights up again.
            If Not Me.IsDisposed Then
                SetEditorsEnabled(True)
                MarkDirty()
            End If
        End Try

    End Sub

End Class
