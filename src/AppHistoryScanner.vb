Imports Microsoft.Isam.Esent.Interop
Imports System.Text
Imports System.Threading

''' <summary>
''' Agent-side App History extractor — parses Windows SRUM (System Resource
''' Utilization Monitor) for per-app CPU time, bytes sent/received, and
''' notification counts.
'''
''' SRUM (C:\Windows\System32\sru\SRUDB.dat) is an ESE database, read here
''' through the Microsoft.Isam.Esent.Interop managed wrapper.
'''
''' Flow: esentutl /y /vss snapshot into a temp folder, esentutl /mh to check
''' the snapshot's shutdown state, esentutl /p on a dirty snapshot, then
''' JetAttachDatabase+JetOpenDatabase in read-only mode. Never touches the
''' live SRUDB.dat.
''' </summary>
Public Module AppHistoryScanner
    Public Class AppHistoryEntry
        Public Property Name As String = ""
        Public Property CpuTimeSec As Long ' CPU time (seconds) summed across all snapshots
        Public Property NetworkBytes As Long ' bytes sent + received
        Public Property NotificationCount As Long ' toast notifications
        Public Property User As String = ""
        Public Property UserSid As String = ""
        Public Property Path As String = "" ' full executable path
        Public Property Publisher As String = ""
        Public Property Source As String = "SRUM"
        Public Property Notes As String = ""
    End Class

    Public Class AppHistoryResult
        Public Property Entries As New List(Of AppHistoryEntry)
        Public Property SinceUtc As DateTime?
        Public Property [Error] As String = ""
    End Class

    Public Log As Action(Of String) = Nothing

    Private Sub LogLine(s As String)
        Try
            Log?.Invoke(s)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Per-process extraction gate + brief in-queue wait.
    '''
    ''' The gate serializes concurrent App History requests within this
    ''' process. When a second request arrives while the first is still
    ''' working, we wait up to <see cref="ExtractionWaitMs"/> for the gate;
    ''' if still held, we bail with a clean "already running" error instead
    ''' of blocking indefinitely.
    ''' </summary>
    Private Const ExtractionWaitMs As Integer = 2000
    ''' <summary>
    ''' One slot for the whole process: at most one extraction runs at a time. Release in the
    ''' Finally below is only reached after the gate was acquired, so the timeout return above it
    ''' must stay outside the Try.
    ''' </summary>
    Private ReadOnly _extractionGate As New SemaphoreSlim(1, 1)

    Public Function GetAppHistory() As AppHistoryResult
        Dim res As New AppHistoryResult()
        LogLine("[AppHistory/SRUM] === enumeration begin ===")

        Dim waited As Boolean = False
        ' Try without waiting first, so the usual uncontended call neither waits nor logs. The
        ' flag only drives the log line after the wait.
        If Not _extractionGate.Wait(0) Then
            waited = True
            LogLine($"[AppHistory/SRUM] another extraction in progress — waiting up to {ExtractionWaitMs}ms")
            If Not _extractionGate.Wait(ExtractionWaitMs) Then
                res.Error = "App History extraction already in progress on this agent — please retry in a moment."
                LogLine("[AppHistory/SRUM] " & res.Error)
                Return res
            End If
        End If
        If waited Then LogLine("[AppHistory/SRUM] gate acquired after wait")
        Try
            Return GetAppHistoryInternal(res)
        Finally
            _extractionGate.Release()
        End Try
    End Function

    Private Function GetAppHistoryInternal(ByVal res As AppHistoryResult) As AppHistoryResult
        If Not IO.File.Exists(SRUM_DB_PATH) Then
            res.Error = $"SRUM database not found at {SRUM_DB_PATH}"
            LogLine("[AppHistory/SRUM] " & res.Error)
            Return res
        End If


        ' A fresh GUID folder per call holds the snapshot plus ESE's logs, checkpoint and temp
        ' database. One recursive delete in the Finally then removes all of it, and calls that run
        ' one after another never share files.
        Dim workDir = IO.Path.Combine(IO.Path.GetTempPath(), "rcsrum_" & Guid.NewGuid().ToString("N"))
        Try
            IO.Directory.CreateDirectory(workDir)
            Dim snapPath = IO.Path.Combine(workDir, "SRUDB.dat")

            ' 1. Snapshot the live file. esentutl /y /vss copies it through a
            '    volume shadow copy, so the locked live file is never opened
            '    directly.
            LogLine("[AppHistory/SRUM] path=ESENT (snapshot+conditional repair+read)")
            Dim snapErr = SnapshotSrumDb(snapPath)
            If Not String.IsNullOrEmpty(snapErr) Then
                res.Error = "SRUM snapshot failed: " & snapErr
                LogLine("[AppHistory/SRUM] " & res.Error)
                Return res
            End If

            ' 2. Check the snapshot's shutdown state. esentutl /p is run on the
            '    snapshot only when /mh reports it dirty; a clean or unknown
            '    snapshot is read as-is.
            '
            '    Failure modes and how we handle them:
            '      * /mh errors or unrecognized state → read the snapshot as-is.
            '        If it turns out to be dirty, the read fails with
            '        EsentDatabaseDirtyShutdownException and is retried with
            '        recovery enabled at step 3.
            '      * /p errors on the snapshot → full stop. DO NOT read.
            Dim shutdownState = GetShutdownState(snapPath)
            LogLine($"[AppHistory/SRUM] snapshot shutdown state: {shutdownState}")
            ' This is a substring test, so only "Dirty Shutdown", or an Unknown(...) text that
            ' happens to carry that word, leads to repair. Clean and every other Unknown go
            ' straight to the read.
            If shutdownState.IndexOf("Dirty", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim repairErr = RepairSnapshot(snapPath)
                If Not String.IsNullOrEmpty(repairErr) Then
                    res.Error = "SRUM repair failed (dirty snapshot, esentutl /p): " & repairErr
                    LogLine("[AppHistory/SRUM] " & res.Error)
                    Return res
                End If
                ' This is logged only. The read runs whatever the post-repair state is.
                Dim postRepairState = GetShutdownState(snapPath)
                LogLine($"[AppHistory/SRUM] post-repair shutdown state: {postRepairState}")
            End If

            ' 3. Read. Any error is surfaced in the result.
            Try
                ReadSnapshot(snapPath, res)
                LogLine($"[AppHistory/SRUM] read OK — entries={res.Entries.Count}")
            Catch ex As Exception
                res.Error = "SRUM read failed: " & ex.Message
                LogLine("[AppHistory/SRUM] " & res.Error)
            End Try
        Finally
            ' The ESENT instance may hold file handles briefly after Dispose.
            ' Retry a few times instead of letting temp files linger.
            For i = 1 To 5
                Try
                    If IO.Directory.Exists(workDir) Then IO.Directory.Delete(workDir, True)
                    Exit For
                Catch
                    ' Finalizers of undisposed ESE wrappers may still hold the files. Collecting
                    ' and waiting lets them close before the next delete.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    Threading.Thread.Sleep(150)
                End Try
            Next
        End Try

        LogLine($"[AppHistory/SRUM] === done, {res.Entries.Count} entries, since={res.SinceUtc}, err='{res.Error}' ===")
        Return res
    End Function

    ' ─────────────────────────────────────────────────────────────────────
    ' SNAPSHOT
    '
    ' Uses esentutl.exe's /y /vss command as the capture mechanism. esentutl
    ' handles the volume shadow copy itself, so no privileges or handles have
    ' to be managed here. The snapshot lives in a disposable %TEMP% folder,
    ' so /p repair writes never reach the live file.
    ' ─────────────────────────────────────────────────────────────────────

    Private Function EsentutlPath() As String
        ' The full System32 path is used rather than a PATH lookup, so the system copy of esentutl
        ' is the one run.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "esentutl.exe")
    End Function

    ''' <summary>
    ''' Trim an esentutl string to a manageable log-friendly size. esentutl can
    ''' emit multi-line multi-kilobyte output; we collapse newlines and cap at
    ''' 240 chars for the log.
    ''' </summary>
    Private Function Snip(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim flat = s.Replace(vbCrLf, " ").Replace(vbLf, " ").Trim()
        ' Example: a 300-char output becomes its first 240 chars plus "…", 241 chars in all.
        Return If(flat.Length > 240, flat.Substring(0, 240) & "…", flat)
    End Function

    ''' <summary>
    ''' Run esentutl.exe with the given args, wait up to <paramref name="timeoutMs"/>
    ''' for it to exit, and capture stdout, stderr and the exit code.
    ''' Returns an empty string on success; otherwise a short error description
    ''' the caller can surface or log.
    ''' </summary>
    Private Function RunEsentutl(args As String, timeoutMs As Integer,
                                 ByRef stdOut As String, ByRef stdErr As String,
                                 ByRef exitCode As Integer) As String
        ' Any exception becomes the returned text, so callers see every failure as a non-empty
        ' string and never as a throw.
        Try
            Dim exePath = EsentutlPath()
            If Not IO.File.Exists(exePath) Then
                Return "esentutl.exe not found"
            End If
            LogLine($"[AppHistory/SRUM] running: esentutl {args}")
            Using proc = Process.Start(New ProcessStartInfo With {
                .FileName = exePath,
                .Arguments = args,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            })
                ' Both pipes drain in the background while WaitForExit runs, so the child does
                ' not block on a full buffer (esentutl writes a progress bar + banner) and the
                ' timeout still applies.
                Dim outTask = proc.StandardOutput.ReadToEndAsync()
                Dim errTask = proc.StandardError.ReadToEndAsync()
                If Not proc.WaitForExit(timeoutMs) Then
                    Try : proc.Kill() : Catch : End Try
                    ' On timeout exitCode keeps the caller's initial value. Callers must test the
                    ' returned string before exitCode.
                    Return "timed out after " & timeoutMs & "ms"
                End If
                stdOut = outTask.Result
                stdErr = errTask.Result
                exitCode = proc.ExitCode
                LogLine($"[AppHistory/SRUM]   exit={exitCode} out='{Snip(stdOut)}' err='{Snip(stdErr)}'")
            End Using
            ' "" only means esentutl ran and exited. A non-zero exit code is still left for the
            ' caller to judge.
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Snapshot the live SRUDB.dat via esentutl /y /vss. Returns "" on success,
    ''' or a short error description on failure. On success destPath holds a
    ''' point-in-time copy ready for ESE read (possibly needing /p repair
    ''' first if the shutdown state is Dirty).
    ''' </summary>
    Private Function SnapshotSrumDb(destPath As String) As String
        Dim sout = "", serr = "" : Dim exitCode As Integer = 0
        ' The copy goes to destPath inside the work folder. It has a 60 s limit, and the live path
        ' is only ever passed as the /y source.
        Dim err = RunEsentutl($"/y ""{SRUM_DB_PATH}"" /vss /d ""{destPath}""", 60000, sout, serr, exitCode)
        If Not String.IsNullOrEmpty(err) Then Return "esentutl /y /vss " & err
        If exitCode <> 0 Then Return $"esentutl /y /vss exit={exitCode}: {Snip(serr)}"
        ' A zero exit without the destination file is still a failure, so later steps never run on
        ' a missing file.
        If Not IO.File.Exists(destPath) Then Return "snapshot file was not produced"
        Return ""
    End Function

    ''' <summary>
    ''' Read the snapshot's shutdown-state marker via esentutl /mh.
    ''' Returns "Clean Shutdown", "Dirty Shutdown", or "Unknown".
    '''
    ''' If we can't answer the question (esentutl unavailable, timed out, exit
    ''' != 0, or we match neither marker in its output), we return "Unknown".
    ''' The caller repairs only on an explicit "Dirty" answer.
    ''' </summary>
    Private Function GetShutdownState(dbPath As String) As String
        ' Both locals start empty and exitCode starts at 0, so an early error return never leaves
        ' them unset.
        Dim sout = "", serr = "" : Dim exitCode As Integer = 0
        Dim err = RunEsentutl($"/mh ""{dbPath}""", 30000, sout, serr, exitCode)
        ' Error and non-zero exit come back as "Unknown(...)" with the reason, which the caller
        ' logs. Neither contains "Dirty" unless the message does, so neither leads to repair.
        If Not String.IsNullOrEmpty(err) Then Return "Unknown(" & err & ")"
        If exitCode <> 0 Then Return "Unknown(exit=" & exitCode & ")"
        ' Clean is checked first. Output that mentions both markers counts as clean.
        If sout.IndexOf("Clean Shutdown", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Clean Shutdown"
        If sout.IndexOf("Dirty Shutdown", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Dirty Shutdown"
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Repair the snapshot DB via esentutl /p.
    ''' Returns "" on success, a short error description on failure.
    '''
    ''' /p can take a while against a full SRUDB.dat, hence the 180s timeout.
    ''' </summary>
    Private Function RepairSnapshot(dbPath As String) As String
        Dim sout = "", serr = "" : Dim exitCode As Integer = 0
        ' /p rewrites the file in place, and here that file is only the temp snapshot. The 180 s
        ' limit is three times the snapshot's.
        Dim err = RunEsentutl($"/p ""{dbPath}"" /o", 180000, sout, serr, exitCode)
        If Not String.IsNullOrEmpty(err) Then Return "esentutl /p " & err
        If exitCode <> 0 Then Return $"esentutl /p exit={exitCode}: {Snip(serr)}"
        Return ""
    End Function

    ' ─────────────────────────────────────────────────────────────────────
    ' READ — ESENT / ManagedEsent
    '
    ' Attach the snapshot with ManagedEsent, open the id-map table and the
    ' three usage tables, enumerate rows and read columns by name.
    ' ─────────────────────────────────────────────────────────────────────

    Private Const SRUM_MAX_TEMP_TABLES As Integer = 128
    ''' <summary>
    ''' These limits are applied to every ESE instance made in ReadSnapshotCore, including the
    ''' recovery retry.
    ''' </summary>
    Private Const SRUM_MAX_CURSORS As Integer = 4096
    Private Const SRUM_MAX_OPEN_TABLES As Integer = 512

    ''' <summary>
    ''' SRUM table names are GUID strings, and tables are opened by these exact names.
    ''' </summary>
    Private Const TBL_APP_RES As String = "{D10CA2FE-6FCF-4F6D-848E-B2E99266FA89}"
    Private Const TBL_NET_USAGE As String = "{973F5D5C-1D90-4944-BE8E-24B94231A174}"
    Private Const TBL_NOTIF As String = "{D10CA2FE-6FCF-4F6D-848E-B2E99266FA86}"
    Private Const TBL_IDMAP As String = "SruDbIdMapTable"

    ' Canonical SRUM DB path; we hand it to esentutl and snapshot it via VSS.
    Private Const SRUM_DB_PATH As String = "C:\Windows\System32\sru\SRUDB.dat"

    ' Per-scan stats accumulated across tables so the summary log line is
    ' actionable. Tracks which (table, column) pairs we skipped due to type
    ' mismatch, and which tables were partially read due to an exception.
    ' Reset at the start of each ESE walk.
    Private _scanStats As ScanStats

    ''' <summary>
    ''' Keys in SkippedCols include the table, the column and the type or error text. Each distinct
    ''' problem is therefore logged once per scan, while the set count reports how many kinds
    ''' occurred.
    ''' </summary>
    Private Class ScanStats
        Public RowsTotal As Long = 0
        Public TablePartial As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public SkippedCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Sub NoteSkip(tbl As String, col As String, actual As String, wanted As String)
            Dim key = $"{tbl}.{col}({actual}→{wanted})"
            ' Add returns False for a key already seen, which keeps repeated bad rows from
            ' flooding the log.
            If SkippedCols.Add(key) Then
                LogLine($"[AppHistory/SRUM] skipping incompatible column {key}")
            End If
            TablePartial.Add(tbl)
        End Sub
        Public Sub NoteError(tbl As String, col As String, msg As String)
            Dim key = $"{tbl}.{col}!{msg}"
            If SkippedCols.Add(key) Then LogLine($"[AppHistory/SRUM] read error {key}")
            TablePartial.Add(tbl)
        End Sub
    End Class

    Private Sub ReadSnapshot(dbPath As String, res As AppHistoryResult)
        ' Stats are reset once here, not between the first attempt and the recovery retry. Counts
        ' from both attempts add up.
        _scanStats = New ScanStats()
        Try
            ' The first attempt runs without log replay. Only a dirty-shutdown exception triggers
            ' the retry; any other error, or a failure in the retry, reaches the caller's catch.
            ReadSnapshotCore(dbPath, recovery:=False, res)
        Catch ex As EsentDatabaseDirtyShutdownException
            LogLine("[AppHistory/SRUM] dirty shutdown — retrying with recovery enabled")
            ReadSnapshotCore(dbPath, recovery:=True, res)
        End Try
        LogLine($"[AppHistory/SRUM] summary: rows={_scanStats.RowsTotal} skippedCols={_scanStats.SkippedCols.Count} partialTables=[{String.Join(",", _scanStats.TablePartial)}]")
    End Sub

    Private Sub ReadSnapshotCore(dbPath As String, recovery As Boolean, res As AppHistoryResult)
        ' When the CPU frequency is unavailable this is 0, and CPU seconds then stay 0 for every
        ' entry.
        Dim cpuHz = ReadCpuFrequencyHz()
        ' ESE instance names must be unique within a process. The GUID keeps a retry or a later
        ' scan from clashing with an instance not yet torn down.
        Using instance As New Instance("rcsrum_" & Guid.NewGuid().ToString("N"))
            ' With recovery off, a dirty database fails to attach instead of replaying logs. With
            ' it on, replay writes only inside the snapshot's folder.
            instance.Parameters.Recovery = recovery
            instance.Parameters.CircularLog = True
            instance.Parameters.MaxTemporaryTables = SRUM_MAX_TEMP_TABLES
            instance.Parameters.MaxCursors = SRUM_MAX_CURSORS
            instance.Parameters.MaxOpenTables = SRUM_MAX_OPEN_TABLES
            instance.Parameters.NoInformationEvent = True
            instance.Parameters.CreatePathIfNotExist = True
            ' Temp, log and system paths all point into the work folder, so every file ESE creates
            ' is removed with it.
            instance.Parameters.TempDirectory = IO.Path.GetDirectoryName(dbPath)
            instance.Parameters.LogFileDirectory = IO.Path.GetDirectoryName(dbPath)
            instance.Parameters.SystemDirectory = IO.Path.GetDirectoryName(dbPath)

            LogLine($"[AppHistory/SRUM] ESENT init recovery={recovery} MaxTemporaryTables={SRUM_MAX_TEMP_TABLES} MaxCursors={SRUM_MAX_CURSORS} MaxOpenTables={SRUM_MAX_OPEN_TABLES}")
            instance.Init()
            Using sess As New Session(instance)
                Api.JetAttachDatabase(sess, dbPath, AttachDatabaseGrbit.ReadOnly)

                Dim dbid As JET_DBID = Nothing
                Api.JetOpenDatabase(sess, dbPath, Nothing, dbid, OpenDatabaseGrbit.ReadOnly)

                Dim appMap As New Dictionary(Of Integer, String)
                Dim userMap As New Dictionary(Of Integer, String)
                BuildIdMap(sess, dbid, appMap, userMap)
                LogLine($"[AppHistory/SRUM] id-map: {appMap.Count} apps, {userMap.Count} users")

                ' Entries are keyed by app name plus SID, compared case-insensitively, so the same
                ' app under two users gives two entries.
                Dim agg As New Dictionary(Of String, AppHistoryEntry)(StringComparer.OrdinalIgnoreCase)
                Dim oldestTs As DateTime? = Nothing

                ' Only the app-resource table feeds oldestTs. Network and notification rows can
                ' still create entries whose CPU time is 0.
                ScanAppResourceUsage(sess, dbid, appMap, userMap, agg, oldestTs, cpuHz)
                ScanNetworkUsage(sess, dbid, appMap, userMap, agg)
                ScanNotifications(sess, dbid, appMap, userMap, agg)

                res.SinceUtc = oldestTs
                ' OrderByDescending is stable, so entries with equal CPU time keep the
                ' dictionary's order.
                res.Entries = agg.Values.OrderByDescending(Function(x) x.CpuTimeSec).ToList()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' SruDbIdMapTable: translate integer app/user IDs to blob values.
    ''' IdType 0-2 = app name blob, 3 = SID (user).
    ''' </summary>
    Private Sub BuildIdMap(sess As Session, dbid As JET_DBID, apps As Dictionary(Of Integer, String), users As Dictionary(Of Integer, String))
        Using tbl As New Table(sess, dbid, TBL_IDMAP, OpenTableGrbit.ReadOnly)
            Dim cols = BuildColMap(sess, tbl, TBL_IDMAP)
            Dim typeC = LookupOpt(cols, "IdType")
            Dim idxC = LookupOpt(cols, "IdIndex")
            Dim blobC = LookupOpt(cols, "IdBlob")
            ' Without the id map, rows still aggregate, but under "<AppId n>" names and with no
            ' user.
            If typeC Is Nothing OrElse idxC Is Nothing OrElse blobC Is Nothing Then
                LogLine("[AppHistory/SRUM] IdMap missing required columns")
                Return
            End If
            If Not Api.TryMoveFirst(sess, tbl) Then Return
            Do
                _scanStats.RowsTotal += 1
                Dim tv = TryGetInt32(sess, tbl, typeC, TBL_IDMAP)
                Dim iv = TryGetInt32(sess, tbl, idxC, TBL_IDMAP)
                Dim blob = TryGetBytes(sess, tbl, blobC, TBL_IDMAP)
                ' Rows missing any of the three values are skipped. A later row with the same
                ' IdIndex overwrites an earlier one.
                If tv Is Nothing OrElse iv Is Nothing OrElse blob Is Nothing Then Continue Do
                ' IdType values other than 0 to 3 are ignored.
                Select Case tv.Value
                    Case 0, 1, 2 ' app name
                        Dim s = DecodeAppBlob(blob)
                        If Not String.IsNullOrEmpty(s) Then apps(iv.Value) = s
                    Case 3 ' SID
                        Dim s = DecodeSidBlob(blob)
                        If Not String.IsNullOrEmpty(s) Then users(iv.Value) = s
                End Select
            Loop While Api.TryMoveNext(sess, tbl)
        End Using
    End Sub

    ''' <summary>AppId blob → UTF-16 string, trimmed at null terminator.</summary>
    Private Function DecodeAppBlob(blob As Byte()) As String
        If blob Is Nothing OrElse blob.Length = 0 Then Return ""
        Try
            ' UTF-16 uses two bytes per char. Example: the 8-byte blob for "ab", a NUL and one
            ' more char decodes to "ab" after the cut below.
            Dim s = Encoding.Unicode.GetString(blob)
            Dim nul = s.IndexOf(ControlChars.NullChar)
            If nul >= 0 Then s = s.Substring(0, nul)
            Return s.Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' UserId/SID blob → S-1-5-... string. The blob is binary SID format:
    ''' revision (1 byte) + subauth count (1) + 6-byte big-endian auth + count*4.
    ''' ESENT stores the raw SID bytes in SruDbIdMapTable.IdBlob.
    ''' </summary>
    Private Function DecodeSidBlob(blob As Byte()) As String
        Try
            ' A malformed or empty blob makes the constructor throw. The id is then not mapped,
            ' and its rows show no user.
            Return New Security.Principal.SecurityIdentifier(blob, 0).Value
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Open {D10CA2FE-6FCF-4F6D-848E-B2E99266FA89} (App Resource Usage).
    ''' Foreground + background CPU cycles / cpuHz = seconds, summed per app.
    ''' </summary>
    Private Sub ScanAppResourceUsage(sess As Session, dbid As JET_DBID,
                                     appMap As Dictionary(Of Integer, String),
                                     userMap As Dictionary(Of Integer, String),
                                     agg As Dictionary(Of String, AppHistoryEntry),
                                     ByRef oldest As DateTime?, cpuHz As Double)
        Try
            Using tbl As New Table(sess, dbid, TBL_APP_RES, OpenTableGrbit.ReadOnly)
                Dim cols = BuildColMap(sess, tbl, TBL_APP_RES)
                Dim appC = LookupOpt(cols, "AppId")
                Dim userC = LookupOpt(cols, "UserId")
                Dim tsC = LookupOpt(cols, "TimeStamp")
                Dim fgC = LookupOpt(cols, "ForegroundCycleTime", "ForegroundCycles", "FgCycleTime")
                Dim bgC = LookupOpt(cols, "BackgroundCycleTime", "BackgroundCycles", "BgCycleTime")
                ' An empty table adds nothing and leaves oldest unchanged.
                If Not Api.TryMoveFirst(sess, tbl) Then Return
                Do
                    Try
                        _scanStats.RowsTotal += 1
                        Dim appId = TryGetInt32(sess, tbl, appC, TBL_APP_RES)
                        Dim userId = TryGetInt32(sess, tbl, userC, TBL_APP_RES)
                        ' A row is dropped only when AppId is unreadable. A missing UserId still
                        ' counts, under an empty SID.
                        If appId Is Nothing Then Continue Do
                        Dim ts = TryGetDateTime(sess, tbl, tsC, TBL_APP_RES)
                        If ts IsNot Nothing Then
                            If oldest Is Nothing OrElse ts.Value < oldest.Value Then oldest = ts
                        End If
                        ' Missing cycle columns read as 0, so a row with neither column adds 0
                        ' seconds.
                        Dim cycles As Long = 0
                        cycles += TryGetInt64(sess, tbl, fgC, TBL_APP_RES)
                        cycles += TryGetInt64(sess, tbl, bgC, TBL_APP_RES)
                        Dim entry = GetOrCreate(agg, appMap, userMap, appId.Value, userId)
                        ' Each row is converted and rounded on its own, with CLng rounding half to
                        ' even. Example: 6,000,000,000 cycles at 3,000 MHz (3e9 Hz) adds 2 s, and
                        ' a row under half a second adds 0.
                        If cpuHz > 0 Then entry.CpuTimeSec += CLng(cycles / cpuHz)
                    Catch ex As Exception
                        ' The catch is per row so one bad row does not end the table. The outer
                        ' catch below covers a table that cannot be opened; it is marked partial
                        ' and the other tables still run.
                        _scanStats.NoteError(TBL_APP_RES, "<row>", ex.Message)
                    End Try
                Loop While Api.TryMoveNext(sess, tbl)
            End Using
        Catch ex As Exception
            LogLine($"[AppHistory/SRUM] AppResourceUsage failed: {ex.Message}")
            _scanStats.TablePartial.Add(TBL_APP_RES)
        End Try
    End Sub

    ''' <summary>Open {973F5D5C-1D90-4944-BE8E-24B94231A174} (Network Usage).</summary>
    Private Sub ScanNetworkUsage(sess As Session, dbid As JET_DBID,
                                 appMap As Dictionary(Of Integer, String),
                                 userMap As Dictionary(Of Integer, String),
                                 agg As Dictionary(Of String, AppHistoryEntry))
        Try
            Using tbl As New Table(sess, dbid, TBL_NET_USAGE, OpenTableGrbit.ReadOnly)
                Dim cols = BuildColMap(sess, tbl, TBL_NET_USAGE)
                Dim appC = LookupOpt(cols, "AppId")
                Dim userC = LookupOpt(cols, "UserId")
                Dim sentC = LookupOpt(cols, "BytesSent", "BytesSentTotal")
                Dim recvC = LookupOpt(cols, "BytesRecvd", "BytesReceived", "BytesRecvdTotal")
                If Not Api.TryMoveFirst(sess, tbl) Then Return
                Do
                    Try
                        _scanStats.RowsTotal += 1
                        Dim appId = TryGetInt32(sess, tbl, appC, TBL_NET_USAGE)
                        Dim userId = TryGetInt32(sess, tbl, userC, TBL_NET_USAGE)
                        If appId Is Nothing Then Continue Do
                        Dim entry = GetOrCreate(agg, appMap, userMap, appId.Value, userId)
                        ' Sent and received go into one total. A missing column adds 0.
                        entry.NetworkBytes += TryGetInt64(sess, tbl, sentC, TBL_NET_USAGE)
                        entry.NetworkBytes += TryGetInt64(sess, tbl, recvC, TBL_NET_USAGE)
                    Catch ex As Exception
                        _scanStats.NoteError(TBL_NET_USAGE, "<row>", ex.Message)
                    End Try
                Loop While Api.TryMoveNext(sess, tbl)
            End Using
        Catch ex As Exception
            LogLine($"[AppHistory/SRUM] NetworkUsage failed: {ex.Message}")
            _scanStats.TablePartial.Add(TBL_NET_USAGE)
        End Try
    End Sub

    ''' <summary>Open {D10CA2FE-6FCF-4F6D-848E-B2E99266FA86} (Notifications).</summary>
    Private Sub ScanNotifications(sess As Session, dbid As JET_DBID,
                                  appMap As Dictionary(Of Integer, String),
                                  userMap As Dictionary(Of Integer, String),
                                  agg As Dictionary(Of String, AppHistoryEntry))
        Try
            Using tbl As New Table(sess, dbid, TBL_NOTIF, OpenTableGrbit.ReadOnly)
                Dim cols = BuildColMap(sess, tbl, TBL_NOTIF)
                Dim appC = LookupOpt(cols, "AppId")
                Dim userC = LookupOpt(cols, "UserId")
                If Not Api.TryMoveFirst(sess, tbl) Then Return
                Do
                    Try
                        _scanStats.RowsTotal += 1
                        Dim appId = TryGetInt32(sess, tbl, appC, TBL_NOTIF)
                        Dim userId = TryGetInt32(sess, tbl, userC, TBL_NOTIF)
                        If appId Is Nothing Then Continue Do
                        Dim entry = GetOrCreate(agg, appMap, userMap, appId.Value, userId)
                        ' Each row counts as one notification, whatever its other columns hold.
                        entry.NotificationCount += 1
                    Catch ex As Exception
                        _scanStats.NoteError(TBL_NOTIF, "<row>", ex.Message)
                    End Try
                Loop While Api.TryMoveNext(sess, tbl)
            End Using
        Catch ex As Exception
            LogLine($"[AppHistory/SRUM] Notifications failed: {ex.Message}")
            _scanStats.TablePartial.Add(TBL_NOTIF)
        End Try
    End Sub

    ' Enumerate all columns and build a name → ColumnInfo map, so columns are
    ' looked up by name rather than by hard-coded ordinals.

    Private Function BuildColMap(sess As Session, tbl As Table, tableName As String) As Dictionary(Of String, ColumnInfo)
        Dim map As New Dictionary(Of String, ColumnInfo)(StringComparer.OrdinalIgnoreCase)
        For Each c In Api.GetTableColumns(sess, tbl)
            ' Names compare case-insensitively. If two columns differ only in case, the later one
            ' wins.
            map(c.Name) = c
        Next
        LogLine($"[AppHistory/SRUM] {tableName} columns: {String.Join(", ", map.Values.Select(Function(c) c.Name & ":" & c.Coltyp.ToString()))}")
        Return map
    End Function

    Private Function LookupOpt(cols As IDictionary(Of String, ColumnInfo), ParamArray names() As String) As ColumnInfo
        Dim c As ColumnInfo = Nothing
        For Each n In names
            ' The names are tried in the order given, and the first match wins.
            If cols.TryGetValue(n, c) Then Return c
        Next
        Return Nothing
    End Function

    ' ── Fixed-width integer reads ────────────────────────────────────────
    '
    ' Columns of an unexpected type are read raw and decoded by the stored
    ' width (8, 4, 2 or 1 bytes).

    Private Function ReadRawInt64(sess As Session, tbl As Table, ci As ColumnInfo) As Long?
        Try
            Dim raw = Api.RetrieveColumn(sess, tbl, ci.Columnid)
            If raw Is Nothing OrElse raw.Length = 0 Then Return Nothing
            ' BitConverter reads little-endian on x86/x64. 8 or more bytes use the first 8, 4 to 7
            ' are read as Int32, 2 or 3 as Int16, and 1 byte gives 0 to 255.
            If raw.Length >= 8 Then Return BitConverter.ToInt64(raw, 0)
            If raw.Length >= 4 Then Return CLng(BitConverter.ToInt32(raw, 0))
            If raw.Length >= 2 Then Return CLng(BitConverter.ToInt16(raw, 0))
            Return CLng(raw(0))
        Catch
            Return Nothing
        End Try
    End Function

    Private Function TryGetInt64(sess As Session, tbl As Table, ci As ColumnInfo, tableName As String) As Long
        If ci Is Nothing Then Return 0
        Try
            Select Case ci.Coltyp
                ' ESE's Long is 32-bit and Currency is 64-bit. A NULL column reads as 0.
                Case JET_coltyp.Long : Dim v = Api.RetrieveColumnAsInt32(sess, tbl, ci.Columnid) : Return v.GetValueOrDefault()
                Case JET_coltyp.Currency : Dim v = Api.RetrieveColumnAsInt64(sess, tbl, ci.Columnid) : Return v.GetValueOrDefault()
                Case JET_coltyp.Short : Dim v = Api.RetrieveColumnAsInt16(sess, tbl, ci.Columnid) : Return v.GetValueOrDefault()
                Case JET_coltyp.UnsignedByte : Dim v = Api.RetrieveColumnAsByte(sess, tbl, ci.Columnid) : Return v.GetValueOrDefault()
                ' CLng rounds half to even. A value outside the Long range throws, which is
                ' recorded below and returns 0.
                Case JET_coltyp.IEEEDouble : Dim v = Api.RetrieveColumnAsDouble(sess, tbl, ci.Columnid) : Return If(v.HasValue, CLng(v.Value), 0L)
                Case JET_coltyp.IEEESingle : Dim v = Api.RetrieveColumnAsFloat(sess, tbl, ci.Columnid) : Return If(v.HasValue, CLng(v.Value), 0L)
                Case Else
                    ' Fall back to raw blob decode before giving up.
                    Dim raw = ReadRawInt64(sess, tbl, ci)
                    If raw IsNot Nothing Then Return raw.Value
                    _scanStats.NoteSkip(tableName, ci.Name, ci.Coltyp.ToString(), "Int64")
                    Return 0
            End Select
        Catch ex As Exception
            _scanStats.NoteError(tableName, ci.Name, ex.Message)
            Return 0
        End Try
    End Function

    Private Function TryGetInt32(sess As Session, tbl As Table, ci As ColumnInfo, tableName As String) As Integer?
        If ci Is Nothing Then Return Nothing
        Try
            Select Case ci.Coltyp
                Case JET_coltyp.Long : Return Api.RetrieveColumnAsInt32(sess, tbl, ci.Columnid)
                Case JET_coltyp.Currency : Dim v = Api.RetrieveColumnAsInt64(sess, tbl, ci.Columnid) : Return If(v.HasValue, CInt(v.Value And &HFFFFFFFFL), CType(Nothing, Integer?))
                Case JET_coltyp.Short : Dim v = Api.RetrieveColumnAsInt16(sess, tbl, ci.Columnid) : Return If(v.HasValue, CInt(v.Value), CType(Nothing, Integer?))
                Case JET_coltyp.UnsignedByte : Dim v = Api.RetrieveColumnAsByte(sess, tbl, ci.Columnid) : Return If(v.HasValue, CInt(v.Value), CType(Nothing, Integer?))
                Case Else
                    Dim raw = ReadRawInt64(sess, tbl, ci)
                    If raw IsNot Nothing Then Return CInt(raw.Value And &HFFFFFFFFL)
                    _scanStats.NoteSkip(tableName, ci.Name, ci.Coltyp.ToString(), "Int32")
                    Return Nothing
            End Select
        Catch ex As Exception
            _scanStats.NoteError(tableName, ci.Name, ex.Message)
            Return Nothing
        End Try
    End Function

    ' ── FILETIME reads + type checks ─────────────────────────────────────
    '
    ' Date/time columns are stored either as a 64-bit raw FILETIME or as
    ' coltyp=DateTime (ManagedEsent exposes as RetrieveColumnAsDateTime).
    ' We accept both, and log once per column whose type we can't decode.

    Private Function TryGetDateTime(sess As Session, tbl As Table, ci As ColumnInfo, tableName As String) As DateTime?
        If ci Is Nothing Then Return Nothing
        Try
            Select Case ci.Coltyp
                Case JET_coltyp.Currency
                    Dim rawFT = Api.RetrieveColumnAsInt64(sess, tbl, ci.Columnid)
                    If rawFT.HasValue Then
                        ' FromFileTimeUtc throws for a negative or out-of-range count, and that
                        ' row's timestamp is then treated as absent.
                        Try : Return DateTime.FromFileTimeUtc(rawFT.Value) : Catch : Return Nothing : End Try
                    End If
                    Return Nothing
                Case JET_coltyp.DateTime
                    ' ESENT stores as VT_DATE (days since 1899-12-30).
                    Return Api.RetrieveColumnAsDateTime(sess, tbl, ci.Columnid)
                Case Else
                    ' Any other column type is read as raw bytes and taken as a FILETIME.
                    Dim raw = ReadRawInt64(sess, tbl, ci)
                    If raw IsNot Nothing Then
                        Try : Return DateTime.FromFileTimeUtc(raw.Value) : Catch : Return Nothing : End Try
                    End If
                    _scanStats.NoteSkip(tableName, ci.Name, ci.Coltyp.ToString(), "DateTime")
                    Return Nothing
            End Select
        Catch ex As Exception
            _scanStats.NoteError(tableName, ci.Name, ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Can return Nothing for a NULL column as well as on error. BuildIdMap skips both cases alike.
    ''' </summary>
    Private Function TryGetBytes(sess As Session, tbl As Table, ci As ColumnInfo, tableName As String) As Byte()
        If ci Is Nothing Then Return Nothing
        Try
            Return Api.RetrieveColumn(sess, tbl, ci.Columnid)
        Catch ex As Exception
            _scanStats.NoteError(tableName, ci.Name, ex.Message)
            Return Nothing
        End Try
    End Function

    ' ── Key / Value helpers ──────────────────────────────────────────────

    Private Function GetOrCreate(agg As Dictionary(Of String, AppHistoryEntry),
                                 appMap As Dictionary(Of Integer, String),
                                 userMap As Dictionary(Of Integer, String),
                                 appId As Integer, userId As Integer?) As AppHistoryEntry
        Dim appName As String = Nothing
        appMap.TryGetValue(appId, appName)
        ' Unmapped ids keep a stable placeholder name, so their rows from all three tables still
        ' merge into one entry.
        If String.IsNullOrEmpty(appName) Then appName = $"<AppId {appId}>"

        Dim userSid As String = ""
        ' A NULL UserId and an unmapped one both give "", so such rows share one key ending in
        ' "|".
        If userId IsNot Nothing Then userMap.TryGetValue(userId.Value, userSid)

        ' The raw name, not the pretty one, is used in the key. Two paths with the same file name
        ' stay separate entries.
        Dim key = appName & "|" & userSid
        Dim e As AppHistoryEntry = Nothing
        If Not agg.TryGetValue(key, e) Then
            e = New AppHistoryEntry With {
                .Name = PrettyName(appName),
                .Path = appName,
                .UserSid = userSid,
                .User = ResolveUser(userSid),
                .Source = "SRUM"
            }
            agg(key) = e
        End If
        Return e
    End Function

    Private Function PrettyName(raw As String) As String
        If String.IsNullOrEmpty(raw) Then Return raw
        Try
            ' Example: a path with a backslash becomes its file name. "Pkg_x!App" becomes "Pkg_x".
            ' A leading "!" (index 0) is left as is.
            If raw.Contains("\"c) Then Return IO.Path.GetFileName(raw)
            Dim bangIdx = raw.IndexOf("!"c)
            If bangIdx > 0 Then Return raw.Substring(0, bangIdx)
            Return raw
        Catch
            Return raw
        End Try
    End Function

    Private Function ResolveUser(sid As String) As String
        If String.IsNullOrEmpty(sid) Then Return ""
        Try
            ' Translate runs once per new entry. A SID that cannot be mapped to an account, for
            ' example a deleted user, falls back to the SID string.
            Return New Security.Principal.SecurityIdentifier(sid).Translate(GetType(Security.Principal.NTAccount)).Value
        Catch
            Return sid
        End Try
    End Function

    Private Function ReadCpuFrequencyHz() As Double
        Try
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0")
                If key Is Nothing Then Return 0.0
                ' Only processor 0's "~MHz" value is read. Example: 2400 gives 2.4e9 Hz, and a
                ' missing value gives 0.
                Return Convert.ToDouble(key.GetValue("~MHz", 0)) * 1_000_000.0
            End Using
        Catch
            Return 0.0
        End Try
    End Function
End Module
