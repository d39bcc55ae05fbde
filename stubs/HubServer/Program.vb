' The plain stand-in for the portal's hub (a server that commands other machines, not rebuilt).
' It hosts the hub at /remotehub, prints each agent -> hub message as one line on stdout, takes the
' inventory upload and lets a try or a test play the controller through POST /send/{message}.
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.SignalR
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Console

Public Module Program

    Public Sub Main(args As String())
        Dim builder = WebApplication.CreateBuilder(args)
        If String.IsNullOrEmpty(builder.Configuration("urls")) Then builder.WebHost.UseUrls("http://127.0.0.1:5199")
        ' Stdout carries only the message lines; the host's own log goes to stderr.
        builder.Services.Configure(Of ConsoleLoggerOptions)(Sub(o) o.LogToStandardErrorThreshold = LogLevel.Trace)
        ' Screen frames, log batches and disk summaries are larger than the 32 KB default.
        builder.Services.AddSignalR(Sub(o)
                                        o.MaximumReceiveMessageSize = Nothing
                                        o.EnableDetailedErrors = True
                                    End Sub)
        Dim app = builder.Build()
        app.MapHub(Of RemoteHub)("/remotehub")
        app.MapPost("/api/upload-inventory/{guid}", New RequestDelegate(AddressOf UploadInventory))
        app.MapPost("/send/{message}", New RequestDelegate(AddressOf SendToAgents))
        app.Run()
    End Sub

    Private ReadOnly _printOptions As New JsonSerializerOptions With {
        .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    ''' <summary>One line on stdout: the name, a space, the arguments as a JSON array.</summary>
    Public Sub Print(name As String, ParamArray args As Object())
        System.Console.Out.WriteLine(name & " " & JsonSerializer.Serialize(args, _printOptions))
        System.Console.Out.Flush()
    End Sub

    Private Async Function UploadInventory(ctx As HttpContext) As Task
        Dim guid = CStr(ctx.Request.RouteValues("guid"))
        Dim body As String
        Using reader As New IO.StreamReader(ctx.Request.Body)
            body = Await reader.ReadToEndAsync()
        End Using
        body = body.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        System.Console.Out.WriteLine($"upload-inventory {guid} {body}")
        System.Console.Out.Flush()
        ctx.Response.StatusCode = 200
    End Function

    ' The body's elements go out as JsonElement values, which the JSON protocol writes as their own
    ' JSON, so the agent's handler binds them to its own parameter types.
    Private Async Function SendToAgents(ctx As HttpContext) As Task
        Dim message = CStr(ctx.Request.RouteValues("message"))
        Dim args As Object()
        Try
            Using doc = Await JsonDocument.ParseAsync(ctx.Request.Body)
                If doc.RootElement.ValueKind <> JsonValueKind.Array Then
                    ctx.Response.StatusCode = 400
                    Return
                End If
                args = doc.RootElement.EnumerateArray().Select(Function(e) CObj(e.Clone())).ToArray()
            End Using
        Catch ex As JsonException
            ctx.Response.StatusCode = 400
            Return
        End Try
        Dim hub = ctx.RequestServices.GetRequiredService(Of IHubContext(Of RemoteHub))()
        Await hub.Clients.All.SendCoreAsync(message, args)
        ctx.Response.StatusCode = 200
    End Function

End Module
