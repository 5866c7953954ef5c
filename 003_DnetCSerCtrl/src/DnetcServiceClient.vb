Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

''' <summary>
''' The single transport boundary between the GUI and a node's dnetc
''' controller service.
'''
''' Each exchange is one HTTP request to the controller service's listener
''' on ServicePort. Every GUI HTTP call ends up here.
''' </summary>
Public NotInheritable Class DnetcServiceClient
    ''' <summary>Every controller node listens on this port.</summary>
    Public Const ServicePort As Integer = 2828

    Private Sub New()
    End Sub

#Region "-Transport lifecycle"

    Private Shared _http As HttpClient
    Private Shared ReadOnly _startGate As New Object

    ''' <summary>Start the transport. Idempotent and thread-safe; calling it
    ''' twice does no harm.</summary>
    Public Shared Sub StartUp()
        SyncLock _startGate
            If _http IsNot Nothing Then Return

            ' Allow up to 64 connections per node instead of the default 2,
            ' so requests do not queue behind one another.
            Try
                ServicePointManager.DefaultConnectionLimit = 64
            Catch ex As Exception
                '- the process-wide default could not be set; harmless
            End Try

            ' System proxies and redirects are unwanted.
            Dim handler As New HttpClientHandler()
            Try
                handler.UseProxy = False
                handler.AllowAutoRedirect = False
            Catch ex As NotSupportedException
                '- platform implementation has no such knob; nothing to do
            End Try
            _http = New HttpClient(handler) With {
                .Timeout = Timeout.InfiniteTimeSpan      '- every budget is per request below
            }
            _http.DefaultRequestHeaders.ConnectionClose = False
        End SyncLock
    End Sub

    '- default bound for quick request/reply exchanges. Public, so that callers
    '  can calibrate their own overall budgets against this per-request bound.
    Public Shared Property RequestTimeout As TimeSpan = TimeSpan.FromSeconds(15)

    '- the larger budget for transferring an executable.
    Public Shared Property TransferTimeout As TimeSpan = TimeSpan.FromMinutes(2)

    ''' <summary>Stop the transport and free the connection pool. Idempotent.</summary>
    Public Shared Sub ShutDown()
        SyncLock _startGate
            Try
                If _http IsNot Nothing Then _http.Dispose()
            Catch ex As Exception
                '- already gone
            Finally
                _http = Nothing
            End Try
        End SyncLock
    End Sub

    Private Shared ReadOnly Property Http As HttpClient
        Get
            If _http Is Nothing Then StartUp()
            Return _http
        End Get
    End Property

#End Region

#Region "-Transport"

    ''' <summary>Build the request URI for a node. A blank host means the local
    ''' machine ("127.0.0.1"); anything else is a host name or address.</summary>
    Public Shared Function BuildUri(ByVal sHost As String, ByVal sCommand As String) As Uri
        Dim sHostPart As String = If(String.IsNullOrWhiteSpace(sHost), "127.0.0.1", sHost.Trim())
        Return New Uri("http://" & sHostPart & ":" & ServicePort & "/" & sCommand)
    End Function

#End Region

#Region "-Transport utilities"

    Private Shared Function InnermostMessage(ByVal ex As Exception) As String
        Dim oInner As Exception = ex
        Do While oInner.InnerException IsNot Nothing
            oInner = oInner.InnerException
        Loop
        Return oInner.Message
    End Function

    ''' <summary>Format a setting value for the dnetc API in invariant culture
    ''' ("setting s:name=1.5"). Without it a German-culture GUI would send "1,5",
    ''' which the node cannot parse.</summary>
    Public Shared Function FormatSettingValue(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If TypeOf oValue Is Date Then Return CDate(oValue).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        If TypeOf oValue Is Boolean Then Return If(CBool(oValue), "True", "False")
        If TypeOf oValue Is Double OrElse TypeOf oValue Is Single OrElse TypeOf oValue Is Decimal Then
            Return Convert.ToDouble(oValue, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If
        If TypeOf oValue Is Integer OrElse TypeOf oValue Is Long OrElse TypeOf oValue Is Short Then
            Return Convert.ToInt64(oValue, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(oValue, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>SHA-256 of a local file as 64 lowercase hex chars - the integrity token
    ''' carried on every upload.</summary>
    Public Shared Function Sha256OfFile(ByVal sFilePath As String) As String
        Using oSha As SHA256 = SHA256.Create()
            Using oStream As New FileStream(sFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim aoHash() As Byte = oSha.ComputeHash(oStream)
                Dim oHex As New StringBuilder(aoHash.Length * 2)
                For Each bByte As Byte In aoHash
                    oHex.Append(bByte.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return oHex.ToString()
            End Using
        End Using
    End Function

#End Region

#Region "-Exchanges (String-y interface)"

    ''' <summary>Send one command to a node and return the reply. Transport and
    ''' application failures come back inside the returned ServiceReply
    ''' (Transport <> Ok for transport; ServiceError nonblank for an application
    ''' failure), so one dead node cannot abort a loop over many nodes.
    ''' When bExpectJson, the body must parse as a JSON object of strings; each
    ''' pair is merged into Values, and Values("Error") is the application error.
    ''' A body that does not parse is a BadPayload.</summary>
    Public Shared Async Function SendAsync(ByVal sHost As String,
                                           ByVal sCommand As String,
                                           Optional ByVal oToken As CancellationToken = Nothing,
                                           Optional ByVal bExpectJson As Boolean = True) As Task(Of ServiceReply)

        Return Await SendCoreAsync(sHost, sCommand, Nothing, oToken, bExpectJson, RequestTimeout).ConfigureAwait(False)
    End Function

    ''' <summary>POST sJsonBody as application/json to sCommand. The node's reply
    ''' comes back in the ServiceReply exactly like SendAsync.</summary>
    Public Shared Async Function PostJsonAsync(ByVal sHost As String,
                                               ByVal sCommand As String,
                                               ByVal sJsonBody As String,
                                               Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceReply)

        Dim oContent As New StringContent(If(sJsonBody, "{}"), Encoding.UTF8, "application/json")
        Return Await SendCoreAsync(sHost, sCommand, oContent, oToken, True, RequestTimeout).ConfigureAwait(False)
    End Function

    ''' <summary>The single HTTP exchange under SendAsync/PostJsonAsync. Owns the
    ''' whole contract: reply shape, JSON merge into Values, transport-failure
    ''' classification and the per-request budget.</summary>
    Private Shared Async Function SendCoreAsync(ByVal sHost As String,
                                                ByVal sCommand As String,
                                                ByVal oContent As HttpContent,
                                                ByVal oToken As CancellationToken,
                                                ByVal bExpectJson As Boolean,
                                                ByVal oBudget As TimeSpan) As Task(Of ServiceReply)

        Dim oReply As New ServiceReply() With {.Host = sHost, .Command = sCommand}

        Using oLinked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(oToken)
            oLinked.CancelAfter(oBudget)
            Try
                Using oRequest As New HttpRequestMessage(If(oContent Is Nothing, HttpMethod.Get, HttpMethod.Post),
                                                         BuildUri(sHost, sCommand))
                    If oContent IsNot Nothing Then oRequest.Content = oContent
                    Using oResponse As HttpResponseMessage =
                        Await Http.SendAsync(oRequest, HttpCompletionOption.ResponseContentRead,
                                             oLinked.Token).ConfigureAwait(False)
                        oReply.HttpStatus = CInt(oResponse.StatusCode)
                        oReply.Body = Await oResponse.Content.ReadAsStringAsync().ConfigureAwait(False)

                        If Not oResponse.IsSuccessStatusCode AndAlso Not oReply.Body.TrimStart().StartsWith("{") Then
                            '- any non-success status is a malfunction, unless the node's own
                            '  JSON answer (with its Error) says why; that is read as any reply.
                            oReply.Transport = TransportStatus.HttpError
                            Return oReply
                        End If
                    End Using
                End Using

                If Not bExpectJson Then Return oReply

                Try
                    Dim ojoValues As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(oReply.Body)
                    If ojoValues IsNot Nothing Then
                        For Each oPair As KeyValuePair(Of String, String) In ojoValues
                            oReply.Values(oPair.Key) = oPair.Value
                        Next
                    End If
                Catch ex As JsonException
                    '- a body that is not a JSON object of strings is a malfunction, surfaced.
                    oReply.Transport = TransportStatus.BadPayload
                    oReply.TransportError = ex.Message
                    Return oReply
                End Try
                oReply.ServiceError = oReply.sValue("Error", "")
                Return oReply
            Catch ex As OperationCanceledException
                '-budget ran out, or the controlling token said stop
                oReply.Transport = If(oToken.IsCancellationRequested, TransportStatus.Cancelled, TransportStatus.Timeout)
                Return oReply
            Catch ex As HttpRequestException
                oReply.Transport = TransportStatus.Unreachable
                oReply.TransportError = InnermostMessage(ex)
                Return oReply
            Catch ex As Exception
                '- anything else here is a transport failure, never an exception
                '  bubbled up to the callers
                oReply.Transport = TransportStatus.Unreachable
                oReply.TransportError = InnermostMessage(ex)
                Return oReply
            End Try
        End Using
    End Function

    ''' <summary>Send a dnetc command to a node. sCommand is the exact command
    ''' text (e.g. "setting i:blocksize=2"). Never throws for transport or
    ''' application failure; same convention as SendAsync.</summary>
    Public Shared Async Function CommandAsync(ByVal sHost As String,
                                              ByVal sCommand As String,
                                              Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceReply)

        Return Await SendAsync(sHost, sCommand, oToken, True).ConfigureAwait(False)
    End Function

    ''' <summary>Send a "setting g:sName" command to a node. Never throws; same
    ''' convention as SendAsync.</summary>
    Public Shared Async Function GetSettingAsync(ByVal sHost As String,
                                                 ByVal sName As String,
                                                 Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceReply)

        Return Await SendAsync(sHost, "setting g:" & sName, oToken, True).ConfigureAwait(False)
    End Function

    ''' <summary>Send a "setting s:sName=value" command to a node. Never throws.</summary>
    Public Shared Async Function SetSettingAsync(ByVal sHost As String,
                                                 ByVal sName As String,
                                                 ByVal oValue As Object,
                                                 Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceReply)

        Return Await SendAsync(sHost, "setting s:" & sName & "=" & FormatSettingValue(oValue), oToken, True).ConfigureAwait(False)
    End Function

    ''' <summary>The raw body of a node's "config" reply. A node that cannot
    ''' answer resolves to "".</summary>
    Public Shared Async Function GetConfigAsync(ByVal sHost As String,
                                                Optional ByVal oToken As CancellationToken = Nothing) As Task(Of String)

        Dim oReply As ServiceReply = Await SendAsync(sHost, "config", oToken, False).ConfigureAwait(False)
        If oReply.Transport <> TransportStatus.Ok Then Return ""
        Return oReply.Body
    End Function

    ''' <summary>POST the name/value pairs of oFields as a JSON object to the
    ''' node's "configsave" command. Never throws; the reply carries failure.</summary>
    Public Shared Async Function SaveConfigAsync(ByVal sHost As String,
                                                 ByVal oFields As IDictionary(Of String, String),
                                                 Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceReply)

        Dim sJson As String = JsonConvert.SerializeObject(oFields)
        Return Await PostJsonAsync(sHost, "configsave", sJson, oToken).ConfigureAwait(False)
    End Function

    Public Shared Async Function DownloadAsync(ByVal sHost As String,
                                               ByVal sCommand As String,
                                               ByVal sTargetFile As String,
                                               Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceDownload)

        Dim oResult As New ServiceDownload() With {.LocalFile = sTargetFile}

        Using oLinked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(oToken)
            oLinked.CancelAfter(TransferTimeout)
            Dim sPart As String = sTargetFile & ".part"
            Try
                Dim sParent As String = Path.GetDirectoryName(sTargetFile)
                If Not String.IsNullOrEmpty(sParent) AndAlso Not Directory.Exists(sParent) Then
                    Directory.CreateDirectory(sParent)
                End If

                '-the content goes to disk as verbatim bytes.
                Using oResponse As HttpResponseMessage =
                    Await Http.GetAsync(BuildUri(sHost, sCommand), HttpCompletionOption.ResponseHeadersRead,
                                        oLinked.Token).ConfigureAwait(False)

                    If Not oResponse.IsSuccessStatusCode Then
                        oResult.Transport = TransportStatus.HttpError
                        oResult.Failure = sCommand & ": HTTP " & CInt(oResponse.StatusCode) & " from " & sHost
                        Return oResult
                    End If

                    Try
                        If oResponse.Content.Headers.ContentDisposition IsNot Nothing Then
                            oResult.SuggestedName = oResponse.Content.Headers.ContentDisposition.FileName
                        End If
                    Catch ex As Exception
                        oResult.SuggestedName = ""
                    End Try
                    If Not String.IsNullOrEmpty(oResult.SuggestedName) Then
                        oResult.SuggestedName = oResult.SuggestedName.Trim(Chr(34))
                    End If

                    Using oSourceStream As Stream = Await oResponse.Content.ReadAsStreamAsync().ConfigureAwait(False)
                        Using oTargetStream As New FileStream(sPart, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                            Await oSourceStream.CopyToAsync(oTargetStream, 81920,
                                                             oLinked.Token).ConfigureAwait(False)
                            oResult.Bytes = oTargetStream.Length
                        End Using
                    End Using
                End Using

                '-only a complete image may take the target's place; a short or
                '  failed transfer leaves whatever was there before untouched.
                If File.Exists(sTargetFile) Then File.Delete(sTargetFile)
                File.Move(sPart, sTargetFile)
                Return oResult
            Catch ex As OperationCanceledException
                oResult.Transport = If(oToken.IsCancellationRequested, TransportStatus.Cancelled, TransportStatus.Timeout)
                oResult.Failure = sCommand & ": transfer did not finish in time"
                Return oResult
            Catch ex As Exception
                oResult.Transport = TransportStatus.Unreachable
                oResult.Failure = sCommand & ": " & InnermostMessage(ex)
                Return oResult
            Finally
                Try
                    If File.Exists(sPart) Then File.Delete(sPart)
                Catch ex As Exception
                End Try
            End Try
        End Using
    End Function

    Public Shared Async Function UploadExeAsync(ByVal sHost As String,
                                                ByVal sLocalFile As String,
                                                Optional ByVal oToken As CancellationToken = Nothing) As Task(Of ServiceReply)

        Dim oReply As New ServiceReply() With {.Host = sHost, .Command = "upload"}
        If Not File.Exists(sLocalFile) Then
            oReply.Transport = TransportStatus.BadPayload
            oReply.TransportError = "File not found: " & sLocalFile
            Return oReply
        End If

        '- the exe bytes go up verbatim as the body; the integrity token rides the URI.
        Dim sSha256 As String
        Try
            sSha256 = Sha256OfFile(sLocalFile)
        Catch ex As Exception
            oReply.Transport = TransportStatus.BadPayload
            oReply.TransportError = "Could not hash " & sLocalFile & ": " & ex.Message
            Return oReply
        End Try
        Dim aoBytes() As Byte
        Try
            aoBytes = File.ReadAllBytes(sLocalFile)
        Catch ex As Exception
            oReply.Transport = TransportStatus.BadPayload
            oReply.TransportError = "Could not read " & sLocalFile & ": " & ex.Message
            Return oReply
        End Try

        Dim oContent As New ByteArrayContent(aoBytes)
        oContent.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")

        Return Await SendCoreAsync(sHost, "upload?sha256=" & sSha256, oContent,
                                   oToken, True, TransferTimeout).ConfigureAwait(False)
    End Function

#End Region

End Class
