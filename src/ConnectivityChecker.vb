' Runs ping, tracert or nslookup against a checked host or IP on a background task and streams
' each non-empty output line to a controller connection over a SignalR hub, then sends one
' completion message with a success flag and summary. Start validates the input, maps the kind to
' an executable and arguments, registers a CancellationTokenSource under the job id in the shared
' dictionary, and hands off to RunDiagnostic. Cancel, or a repeat Start with the same id, removes
' and cancels that source, which makes RunDiagnostic kill the process tree. Failures of hub sends
' are caught and dropped.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.AspNetCore.SignalR.Client

Public Module ConnectivityChecker

    Public Const KindPing As String = "ping"
    Public Const KindTraceroute As String = "tracert"
    Public Const KindDns As String = "dns"

    Private ReadOnly _targetRe As New Regex("^[a-zA-Z0-9._:\-]{1,253}$", RegexOptions.Compiled)

    ''' <summary>
    ''' Job ids are compared without case, so "Job1" and "job1" share one entry.
    ''' </summary>
    Private ReadOnly _jobs As New ConcurrentDictionary(Of String, CancellationTokenSource)(StringComparer.OrdinalIgnoreCase)

    Public Sub Start(hub As HubConnection,
                     controllerConnId As String,
                     kind As String,
                     target As String,
                     jobId As String)
        ' Without a hub, connection id or job id there is nowhere to report a result, so the call
        ' returns silently.
        If hub Is Nothing OrElse String.IsNullOrEmpty(controllerConnId) OrElse String.IsNullOrEmpty(jobId) Then Return

        If String.IsNullOrWhiteSpace(target) OrElse Not _targetRe.IsMatch(target) Then
            FireComplete(hub, controllerConnId, jobId, False, $"Rejected target '{target}' — invalid hostname/IP characters")
            Return
        End If

        Dim exeName As String = ""
        Dim args As New List(Of String)
        ' A null kind becomes empty and falls to Case Else. Matching ignores case, so "PING"
        ' selects ping.
        Select Case (If(kind, "")).ToLowerInvariant()
            Case KindPing
                exeName = "ping.exe"
                args.Add("-n") : args.Add("4") : args.Add(target)
            Case KindTraceroute
                exeName = "tracert.exe"
                args.Add("-d") : args.Add(target)
            Case KindDns
                exeName = "nslookup.exe"
                args.Add(target)
            Case Else
                FireComplete(hub, controllerConnId, jobId, False, $"Unknown diagnostic kind '{kind}'")
                Return
        End Select

        Dim existing As CancellationTokenSource = Nothing
        ' Any earlier run registered under this id is cancelled and disposed before the new source
        ' replaces it.
        If _jobs.TryRemove(jobId, existing) Then
            Try : existing.Cancel() : Catch : End Try
            Try : existing.Dispose() : Catch : End Try
        End If
        Dim cts As New CancellationTokenSource()
        _jobs(jobId) = cts

        ' Start returns at once, and all results arrive later as hub messages.
        Task.Run(Sub()
                     RunDiagnostic(hub, controllerConnId, jobId, exeName, args, target, cts.Token)
                 End Sub)
    End Sub

    Public Sub Cancel(jobId As String)
        If String.IsNullOrEmpty(jobId) Then Return
        Dim cts As CancellationTokenSource = Nothing
        If _jobs.TryRemove(jobId, cts) Then
            Try : cts.Cancel() : Catch : End Try
            Try : cts.Dispose() : Catch : End Try
        End If
    End Sub

    Private Sub RunDiagnostic(hub As HubConnection,
                              controllerConnId As String,
                              jobId As String,
                              exeName As String,
                              args As List(Of String),
                              target As String,
                              ct As CancellationToken)
        Dim psi As New ProcessStartInfo() With {
            .FileName = exeName,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .StandardOutputEncoding = System.Text.Encoding.UTF8,
            .StandardErrorEncoding = System.Text.Encoding.UTF8,
            .WorkingDirectory = System.IO.Path.GetTempPath()
        }
        ' ArgumentList passes each item as a separate argument, so the target is never split or
        ' re-parsed into extra arguments.
        For Each a In args : psi.ArgumentList.Add(a) : Next

        Program.InternalLog($"[ConnectivityCheck] {exeName} {String.Join(" "c, args)} (job={jobId})")

        Dim proc As Process = Nothing
        Dim t0 As DateTime
        Try
            proc = Process.Start(psi)
            If proc Is Nothing Then
                FireComplete(hub, controllerConnId, jobId, False, $"Failed to start {exeName}")
                Return
            End If
        Catch ex As Exception
            FireComplete(hub, controllerConnId, jobId, False, $"Failed to start {exeName}: {ex.Message}")
            Return
        End Try
        ' Timing starts only after a successful launch, so start failures report no duration.
        t0 = DateTime.UtcNow

        Try
            Dim outTask = StreamLinesAsync(proc.StandardOutput, hub, controllerConnId, jobId, ct)
            Dim errTask = StreamLinesAsync(proc.StandardError, hub, controllerConnId, jobId, ct)

            ' On cancel, kill the process. Use Kill(entireProcessTree:=true)
            ' so any children also die.
            Task.WhenAny(proc.WaitForExitAsync(ct), Task.Delay(Timeout.Infinite, ct)).Wait()
            ' Task.WhenAny does not throw when the wait is cancelled, so execution reaches here
            ' either way. The process is killed only if it is still running.
            If ct.IsCancellationRequested AndAlso Not proc.HasExited Then
                Try : proc.Kill(entireProcessTree:=True) : Catch : End Try
            End If

            ' Drain remaining output (give it 2s)
            Try : outTask.Wait(2000) : Catch : End Try
            ' Each wait gives up after 2 seconds without throwing, so a stuck reader cannot hold
            ' back the completion message.
            Try : errTask.Wait(2000) : Catch : End Try

            ' A process that did not exit, for example after a failed kill, is reported as code
            ' -1.
            Dim code As Integer = If(proc.HasExited, proc.ExitCode, -1)
            Dim dur = DateTime.UtcNow - t0
            Dim cancelled = ct.IsCancellationRequested
            ' Success needs both no cancellation and exit code 0. For example, exit code 1 after
            ' 3.2s gives success False and the summary "ping.exe exited code=1 (3.2s)".
            Dim success = (Not cancelled) AndAlso (code = 0)
            Dim summary = If(cancelled,
                ($"Cancelled after {dur.TotalSeconds:0.0}s"),
                ($"{exeName} exited code={code} ({dur.TotalSeconds:0.0}s)"))
            FireComplete(hub, controllerConnId, jobId, success, summary)
        Catch ex As Exception
            FireComplete(hub, controllerConnId, jobId, False, $"Diagnostic failed: {ex.Message}")
        Finally
            ' proc is non-null here because both start failures return before this Try.
            Try : proc.Dispose() : Catch : End Try
            Dim registered As CancellationTokenSource = Nothing
            ' Removes the job's entry when the run ends, so a later Cancel for this id finds
            ' nothing and does nothing. An entry that a newer run with this id registered is left
            ' alone.
            If _jobs.TryGetValue(jobId, registered) AndAlso registered.Token = ct AndAlso _jobs.TryRemove(New KeyValuePair(Of String, CancellationTokenSource)(jobId, registered)) Then
                Try : registered.Dispose() : Catch : End Try
            End If
        End Try
    End Sub

    Private Sub FireComplete(hub As HubConnection,
                             controllerConnId As String,
                             jobId As String,
                             success As Boolean,
                             summary As String)
        Try
            ' A hub that is not connected drops the completion message instead of queuing it.
            If hub Is Nothing OrElse hub.State <> HubConnectionState.Connected Then Return
            FireAndForgetInvoke(hub, "SendConnectivityComplete", controllerConnId, jobId, success, summary)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' The send runs on the thread pool and its result and exceptions are discarded, so callers
    ''' never wait on the network.
    ''' </summary>
    Private Sub FireAndForgetInvoke(hub As HubConnection, method As String, ParamArray args As Object())
        Task.Run(Async Function()
                     Try
                         Await hub.InvokeCoreAsync(method, args)
                     Catch
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' Reads lines until end of stream or cancellation and skips empty lines. Each send is awaited
    ''' before the next read, which keeps the order within one stream, but stdout and stderr lines
    ''' may interleave in any order.
    ''' </summary>
    Private Async Function StreamLinesAsync(reader As IO.StreamReader,
                                            hub As HubConnection,
                                            controllerConnId As String,
                                            jobId As String,
                                            ct As CancellationToken) As Task
        Try
            While Not ct.IsCancellationRequested
                Dim line = Await reader.ReadLineAsync(ct)
                If line Is Nothing Then Exit While
                If line.Length = 0 Then Continue While
                Try
                    If hub.State = HubConnectionState.Connected Then
                        Await hub.InvokeAsync("SendConnectivityOutput", controllerConnId, jobId, line, ct)
                    End If
                Catch ex As OperationCanceledException
                    ' Cancellation during a send ends the loop. Any other send error skips only
                    ' that line.
                    Exit While
                Catch
                End Try
            End While
        Catch ex As OperationCanceledException
        Catch
        End Try
    End Function

End Module
