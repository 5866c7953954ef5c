Option Explicit On
Option Strict On
Option Infer On

Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' One HTTP request. It wraps the HttpListenerContext and handles the
''' request and the response.
''' </summary>
Public NotInheritable Class RequestContext

  Private ReadOnly _request As HttpListenerRequest
  Private ReadOnly _response As HttpListenerResponse
  ''' <summary>
  ''' Once set, every later send is skipped, so a request gets at most one response.
  ''' </summary>
  Private _closed As Boolean
  Public ReadOnly Property ClientIp As String
  Public ReadOnly Property RawCommand As String

  '#True if the connection comes from the same machine as the service
  Public ReadOnly Property IsLoopback As Boolean

  '#True if a browser sent it for a page of another site (its Sec-Fetch-Site, or an Origin that is not this host)
  Public ReadOnly Property IsCrossSite As Boolean

  '#How writing a message to the log book is done. Optional so the context can be used on its own.
  Private ReadOnly _logWriter As Action(Of String)

  ''' <summary>__init__</summary>
  Public Sub New(context As HttpListenerContext, log As Action(Of String))
    _request = context.Request
    _response = context.Response
    ' A missing callback becomes a no-op, so the context works without a logbook.
    _logWriter = If(log, Sub(m As String)
                         End Sub)

    Dim remote As String = context.Request.RemoteEndPoint?.ToString()
    If String.IsNullOrEmpty(remote) Then
      ClientIp = "?"
    Else
      '#The endpoint carries a :port, remove it
      Dim colon As Integer = remote.LastIndexOf(":"c)
      ClientIp = If(colon > 0, remote.Substring(0, colon), remote)
    End If

    Try
      Dim endpoint As System.Net.IPEndPoint = context.Request.RemoteEndPoint
      ' Loopback is taken from the socket endpoint, not from the address text above. Any failure
      ' reading it counts as not loopback.
      IsLoopback = endpoint IsNot Nothing AndAlso System.Net.IPAddress.IsLoopback(endpoint.Address)
    Catch
      IsLoopback = False
    End Try

    Dim site As String = context.Request.Headers("Sec-Fetch-Site")
    Dim origin As String = context.Request.Headers("Origin")
    IsCrossSite = (site IsNot Nothing AndAlso site <> "same-origin" AndAlso site <> "none") OrElse
                  (origin IsNot Nothing AndAlso Not String.Equals(origin, context.Request.Url.GetLeftPart(UriPartial.Authority), StringComparison.OrdinalIgnoreCase))

    RawCommand = NormaliseCommand(context.Request.RawUrl)
  End Sub

  ''' <summary>
  ''' RawUrl normalised: the leading slash is dropped and the %-escapes are resolved.
  ''' If the escapes can not be resolved, only "%20" is turned into a blank.
  ''' </summary>
  Private Shared Function NormaliseCommand(rawUrl As String) As String
    If String.IsNullOrEmpty(rawUrl) Then Return String.Empty

    Dim command As String = rawUrl.Trim
    ' Example: "/a%20b" becomes "a b".
    If command.StartsWith("/", StringComparison.Ordinal) Then command = command.Substring(1)

    Try
      command = System.Uri.UnescapeDataString(command)
    Catch exc As System.UriFormatException
      command = command.Replace("%20", " ")
    End Try

    ' This is trimmed again after decoding, so escaped blanks at either end are removed too.
    Return command.Trim
  End Function

  ''' <summary>The HTTP verb of the request</summary>
  Public ReadOnly Property HttpMethod As String
    Get
      ' A missing verb is treated as GET.
      Return If(_request.HttpMethod, "GET")
    End Get
  End Property

  ''' <summary>The announced body length, -1 if the client did not announce one</summary>
  Public ReadOnly Property ContentLength As Long
    Get
      Return _request.ContentLength64
    End Get
  End Property

  ''' <summary>
  ''' Copies the request body to target and returns the number of bytes.
  ''' Returns -1 if the body is larger than maxBytes, nothing more than that is read into memory.
  ''' </summary>
  Public Function CopyBodyTo(target As Stream, maxBytes As Long) As Long
    Const BufferSize As Integer = 81920
    Dim buffer(BufferSize - 1) As Byte
    Dim total As Long = 0
    ' The body stream is disposed on every exit, including the early -1 return.
    Using body As Stream = _request.InputStream
      Do
        Dim readCount As Integer = body.Read(buffer, 0, buffer.Length)
        If readCount <= 0 Then Exit Do
        total += readCount
        ' The check comes before the write, so target never gets more than maxBytes. Example: with
        ' maxBytes 100000, the first 81920 bytes are written, the second read brings the total to
        ' 163840, and the method returns -1.
        If total > maxBytes Then Return -1
        target.Write(buffer, 0, readCount)
      Loop
    End Using
    Return total
  End Function

  ''' <summary>True once the response has been sent</summary>
  Public ReadOnly Property Replied As Boolean
    Get
      Return _closed
    End Get
  End Property

  ''' <summary>
  ''' Writes the message to the logbook using the log callback.
  ''' </summary>
  Public Sub WriteLog(message As String)
    If _logWriter IsNot Nothing Then _logWriter(message)
  End Sub

#Region "Sending a response"

  ''' <summary>Send a response, this means closing the output stream of this request</summary>
  Public Sub Send(body As String, Optional status As HttpStatusCode = HttpStatusCode.OK,
    Optional contentType As ControllerContentType = ControllerContentType.JSON)
    If _closed Then Return

    Try
      _response.StatusCode = CInt(status)
      _response.ContentType =
        If(contentType = ControllerContentType.HTML, "text/html; charset=utf-8", "application/json")
      Dim payload As Byte() = Encoding.UTF8.GetBytes(If(body, String.Empty))
      ' The length is the UTF-8 byte count, not the character count: "é" is 1 character and 2
      ' bytes.
      _response.ContentLength64 = payload.Length
      _response.OutputStream.Write(payload, 0, payload.Length)
    Catch exc As Exception
      WriteLog(ClientIp & " :: Send failed: " & exc.Message)
    Finally
      ' The response is closed even after a failed write, so the request never stays open.
      CloseResponse()
    End Try
  End Sub

  ''' <summary>Convenience method to convert KEY=VALUE pair into JSON and callback</summary>
  Public Sub SendPair(key As String, message As String, Optional status As HttpStatusCode = HttpStatusCode.OK)
    Send(Json(New Dictionary(Of String, String) From {{key, message}}), status, ControllerContentType.JSON)
  End Sub

  ''' <summary>Convenience method for sending error message back</summary>
  Public Sub SendError(message As String, Optional status As HttpStatusCode = HttpStatusCode.NotFound)
    SendPair("Error", message, status)
  End Sub

  ''' <summary>Convenience method for sending serialized object back</summary>
  Public Sub SendObject(value As Object, Optional status As HttpStatusCode = HttpStatusCode.OK)
    Send(Json(value), status, ControllerContentType.JSON)
  End Sub

  ''' <summary>Convenience method for serializing objects</summary>
  Public Shared Function Json(value As Object) As String
    Return Newtonsoft.Json.JsonConvert.SerializeObject(value)
  End Function

  ''' <summary>Sends a file, setting the right headers to ensure any browser downloads the file instead of trying to display it</summary>
  Public Sub SendFile(sPath As String)
    If _closed Then Return

    If Not File.Exists(sPath) Then
      SendObject(New Dictionary(Of String, String) From {
        {"File", sPath},
        {"Error", "File Not Found"}},
        HttpStatusCode.NotFound)
      Return
    End If

    '#The actual logfile may be in use by something else, so a copy of it is sent instead
    Dim sTemp As String = sPath & "copy"

    Try
      '#Make a copy which we can send
      File.Copy(sPath, sTemp, True)
    Catch exc As Exception
      WriteLog("SendFile: could not copy " & sPath & ": " & exc.Message)
      SendError("File copy error, check logbook")
      Return
    End Try

    Try
      Using reader As FileStream = File.OpenRead(sTemp)
        _response.ContentLength64 = reader.Length
        ' A fixed length without chunking lets the browser know the full size up front.
        _response.SendChunked = False
        _response.ContentType = "application/octet-stream"
        _response.AddHeader("Content-disposition", "attachment; filename=" & Path.GetFileName(sPath))
        _response.StatusCode = 200
        _response.StatusDescription = "OK"
        reader.CopyTo(_response.OutputStream)
      End Using
      CloseResponse()

    Catch exc As Exception
      WriteLog("SendFile: " & exc.ToString)
      SendError("File transfer error, check logbook")

    Finally
      Try
        ' The temporary copy is removed on every path once the copy step has run.
        If File.Exists(sTemp) Then File.Delete(sTemp)
      Catch exc2 As Exception
        WriteLog("SendFile: could not remove " & sTemp & ": " & exc2.Message)
      End Try
    End Try
  End Sub

  ''' <summary>Close the response output stream, this releases resources associated with this request. No more output is possible after this call</summary>
  Public Sub CloseResponse()
    If _closed Then Return
    ' The flag is set before closing, so a failure while closing still counts as replied.
    _closed = True
    Try
      _response.OutputStream.Close()
    Catch exc As Exception
      WriteLog(ClientIp & " :: closing response: " & exc.Message)
    End Try
  End Sub

#End Region

End Class
