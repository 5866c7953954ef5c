' Hosts the control API over HttpListener. Start opens the listener on the configured prefixes and
' launches a background thread that accepts connections. Each request is handed to the thread pool
' and dispatched through the CommandRouter. StopListening sets a stop flag and stops and closes
' the listener, which makes the blocking accept call fail and ends the loop, then waits briefly
' for the thread. Start can be called again, because it first tears down any previous listener.
Imports System.Net
Imports System.Threading

''' <summary>
''' Serves the control API as a local web service on the configured HttpListener prefixes.
''' </summary>
Public NotInheritable Class HttpControlServer
    Implements IDisposable

    Private ReadOnly _router As CommandRouter

    Private ReadOnly _log As Action(Of String)

    Private ReadOnly _prefixes() As String

    Private _listener As HttpListener

    Private _acceptThread As Thread

    Private ReadOnly _running As New ManualResetEventSlim(False)

    Private _stopping As Boolean

    Public Sub New(router As CommandRouter,
                   log As Action(Of String),
                   ParamArray prefixes() As String)
        _router = router
        ' A missing logger becomes a no-op, so every _log call below can skip null checks.
        _log = If(log, Sub(m As String)
                       End Sub)
        ' With no prefixes given, the server listens on port 2828 under both localhost and
        ' 127.0.0.1.
        _prefixes = If(prefixes.Length > 0,
            prefixes,
            New String() {"http://localhost:2828/", "http://127.0.0.1:2828/"})
    End Sub

    Public ReadOnly Property IsListening As Boolean
        Get
            Return _listener IsNot Nothing AndAlso _listener.IsListening
        End Get
    End Property

    Public Sub Start()
        If Not HttpListener.IsSupported Then
            Throw New PlatformNotSupportedException("HttpListener is not supported on this system.")
        End If

        ' Tears down any earlier listener and accept thread, so calling Start twice does not leave
        ' two loops running.
        StopListening()
        _stopping = False

        _listener = New HttpListener()
        For Each prefix In _prefixes
            _listener.Prefixes.Add(prefix)
        Next

        Try
            _listener.Start()
        Catch ex As HttpListenerException
            ' Only error code 5 gets the URL-reservation hint, which is built from the first
            ' prefix; any start failure is rethrown to the caller.
            If ex.ErrorCode = 5 Then
                _log("Cannot listen on " & String.Join(", ", _prefixes) & ". Run as administrator, or grant the account a URL reservation:" &
                     Environment.NewLine &
                     "  netsh http add urlacl url=" & _prefixes(0) & " user=DOMAIN\user")
            End If
            Throw
        End Try

        _running.Set()

        ' The loop gets its own reference, so it keeps working on this instance even after
        ' StopListening sets _listener to Nothing.
        Dim listener = _listener
        ' The thread is a background thread, so a blocked accept cannot keep the process alive.
        _acceptThread = New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True, .Name = "dnetc-ctrl-http"}
        _acceptThread.Start()
        _log("SERVICE :: listening on " & String.Join(", ", _prefixes))
    End Sub

    Private Sub AcceptLoop(listener As HttpListener)
        While Not _stopping
            Dim context As HttpListenerContext
            Try
                ' Blocks until a request arrives; stopping or closing the listener makes it throw,
                ' which is how the loop is ended.
                context = listener.GetContext()
            Catch ex As HttpListenerException
                If Not _stopping Then _log("SERVICE :: accept failed: " & ex.Message)
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As InvalidOperationException
                Exit While
            End Try

            ' Each request runs on the thread pool, so a slow handler does not hold up accepting
            ' the next one.
            ThreadPool.QueueUserWorkItem(Sub() Handle(context))
        End While
        _running.Reset()
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim rc As RequestContext = Nothing
        Try
            rc = New RequestContext(context, _log)
            _router.Dispatch(rc)
        Catch ex As Exception
            _log("SERVICE :: unhandled request failure: " & ex.ToString())
            Try
                ' A 500 is sent only when the handler has not replied yet; errors while sending it
                ' are swallowed.
                If rc IsNot Nothing AndAlso Not rc.Replied Then
                    rc.SendError("Internal error, check log book", HttpStatusCode.InternalServerError)
                End If
            Catch
            End Try
        Finally
            Try
                ' The response is closed on every path, success or failure, so the client
                ' connection is released.
                If rc IsNot Nothing Then rc.CloseResponse()
            Catch
            End Try
        End Try
    End Sub

    Public Sub StopListening()
        _stopping = True
        If _listener IsNot Nothing Then
            Try
                If _listener.IsListening Then _listener.Stop()
            Catch ex As Exception
                _log("SERVICE :: listener stop: " & ex.Message)
            End Try
            Try
                _listener.Close()
            Catch ex As Exception
                _log("SERVICE :: listener close: " & ex.Message)
            End Try
            _listener = Nothing
        End If

        ' Waits at most five seconds for the accept loop; on timeout it only logs and drops the
        ' thread reference.
        If _acceptThread IsNot Nothing AndAlso _acceptThread.IsAlive Then
            If Not _acceptThread.Join(TimeSpan.FromSeconds(5)) Then
                _log("SERVICE :: accept thread did not stop within 5s")
            End If
        End If
        _acceptThread = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopListening()
        _running.Dispose()
    End Sub
End Class
