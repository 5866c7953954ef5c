Imports System.Globalization
Imports System.IO
Imports Xunit

''' <summary>002_DnetcCtrlService: its HTTP commands, through the controller as --console starts it.</summary>
<Collection("controller")>
Public Class ControllerTests

    ''' <summary>
    ''' Formats today's UTC date as dd.MM.yyyy with the invariant culture, the form the peak test
    ''' puts after Dayly= and expects back in the saved ini, so the machine's culture can't change
    ''' the separators.
    ''' </summary>
    Private Shared Function Today() As String
        Return DateTime.UtcNow.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Runs a bare controller with no ini, so every query must answer from defaults: zero counts,
    ''' no discovered client and no snapshot.
    ''' </summary>
    <Fact>
    Public Sub QueriesAnswerWithoutAClient()
        Using c As New Controller()
            Dim help = Controller.Send("help").Json()("Message").ToString()
            ' Each name must open its own help line, a line feed followed by "name: ", so a name
            ' that only appears inside another line's text does not count.
            For Each name In {"info", "getdata", "getworklines", "getdebug", "getsnapshot", "logsnapshot", "bufferlist", "getlog", "getservicelog", "getdnetini", "resetpeaks", "backup", "setting", "html", "config", "configsave", "upload", "updateme", "unloadme"}
                Assert.Contains(vbLf & name & ": ", help)
            Next
            Dim info = Controller.Send("info").Json()
            Assert.Equal("", info("Error").ToString())
            Assert.False(String.IsNullOrEmpty(info("Version").ToString()))
            Dim data = Controller.Send("getdata").Json()
            Assert.Equal("0", data("Parsed(29)").ToString())
            Assert.Equal("0", data("MaxTodoSu").ToString())
            Assert.Equal(12, Controller.Send("getworklines").Json().Count)
            Assert.Equal("False", Controller.Send("getdebug").Json()("DiscoveryFound").ToString())
            Assert.Equal("False", Controller.Send("getsnapshot").Json()("Succeeded").ToString())
            ' logsnapshot has to come before getservicelog, because the service log is expected to
            ' record the snapshot request together with the caller's address 127.0.0.1.
            Assert.Equal(200, Controller.Send("logsnapshot").Status)
            Assert.Contains("SNAPSHOT :: requested by 127.0.0.1", Controller.Send("getservicelog").Body)
            ' A command the router doesn't know is expected to answer 501.
            Assert.Equal(501, Controller.Send("nosuchcommand").Status)
        End Using
    End Sub

    ''' <summary>
    ''' Without ClientPath in the ini the controller never finds a client, so commands that read the
    ''' client's files are expected to answer 404. getlog and getdnetini also give the reason in
    ''' their JSON Error field.
    ''' </summary>
    <Fact>
    Public Sub ClientFilesAreRefusedUntilAClientIsKnown()
        Using c As New Controller()
            For Each name In {"getlog", "getdnetini"}
                Dim reply = Controller.Send(name)
                Assert.Equal(404, reply.Status)
                Assert.Equal("Path not known yet", reply.Json()("Error").ToString())
            Next
            Assert.Equal(404, Controller.Send("backup").Status)
            Assert.Equal(404, Controller.Send("bufferlist").Status)
        End Using
    End Sub

    ''' <summary>
    ''' Reads two defaults and writes two values. It then checks that the ini on disk holds them
    ''' under the controller's own key spellings (FetchLvl, MegaFlushdate), not the lower-case names
    ''' used in the command.
    ''' </summary>
    <Fact>
    Public Sub SettingReadsValidatesAndStores()
        Using c As New Controller()
            Assert.Equal("rc5-72", Controller.Send("setting?g:all").Json()("Project").ToString())
            Assert.Equal("10", Controller.Send("setting?g:fetchlvl").Json()("FetchLvl").ToString())

            Assert.Equal(200, Controller.Send("setting?s:fetchlvl=50").Status)
            Assert.Equal(200, Controller.Send("setting?s:megaflushdate=05/03/2030").Status)
            Dim ini = File.ReadAllText(c.IniPath)
            Assert.Contains("FetchLvl=50", ini)
            Assert.Contains("MegaFlushdate=05/03/2030", ini)
            Assert.Equal("05/03/2030", Controller.Send("setting?g:megaflushdate").Json()("MegaFlushdate").ToString())

            ' 500 lies outside the allowed 3..100, so the write is refused with 404 and the body
            ' states the range. A key with no "=value" is refused the same way.
            Dim refused = Controller.Send("setting?s:fetchlvl=500")
            Assert.Equal(404, refused.Status)
            Assert.Contains("between 3 and 100", refused.Body)
            Assert.Contains("Unknown setting 'nosuch'", Controller.Send("setting?s:nosuch=1").Body)
            Assert.Equal(404, Controller.Send("setting?s:fetchlvl").Status)
            ' A page of another site can make the browser send it; the browser marks it so.
            Assert.Equal(403, Controller.Send("setting?s:fetchlvl=20", site:="cross-site").Status)
            ' A same-origin mark is still allowed. The ini check after it shows that the refused
            ' cross-site write of 20 left FetchLvl at 50.
            Assert.Equal(200, Controller.Send("setting?g:fetchlvl", site:="same-origin").Status)
            Assert.Contains("FetchLvl=50", File.ReadAllText(c.IniPath))
        End Using
    End Sub

    ''' <summary>
    ''' Peaks saved under Dayly= load only when their date is today. The first controller gets a
    ''' stamp of 01.01.2000 and shows 0, and the second gets today's stamp and shows 5, 6, 7 and 8.
    ''' The first is disposed before the second starts, so the port is free again.
    ''' </summary>
    <Fact>
    Public Sub DailyPeaksLoadForTodayOnlyAndResetIsSaved()
        Using c As New Controller("[Default]" & vbLf & "Dayly=01.01.2000;5;6;7;8" & vbLf)
            Assert.Equal("0", Controller.Send("getdata").Json()("MaxDoneWu").ToString())
        End Using
        Using c As New Controller("[Default]" & vbLf & "Dayly=" & Today() & ";5;6;7;8" & vbLf)
            Dim data = Controller.Send("getdata").Json()
            Assert.Equal({"5", "6", "7", "8"}, {data("MaxDoneWu").ToString(), data("MaxTodoWu").ToString(), data("MaxDoneSu").ToString(), data("MaxTodoSu").ToString()})

            ' resetpeaks is expected both to zero the live peaks and to write today's line back as
            ' ;0;0;0;0.
            Assert.Equal(200, Controller.Send("resetpeaks").Status)
            Assert.Equal("0", Controller.Send("getdata").Json()("MaxTodoWu").ToString())
            Assert.Contains("Dayly=" & Today() & ";0;0;0;0", File.ReadAllText(c.IniPath))
        End Using
    End Sub

    ''' <summary>
    ''' The page refreshes every 6000 ms, but an immediate second html?data poll is refused with
    ''' 429. The page's own interval is meant to stay outside that rate window, so normal polling
    ''' never hits it.
    ''' </summary>
    <Fact>
    Public Sub HtmlPagePollsSlowerThanItsRateWindow()
        Using c As New Controller()
            Dim page = Controller.Send("html")
            Assert.Equal(200, page.Status)
            Assert.Contains("setInterval(refreshData, 6000)", page.Body)
            Assert.Contains("Auto-refreshes every 6 seconds", page.Body)
            Dim poll = Controller.Send("html?data")
            Assert.Equal(200, poll.Status)
            Assert.NotNull(poll.Json()("info"))
            Assert.Equal(429, Controller.Send("html?data").Status)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigPanelReadsAndValidatesTheClientIni()
        Dim client = MakeClient(NewTempDir(), "client", "", iniExtra:="[parameters]" & vbLf & "id=old@x.y" & vbLf & "[logging]" & vbLf & "log-file=dnetc.log" & vbLf)
        Using c = Controller.ForClient(client)
            Dim panel = Controller.Send("config").Json()
            Assert.Contains(panel("fields"), Function(f) f("Name").ToString() = "id" AndAlso f("value").ToString() = "old@x.y")

            ' configsave is refused on GET (405) and answers "Nothing to save" to an empty POST.
            ' It refuses a JSON array with 400, so the body must be a JSON object of name/value
            ' pairs.
            Assert.Equal(405, Controller.Send("configsave").Status)
            Assert.Contains("Nothing to save", Controller.Send("configsave", "").Body)
            Assert.Equal(400, Controller.Send("configsave", "[1,2]").Status)
            ' One bad value and one unknown name refuse the whole save. Each is listed under
            ' "rejected", and dnetc.ini still holds the old id afterwards.
            Dim refused = Controller.Send("configsave", "{""id"":""not-an-email"",""nosuch"":""1""}")
            Assert.Equal(400, refused.Status)
            Assert.Equal("Unknown setting", refused.Json()("rejected")("nosuch").ToString())
            Assert.NotNull(refused.Json()("rejected")("id"))
            Assert.Contains("id=old@x.y", File.ReadAllText(Path.Combine(client, "dnetc.ini")))

            Assert.Equal(200, Controller.Send("configsave", "{""id"":""a@b.c""}").Status)
            Assert.Contains("id=a@b.c", File.ReadAllText(Path.Combine(client, "dnetc.ini")))
        End Using
    End Sub

    ''' <summary>
    ''' Walks the upload checks in order: first a hash that isn't 64 hex digits, then a well-formed
    ''' hash that doesn't match, then a matching hash on a body that isn't a signed build.
    ''' </summary>
    <Fact>
    Public Sub UploadChecksTheHashThenTheSignature()
        Using c As New Controller()
            Dim body = "not a signed build"
            Assert.Contains("Give the expected hash", Controller.Send("upload?sha256=00", body).Body)
            Assert.Contains("SHA-256", Controller.Send("upload?sha256=" & New String("0"c, 64), body).Body)
            ' Computes the SHA-256 of the body as lower-case hex with BitConverter's dashes
            ' removed, so the upload passes the hash check and reaches the signature check.
            Dim hash = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(body))).Replace("-", "").ToLowerInvariant()
            Dim signed = Controller.Send("upload?sha256=" & hash, body)
            Assert.Equal(400, signed.Status)
            Assert.Contains("Authenticode", signed.Body)
            ' After the refused upload, updateme is expected to find nothing to apply.
            Assert.Equal(404, Controller.Send("updateme").Status)
        End Using
    End Sub

    ''' <summary>
    ''' After unloadme the process must exit within 15 s. Dispose then sees HasExited and only
    ''' releases the handle.
    ''' </summary>
    <Fact>
    Public Sub UnloadMeEndsTheProcess()
        Using c As New Controller()
            Assert.Equal(200, Controller.Send("unloadme").Status)
            Assert.True(c.Proc.WaitForExit(15000))
        End Using
    End Sub

    ''' <summary>
    ''' Runs the program with --update in its own folder. The staged Dnetc_Ctrl_Service_Update.exe
    ''' must be copied over the named target and then removed, and the process must exit with 0.
    ''' </summary>
    <Fact>
    Public Sub UpdateCopiesTheStagedFileOverTheTarget()
        Dim appDir = NewTempDir()
        Dim target = Path.Combine(appDir, "target.exe")
        File.WriteAllText(target, "old build")
        File.WriteAllText(Path.Combine(appDir, "Dnetc_Ctrl_Service_Update.exe"), "new build")
        ' The target path is quoted so that a temp path containing spaces stays one argument.
        Using p = StartProgram(appDir, "Dnetc_Ctrl_Service.exe", "--update """ & target & """")
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
        End Using
        Assert.Equal("new build", File.ReadAllText(target))
        Assert.False(File.Exists(Path.Combine(appDir, "Dnetc_Ctrl_Service_Update.exe")))
    End Sub

    ''' <summary>
    ''' Command names match without regard to case. The text after "?" is trimmed, so "g: project "
    ''' still reads the Project setting. An empty command is refused with 501 and "No command
    ''' given".
    ''' </summary>
    <Fact>
    Public Sub RouterMatchesNamesWithoutCaseAndSplitsTheArgument()
        Using c As New Controller()
            Assert.Equal(200, Controller.Send("HELP").Status)
            Assert.Equal("rc5-72", Controller.Send("Setting?g: project ").Json()("Project").ToString())
            Dim empty = Controller.Send("")
            Assert.Equal(501, empty.Status)
            Assert.Contains("No command given", empty.Body)
        End Using
    End Sub

    ''' <summary>
    ''' Calls SettingDefinition.Validate directly. It returns Nothing when the value is accepted and
    ''' an error otherwise. It writes the normalised value back through its argument, which is why a
    ''' variable is passed wherever the stored form is checked.
    ''' </summary>
    <Fact>
    Public Sub SettingDefinitionsNormaliseOrRefuse()
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        ' Pins the thread to the invariant culture so the outcome doesn't depend on the test
        ' machine. The Finally block restores the saved culture for later tests on the same
        ' thread.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Dim flag As New Dnetc_Ctrl_Service.SettingDefinition With {.Label = "B", .Kind = Dnetc_Ctrl_Service.SettingDefinition.ValueKind.Bool}
            Dim number As New Dnetc_Ctrl_Service.SettingDefinition With {.Label = "N", .Kind = Dnetc_Ctrl_Service.SettingDefinition.ValueKind.Number, .Minimum = 3, .Maximum = 100}
            Dim day As New Dnetc_Ctrl_Service.SettingDefinition With {.Label = "D", .Kind = Dnetc_Ctrl_Service.SettingDefinition.ValueKind.DateValue}
            Dim text As New Dnetc_Ctrl_Service.SettingDefinition With {.Label = "T", .Kind = Dnetc_Ctrl_Service.SettingDefinition.ValueKind.Text, .MaxLength = 5}

            ' "Yes" is stored as "1", while "maybe" is refused.
            Dim value = "Yes"
            Assert.Null(flag.Validate(value))
            Assert.Equal("1", value)
            Assert.NotNull(flag.Validate("maybe"))
            ' The spaces and the leading zero are dropped, so " 042 " becomes "42". "2" is below
            ' the Minimum of 3 and is refused.
            value = " 042 "
            Assert.Null(number.Validate(value))
            Assert.Equal("42", value)
            Assert.NotNull(number.Validate("2"))
            ' Dates are day first. "23/12/2099" stays as given, and "5/3/2030" is padded to
            ' "05/03/2030", meaning 5 March, the same reading the MegaFlushdate round trip relies
            ' on.
            value = "23/12/2099"
            Assert.Null(day.Validate(value))
            Assert.Equal("23/12/2099", value)
            value = "5/3/2030"
            Assert.Null(day.Validate(value))
            Assert.Equal("05/03/2030", value)
            ' Month 13 is refused, and "123456" is one character over the MaxLength of 5.
            Assert.NotNull(day.Validate("2030-13-45"))
            Assert.NotNull(text.Validate("123456"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub
End Class
