Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json

''' <summary>
''' Coordinates logging jobs. One <see cref="LogJob"/> per device; completed
''' <see cref="LogStore"/> samples are forwarded to the cloud here.
'''
''' Cloud -> agent messages:
'''   StartOrLogDevices  -> StartOrUpdate(profile)                    (idempotent upsert / start)
'''   UpdateLogDevices   -> StartOrUpdate(profile)                    (cadence / deadband / membership)
'''   EndLogDevice       -> StopDevice(deviceId)
'''
''' <para>Resilience: profiles are persisted to <c>logjobs.json</c> so a service
''' restart resumes logging (idempotent re-upsert); completed samples stay in the
''' local store until forwarded.</para>
''' </summary>
Public Class LoggingEngine

    ''' <summary>
    ''' Runs the bridge with the given args and returns its captured output.
    ''' Supplied by the caller so the engine stays decoupled from the bridge type.
    ''' </summary>
    Private ReadOnly _runBridge As Func(Of String(), String, String)

    ''' <summary>
    ''' When this is Nothing, ForwardLoop exits at once and samples stay in the local store.
    ''' </summary>
    Private ReadOnly _forward As Func(Of String, Task(Of Integer))
    ''' <summary>
    ''' Keys ignore case, so device ids that differ only in case share one job.
    ''' </summary>
    Private ReadOnly _jobs As New Dictionary(Of String, LogJob)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _lock As New Object()
    Private ReadOnly _stateFile As String

    Private _bgCts As CancellationTokenSource
    Private _bgStarted As Boolean

    ''' <summary>
    ''' <paramref name="runBridge"/> executes the bridge (args -> captured
    ''' output). <paramref name="forward"/> sends a JSON batch to the cloud and
    ''' returns a status (negative on failure).
    ''' </summary>
    Public Sub New(runBridge As Func(Of String(), String, String),
                   forward As Func(Of String, Task(Of Integer)))
        _runBridge = runBridge
        _forward = forward
        _stateFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                  "RemoteControlAgent", "logjobs.json")
    End Sub

    ''' <summary>
    ''' Start the forwarder + purge loops (once). They find nothing to do until
    ''' samples are present.
    ''' </summary>
    Public Sub StartBackground()
        SyncLock _lock
            ' _bgStarted is never reset, so the loops start at most once per instance, even after
            ' StopAll.
            If _bgStarted Then Return
            _bgStarted = True
            _bgCts = New CancellationTokenSource()
        End SyncLock
        Dim token = _bgCts.Token
        Task.Run(Function() ForwardLoop(token))
        Task.Run(Function() PurgeLoop(token))
    End Sub

    ''' <summary>
    ''' Stop the forwarder/purge loops and every per-device <see cref="LogJob"/>.
    ''' </summary>
    Public Sub StopAll()
        ' This is Nothing if StartBackground never ran. Cancelling outside the lock stops both
        ' loops at their next delay.
        Try : _bgCts?.Cancel() : Catch : End Try
        SyncLock _lock
            ' Jobs are stopped but left in _jobs, and the state file is not rewritten, so
            ' ResumeFromDisk restarts them.
            For Each job In _jobs.Values
                Try : job.Stop() : Catch : End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Idempotent start/update from a desired profile (<c>StartOrLogDevices</c> /
    ''' <c>UpdateLogDevices</c>).
    ''' </summary>
    Public Sub StartOrUpdate(msg As LogProfileMsg)
        ' Null or blank device ids are ignored without logging.
        If msg Is Nothing OrElse String.IsNullOrWhiteSpace(msg.DeviceId) Then Return
        SyncLock _lock
            Dim existing As LogJob = Nothing
            ' An unchanged profile returns here, so a repeated message or a resume neither
            ' restarts the job nor rewrites the state file.
            If _jobs.TryGetValue(msg.DeviceId, existing) AndAlso ProfilesEqual(existing.Profile, msg) Then
                Return
            End If
            StopInternal(msg.DeviceId)
            ' A disabled profile, or one without items or ProgId, leaves the device out of _jobs.
            ' PersistLocked then drops it from the state file, so it stays stopped after a
            ' restart.
            If msg.Enabled AndAlso msg.Items IsNot Nothing AndAlso msg.Items.Count > 0 AndAlso Not String.IsNullOrEmpty(msg.ProgId) Then
                Dim job As New LogJob(msg, Me._runBridge)
                _jobs(msg.DeviceId) = job
                job.Start()
                Program.InternalLog($"[Logging] Started {msg.DeviceId} — {msg.Items.Count} tag(s) every {msg.IntervalSeconds}s, mode={msg.Mode}")
            Else
                Program.InternalLog($"[Logging] {msg.DeviceId} disabled / no tags — not logging")
            End If
            PersistLocked()
        End SyncLock
    End Sub

    Public Sub StopDevice(deviceId As String)
        SyncLock _lock
            StopInternal(deviceId)
            PersistLocked()
        End SyncLock
    End Sub

    Private Shared Function ProfilesEqual(a As LogProfileMsg, b As LogProfileMsg) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Deadband is compared exactly, so any difference in the double restarts the job.
        If a.Enabled <> b.Enabled OrElse a.IntervalSeconds <> b.IntervalSeconds OrElse a.Deadband <> b.Deadband Then Return False
        If Not String.Equals(a.ProgId, b.ProgId, StringComparison.Ordinal) OrElse
           Not String.Equals(a.Mode, b.Mode, StringComparison.OrdinalIgnoreCase) Then Return False
        ' A null item list compares equal to an empty one.
        Dim ai = If(a.Items, New List(Of String)())
        Dim bi = If(b.Items, New List(Of String)())
        If ai.Count <> bi.Count Then Return False
        For i As Integer = 0 To ai.Count - 1
            If Not String.Equals(ai(i), bi(i), StringComparison.Ordinal) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Caller must hold <c>_lock</c>.</summary>
    Private Sub StopInternal(deviceId As String)
        Dim job As LogJob = Nothing
        If _jobs.TryGetValue(deviceId, job) Then
            Try : job.Stop() : Catch : End Try
            _jobs.Remove(deviceId)
        End If
    End Sub

    ''' <summary>
    ''' Reacquire after a service restart: re-upsert every profile persisted to
    ''' disk. Stopped devices aren't persisted, so they stay stopped.
    ''' </summary>
    Public Sub ResumeFromDisk()
        Try
            If Not File.Exists(_stateFile) Then Return
            ' Unreadable JSON throws into the catch below, and nothing is resumed.
            Dim profiles = JsonConvert.DeserializeObject(Of List(Of LogProfileMsg))(File.ReadAllText(_stateFile))
            If profiles Is Nothing Then Return
            ' Each call persists the current _jobs. Profiles that fail the start checks vanish
            ' from the file.
            For Each p In profiles : StartOrUpdate(p) : Next
            Program.InternalLog($"[Logging] Resumed {profiles.Count} profile(s) from disk")
        Catch ex As Exception
            Program.InternalLog($"[Logging] ResumeFromDisk failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Caller must hold <c>_lock</c>.</summary>
    Private Sub PersistLocked()
        Try
            Dim dir = Path.GetDirectoryName(_stateFile)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            ' Only profiles of running jobs are written.
            Dim profiles = (From j In _jobs.Values Select j.Profile).ToList()
            File.WriteAllText(_stateFile, JsonConvert.SerializeObject(profiles))
        Catch ex As Exception
            Program.InternalLog($"[Logging] Persist failed: {ex.Message}")
        End Try
    End Sub

    ' -- Background loops ------------------------------------------------------

    ''' <summary>Periodically send completed (unsent) samples to the cloud, then mark them sent.</summary>
    Private Async Function ForwardLoop(token As CancellationToken) As Task
        If _forward Is Nothing Then Return
        ' Floor of 5 s. For example, ForwardIntervalSeconds = 2 gives 5000 ms.
        Dim intervalMs As Integer = Math.Max(5000, AgentConfig.ForwardIntervalSeconds * 1000)
        ' Batches hold at least 50 rows, whatever the config says.
        Dim batchSize As Integer = Math.Max(50, AgentConfig.ForwardBatchSize)
        While Not token.IsCancellationRequested
            Try
                Dim shipped As Integer = 0
                While Not token.IsCancellationRequested
                    Dim rows = LogStore.ReadUnsent(batchSize)
                    If rows.Count = 0 Then Exit While
                    Dim wire = rows.Select(Function(r) New With {.AgentRowId = r.Id, r.DeviceId, r.ItemId, r.SampleUtc, r.Value, r.Quality}).ToList()
                    Dim status = Await _forward(JsonConvert.SerializeObject(wire))
                    If status >= 0 Then
                        ' If MarkSent advanced only part of the batch, stop this cycle;
                        ' the next pass retries.
                        Dim advanced As Integer = LogStore.MarkSent(rows.Select(Function(r) r.Id).ToList())
                        If advanced < rows.Count Then
                            Program.InternalLog($"[Forward] MarkSent advanced only {advanced}/{rows.Count} row(s) — stopping cycle (will retry next pass)")
                            Exit While
                        End If
                        shipped += rows.Count
                        ' A short batch means the backlog is drained. The 50000 cap bounds one
                        ' cycle, e.g. 100 batches of 500, before the interval wait.
                        If rows.Count < batchSize OrElse shipped >= 50000 Then Exit While
                    Else
                        Exit While
                    End If
                End While
                If shipped > 0 Then Program.InternalLog($"[Forward] shipped {shipped} sample(s)")
            Catch ex As Exception
                Program.InternalLog($"[Forward] loop error: {ex.Message}")
            End Try
            Try
                Await Task.Delay(intervalMs, token)
            Catch
                ' A cancelled delay throws, which ends the loop.
                Exit While
            End Try
        End While
    End Function

    ''' <summary>Periodically prune forwarded samples past retention and warn on backlog.</summary>
    Private Async Function PurgeLoop(token As CancellationToken) As Task
        While Not token.IsCancellationRequested
            Try
                ' Retention is at least one day.
                Dim days As Integer = Math.Max(1, AgentConfig.LocalRetentionDays)
                ' Only forwarded rows are removed here. Unsent rows are limited only by the buffer
                ' cap below.
                Dim purged As Integer = LogStore.PurgeForwarded(DateTime.UtcNow.AddDays(-days))
                If purged > 0 Then
                    Program.InternalLog($"[Forward] purged {purged} forwarded sample(s) older than {days}d")
                End If
                ' Cap the unsent backlog by age (0 disables) so the local outbox
                ' cannot grow without bound while the cloud is unreachable.
                Dim bufDays As Integer = AgentConfig.MaxLocalBufferDays
                If bufDays > 0 Then
                    Dim dropped As Integer = LogStore.PurgeUnsentOlderThan(DateTime.UtcNow.AddDays(-bufDays))
                    If dropped > 0 Then
                        Program.InternalLog($"[Forward] DROPPED {dropped} unsent sample(s) older than the {bufDays}d local-buffer cap (cloud unreachable)")
                    End If
                End If
                Dim unsent As Long = LogStore.CountUnsent()
                ' This only warns; nothing is dropped here.
                If unsent > 250000 Then
                    Program.InternalLog($"[Forward] WARNING: {unsent:N0} unsent sample(s) buffered locally — is the cloud reachable? (see maxlocalbufferdays)")
                End If
            Catch ex As Exception
                Program.InternalLog($"[Forward] purge error: {ex.Message}")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromHours(1), token)
            Catch
                Exit While
            End Try
        End While
    End Function

End Class
