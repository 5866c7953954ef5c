' Holds the table of HTTP commands and routes each request to one handler. Add registers a
' ControllerCommand by name, with no regard to case, and replaces any earlier entry of the same
' name. The overload without an argument wraps its handler so both kinds share one table. Dispatch
' splits the raw command into name and argument and looks the name up. It refuses cross-site
' requests and, for commands that need loopback, requests from other machines, then runs the
' handler and turns any exception into a 500 reply.
Imports System.Net

Public NotInheritable Class ControllerCommand
    Public Property Name As String
    Public Property Help As String
    Public Property TakesArgument As Boolean
    ''' <summary>
    ''' Commands that change the client, such as restart or kill, are only
    ''' accepted from the local machine.
    ''' </summary>
    Public Property RequiresLoopback As Boolean
    Public Property Handler As Action(Of RequestContext, String)
End Class

''' <summary>
''' The command table. One name maps to one handler.
''' </summary>
Public NotInheritable Class CommandRouter

    Private ReadOnly _commands As New Dictionary(Of String, ControllerCommand)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Adds a command whose handler takes the argument.
    ''' </summary>
    Public Sub Add(name As String, help As String, handler As Action(Of RequestContext, String),
                   Optional takesArgument As Boolean = False, Optional requiresLoopback As Boolean = False)
        ' Assigning through the indexer instead of calling Add means a name registered twice keeps
        ' the last handler instead of throwing.
        Me._commands(name) = New ControllerCommand With {.Name = name,
                                                         .Help = help,
                                                         .TakesArgument = takesArgument,
                                                         .RequiresLoopback = requiresLoopback,
                                                         .Handler = handler}
    End Sub

    ''' <summary>
    ''' Adds a command whose handler takes no argument.
    ''' </summary>
    Public Sub Add(name As String, help As String, handler As Action(Of RequestContext),
                   Optional requiresLoopback As Boolean = False)
        ' The wrapper ignores the argument, and the command is registered with TakesArgument
        ' False.
        Me.Add(name, help, Sub(ctx, arg) handler(ctx), False, requiresLoopback)
    End Sub

    Public ReadOnly Property Commands As IEnumerable(Of ControllerCommand)
        Get
            ' Sorted on each read, so help lists the commands by name whatever order they were
            ' added in.
            Return Me._commands.Values.OrderBy(Function(c) c.Name)
        End Get
    End Property

    Public Sub Dispatch(ctx As RequestContext)
        Dim raw As String = ctx.RawCommand
        If String.IsNullOrWhiteSpace(raw) Then
            ctx.SendError("No command given, try help for all the commands or html for a webpage.", HttpStatusCode.NotImplemented)
            Return
        End If

        Dim name As String
        Dim argument As String = String.Empty
        ' The first space or question mark ends the name, so "status?x 1" gives the name "status"
        ' and the trimmed argument "x 1".
        Dim split As Integer = raw.IndexOfAny(New Char() {" "c, "?"c})
        If split < 0 Then
            name = raw
        Else
            name = raw.Substring(0, split)
            argument = raw.Substring(split + 1).Trim()
        End If

        Dim commando As ControllerCommand = Nothing
        If Not Me._commands.TryGetValue(name, commando) Then
            ctx.SendError("Command not recognized, try help for all the commands", HttpStatusCode.NotImplemented)
            Return
        End If

        ' A page of another site open in the browser can make it send any command, so none is
        ' taken from such a page.
        If ctx.IsCrossSite Then
            ctx.WriteLog(ctx.ClientIp & " :: '" & name & "' refused, sent for a page of another site")
            ctx.SendError("Commands are not taken from pages of other sites", HttpStatusCode.Forbidden)
            Return
        End If

        ' Checked after the cross-site test, so a cross-site request for a loopback-only command
        ' gets the cross-site refusal.
        If commando.RequiresLoopback AndAlso Not ctx.IsLoopback Then
            ctx.WriteLog(ctx.ClientIp & " :: '" & name & "' refused, not a local request")
            ctx.SendError("This command is only available from the local machine", HttpStatusCode.Forbidden)
            Return
        End If

        Try
            commando.Handler.Invoke(ctx, argument)
        Catch ex As Exception
            ' The full exception goes only to the log, and the caller gets a generic message.
            ctx.WriteLog("Command '" & name & "' failed: " & ex.ToString())
            ctx.SendError("Command recognized, but an error occured. Check log book for more information", HttpStatusCode.InternalServerError)
        End Try
    End Sub

    Public Function BuildHelp() As String
        Dim lines As IEnumerable(Of String) =
                (From commando As ControllerCommand
                 In Me.Commands
                 Select commando.Name &
                        ": " &
                        commando.Help)

        Return "Hereby all the command and what they do:" & Environment.NewLine & String.Join(Environment.NewLine, lines)
    End Function
End Class
