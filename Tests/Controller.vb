Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' A 002 controller run as the README runs it (--console), from its own temp folder, answering
''' on 127.0.0.1:2828. Tests that use the port share the "controller" collection, so one runs at a time.
''' </summary>
Public NotInheritable Class Controller
    Implements IDisposable

    Public Const BaseUrl As String = "http://127.0.0.1:2828/"
    Public ReadOnly Dir As String
    Public ReadOnly Proc As Process

    ''' <summary>Starts the controller; iniText, when given, is its dnetc_ctrl.ini before start.</summary>
    Public Sub New(Optional iniText As String = Nothing)
        Dir = NewTempDir()
        If iniText IsNot Nothing Then File.WriteAllText(IniPath, iniText)
        Proc = StartProgram(Dir, "Dnetc_Ctrl_Service.exe", "--console")
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        Do
            Threading.Thread.Sleep(200)
            Try
                If Send("help").Status = 200 Then Exit Do
            Catch ex As WebException
            End Try
            If Proc.HasExited OrElse DateTime.UtcNow > deadline Then Throw New InvalidOperationException("controller did not start")
        Loop
    End Sub

    ''' <summary>A controller pointed at the client (dnetc) in a folder, once it has found it there.</summary>
    Public Shared Function ForClient(clientPath As String, Optional settings As String = "") As Controller
        Dim c As New Controller("[Setting]" & vbLf & "ClientPath=" & clientPath & vbLf & "ClientExe=dnetc" & vbLf & settings)
        Try
            WaitFor(Function() Send("getdebug").Json()("DiscoveryFound").ToString() = "True")
        Catch
            c.Dispose()
            Throw
        End Try
        Return c
    End Function

    ''' <summary>Waits (30 s by default) for a condition the controller reaches by itself.</summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        Do Until condition()
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("controller never got there")
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public ReadOnly Property IniPath As String
        Get
            Return Path.Combine(Dir, "dnetc_ctrl.ini")
        End Get
    End Property

    Public Class Reply
        Public Status As Integer
        Public Body As String
        Public Function Json() As JObject
            Return JObject.Parse(Body)
        End Function
    End Class

    ''' <summary>GET (or POST with a body) one command, as a browser marks it when site is given; any status comes back, no exception.</summary>
    Public Shared Function Send(command As String, Optional body As String = Nothing, Optional timeoutMs As Integer = 60000, Optional site As String = Nothing) As Reply
        Dim request = CType(WebRequest.Create(BaseUrl & command), HttpWebRequest)
        request.Timeout = timeoutMs
        If site IsNot Nothing Then request.Headers("Sec-Fetch-Site") = site
        If body IsNot Nothing Then
            request.Method = "POST"
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            request.ContentLength = bytes.Length
            Using s = request.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using r = response, reader As New StreamReader(r.GetResponseStream())
            Return New Reply With {.Status = CInt(r.StatusCode), .Body = reader.ReadToEnd()}
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then
            Proc.Kill()
            Proc.WaitForExit(10000)
        End If
        Proc.Dispose()
    End Sub
End Class
