' Builds one HTML statistics page for the rc5 or ogr project from the machines listed in a
' controller ini file. Main reads the command-line switches and loops over the default machine and
' each numbered network machine. For each one it either parses the live log or falls back to
' values saved earlier in that ini. The per-machine values sit in the shared Parsed array, are
' filled into a template from GetTemplate, and are summed into totals that replace the total
' placeholders after the loop. The page goes to the output directory, and progress and errors go
' to a log file under logs.
Imports System.IO


Public Enum ServiceStatus
    eStart
    eStop
    eInstall
    eUninstall
    eRestart
    eRestartGUI
End Enum

Public Enum ProcessingUnit
    cpu = 0
    stream = 1
    cuda = 2
    gpu = 3
End Enum
''' <summary>
''' Main only ever sets rc5_72 or ogr_ng; all is -1, outside the 0-based project values.
''' </summary>
Public Enum CrunchType
    rc5_72 = 0
    ogr_ng = 1
    all = -1
End Enum


Module modMain
    ''' <summary>
    ''' Module-level, so Main sets it once from -p: before the machine loop and every DnetLogParser
    ''' call receives the same project.
    ''' </summary>
    Dim Project As CrunchType = CrunchType.rc5_72
    ''' <summary>
    ''' The directory of the executable. Logs, the css file and templates are looked up here, and it
    ''' is the output directory unless -o: overrides it.
    ''' </summary>
    Private ReadOnly StartupPath As String = AppDomain.CurrentDomain.BaseDirectory

    Sub Main()
        ' The logs directory must exist before the console log is opened below. If creating it
        ' fails, the message still reaches the real console because SetOut has not run yet, and
        ' the program stops.
        If Not Directory.Exists(Path.Combine(StartupPath, "logs")) Then
            Try
                Directory.CreateDirectory(Path.Combine(StartupPath, "logs"))
            Catch ex As Exception
                Console.WriteLine(DateTime.UtcNow & " UTC Creation of the logs directory failed: " & ex.ToString())
                Return
            End Try
        End If

        ' This opens in append mode, shared, so a second copy can open it too and reach the
        ' running-instance check below. After SetOut, every Console.WriteLine goes to this log
        ' file instead of the screen.
        Using sr As New StreamWriter(New FileStream(Path.Combine(StartupPath, "logs/dnetc_2_html_console.log"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
            Console.SetOut(sr)

            ' Without this if, the service would crach because the program could run
            ' multi instances,
            ' to make settings/runchanges
            If Process.GetProcessesByName("dnetc_2_html").Count > 1 Then
                Console.WriteLine(DateTime.UtcNow & " UTC :: All ready running")
                Return
            End If
            Dim dnetc_ctrl_path As String = ""
            Dim TemplateName As String = "dnetc_template.tpl", Stats As String = ""
            Dim TotalWorkunitTodo As Long = 0, TotalWorkunitDone As Long = 0
            Dim DnetLogPath As String, DnetLogFile As String, DnetName As String, DnetIniFile As String
            Dim i As Integer, Element As Integer, k As Integer, PCname As String = "", PCResults As String = "", Pc As Integer, Info As String = "", OutDir As String = StartupPath
            Dim TotalSut As Long = 0, TotalSud As Long = 0
            Dim ProjS As String = "rc5", IsOnline As Boolean
            Dim TotalRate As Long
            ' A switch is matched anywhere in an argument and its prefix is removed with Replace,
            ' so -o:C:\out gives C:\out. A later argument overrides an earlier one, and the -p:
            ' value is lowercased.
            For i = 0 To My.Application.CommandLineArgs.Count - 1


                If My.Application.CommandLineArgs(i).IndexOf("-o:") > -1 Then
                    OutDir = My.Application.CommandLineArgs(i).Replace("-o:", "")
                End If

                If My.Application.CommandLineArgs(i).IndexOf("-s:") > -1 Then dnetc_ctrl_path = My.Application.CommandLineArgs(i).Replace("-s:", "")
                If My.Application.CommandLineArgs(i).IndexOf("-t:") > -1 Then
                    TemplateName = My.Application.CommandLineArgs(i).Replace("-t:", "")
                End If
                If My.Application.CommandLineArgs(i).IndexOf("-p:") > -1 Then ProjS = My.Application.CommandLineArgs(i).Replace("-p:", "").ToLower()

            Next

            ' -s: is the only required switch. It names the directory that holds dnetc_ctrl.ini,
            ' not the file itself.
            If dnetc_ctrl_path = "" Then
                Console.WriteLine(DateTime.UtcNow & " UTC :: No dnetc_ctrl.ini path set :: cmd:" + String.Join(" ", My.Application.CommandLineArgs))
                Return
            End If
            dnetc_ctrl_path = Path.Combine(dnetc_ctrl_path.Trim, "dnetc_ctrl.ini")
            If Not File.Exists(dnetc_ctrl_path) Then
                Console.WriteLine(DateTime.UtcNow & " UTC :: Cannot find dnetc_ctrl.ini from the DnetC Service Controller!")
                Return
            End If

            ' The page links DNETC_2_html.css by a relative name, so a copy is placed next to the
            ' output unless one is already there.
            If Not File.Exists(Path.Combine(OutDir, "DNETC_2_html.css")) Then
                If File.Exists(Path.Combine(StartupPath, "DNETC_2_html.css")) Then
                    Console.WriteLine(DateTime.UtcNow & " UTC :: Copying DNETC_2_html.css")
                    FileCopy(Path.Combine(StartupPath, "DNETC_2_html.css"), Path.Combine(OutDir, "DNETC_2_html.css"))
                End If
            End If


            ' Any -p: value other than ogr, including an unknown one, selects rc5. This leaves
            ' ProjS as one of the two names used in the title and output file name.
            If ProjS = "ogr" Then
                Project = CrunchType.ogr_ng
                ProjS = "ogr"
            Else
                Project = CrunchType.rc5_72
                ProjS = "rc5"
            End If

            ' Chr(34) supplies the double quotes, and the project name goes into the page title.
            Stats = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "iso-8859-1" & Chr(34) & " ?>" & Environment.NewLine & "<!DOCTYPE html PUBLIC '-//W3C//DTD XHTML 1.0 Transitional//EN' 'http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd'>" & Environment.NewLine & "<html xmlns=" & Chr(34) & "http://www.w3.org/1999/xhtml" & Chr(34) & ">" & Environment.NewLine & "<head><link rel=" & Chr(34) & "stylesheet" & Chr(34) & " type=" & Chr(34) & "text/css" & Chr(34) & " href=" & Chr(34) & "DNETC_2_html.css" & Chr(34) & " />" & Environment.NewLine & "<meta http-equiv=" & Chr(34) & "Content-Type" & Chr(34) & " content=" & Chr(34) & "text/html;charset=utf-8" & Chr(34) & " /><title>DNetC 2 HTML " & ProjS & " Output</title></head><body><center>"
            ' Pc 0 is the default machine from the Default section; Pc 1 to MaxNetPc read NetPC
            ' keys with index Pc - 1. For example, MaxNetPc 2 runs Pc 0, 1 and 2 and reads Name0
            ' and Name1. If MaxNetPc is missing, its default 0 limits the loop to the default
            ' machine.
            For Pc = 0 To CLng(MyINI.INIRead(dnetc_ctrl_path, "NetPC", "MaxNetPc", 0))

                PCResults = ""
                ' IsOnline True means the machine is reachable and its log will be parsed. False
                ' means the saved Info values are shown instead. The default pc is always False,
                ' so it only ever shows saved values.
                IsOnline = True

                ' Parsed is shared by all iterations, so it is cleared first to keep one machine's
                ' values from leaking into the next.
                For Element = 0 To Parsed.Length - 1
                    Parsed(Element) = 0
                Next
                If Pc > 0 Then
                    ' The defaults apply when a key is missing; for example, Pc 3 with no Name2 is
                    ' shown as NetPc3.
                    PCname = MyINI.INIRead(dnetc_ctrl_path, "NetPC", "Name" & Pc - 1, "NetPc" & Pc)
                    DnetLogPath = MyINI.INIRead(dnetc_ctrl_path, "NetPC", "Path" & Pc - 1, "c:\")
                    DnetLogFile = MyINI.INIRead(dnetc_ctrl_path, "NetPC", "Log" & Pc - 1, "dnet.log")
                    DnetName = MyINI.INIRead(dnetc_ctrl_path, "NetPC", "Exe" & Pc - 1, "dnetc")
                Else
                    PCname = "Default pc"
                    DnetLogPath = MyINI.INIRead(dnetc_ctrl_path, "Default", "Dnet_Path", "C:\program files\distributed.net\")
                    DnetLogFile = MyINI.INIRead(dnetc_ctrl_path, "Default", "Dnet_Log", "dnetc.log")
                    DnetName = MyINI.INIRead(dnetc_ctrl_path, "Default", "Dnet_Exe", "dnetc")
                    IsOnline = False
                End If
                ' The client ini name is derived from the exe name, for example dnetc gives
                ' dnetc.ini. Its presence in the log directory is the reachability test below.
                DnetIniFile = DnetName & ".ini"

                ' A missing client ini marks the machine offline, which switches it to the saved
                ' values.
                If Not File.Exists(Path.Combine(DnetLogPath, DnetIniFile)) Then
                    PCResults = PCResults & "<p /><font color='#ff0000'><b>" & PCname & "</b> is offline or network Error. Taking old value's</font><p />" & Environment.NewLine
                    IsOnline = False
                End If

                ' Check here for logfile
                If Not File.Exists(Path.Combine(DnetLogPath, DnetLogFile)) And IsOnline Then
                    ' Reached only for an online machine without a log. Only the message is added;
                    ' the template and the totals are skipped.
                    PCResults = PCResults & "<p /><font color='#ff0000'>There is no log file found for <b>" & PCname & "</b></font><p />" & Environment.NewLine
                Else

                    ' Offline machines, and the default machine in every case, restore their last
                    ' values from the ini: Default/Info for Pc 0, otherwise Netpc/Info with index
                    ' Pc - 1.
                    If Not IsOnline Then
                        ' gets the save pc info

                        If Pc = 0 Then
                            Info = MyINI.INIRead(dnetc_ctrl_path, "Default", "Info", "")
                        Else
                            Info = MyINI.INIRead(dnetc_ctrl_path, "Netpc", "Info" & Pc - 1, "")
                        End If

                        ' check if more than old info
                        If Info.Length > 10 Then
                            ' Saved values are joined with ==, so a string a==b==c restores
                            ' Parsed(0), Parsed(1) and Parsed(2) in order. A stored Info of 10
                            ' characters or fewer counts as absent.
                            Dim SplitInfo() As String = Info.Split(New String() {"=="}, StringSplitOptions.None)
                            For k = 0 To UBound(SplitInfo)
                                Parsed(k) = SplitInfo(k)
                            Next
                        Else
                            ' With no saved values, the message is appended here and Continue For
                            ' skips the template, the totals and the append at the end of the
                            ' loop, so it is not added twice.
                            PCResults = PCResults & "<p /><font color='#ff0000'>No old values present</font><p />" & Environment.NewLine
                            Stats = Stats & Environment.NewLine & PCResults
                            Continue For
                        End If

                    End If
                    ' The template is fetched again for each machine, so each machine's
                    ' placeholders are filled in a fresh copy.
                    PCResults = PCResults & Environment.NewLine & GetTemplate(TemplateName)
                    ' get the info

                    If IsOnline AndAlso Pc > 0 Then
                        ' Only online network machines are parsed live. The buffer base names come
                        ' from the client's own ini, defaulting to buff-in and buff-out. Parsed is
                        ' read right after this call, joined with == and written back as that
                        ' machine's Info, which the offline branch restores on a later run.
                        DnetLogParser(DnetLogPath, DnetLogFile, DnetName, Project, False, MyINI.INIRead(Path.Combine(DnetLogPath, DnetIniFile), "buffers", "buffer-File-basename", "buff-in"), MyINI.INIRead(Path.Combine(DnetLogPath, DnetIniFile), "buffers", "output-file-basename", "buff-out"))
                        ' save info
                        Info = Parsed(0)
                        For k = 1 To UBound(Parsed)
                            Info = Info & "==" & Parsed(k)
                        Next
                        'Save to pc info
                        MyINI.INIWrite(dnetc_ctrl_path, "Netpc", "Info" & Pc - 1, Info)
                    End If

                    'Saving values for Totaly
                    TotalWorkunitTodo = TotalWorkunitTodo + CInt(Parsed(1))
                    ' Offline machines' saved values count toward the totals as well. Indexes 1
                    ' and 2 are work units; 21 and 22 are their stats units.
                    TotalWorkunitDone = TotalWorkunitDone + CInt(Parsed(2))

                    TotalSut = TotalSut + CInt(Parsed(21))
                    TotalSud = TotalSud + CInt(Parsed(22))

                    ' The rate is stored with a " keys/s" (or " nodes/s") suffix and "." separators that
                    ' must be stripped before conversion. For example, "1.234.567 keys/s" becomes 1234567.
                    TotalRate = TotalRate + CLng(Replace(Replace(Replace(Parsed(3), " keys/s", ""), " nodes/s", ""), ".", ""))


                    ' Each Parsed index fills exactly one placeholder. A template that omits a
                    ' placeholder simply leaves that value out.
                    PCResults = PCResults.Replace("[pcname]", PCname)
                    PCResults = PCResults.Replace("[sumwu]", Parsed(0))
                    PCResults = PCResults.Replace("[wutodo]", Parsed(1))
                    PCResults = PCResults.Replace("[wudone]", Parsed(2))
                    PCResults = PCResults.Replace("[lar]", Parsed(3))
                    PCResults = PCResults.Replace("[ttc]", Parsed(4))
                    PCResults = PCResults.Replace("[ri]", Parsed(5))
                    PCResults = PCResults.Replace("[cwupn]", Parsed(6))
                    PCResults = PCResults.Replace("[cput]", Parsed(7))
                    PCResults = PCResults.Replace("[sumtime]", Parsed(8))
                    PCResults = PCResults.Replace("[sumrate]", Parsed(9))
                    PCResults = PCResults.Replace("[lwudone]", Parsed(10))
                    PCResults = PCResults.Replace("[lwutime]", Parsed(11))
                    PCResults = PCResults.Replace("[status]", Parsed(12))
                    PCResults = PCResults.Replace("[core]", Parsed(13))
                    PCResults = PCResults.Replace("[wuflush]", Parsed(14))
                    PCResults = PCResults.Replace("[wuflushtime]", Parsed(15))
                    PCResults = PCResults.Replace("[numcpu]", Parsed(16))
                    PCResults = PCResults.Replace("[ldwocore]", Parsed(17))
                    PCResults = PCResults.Replace("[wufetch]", Parsed(18))
                    PCResults = PCResults.Replace("[wufetchtime]", Parsed(19))
                    'New Stuff Stats
                    PCResults = PCResults.Replace("[susum]", Parsed(20))
                    PCResults = PCResults.Replace("[sutodo]", Parsed(21))
                    PCResults = PCResults.Replace("[sudone]", Parsed(22))
                    PCResults = PCResults.Replace("[suflush]", Parsed(23))
                    PCResults = PCResults.Replace("[sufetch]", Parsed(24))
                    PCResults = PCResults.Replace("[sulwudone]", Parsed(25))
                    PCResults = PCResults.Replace("[lwudonepn]", Parsed(26))
                    PCResults = PCResults.Replace("[sucwu]", Parsed(27))
                    PCResults = PCResults.Replace("[dversion]", Parsed(28))
                End If
                ' Appended for every machine that reaches here, including the offline and no-log
                ' cases.
                Stats = Stats & Environment.NewLine & PCResults
            Next Pc
            ' The total placeholders sit in the template's footer, which is repeated once per
            ' machine, so every copy shows the same grand totals. #,### groups the digits with the
            ' culture's separator, so 1234567 becomes 1,234,567 in a culture that groups with
            ' commas. A zero stats-unit total prints as empty, because # digits are optional.
            Stats = Stats.Replace("[wutodototal]", TotalWorkunitTodo).Replace("[sutodototal]", TotalSut.ToString("#,###")).Replace("[wudonetotal]", TotalWorkunitDone).Replace("[sudonetotal]", TotalSud.ToString("#,###")).Replace("[ratetotal]", TotalRate.ToString("#,###keys/sec"))
            ' The footer stamps the assembly version and the current UTC time.
            Stats = Stats & "<p />" & "~= Created with DNETC 2 html [" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & "] component of <a href=" & Chr(34) & "http://dnetc-tools.example/?page=dnetc" & Chr(34) & ">DNETC Service Controller</a> on " & DateTime.UtcNow & " UTC=~<p /><a href=" & Chr(34) & "http://validator.w3.org/check?uri=referer" & Chr(34) & " target=" & Chr(34) & "_new" & Chr(34) & "><img src=" & Chr(34) & "http://www.w3.org/Icons/valid-xhtml10" & Chr(34) & " alt=" & Chr(34) & "Valid XHTML 1.0!" & Chr(34) & " height=" & Chr(34) & "31" & Chr(34) & " width=" & Chr(34) & "88" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & " /></a></center></body></html>"
            Try
                ' The file name carries the project, for example dnetc_stats_ogr.html. A new
                ' StreamWriter on the path replaces any earlier page, and a write failure is only
                ' logged.
                Using sw As New StreamWriter(Path.Combine(OutDir, "dnetc_stats_" & ProjS & ".html"))
                    sw.WriteLine(Stats)
                    sw.Close()
                End Using
                Console.WriteLine(DateTime.UtcNow & " UTC :: Succesfull written " & Path.Combine(OutDir, "dnetc_stats_" & ProjS & ".html"))
            Catch ex As Exception
                Console.WriteLine(DateTime.UtcNow & " UTC :: Save file err#" & Err.Number & " Msg: " & ex.Message)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Returns the template text from StartupPath, not OutDir, or a built-in table with the same
    ''' placeholders when that file is missing. On a read error it logs the error and returns an
    ''' empty string, so that machine's section then has no table.
    ''' </summary>
    Private Function GetTemplate(Optional ByVal TemplateName As String = "") As String
        GetTemplate = ""
        Try
            If Not (File.Exists(Path.Combine(StartupPath, TemplateName))) Then
                Console.WriteLine(DateTime.UtcNow & " UTC :: No template found, loading default")
                GetTemplate = "<table align=" & Chr(34) & "center" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "30%" & Chr(34) & ">"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "bar" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">What</td><td align=" & Chr(34) & "center" & Chr(34) & ">Value</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">PC name/CPU(s)</td><td align=" & Chr(34) & "center" & Chr(34) & ">[pcname]/[numcpu]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Wu's Todo</td><td align=" & Chr(34) & "center" & Chr(34) & ">[wutodo] ([sutodo] stats units)</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Wu's Done</td><td align=" & Chr(34) & "center" & Chr(34) & ">[wudone] ([sudone] stats units)</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Last Wu done</td><td align=" & Chr(34) & "center" & Chr(34) & ">[lwudone] ([sulwudone] stats units)</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Time of that wu</td><td align=" & Chr(34) & "center" & Chr(34) & ">[lwutime]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Last Avarage Rate</td><td align=" & Chr(34) & "center" & Chr(34) & ">[lar]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Summary Wu's</td><td align=" & Chr(34) & "center" & Chr(34) & ">[sumwu] ([susum] stats units)</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Summary Rate</td><td align=" & Chr(34) & "center" & Chr(34) & ">[sumrate]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Summary Time</td><td align=" & Chr(34) & "center" & Chr(34) & ">[sumtime]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Time till empty Buffer</td><td align=" & Chr(34) & "center" & Chr(34) & ">[ttc]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">WU's fetched/times</td><td align=" & Chr(34) & "center" & Chr(34) & ">[wufetch]  ([sufetch] stats units)/[wufetchtime]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">WU's flushed/times</td><td align=" & Chr(34) & "center" & Chr(34) & ">[wuflush] ([suflush] stats units)/[wuflushtime]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Core</td><td align=" & Chr(34) & "center" & Chr(34) & ">[core]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "<tr id=" & Chr(34) & "msg1" & Chr(34) & "><td align=" & Chr(34) & "center" & Chr(34) & ">Dnetc Version</td><td align=" & Chr(34) & "center" & Chr(34) & ">[dversion]</td></tr>"
                GetTemplate = GetTemplate & Environment.NewLine & "</table><p />"
                ' This footer carries the total placeholders that Main fills only after all
                ' machines are processed.
                GetTemplate = GetTemplate & Environment.NewLine & "<font color=" & Chr(34) & "#ffff00" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & ">Totaly of [wutodototal]WU's ([sutodototal] stats units) todo and [wudonetotal] WU's ([sudonetotal] stats units) done @ a rate of <b> [ratetotal]</b></font>"
            Else
                ' The whole file is returned unchanged, and placeholder replacement happens in
                ' Main.
                Using sr As New System.IO.StreamReader(Path.Combine(StartupPath, TemplateName))
                    GetTemplate = sr.ReadToEnd()
                    sr.Close()
                End Using

            End If

        Catch exp As Exception
            ' Err.Number is the legacy Visual Basic error number that goes with the caught
            ' exception.
            Console.WriteLine(DateTime.UtcNow & " UTC :: Template err#" & Err.Number & " Msg: " & exp.Message)
        End Try
    End Function

End Module
