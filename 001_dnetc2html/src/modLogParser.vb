Imports System.Threading
Imports System.IO
Imports dnetc_2_html.modMain

Module modLogParser
	''' <summary>
	''' The Name.exe of the dnet client.
	''' </summary>
	Public Dnet_Exe_Name As String = ""

	''' <summary>
	''' The current CoreID we are parsing
	''' </summary>
	Public CoreId As Integer = -1
	Private ReadOnly Fetched As New List(Of String), Flushed As New List(Of String)

	' Window title property eliminated in .net due to same window 
	' title WIN95/98/ME/NT4/2000/XP duals.
	Public DnetClient As New DnetClientdata()

	''' <summary>
	''' Version number of RC5/DES module for which the log is parsed
	''' </summary>
	''' <remarks></remarks>
	Public Const Core_Version As String = "2.83"

	''' <summary>
	''' Contains the latest loglines that the app parsed
	''' </summary>
	Public WorkLines(9) As String

	Public LogFile As String = ""

	''' <summary>
	''' Location of dnetc.exe
	''' </summary>
	Public Dnet_Path As String = ""

	Public ReadOnly DnetReg As String() = {
		"HKEY_LOCAL_MACHINE\SOFTWARE\Distributed Computing Technologies, Inc.",
		"HKEY_CLASSES_ROOT\VirtualStore\MACHINE\SOFTWARE\Wow6432Node\Distributed Computing Technologies, Inc."
	}
	Public whatReg As Integer = 1

	Private ProjectType As String, DateFetch As String = "", DateFlush As String = ""

	Public Parsed(29) As String 'results

	Private LastLogFileModified As DateTime, LastLogFilePath As String = "",
		LogFileContents As String() = {},
		WhereToStartParsing As Integer = -1

	'do this only for the first run
	Public Sub GetOldFetchFlushData()
		Try
			' The limit of 5 keeps everything after the fourth ';' in one field, the comma-joined
			' list. The field order must match what DnetLogParser writes back to the settings. An
			' empty or short setting throws after the earlier fields are already assigned, and the
			' same catch then skips the flush data entirely.
			Dim temp As String() = My.Settings.FetchData.Split({";"c}, 5)
			DateFetch = temp(0)
			Parsed(18) = temp(1)
			Parsed(19) = temp(2)
			Parsed(24) = temp(3)
			Fetched.AddRange(temp(4).Split(","c))

			temp = My.Settings.FlushData.Split({";"c}, 5)
			DateFlush = temp(0)
			Parsed(14) = temp(1)
			Parsed(15) = temp(2)
			Parsed(23) = temp(3)
			Flushed.AddRange(temp(4).Split(","c))
		Catch ex As Exception
		End Try
	End Sub
	Public ProjectTypeExt As String

	''' <summary>
	''' Starts parsing all the needed data.
	''' </summary>
	''' <remarks></remarks>
	Public Sub DnetLogParser(
					  ByVal DNETC_Pathname As String,
					  ByVal LogFile As String,
					  ByVal dnetc_exe_name As String,
					  ByVal CruncherType As CrunchType,
					  Optional ByVal CleanLog As Boolean = True,
					  Optional ByVal BuffIn As String = "buff-in",
					  Optional ByVal Buff_out As String = "buff-out")

		' Nothing is parsed while the same log's write time equals the one stored at the end of
		' the last parse. The stored value starts as DateTime.MinValue, so the first call always
		' proceeds.
		If LastLogFilePath = Path.Combine(DNETC_Pathname, LogFile) AndAlso LastLogFileModified = File.GetLastWriteTime(Path.Combine(DNETC_Pathname, LogFile)) Then
			'Log file wasn't modified since last read.
			Exit Sub
		End If

		If CruncherType = CrunchType.rc5_72 Then
			ProjectType = "RC5-72"
			ProjectTypeExt = ".r72"
		ElseIf CruncherType = CrunchType.ogr_ng Then
			ProjectType = "OGR-NG"
			ProjectTypeExt = ".og2"
		Else
			ProjectType = " "
			ProjectTypeExt = ""
		End If

		Dnet_Exe_Name = dnetc_exe_name
		modLogParser.LogFile = LogFile

		'Reads out a log file into memory
		LogFileContents = GetLogFileContents(DNETC_Pathname)

		If LogFileContents.Length = 0 Then
			'couldn't read the log file
			Exit Sub 'im not sure if i wont end up creating a big signal
		End If

		'Removes old info lines so it can use less memory
		If CleanLog Then
			Cleanup_Log_File(LogFileContents, Path.Combine(DNETC_Pathname, LogFile))
		End If

		' The write time is taken after Cleanup_Log_File has possibly rewritten the file, so that
		' rewrite does not force another parse on the next call.
		LastLogFileModified = File.GetLastWriteTime(Path.Combine(DNETC_Pathname, LogFile))
		LastLogFilePath = Path.Combine(DNETC_Pathname, LogFile)

		'Reset the Parsed values to 0, the kept ones only when they have no value yet
		For parseCounter As Integer = 0 To Parsed.Length - 1
			Select Case parseCounter
				' These slots hold the processor, the core, and the daily flush/fetch totals,
				' which build up across calls. They are set to "0" only while still Nothing; every
				' other slot is cleared on each parse.
				Case 7, 13, 14, 15, 18, 19, 23, 24
					'keep cores and fetched flushed and so on
					If IsNothing(Parsed(parseCounter)) Then
						Parsed(parseCounter) = "0"
					End If
				Case Else
					Parsed(parseCounter) = "0"
			End Select
		Next
		Parsed(28) = FileVersionInfo.GetVersionInfo(Path.Combine(DNETC_Pathname, Dnet_Exe_Name & ".exe")).FileVersion
		WhereToStartParsing = -1

		' The project search (t) and the day reset of the fetch/flush totals (t2) finish before the
		' loop below reads the project and adds to the totals.
		If ProjectType = " " Then
			Dim t As New Thread(Sub() Stage1ProjectType(CruncherType)) With {
			   .IsBackground = True
		}
			t.Start()
			t.Join()
		End If

		Dim t2 As New Thread(AddressOf Stage1LastWuCrunched) With {
			.IsBackground = True
		}
		t2.Start()
		t2.Join()
		'starting stage 2
		'filling in the blanks and gather other data
		'also searching for a suitable startingpoint for the reports
		Dim x As Integer
		For i As Integer = 0 To LogFileContents.Length - 1
			Try
				' Lines of 10 characters or fewer never reach Stage1Add, so they cannot change the
				' client state or the start point. This includes the lines Cleanup_Log_File
				' blanked.
				If LogFileContents(i).Length > 10 Then
					'dont bother starting at shorter lines than 10 characters
					If (i > 0) AndAlso LogFileContents(i).Contains(BuffIn) Then
						'Its getting buffer info
						Dim temp As Long = Get_Stats_Units(LogFileContents(i - 1))
						If temp > CLng(Parsed(29)) Then
							Parsed(29) = CStr(temp)
						End If
						Stage1Add(i)
					ElseIf LogFileContents(i).Contains("Automatic processor") AndAlso
						Not LogFileContents(i).Contains("did not") AndAlso
						Not LogFileContents(i).Contains("tag:") Then
						'Its getting CPU info
						x = LogFileContents(i).IndexOf("Automatic processor") + 26
						Parsed(7) = LogFileContents(i).Substring(x, LogFileContents(i).IndexOf(" processor", x) - x)
						Stage1Add(i)
					ElseIf LogFileContents(i).Contains("using core") Then
						x = LogFileContents(i).IndexOf("(") + 1
						Parsed(13) = LogFileContents(i).Substring(x, LogFileContents(i).IndexOf(")") - x)
						' Only the single character after the first '#' is read as the core ID. A
						' line without a '#' throws, and the catch below skips the rest of that
						' line.
						CoreId = Convert.ToInt16(LogFileContents(i).Substring(LogFileContents(i).IndexOf("#") + 1, 1))
						Stage1Add(i)
					ElseIf LogFileContents(i).Contains("Sent") AndAlso LogFileContents(i).Contains(ProjectType) AndAlso LogFileContents(i).Contains("packets") Then
						'Its getting flush data
						Dim temp As String = LogFileContents(i).Substring(1, 19)
						If Flushed.Contains(temp) = False Then  'dont add the same date twice :o
							Flushed.Add(temp)
							Parsed(23) = CStr(CLng(Parsed(23)) + Get_Stats_Units(LogFileContents(i)))
							Parsed(14) = CStr(CLng(Parsed(14)) + Get_Packets(LogFileContents(i)))
							' A VB string plus an integer converts the string to a number, so "3"
							' becomes 4 and is stored back as "4".
							Parsed(15) += 1
						End If
						Stage1Add(i)
					ElseIf LogFileContents(i).Contains("Retrieved") AndAlso LogFileContents(i).Contains(ProjectType) AndAlso LogFileContents(i).Contains("packets") Then
						'Its getting fetch data
						Dim temp As String = LogFileContents(i).Substring(1, 19)
						If Fetched.Contains(temp) = False Then
							Fetched.Add(temp)
							Parsed(24) = CStr(CLng(Parsed(24)) + Get_Stats_Units(LogFileContents(i)))
							Parsed(18) = CStr(CLng(Parsed(18)) + Get_Packets(LogFileContents(i)))
							Parsed(19) += 1
						End If
						Stage1Add(i)
					ElseIf LogFileContents(i).Contains("cruncher") AndAlso Not LogFileContents(i).Contains("Loading") Then
						' Takes the single character two positions before "cruncher", so only a
						' one-digit count followed by a space is read correctly.
						Parsed(16) = LogFileContents(i).Substring(LogFileContents(i).IndexOf("cruncher") - 2, 1)
						Stage1Add(i)
					Else
						Stage1Add(i)
					End If
				End If
			Catch ex As Exception
				' A line that can't be read is skipped; the rest of the log is still parsed.
			End Try
		Next

		If ProjectType = " " Then
			If CruncherType = CrunchType.rc5_72 Then
				ProjectType = "RC5-72"
				ProjectTypeExt = ".r72"
			ElseIf CruncherType = CrunchType.ogr_ng Then
				ProjectType = "OGR-NG"
				ProjectTypeExt = ".og2"
			End If
		End If

		If Parsed(5) = "0" Then 'Progress
			Parsed(5) = "N/A"
		End If

		If Parsed(7) = "0" Then 'processor's name
			Parsed(7) = "N/A"
		End If

		' The field order date;packets;count;units;list must match the split in
		' GetOldFetchFlushData.
		My.Settings.FlushData = DateFlush & ";" & Parsed(14) & ";" & Parsed(15) & ";" & Parsed(23) & ";" & String.Join(",", Flushed)
		My.Settings.FetchData = DateFetch & ";" & Parsed(18) & ";" & Parsed(19) & ";" & Parsed(24) & ";" & String.Join(",", Fetched)

		' WhereToStartParsing stays below zero when no "Completed" or "Saved" line was found.
		If (WhereToStartParsing < 0) OrElse (FillWorkLines(BuffIn, Buff_out) = False) Then
			'no parseble data available
			Exit Sub
		End If

		''starting stage 3
		''filling in the blanks and gather other data
		Stage3(CruncherType, BuffIn, Buff_out)

	End Sub


	''' <summary>
	''' Searches for internet
	''' </summary>
	Function HasInternet(Optional ByVal OtherhostNameOrAdress As String = "") As Boolean
		Dim ReturnValue = False
		If My.Computer.Network.IsAvailable = False Then
			ReturnValue = False
		ElseIf String.IsNullOrEmpty(OtherhostNameOrAdress) = False Then
			ReturnValue = My.Computer.Network.Ping(OtherhostNameOrAdress)

		Else
			Try
				If My.Computer.Network.Ping("www.statuscheck.example") Then
					ReturnValue = True
					Return ReturnValue
				End If
			Catch ex As Exception

			End Try
			Try
				If My.Computer.Network.Ping("www.distributed.net") Then
					ReturnValue = True
					Return ReturnValue
				End If
			Catch ex As Exception

			End Try
			Try
				If My.Computer.Network.Ping("www.cloudflare.com") Then
					ReturnValue = True
				End If
			Catch ex As Exception

			End Try
		End If

		Return ReturnValue
	End Function



#Region "DnetParser"
	''' <summary>
	''' Searches for a place in the log file to start reporting the
	''' values found for the stats files.
	''' </summary>
	Private Function FillWorkLines(BufferIn As String, BufferOut As String) As Boolean
		Dim temp As Integer
		Dim Stopwatch As DateTime
		Dim ReturnValue As Boolean = True
		Try
			For temp = 0 To WorkLines.Length - 1
				WorkLines(temp) = ""
			Next temp

			'searching for the newest wu start
			If LogFileContents.LongCount - WhereToStartParsing < 7 Then
				NewStart()
			End If
			Stopwatch = DateTime.UtcNow

			''start checking for a suitabele match with the regexpatern
			Do Until Checklines(BufferIn, BufferOut) = True
				temp = WhereToStartParsing
				NewStart()
				If temp = WhereToStartParsing OrElse (DateTime.UtcNow - Stopwatch).TotalMinutes > 1 Then
					'there is a time of 60 seconds to find a suitable wu
					'if this time is exceded, or no earlier start is left, then the app is probaly offline
					' or something else went wrong (critical) then do nuthing
					ReturnValue = False
					Exit Function
				End If
			Loop

			'now filling in the blank workarray
			temp = 0
			Do While temp < WorkLines.Length
				If WhereToStartParsing + 1 > LogFileContents.LongCount Then
					Exit Do
				End If

				If LogFileContents(WhereToStartParsing).Contains("The") OrElse LogFileContents(WhereToStartParsing).Contains("Connected") OrElse
					LogFileContents(WhereToStartParsing).Contains("Retrieved") OrElse LogFileContents(WhereToStartParsing).Contains("*Break*") OrElse
					LogFileContents(WhereToStartParsing).Contains("Shutdown") OrElse LogFileContents(WhereToStartParsing).Contains("Paused") OrElse
					LogFileContents(WhereToStartParsing).Contains("Running") OrElse LogFileContents(WhereToStartParsing).Contains("cruncher") OrElse
					LogFileContents(WhereToStartParsing).Contains("dnetc") OrElse LogFileContents(WhereToStartParsing).Contains("using") OrElse
					LogFileContents(WhereToStartParsing).Contains("Sent") OrElse LogFileContents(WhereToStartParsing).Contains("from a different") OrElse
					LogFileContents(WhereToStartParsing).Contains("size_t") Then
					'skip those
				ElseIf LogFileContents(WhereToStartParsing).Contains("UTC]") AndAlso LogFileContents(WhereToStartParsing).Contains(ProjectType) Then
					WorkLines(temp) = LogFileContents(WhereToStartParsing).Trim
					' Removes the timestamp (Parsed(10), 19 characters when filled) plus 3 more
					' characters for the brackets and a space, so 22 characters in all. If
					' Parsed(10) is still "0", only 4 characters are removed.
					WorkLines(temp) = WorkLines(temp).Substring(Parsed(10).Length + 3) 'remove date/time info up to after ]
					temp += 1
				ElseIf (LogFileContents(WhereToStartParsing).Contains("UTC]") = False) AndAlso
							((LogFileContents(WhereToStartParsing).Contains("/s]") = True) Or
							(LogFileContents(WhereToStartParsing).Contains(BufferIn & ProjectTypeExt) = True) Or
							(LogFileContents(WhereToStartParsing).Contains(BufferOut & ProjectTypeExt) = True)) Then
					'grabbing data summary lines
					WorkLines(temp) = LogFileContents(WhereToStartParsing).Trim
					temp += 1
				End If
				WhereToStartParsing += 1 'next logline
			Loop
		Catch ex As Exception
			ReturnValue = False
		Finally
			'clean up
			LogFileContents = Nothing
			GC.Collect()
		End Try
		Return ReturnValue
	End Function

	''' <summary>
	''' Marks the starting point of the last finished work unit.
	''' </summary>
	Private Sub NewStart()
		Dim temp As Integer
		Try
			' Searches only the ten lines before the current start; the current line itself is not
			' checked.
			For temp = WhereToStartParsing - 1 To WhereToStartParsing - 10 Step -1
				If LogFileContents(temp).IndexOf("[") = 0 AndAlso
					LogFileContents(temp).Contains(ProjectType) AndAlso (LogFileContents(temp).Contains("Completed") Or
					LogFileContents(temp).Contains("Saved")) Then
					'found the new start
					WhereToStartParsing = temp
					Exit For
				End If
			Next temp
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Verifies that the starting point found is suitable for parsing.
	''' </summary>
	Private Function Checklines(BufferIn As String, BufferOut As String) As Boolean
		Dim result As Boolean = True
		Try
			' The expected block layout is: start = Completed/Saved, +2 = Loaded, +3 = Summary, +6
			' = buff-in, and +8 = buff-out. When line +7 is "Projected ideal", buff-out is
			' expected at +9 instead. An index past the end is caught and counts as no match.
			If LogFileContents(WhereToStartParsing).IndexOf("[") <> 0 OrElse
				LogFileContents(WhereToStartParsing).Contains(ProjectType) = False OrElse
				(LogFileContents(WhereToStartParsing).Contains("Completed") = False AndAlso
				LogFileContents(WhereToStartParsing).Contains("Saved") = False) Then
				result = False
				Exit Try
			End If

			'line 2 should contain the loaded work unit
			If LogFileContents(WhereToStartParsing + 2).IndexOf("[") <> 0 OrElse
			   LogFileContents(WhereToStartParsing + 2).Contains(ProjectType) = False OrElse
			   LogFileContents(WhereToStartParsing + 2).Contains("Loaded") = False Then
				result = False
				Exit Try
			End If

			'line 3 should contain "summary:", field 3 and [YY.MM.DD ...
			If LogFileContents(WhereToStartParsing + 3).IndexOf("[") <> 0 OrElse
			   LogFileContents(WhereToStartParsing + 3).Contains(ProjectType) = False OrElse
			   LogFileContents(WhereToStartParsing + 3).Contains("Summary") = False Then
				result = False
				Exit Try
			End If
			'line 6 should contain the buff-in info
			If LogFileContents(WhereToStartParsing + 6).Contains(BufferIn & ProjectTypeExt) = False Then
				result = False
				Exit Try
			End If
			If LogFileContents(WhereToStartParsing + 7).Contains("Projected ideal") Then
				'if dnetc quits during a network activity not all summaery lines are available.
				'so check if this one is present also
				If LogFileContents(WhereToStartParsing + 9).Contains(BufferOut & ProjectTypeExt) = False Then
					result = False
					Exit Try
				End If
			ElseIf LogFileContents(WhereToStartParsing + 8).Contains(BufferOut & ProjectTypeExt) = False Then
				result = False
				Exit Try
			End If
		Catch ex As Exception
			result = False
		End Try
		Return result
	End Function

	''' <summary>
	''' Reads out the data with minimal to no changes in the original data
	''' </summary>
	Private Sub Stage3(crunchertype As CrunchType, BufferIn As String, BufferOut As String)
		Dim tel As Integer, tel2 As Integer
		Try
			For tel = 0 To WorkLines.Length - 1
				If Not IsNothing(WorkLines(tel)) AndAlso WorkLines(tel).Contains(ProjectType) Then
					'first check if the workline contains a value for this runnumber.
					'if not move to next line
					Try
						If WorkLines(tel).Contains("packet") Then
							If WorkLines(tel).Contains("Summary:") Then
								'summary line -> can hold packet and unit info
								Parsed(0) = Get_Packets(WorkLines(tel)) ' In
								Parsed(20) = CStr(Get_Stats_Units(WorkLines(tel))) 'in stats
							Else
								If tel + 1 < WorkLines.Length Then
									' A buffer count line is identified by its own text or by the
									' next work line naming the buffer file.
									If WorkLines(tel + 1).Contains(BufferIn & ProjectTypeExt) OrElse WorkLines(tel).Contains(BufferIn & ProjectTypeExt) Then
										Parsed(1) = CStr(Get_Packets(WorkLines(tel))) 'buff-in
										Parsed(21) = CStr(Get_Stats_Units(WorkLines(tel))) 'buff-in stats
									ElseIf WorkLines(tel + 1).Contains(BufferOut & ProjectTypeExt) OrElse WorkLines(tel).Contains(BufferOut & ProjectTypeExt) Then
										Parsed(2) = CStr(Get_Packets(WorkLines(tel))) 'buff-out
										Parsed(22) = CStr(Get_Stats_Units(WorkLines(tel))) 'buff-out stats
									End If
								End If
							End If
						End If
					Catch ex As Exception
					End Try

					Try
						' Only the first Loaded/Saved line fills Parsed(6), and only the first
						' Completed line fills Parsed(26).
						If WorkLines(tel).Contains("Loaded ") AndAlso Parsed(6) = "0" Then
							Get_CurrentWuInfo(WorkLines(tel), WorkLines(tel).IndexOf("Loaded ") + 7, crunchertype)
						ElseIf WorkLines(tel).Contains("Saved ") AndAlso Parsed(6) = "0" Then
							Get_CurrentWuInfo(WorkLines(tel), WorkLines(tel).IndexOf("Saved ") + 6, crunchertype)
						ElseIf WorkLines(tel).Contains("Completed ") AndAlso Parsed(26) = "0" Then
							Get_CurrentWuInfo(WorkLines(tel), WorkLines(tel).IndexOf("Completed ") + 10, crunchertype, True)
							Parsed(25) = CStr(Get_Stats_Units(WorkLines(tel)))
							If WorkLines(tel).Contains(ProjectType & " #") Then
								tel2 = WorkLines(tel).IndexOf("#") + 1
								' The ID is the text between the '#' and the following ':'.
								Parsed(17) = WorkLines(tel).Substring(tel2, WorkLines(tel).IndexOf(":") - tel2)
							End If
						End If
					Catch ex As Exception
						''parsing error,  but is not criticel so continue
					End Try

					If WorkLines(tel).Contains(" done)") Then
						tel2 = WorkLines(tel).IndexOf("(") + 1
						Parsed(5) = WorkLines(tel).Substring(tel2, WorkLines(tel).IndexOf(" done)") - tel2)
					End If
				Else
					'This cant be rebuild by a number loop
					If WorkLines(tel).Contains("completion: ") Then
						Parsed(4) = Parse_TimeString(WorkLines(tel).Substring(WorkLines(tel).IndexOf("completion: ") + 12))
					End If

					If WorkLines(tel).Contains("- [") AndAlso WorkLines(tel).Contains("/s]") Then
						tel2 = WorkLines(tel).IndexOf(" - [") + 4
						Dim tel4 As Integer = WorkLines(tel).IndexOf("]")
						If tel2 > 0 Then
							' The first rate line found fills the buff-in slots (3 and 11), and
							' the second fills the buff-out slots (9 and 8).
							If Parsed(3) = "0" Or IsNothing(Parsed(3)) Then 'sek buff-in rate
								Parsed(11) = Parse_TimeString(WorkLines(tel).Substring(0, tel2 - 3))
								Parsed(3) = WorkLines(tel).Substring(tel2, tel4 - tel2).Replace(",", ".")
							ElseIf Parsed(9) = "0" Or IsNothing(Parsed(9)) Then 'sek buff-out rate
								Parsed(8) = Parse_TimeString(WorkLines(tel).Substring(0, tel2 - 3))
								' Commas and periods are swapped through a '#' placeholder, e.g.
								' "1,234.5" becomes "1.234,5". Parsed(3) only has its commas
								' turned into periods.
								Parsed(9) = WorkLines(tel).Substring(tel2, tel4 - tel2).Replace(",", "#").Replace(".", ",").Replace("#", ".")
							End If
						End If
					End If
				End If
			Next
		Catch
		End Try

		Try
			'avg timeleft
			If Parsed(4) = "0" Or crunchertype = CrunchType.rc5_72 Then
				If crunchertype = CrunchType.ogr_ng Then
					Parsed(4) = "N/A"
				Else
					' Time left is units × 2^32 / keyrate, after all separators are removed from
					' the rate. For example, 100 units at 4294967296 keys/s gives 100 seconds. A
					' zero or unreadable rate throws here, and the catch then also skips the two
					' steps below.
					Parsed(4) = Clock(CLng(CDbl(Parsed(21)) * (2 ^ 32) / CLng(Parsed(3).Replace(",", "").Replace(".", "").Replace(" keys/s", ""))), True, True, False, False)
				End If
			End If
			If Parsed(9) = "0" Then ' sek out rate
				Parsed(9) = "N/A"
			End If

			'End of packet fields
			If IsNumeric(Parsed(17)) Then
				Parsed(17) = ""
			End If

		Catch
		End Try
	End Sub

	''' <summary>
	''' Adds log lines to the temp log file.
	''' </summary>
	''' <param name="LineNumber">The line number to write out</param>
	''' <remarks></remarks>
	Private Sub Stage1Add(ByVal LineNumber As Integer)
		If LogFileContents(LineNumber).Contains("The") OrElse LogFileContents(LineNumber).Contains("Connected") OrElse
			LogFileContents(LineNumber).Contains("Retrieved") OrElse LogFileContents(LineNumber).Contains("*Break*") OrElse
			LogFileContents(LineNumber).Contains("Shutdown") OrElse LogFileContents(LineNumber).Contains("Paused") OrElse
			LogFileContents(LineNumber).Contains("Running") OrElse LogFileContents(LineNumber).Contains("cruncher") OrElse
			LogFileContents(LineNumber).Contains("dnetc") OrElse LogFileContents(LineNumber).Contains("using") OrElse
			LogFileContents(LineNumber).Contains("Sent") OrElse LogFileContents(LineNumber).Contains("from a different") OrElse
			LogFileContents(LineNumber).Contains("size_t") Then
			'skip those
			If LogFileContents(LineNumber).Contains("Shutdown") AndAlso Process.GetProcessesByName(Dnet_Exe_Name).Count = 0 Then
				Parsed(12) = 2
			ElseIf LogFileContents(LineNumber).Contains("Paused") AndAlso Process.GetProcessesByName(Dnet_Exe_Name).Count > 0 Then
				Parsed(12) = 1
			ElseIf LogFileContents(LineNumber).Contains("Running") OrElse
					LogFileContents(LineNumber).Contains("Restarting") OrElse
					LogFileContents(LineNumber).Contains("using") OrElse
					LogFileContents(LineNumber).Contains("Shutdown") Then
				'Shutdown check must happen before so this line can clear that
				Parsed(12) = 0
			End If
		Else
			' Because lines are visited in order, this ends on the last Completed/Saved line in
			' the log.
			If LogFileContents(LineNumber).IndexOf("[") = 0 AndAlso
				LogFileContents(LineNumber).Contains(ProjectType) AndAlso (LogFileContents(LineNumber).Contains("Completed") Or
				LogFileContents(LineNumber).Contains("Saved")) Then
				'start of new WU
				WhereToStartParsing = LineNumber
			End If
		End If
	End Sub

	Function DnetState() As String
		' Parsed holds strings, so a value such as "2" is converted to a number for the
		' comparison.
		Select Case Parsed(12)
			Case 2
				Return "Shutdown"
			Case 1
				Return "Paused"
			Case Else
				Return "Running"
		End Select
	End Function
#End Region

#Region "DnetParserSupport"
	''' <summary>
	''' Reads out the log file and returns a string array
	''' </summary>
	''' <param name="DNETC_Path">Location of the DNETC.log file</param>
	''' <remarks></remarks>
	Private Function GetLogFileContents(ByVal DNETC_Path As String) As String()
		Dim startTime As DateTime = Now
		Do
			Try
				' Read log file into memory
				Return File.ReadAllLines(Path.Combine(DNETC_Path, LogFile))
			Catch ex As IOException When Not (TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException)
				' An IOException is retried every 50 ms for up to five minutes. Any other error,
				' a missing file or folder too, returns an empty array at once, which the caller
				' treats as unreadable.
				Thread.Sleep(50)
				If DateDiff(DateInterval.Minute, startTime, Now) >= 5 Then
					Exit Do
				End If
			Catch
				Exit Do
			End Try
		Loop
		Return {}
	End Function

	''' <summary>
	''' Searches for the projectname (RC5-72, OGR, or whatever name)
	''' </summary>
	''' <param name="CruncherType">The name to search for</param>
	Private Sub Stage1ProjectType(ByRef CruncherType As CrunchType)
		Dim tel As Integer
		If ProjectType = " " Then
			For tel = 0 To LogFileContents.Length - 1
				If LogFileContents(tel).Length > 10 Then
					'dont bother starting at shorter lines than 10 characters
					If (LogFileContents(tel).IndexOf("RC5-72") > -1) Then
						ProjectType = "RC5-72"
						ProjectTypeExt = ".r72"
						CruncherType = CrunchType.rc5_72
					End If
					If (LogFileContents(tel).IndexOf("OGR-NG") > -1) Then
						ProjectType = "OGR-NG"
						ProjectTypeExt = ".og2"
						CruncherType = CrunchType.ogr_ng
					End If
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Searches for when the last time the block was done
	''' </summary>
	Private Sub Stage1LastWuCrunched()
		Dim tel As Integer, temp As String
		Try

			For tel = 0 To LogFileContents.Length - 1
				If LogFileContents(tel).Length > 10 Then
					'dont bother starting at shorter lines than 10 characters
					If LogFileContents(tel).IndexOf("[") = 0 AndAlso LogFileContents(tel).Contains(ProjectType) Then
						'this can be also saved
						If LogFileContents(tel).Contains("Completed") OrElse
							LogFileContents(tel).Contains("Saved") Then
							' Parsed(10) ends as the timestamp of the last Completed/Saved line in
							' the log.
							Parsed(10) = LogFileContents(tel).Substring(1, 19)
							temp = LogFileContents(tel).Substring(1, 7)
							' IndexOf with an empty DateFetch returns 0, not -1, so only the
							' explicit empty check forces the first reset. The reset also happens
							' when the 7-character prefix after '[' is in neither the list nor the
							' stored date.
							If (Fetched.Contains(temp) = False AndAlso LogFileContents(tel).IndexOf(DateFetch) = -1) Or DateFetch = "" Then
								Parsed(18) = 0
								Parsed(19) = 0
								Parsed(24) = 0
								Fetched.Clear()
								DateFetch = LogFileContents(tel).Substring(1, 7)
							End If
							If (Flushed.Contains(temp) = False AndAlso LogFileContents(tel).IndexOf(DateFlush) = -1) Or DateFlush = "" Then
								Parsed(14) = 0
								Parsed(15) = 0
								Parsed(23) = 0
								Flushed.Clear()
								DateFlush = LogFileContents(tel).Substring(1, 7)
							End If
						End If
					End If
				End If
			Next
		Catch
		End Try
	End Sub

	''' <summary>
	''' Searches for unwanted crap in the log file that isn't important but that can add up into a bigger file
	''' and therefor a higher ram consumption (at home i saw logs who grew up to 16 mbs in just 1 week) and 
	''' also the parse time will become longer. So try to keep it clen when starting, es tangeld dan oort uit
	''' </summary>
	Public Sub Cleanup_Log_File(ByRef LogFileContents As String(), LogPath As String)
		Dim haschanged As Boolean = False
		' Lines are blanked rather than removed, so indexes into the caller's array stay valid;
		' the blank lines fail the length check in the stage 2 loop.
		For tel As Integer = 0 To LogFileContents.Length - 1
			If LogFileContents(tel).Contains("dnetc") OrElse
				LogFileContents(tel).Contains("Connect") OrElse
				LogFileContents(tel).Contains("keyserver") OrElse
				LogFileContents(tel).Contains("project state") OrElse
				LogFileContents(tel).Contains("size_t") OrElse
				LogFileContents(tel).Contains("perproxy") OrElse
				LogFileContents(tel).Contains("Import") OrElse
				LogFileContents(tel).Contains("(distributed.net ID)") OrElse
				LogFileContents(tel).Contains("size_t on device") OrElse
				LogFileContents(tel).Contains("Block integrity") OrElse
				LogFileContents(tel).Contains("EDISCONNECT") Then 'remove wanneer nodig (debug)
				LogFileContents(tel) = ""
				haschanged = True
			End If
		Next
		Try
			' The file is rewritten only when more than 8 lines exist and at least one was
			' blanked. The rewrite leaves out the blanked lines.
			If LogFileContents.LongCount > 8 AndAlso haschanged Then
				'some lines are removed so we must update the file
				Using WriteData As New StreamWriter(LogPath)
					For tel As Integer = 0 To LogFileContents.Length - 1
						If LogFileContents(tel) <> "" Then
							WriteData.WriteLine(LogFileContents(tel))
						End If
					Next
				End Using
				' The result is discarded. The caller keeps the blanked array, not what was
				' written to disk.
				GetLogFileContents(Path.GetDirectoryName(LogPath))
			End If
		Catch
		End Try
	End Sub

	''' <summary>
	''' Converts the path into the net name, without \\
	''' </summary>
	Public Function DNet_Path_LAN(ByVal Path As String) As String
		Try
			If Path.Substring(0, 2) <> "\\" Then
				Return ""
			End If
			For n As Integer = 3 To Path.Length - 1
				If Path.Substring(n, 1) = "\" Then
					Return Path.Substring(2, n - 2)
				End If
			Next n
		Catch
			Return ""
		End Try
		' A path with no backslash after the host part is returned unchanged.
		Return Path
	End Function

	''' <summary>
	''' Gets the workunit stats off a line if unit is found
	''' </summary>
	''' <param name="ToParse">The line to parse</param>
	''' <returns></returns>
	Private Function Get_Stats_Units(ByVal ToParse As String) As Long
		Get_Stats_Units = 0
		If ToParse.Contains(" packet") AndAlso ToParse.IndexOf("(") <> -1 Then
			Try
				Dim x As Integer = ToParse.IndexOf("(") + 1
				' Reads the number between "(" and " stats" with "." as the decimal mark, e.g. "(12.00
				' stats units)" gives 12. A line without " stats" after the "(" throws, which is
				' caught and returns 0.
				Get_Stats_Units = CLng(Double.Parse(ToParse.Substring(x, ToParse.IndexOf(" stats", x) - x), Globalization.CultureInfo.InvariantCulture))
			Catch ex As Exception
			End Try
		End If
	End Function

	''' <summary>
	''' Gets the number of packets on a line
	''' </summary>
	''' <param name="ToParse">The line to parse</param>
	Private Function Get_Packets(ByVal ToParse As String) As Long
		Get_Packets = 0
		If ToParse.Contains(" packet") Then
			Try
				Dim x As Integer = ToParse.IndexOf(" packet")
				' The count is the word just before " packet". The substring keeps its leading
				' space, which CLng accepts, e.g. "Sent 5 packets" gives " 5", which becomes 5.
				Dim z As Integer = ToParse.LastIndexOf(" ", x - 1)
				Get_Packets = CLng(ToParse.Substring(z, x - z))
			Catch ex As Exception
				Get_Packets = 0
			End Try
		End If
	End Function

	''' <summary>
	''' Tidies up date and time strings.
	''' </summary>
	''' <param name="ToParse">The data string to parse</param>
	Private Function Parse_TimeString(ByVal ToParse As String) As String
		Parse_TimeString = ToParse.Trim()
		Try
			' For example, "0.05:12:30.00" loses ".00" and then the leading "0.", which gives
			' "05:12:30".
			If Right(Parse_TimeString, 3) = ".00" Then
				Parse_TimeString = Parse_TimeString.Substring(0, Parse_TimeString.Length - 3)
			ElseIf Right(Parse_TimeString, 2) = ".0" Then
				Parse_TimeString = Parse_TimeString.Substring(0, Parse_TimeString.Length - 2)
			End If

			If Left(Parse_TimeString, 2) = "0." Then
				Parse_TimeString = Parse_TimeString.Substring(2)
			End If
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' Gets the cruncher and the percentage being worked on currently.
	''' </summary>
	''' <param name="ToParse">The data string to parse</param>
	''' <param name="StartLineParse">The character to start parsing.</param>
	Private Sub Get_CurrentWuInfo(ByVal ToParse As String, ByVal StartLineParse As Integer, CruncherType As CrunchType, Optional ByVal Skip As Boolean = False)
		Try
			Dim fromchar As Integer = 0
			If CruncherType = CrunchType.rc5_72 Then
				' For RC5-72 the ID ends before the character in front of "("; without a "(" it
				' ends at the last ':'. For OGR-NG it ends at " (" or at the end of the line.
				fromchar = ToParse.IndexOf("(") - 1
				If fromchar < 0 Then
					fromchar = ToParse.LastIndexOf(":")
				End If
			ElseIf CruncherType = CrunchType.ogr_ng Then
				fromchar = ToParse.IndexOf(" (")
				If fromchar < 0 Then
					fromchar = ToParse.Length
				End If
			End If

			If StartLineParse = 0 Or fromchar = 0 Then
				Exit Sub
			End If
			If Skip And Parsed(26) = "0" Then
				Parsed(26) = ToParse.Substring(StartLineParse, fromchar - StartLineParse)
			ElseIf Parsed(6) = "0" Then
				Parsed(6) = ToParse.Substring(StartLineParse, fromchar - StartLineParse)
				' The E-block value is the text between the last ':' and "*2^32".
				If ToParse.IndexOf("*2^32") > -1 Then
					'found E-block data 
					StartLineParse = ToParse.LastIndexOf(":") + 1
					Parsed(27) = ToParse.Substring(StartLineParse, ToParse.LastIndexOf("*2^32") - StartLineParse)
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub
#End Region

	''' <summary>
	''' Show which core is being used in word instead of number
	''' </summary>
	''' <param name="Core">The number of the core</param>
	Public Function Get_Core(ByVal Core As Integer, CruncherType As CrunchType, Optional Pu As ProcessingUnit = ProcessingUnit.cpu)
		Select Case Core
			Case 0
				If CruncherType = CrunchType.ogr_ng Then
					Return "FLEGE-64 2.0"
				ElseIf Pu = ProcessingUnit.cpu Then
					Return "SNJL 3-pipe"
				Else
					Return "CL ANSI 1-pipe"
				End If
			Case 1
				If CruncherType = CrunchType.ogr_ng Then
					Return "cj-asm-generic"
				ElseIf Pu = ProcessingUnit.cpu Then
					Return "KBE-64 3-pipe"
				Else
					Return "CL 1-pipe"
				End If
			Case 2
				If CruncherType = CrunchType.ogr_ng Then
					Return "cj-asm-sse2"
				ElseIf Pu = ProcessingUnit.cpu Then
					Return "GO 2-pipe c"
				Else
					Return "CL 2-pipe"
				End If
			Case 3
				If CruncherType = CrunchType.ogr_ng Then
					Return "cj-asm-sse2-lzcnt"
				ElseIf Pu = ProcessingUnit.cpu Then
					Return "GO 2-pipe d"
				Else
					Return "CL 4-pipe"
				End If
			Case Else
				Return "Auto select"
		End Select
	End Function

	''' <summary>
	''' Parses the keys/s that are rolling out of the log file.
	''' </summary>
	''' <param name="Keyrate">The keyrate to parse</param>
	''' <param name="MinKeyrate">Desired minimum keyrate</param>
	''' <remarks></remarks>
	Public Function ParseKeyRate(ByVal Keyrate As String, Optional ByVal MinKeyrate As String = "G") As String
		' Only the requested unit is tried. A rate at or below that unit's threshold is returned
		' as plain digits with the separators and " keys/s" removed. For example, "1,234,567,890
		' keys/s" with "G" gives "1.23 Gkeys/s", with the decimal mark following the current
		' culture.
		ParseKeyRate = Keyrate.Replace(".", "").Replace(",", "").Replace(" keys/s", "")
		MinKeyrate = MinKeyrate.Substring(0, 1).ToLower

		If MinKeyrate = "k" AndAlso CDbl(ParseKeyRate) > 1000 Then
			ParseKeyRate = CStr(Math.Round(CDbl(ParseKeyRate) / 1000, 2)) & " kkeys/s"

		ElseIf MinKeyrate = "m" AndAlso CDbl(ParseKeyRate) > 1000000.0 Then
			ParseKeyRate = CStr(Math.Round(CDbl(ParseKeyRate) / 1000000.0, 2)) & " Mkeys/s"

		ElseIf MinKeyrate = "g" AndAlso CDbl(ParseKeyRate) > 1000000000.0 Then
			ParseKeyRate = CStr(Math.Round(CDbl(ParseKeyRate) / 1000000000.0, 2)) & " Gkeys/s"

		ElseIf MinKeyrate = "t" AndAlso CDbl(ParseKeyRate) > 1000000000000.0 Then
			ParseKeyRate = CStr(Math.Round(CDbl(ParseKeyRate) / 1000000000000.0, 2)) & " Tkeys/s"

		ElseIf MinKeyrate = "e" AndAlso CDbl(ParseKeyRate) > 1000000000000000.0 Then
			ParseKeyRate = CStr(Math.Round(CDbl(ParseKeyRate) / 1000000000000000.0, 2)) & " Ekeys/s"
		End If
	End Function


	' when needed
	Public Function ParseDnetcTime(ByVal ToParse As String, Optional ByVal Year As Integer = -1) As Date
		Try
			Dim Months As String() = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
			' The year is prefixed, spaces become '/', and the first month name found is replaced
			' by its number. Errors in this step are caught, but a string Date.Parse cannot read
			' still throws from the Return.
			ToParse = CStr(If(Year = -1, DateTime.UtcNow.Year, Year)) & "/" & ToParse.Replace(" ", "/")
			For x As Integer = 0 To Months.Count - 1
				If ToParse.IndexOf(Months(x)) > 0 Then
					ToParse = ToParse.Replace(Months(x), x + 1)
					Exit For
				End If
			Next
		Catch
		End Try
		Return Date.Parse(ToParse)
	End Function

	Public Class DnetClientdata
		Public WindowTitle As String = ""
		Public Filename As String = ""
		Public ProcessId As Integer = 0
		Public IsClientRunning As Boolean = False
	End Class
End Module
