' Runs a fixed PowerShell script as a background job keyed by job id, and relays its output and
' final result to a controller connection through a SignalR hub. The script TRIMs each fixed,
' lettered SSD volume and defragments the others. Start registers a CancellationTokenSource in
' _jobs and hands off to RunOptimise on the thread pool. RunOptimise writes the script to a temp
' file, launches powershell.exe, pumps stdout and stderr through StreamLinesAsync, then reports
' completion through FireComplete. Cancel removes and signals the job's token, which leads
' RunOptimise to kill the process tree; cleanup removes only the entry holding the run's own
' token.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.AspNetCore.SignalR.Client

Public Module DriveOptimiser

    ' One CTS per active job so Cancel(jobId) can signal termination
    Private ReadOnly _jobs As New ConcurrentDictionary(Of String, CancellationTokenSource)(
        StringComparer.OrdinalIgnoreCase)

    ' ── Public entry points ───────────────────────────────────────────────────

    Public Sub Start(hub As HubConnection, controllerConnId As String, jobId As String)
        ' A missing hub, connection id or job id makes Start a silent no-op: nothing is registered
        ' and no completion is sent.
        If hub Is Nothing OrElse String.IsNullOrEmpty(controllerConnId) OrElse String.IsNullOrEmpty(jobId) Then Return

        ' Cancel any lingering prior job with the same id
        Dim prior As CancellationTokenSource = Nothing
        ' The older run is removed before it is cancelled, so its own cleanup later finds a
        ' different token (or none) under this id and leaves the new entry alone.
        If _jobs.TryRemove(jobId, prior) Then
            Try : prior.Cancel() : Catch : End Try
            Try : prior.Dispose() : Catch : End Try
        End If

        Dim cts As New CancellationTokenSource()
        ' The indexer overwrites rather than failing if another Start for the same id registered
        ' in the meantime.
        _jobs(jobId) = cts

        ' Start returns at once; every result reaches the controller through hub calls, never a
        ' return value.
        Task.Run(Sub() RunOptimise(hub, controllerConnId, jobId, cts.Token))
    End Sub

    Public Sub Cancel(jobId As String)
        If String.IsNullOrEmpty(jobId) Then Return
        Dim cts As CancellationTokenSource = Nothing
        If _jobs.TryRemove(jobId, cts) Then
            Try : cts.Cancel() : Catch : End Try
            Try : cts.Dispose() : Catch : End Try
        End If
    End Sub

    ' ── Core optimisation pipeline ────────────────────────────────────────────

    Private Sub RunOptimise(hub As HubConnection, controllerConnId As String, jobId As String, ct As CancellationToken)
        Dim scriptPath As String = Nothing
        Try
            ' An I/O error, or a job id that would place the file outside the temp directory, ends
            ' the job with a failed completion before any process starts.
            scriptPath = WriteScriptToTempFile(jobId)
        Catch ex As Exception
            FireComplete(hub, controllerConnId, jobId, False, $"Failed to stage script: {ex.Message}")
            Return
        End Try

        Dim psi As New ProcessStartInfo() With {
            .FileName = "powershell.exe",
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8,
            .WorkingDirectory = Path.GetTempPath()
        }
        ' ArgumentList quotes each item separately, so a temp path containing spaces reaches -File
        ' as one argument; Bypass applies to this PowerShell session only.
        psi.ArgumentList.Add("-NoProfile")
        psi.ArgumentList.Add("-NonInteractive")
        psi.ArgumentList.Add("-ExecutionPolicy")
        psi.ArgumentList.Add("Bypass")
        psi.ArgumentList.Add("-File")
        psi.ArgumentList.Add(scriptPath)

        Program.InternalLog($"[DriveOptimise] launching  job={jobId}  script={scriptPath}")

        Dim proc As Process = Nothing
        Try
            proc = Process.Start(psi)
            If proc Is Nothing Then
                FireComplete(hub, controllerConnId, jobId, False, "Failed to start powershell.exe")
                Return
            End If
        Catch ex As Exception
            FireComplete(hub, controllerConnId, jobId, False, $"Failed to start powershell.exe: {ex.Message}")
            Return
        End Try

        ' Timing starts after a successful launch, so staging and process start-up are not counted
        ' in the reported runtime.
        Dim startTime = DateTime.UtcNow

        Try
            ' Stream stdout and stderr lines concurrently
            Dim outTask As Task = StreamLinesAsync(proc.StandardOutput, hub, controllerConnId, jobId, ct)
            Dim errTask As Task = StreamLinesAsync(proc.StandardError, hub, controllerConnId, jobId, ct)

            ' Wait for process exit or CTS cancellation
            ' Returns when the process exits or the token is cancelled, whichever comes first.
            Task.WhenAny(proc.WaitForExitAsync(ct), Task.Delay(Timeout.Infinite, ct)).Wait()

            ' When the token fires, WaitForExitAsync is cancelled but WhenAny does not throw, so
            ' control reaches here; killing the whole tree also stops defrag.exe, which the script
            ' launches as a child.
            If ct.IsCancellationRequested AndAlso Not proc.HasExited Then
                Try : proc.Kill(entireProcessTree:=True) : Catch : End Try
            End If

            ' Each reader gets at most two seconds to flush buffered lines; anything still unread
            ' after that is not relayed.
            Try : outTask.Wait(2000) : Catch : End Try
            Try : errTask.Wait(2000) : Catch : End Try

            ' -1 stands for a process that is still running, for example after a kill attempt that
            ' failed.
            Dim exitCode = If(proc.HasExited, proc.ExitCode, -1)
            Dim duration = DateTime.UtcNow - startTime
            Dim wasCancelled = ct.IsCancellationRequested
            ' The script catches per-volume errors and writes them as output, so a failing drive
            ' shows up as a streamed line rather than as a non-zero exit code.
            Dim success = Not wasCancelled AndAlso exitCode = 0

            ' For example, cancelling after 90 seconds gives "Cancelled after 1.5m".
            Dim summary = If(wasCancelled,
                $"Cancelled after {FormatDuration(duration)}",
                $"Drive optimisation finished — exit={exitCode}, runtime={FormatDuration(duration)}")

            FireComplete(hub, controllerConnId, jobId, success, summary)

        Catch ex As Exception
            FireComplete(hub, controllerConnId, jobId, False, $"Drive optimisation failed: {ex.Message}")
        Finally
            ' proc cannot be Nothing here, because every launch failure returned before this Try.
            Try : proc.Dispose() : Catch : End Try
            Try
                If Not String.IsNullOrEmpty(scriptPath) AndAlso File.Exists(scriptPath) Then File.Delete(scriptPath)
            Catch
            End Try
            ' The key-and-value overload of TryRemove removes only while the entry still holds
            ' this same source, which closes the gap between the lookup and the removal.
            Dim registered As CancellationTokenSource = Nothing
            ' Only this run's own entry is removed; one that a newer run with this id registered
            ' stays, so Cancel can still stop that run.
            If _jobs.TryGetValue(jobId, registered) AndAlso registered.Token = ct AndAlso _jobs.TryRemove(New KeyValuePair(Of String, CancellationTokenSource)(jobId, registered)) Then
                Try : registered.Dispose() : Catch : End Try
            End If
        End Try
    End Sub

    ' ── Hub helpers ───────────────────────────────────────────────────────────

    Private Sub FireComplete(hub As HubConnection, controllerConnId As String, jobId As String,
                              success As Boolean, summary As String)
        Try
            ' If the hub is not connected, the completion is dropped without retry, and the
            ' controller never hears the outcome.
            If hub Is Nothing OrElse hub.State <> HubConnectionState.Connected Then Return
            FireAndForgetInvoke(hub, "SendDriveOptimiseComplete", controllerConnId, jobId, success, summary)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The call runs on the thread pool and errors are swallowed, so callers cannot tell whether
    ''' the message was delivered.
    ''' </summary>
    Private Sub FireAndForgetInvoke(hub As HubConnection, method As String, ParamArray args As Object())
        Task.Run(Async Function()
                     Try
                         Await hub.InvokeCoreAsync(method, args, Nothing)
                     Catch
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' The largest unit reaching 1 is chosen; for example, 5400 s gives "1.5h", 150 s gives "2.5m"
    ''' and 45 s gives "45.0s".
    ''' </summary>
    Private Function FormatDuration(d As TimeSpan) As String
        If d.TotalHours >= 1 Then Return $"{d.TotalHours:0.0}h"
        If d.TotalMinutes >= 1 Then Return $"{d.TotalMinutes:0.0}m"
        Return $"{d.TotalSeconds:0.0}s"
    End Function

    ' ── PS1 script content ────────────────────────────────────────────────────

    Private Function WriteScriptToTempFile(jobId As String) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("$ErrorActionPreference = 'SilentlyContinue'")
        sb.AppendLine("Write-Output 'Drive optimisation started.'")
        sb.AppendLine("Write-Output ''")
        sb.AppendLine("$volumes = Get-Volume | Where-Object { $_.DriveLetter -and $_.DriveType -eq 'Fixed' }")
        sb.AppendLine("if (-not $volumes) {")
        sb.AppendLine("    Write-Output 'No fixed drives found — nothing to do.'")
        sb.AppendLine("    return")
        sb.AppendLine("}")
        sb.AppendLine("foreach ($vol in $volumes) {")
        sb.AppendLine("    $letter = $vol.DriveLetter")
        sb.AppendLine("    try {")
        sb.AppendLine("        $diskNum = (Get-Partition -DriveLetter $letter -EA SilentlyContinue).DiskNumber")
        sb.AppendLine("        $phys    = Get-PhysicalDisk | Where-Object { $_.DeviceId -eq $diskNum } | Select-Object -First 1")
        ' A MediaType of 'Unspecified' is treated as SSD and gets ReTrim; a volume whose physical
        ' disk is not found leaves $phys empty and falls to the defrag branch.
        sb.AppendLine("        $isSsd   = $phys -and ($phys.MediaType -in @('SSD','Unspecified'))")
        sb.AppendLine("        if ($isSsd) {")
        sb.AppendLine("            Write-Output ""[$($letter):] SSD detected — sending TRIM...""")
        ' 4>&1 merges the verbose stream into output so Optimize-Volume progress is prefixed and
        ' streamed; 2>&1 does the same for defrag.exe errors below.
        sb.AppendLine("            Optimize-Volume -DriveLetter $letter -ReTrim -Verbose 4>&1 |")
        sb.AppendLine("                ForEach-Object { Write-Output (""[$($letter):] "" + $_) }")
        sb.AppendLine("            Write-Output ""[$($letter):] TRIM complete (SSD)""")
        sb.AppendLine("        } else {")
        sb.AppendLine("            Write-Output ""[$($letter):] HDD detected — running defrag.exe /U /V (may take hours)...""")
        sb.AppendLine("            & defrag.exe ""$($letter):"" /U /V 2>&1 |")
        sb.AppendLine("                ForEach-Object { Write-Output (""[$($letter):] "" + $_) }")
        sb.AppendLine("            Write-Output ""[$($letter):] Defrag complete (HDD)""")
        sb.AppendLine("        }")
        sb.AppendLine("    } catch {")
        sb.AppendLine("        Write-Output ""[$($letter):] Optimise FAILED — $_""")
        sb.AppendLine("    }")
        sb.AppendLine("    Write-Output ''")
        sb.AppendLine("}")
        sb.AppendLine("Write-Output 'All drives processed.'")

        ' The name is resolved to a full path and must sit directly in the temp directory, so a
        ' job id containing a separator such as "a\b" lands in a subfolder and is rejected.
        Dim baseDir = Path.GetFullPath(Path.GetTempPath())
        ' Each run gets its own file, so a finishing run with the same id deletes only its own.
        Dim scriptFile = Path.GetFullPath(Path.Combine(baseDir, $"rc_driveopt_{jobId}_{Guid.NewGuid():N}.ps1"))
        If Not String.Equals(Path.GetDirectoryName(scriptFile),
                             Path.TrimEndingDirectorySeparator(baseDir),
                             StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Job id does not form a valid script file name.", NameOf(jobId))
        End If
        File.WriteAllText(scriptFile, sb.ToString(), Encoding.UTF8)
        Return scriptFile
    End Function

    ' ── Helper: stream lines from a StreamReader back to the controller hub ──

    Private Async Function StreamLinesAsync(reader As IO.StreamReader,
                                        hub As HubConnection,
                                        controllerConnId As String,
                                        jobId As String,
                                        ct As CancellationToken) As Task
        ' The loop ends at end of stream, on a read error or on cancellation, and empty lines are
        ' skipped without being sent.
        While Not ct.IsCancellationRequested
            Dim line As String
            Try
                line = Await reader.ReadLineAsync(ct)
            Catch
                Exit While
            End Try
            If line Is Nothing Then Exit While
            If line.Length = 0 Then Continue While
            Try
                If hub.State = HubConnectionState.Connected Then
                    ' Each send is awaited before the next read, so lines from one stream keep
                    ' their order, while stdout and stderr lines interleave in no fixed order.
                    Await hub.InvokeAsync("SendDriveOptimiseOutput", controllerConnId, jobId, line, ct)
                End If
            Catch ex As OperationCanceledException
                Exit While
            Catch
            End Try
        End While
    End Function

End Module
