Imports System.IO

''' <summary>Runs the built programs from a copy of the shared output folder, on data the tests lay.</summary>
Public Module TestRun

    ''' <summary>The folder the test assembly and the programs are built into.</summary>
    Public ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function NewTempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "dnetc-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Copies an exe and the native stand-ins into a fresh folder and runs it under mono with the
    ''' invariant culture; returns that folder.
    ''' </summary>
    Public Function RunProgram(exeName As String, args As String, Optional timeoutMs As Integer = 60000) As String
        Dim appDir = NewTempDir()
        Using p = StartProgram(appDir, exeName, args)
            If Not p.WaitForExit(timeoutMs) Then
                p.Kill()
                Throw New TimeoutException(exeName & " " & args)
            End If
        End Using
        Return appDir
    End Function

    ''' <summary>Starts a copy of an exe, its config, Newtonsoft.Json and the native stand-ins from appDir.</summary>
    Public Function StartProgram(appDir As String, exeName As String, args As String) As Process
        For Each name In {exeName, exeName & ".config", "Newtonsoft.Json.dll", "libkernel32.so"}
            If File.Exists(Path.Combine(BinDir, name)) Then File.Copy(Path.Combine(BinDir, name), Path.Combine(appDir, name), True)
        Next
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(appDir, exeName) & """ " & args) With {
            .UseShellExecute = False, .WorkingDirectory = appDir, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("LANG") = "C"
        psi.EnvironmentVariables("LC_ALL") = "C"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("TMPDIR") = appDir
        ' What it and its children print is read and dropped, so no pipe fills up.
        Dim p = Process.Start(psi)
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>Lays a client folder: its dnetc.ini with buffer names (and iniExtra), its log and an empty dnetc.exe.</summary>
    Public Function MakeClient(root As String, name As String, log As String, Optional bufferIn As String = "buff-in", Optional bufferOut As String = "buff-out", Optional iniExtra As String = "") As String
        Dim dir = Path.Combine(root, name)
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "dnetc.ini"), "[buffers]" & vbLf & "buffer-file-basename=" & bufferIn & vbLf & "output-file-basename=" & bufferOut & vbLf & iniExtra)
        File.WriteAllText(Path.Combine(dir, "dnetc.log"), log)
        File.WriteAllBytes(Path.Combine(dir, "dnetc.exe"), {})
        Return dir
    End Function

    ''' <summary>
    ''' One finished unit as the client logs it: the anchor, its rate, the next unit, the summary,
    ''' and the two buffer counts with the in buffer's completion estimate between them.
    ''' </summary>
    Public Function Block(stamp As String, Optional project As String = "RC5-72", Optional ext As String = ".r72", Optional rate As String = "2,350,811,431 keys/s",
                          Optional todo As Integer = 7, Optional todoUnits As String = "112.00", Optional done As Integer = 1, Optional doneUnits As String = "16.00",
                          Optional bufferIn As String = "buff-in", Optional bufferOut As String = "buff-out") As String
        Dim s = "[" & stamp & " UTC] " & project & ": "
        Dim pad = New String(" "c, 22)
        Return s & "Completed " & project & " #a:6F:1A2B3C4D:00000000:16*2^32 (16.00 stats units)" & vbLf &
            pad & "0.00:29:58.00 - [" & rate & "]" & vbLf &
            s & "Loaded " & project & " #a:6F:1A2B3C5D:00000000:16*2^32 (16.00 stats units)" & vbLf &
            s & "Summary: 4 packets (64.00 stats units)" & vbLf &
            pad & "0.02:00:00.00 - [" & rate & "]" & vbLf &
            s & todo & " packets (" & todoUnits & " stats units) remain in" & vbLf &
            pad & bufferIn & ext & vbLf &
            pad & "Projected ideal time to completion: 0.03:00:00.00" & vbLf &
            s & done & " packets (" & doneUnits & " stats units) are in" & vbLf &
            pad & bufferOut & ext & vbLf
    End Function

    ''' <summary>A buffer file as the client writes it: the DNB1 header, then 176 bytes a packet of 16 stats units.</summary>
    Public Sub WriteBuffer(path As String, packets As Integer, Optional magic As String = "DNB1")
        Using w As New BinaryWriter(File.Create(path))
            w.Write(Text.Encoding.ASCII.GetBytes(magic))
            w.Write(CUInt(packets))
            w.Write(CULng(16 * packets))
            w.Write(New Byte(15) {})
            For i = 1 To packets
                w.Write(CULng(16))
                w.Write(New Byte(167) {})
            Next
        End Using
    End Sub

    Public Function Header(stamp As String) As String
        Return "[" & stamp & " UTC] Automatic processor type: AMD Ryzen 7 5800X processor." & vbLf &
            "[" & stamp & " UTC] RC5-72: using core #3 (GO 2-pipe d)." & vbLf &
            "[" & stamp & " UTC] 2 crunchers have been started." & vbLf
    End Function
End Module
