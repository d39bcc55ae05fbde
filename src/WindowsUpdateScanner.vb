Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.Win32
Imports Newtonsoft.Json

Public Module WindowsUpdateScanner

    ' ── WUA category enumeration ─────────────────────────────────────────────
    ' One WUA search per category: software, drivers and hidden items.
    ' BrowseOnly rows are kept and reported, not dropped.
    Private ReadOnly _wuaCategories As String(,) = {
        {"Software", "IsInstalled=0 and IsHidden=0 and Type='Software'"},
        {"Driver",   "IsInstalled=0 and IsHidden=0 and Type='Driver'"},
        {"Hidden",   "IsInstalled=0 and IsHidden=1"}
    }

    Private Function AppendError(existing As String, addition As String) As String
        If String.IsNullOrEmpty(existing) Then
            Return addition
        End If
        Return existing & "; " & addition
    End Function

    ''' <summary>
    ''' Idempotently registers the Microsoft Update service
    ''' (7971F918-A847-4430-9279-4A52D1EFE18D) on the agent so WUA queries
    ''' include more than in-box Windows content. Wrapped: a failure must not
    ''' abort the scan.
    ''' </summary>
    Private Sub TryRegisterMicrosoftUpdate()
        Try
            Dim usm As WUApiLib.UpdateServiceManager =
                CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("F8D253D9-89A4-4DAA-87B6-1168369F0B21"))), WUApiLib.UpdateServiceManager)
            For Each svc As WUApiLib.IUpdateService In usm.Services
                If String.Equals(svc.ServiceID, "7971f918-a847-4430-9279-4a52d1efe18d", StringComparison.OrdinalIgnoreCase) Then
                    AgentLog("WindowsUpdateScanner: Microsoft Update already registered")
                    Return
                End If
            Next
            usm.AddService2("7971f918-a847-4430-9279-4a52d1efe18d", 7, "")
            AgentLog("WindowsUpdateScanner: registered Microsoft Update service")
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: MU registration skipped — {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Names the WU server selection of an IUpdateSearcher for diagnostics
    ''' (0=Default,1=ManagedServer,2=WindowsUpdate,3=Others).
    ''' </summary>
    Private Function ServerSelectionName(sel As Integer) As String
        Select Case sel
            Case 0 : Return "Default"
            Case 1 : Return "WSUS/ManagedServer"
            Case 2 : Return "WindowsUpdate"
            Case 3 : Return "Others"
            Case Else : Return $"Unknown({sel})"
        End Select
    End Function

    ''' <summary>
    ''' Scans both Windows Update (WUA) and winget for missing patches.
    ''' WUA search: one search per <see cref="_wuaCategories"/> category
    ''' (software, drivers, hidden items); BrowseOnly updates are kept. The
    ''' winget section emits one row per upgrade under a "WINGET::" ID prefix,
    ''' or one "WINGET::MISSING" sentinel when winget itself isn't installed
    ''' so the dashboard can show that third-party patching is disabled.
    ''' </summary>
    Private Function RunScan() As List(Of MissingUpdate)
        Dim all As New List(Of MissingUpdate)()

        ' ── Windows Update pass ─────────────────────────────────────────────
        Try
            Dim session As WUApiLib.UpdateSession = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("4CB43D7F-7EEE-4906-8698-60DA1C38F2FE"))), WUApiLib.UpdateSession)
            session.ClientApplicationID = "RemoteControlAgent"
            ' Register Microsoft Update so searches cover more than in-box
            ' content; a no-op once registered.
            TryRegisterMicrosoftUpdate()
            Dim searcher As WUApiLib.IUpdateSearcher = session.CreateUpdateSearcher()
            ' Log the update source (e.g. an internal WSUS server).
            AgentLog($"WindowsUpdateScanner: update source = {ServerSelectionName(searcher.ServerSelection)}")

            ' Log the reboot-pending state reported by WUA's SystemInformation.
            Try
                Dim sysInfo As WUApiLib.SystemInformation =
                    CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("C01B9BA0-BEA7-41BA-B604-D0A36F469133"))), WUApiLib.SystemInformation)
                AgentLog($"WindowsUpdateScanner: RebootRequired = {sysInfo.RebootRequired}")
            Catch ex As Exception
                AgentLog($"WindowsUpdateScanner: SystemInformation unavailable — {ex.Message}")
            End Try

            ' --- Per-category search; every row is reported and counted ---
            Dim swCount As Integer = 0
            Dim drvCount As Integer = 0
            Dim hiddenCount As Integer = 0
            Dim browseOnlyCount As Integer = 0

            For idx As Integer = 0 To _wuaCategories.GetUpperBound(0)
                Dim category As String = _wuaCategories(idx, 0)
                Dim filter As String = _wuaCategories(idx, 1)
                Try
                    AgentLog($"WindowsUpdateScanner: search [{category}]: {filter}")
                    Dim result As WUApiLib.ISearchResult = searcher.Search(filter)
                    AgentLog($"WindowsUpdateScanner:   [{category}] found {result.Updates.Count}")

                    For i As Integer = 0 To result.Updates.Count - 1
                        Dim upd As WUApiLib.IUpdate = result.Updates(i)
                        Dim isHidden As Boolean = (category = "Hidden")

                        ' BrowseOnly is read through IUpdate5. BrowseOnly rows
                        ' are kept and reported, and counted for diagnostics.
                        ' Safe cast: a live update without IUpdate5 must never fault the scan.
                        Dim isBrowseOnly As Boolean = False
                        Dim upd5 As WUApiLib.IUpdate5 = TryCast(upd, WUApiLib.IUpdate5)
                        If upd5 IsNot Nothing Then isBrowseOnly = upd5.BrowseOnly
                        If isBrowseOnly Then browseOnlyCount += 1

                        If category = "Software" Then
                            swCount += 1
                        ElseIf category = "Driver" Then
                            drvCount += 1
                        ElseIf category = "Hidden" Then
                            hiddenCount += 1
                        End If

                        all.Add(New MissingUpdate() With {
                            .UpdateID = upd.Identity.UpdateID,
                            .Title = upd.Title,
                            .Description = upd.Description,
                            .Category = category,
                            .IsBrowseOnly = isBrowseOnly,
                            .IsHidden = isHidden
                        })

                    Next
                Catch ex As Exception
                    AgentLog($"WindowsUpdateScanner:   [{category}] search failed — {ex.Message}")
                End Try
            Next

            ' Per-category totals for diagnostics.
            AgentLog($"WindowsUpdateScanner: WUA totals — software={swCount} drivers={drvCount} hidden={hiddenCount} browseOnly={browseOnlyCount} installable={all.Count}")
        Catch ex As COMException
            AgentLog($"WindowsUpdateScanner: WUA COM error ({ex.ErrorCode:X8}) — {ex.Message}")
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: WUA scan error — {ex.Message}")
        End Try

        ' ── Winget pass ─────────────────────────────────────────────────────
        Try
            Dim wingetList = RunWingetScan()
            all.AddRange(wingetList)
            AgentLog($"WindowsUpdateScanner: winget found {wingetList.Count} upgrade(s)")
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: winget scan skipped — {ex.Message}")
        End Try

        Return all
    End Function

#Region "Winget (third-party patching)"

    ' ID prefix of winget rows, and the sentinel ID reported when winget is
    ' not installed.
    Private Const WingetPrefix As String = "WINGET::"
    Private Const WingetMissingId As String = "WINGET::MISSING"

    ''' <summary>
    ''' Resolves winget.exe path. Tries, in order:
    '''  1. HKLM App Paths \App Paths\winget.exe
    '''  2. Provisioned WindowsApps under %ProgramFiles%\WindowsApps\Microsoft.DesktopAppInstaller_*_x64__*\
    '''  3. Each user profile's AppData\Local\Microsoft\WindowsApps folder
    ''' Returns Nothing if winget isn't available.
    ''' </summary>
    Private Function GetWingetPath() As String
        Try
            ' 1. Registry App Paths
            '    HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\winget.exe
            Dim appPathsMatch = TryGetWingetPathFromAppPaths()
            If Not String.IsNullOrEmpty(appPathsMatch) AndAlso IO.File.Exists(appPathsMatch) Then
                AgentLog($"WindowsUpdateScanner: winget found via App Paths registry at {appPathsMatch}")
                Return appPathsMatch
            End If

            ' 2. Provisioned WindowsApps under %ProgramFiles%\WindowsApps
            '    Microsoft.DesktopAppInstaller_<ver>_x64__<pub>\winget.exe
            Dim provisioned = FindWingetUnderWindowsApps(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
            If provisioned IsNot Nothing Then
                AgentLog($"WindowsUpdateScanner: winget found at {provisioned}")
                Return provisioned
            End If

            ' 3. Per-user WindowsApps folders
            Try
                Dim usersRoot = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System), "..", "..", "Users")
                usersRoot = IO.Path.GetFullPath(usersRoot)
                If IO.Directory.Exists(usersRoot) Then
                    For Each userDir In IO.Directory.GetDirectories(usersRoot)
                        Dim candidate = IO.Path.Combine(userDir, "AppData", "Local", "Microsoft", "WindowsApps", "winget.exe")
                        If IO.File.Exists(candidate) Then
                            AgentLog($"WindowsUpdateScanner: winget found in user profile at {candidate}")
                            Return candidate
                        End If
                    Next
                End If
            Catch
                ' User-directory enumeration is best-effort; ignore I/O errors.
            End Try

            Return Nothing
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: GetWingetPath error — {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Probes the WindowsApps directory for any Microsoft.DesktopAppInstaller
    ''' (i.e. winget) install. There may be several version subfolders; the
    ''' highest-sorting folder name is tried first.
    ''' </summary>
    Private Function FindWingetUnderWindowsApps(programFiles As String) As String
        If String.IsNullOrEmpty(programFiles) Then Return Nothing
        Dim windowsApps = IO.Path.Combine(programFiles, "WindowsApps")
        If Not IO.Directory.Exists(windowsApps) Then Return Nothing

        Dim candidates As String()
        Try
            candidates = IO.Directory.GetDirectories(windowsApps, "Microsoft.DesktopAppInstaller_*_x64__*")
        Catch
            Return Nothing
        End Try
        If candidates Is Nothing OrElse candidates.Length = 0 Then Return Nothing

        ' Highest folder name first
        Array.Sort(candidates)
        Array.Reverse(candidates)
        For Each dir As String In candidates
            Dim exe = IO.Path.Combine(dir, "winget.exe")
            If IO.File.Exists(exe) Then Return exe
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads winget.exe path from the HKLM App Paths key. Returns Nothing
    ''' if the key isn't present.
    ''' </summary>
    Private Function TryGetWingetPathFromAppPaths() As String
        Try
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\winget.exe")
                If key Is Nothing Then Return Nothing
                Dim defaultValue = TryCast(key.GetValue(""), String)
                If String.IsNullOrEmpty(defaultValue) Then Return Nothing
                Return defaultValue.Trim(""""c)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Function IsWingetAvailable() As Boolean
        Return GetWingetPath() IsNot Nothing
    End Function

    ''' <summary>
    ''' Runs `winget upgrade --include-unknown --accept-source-agreements --source winget`
    ''' and parses the output table by fixed column slices, one row per
    ''' package. If winget itself isn't installed we emit a single
    ''' <see cref="WingetMissingId"/> sentinel — the dashboard renders this as
    ''' a third-party patching warning row.
    ''' </summary>
    Private Function RunWingetScan() As List(Of MissingUpdate)
        If Not IsWingetAvailable() Then
            AgentLog("WindowsUpdateScanner: winget not found — returning sentinel warning")
            Return New List(Of MissingUpdate) From {
                New MissingUpdate() With {
                    .UpdateID = WingetMissingId,
                    .Title = "Winget Package Manager Missing",
                    .Description = "App Installer is not installed on this endpoint. Third-party patching is disabled."
                }
            }
        End If

        Dim wingetExe = GetWingetPath()

        Dim psi = New ProcessStartInfo(wingetExe, "upgrade --include-unknown --accept-source-agreements --source winget")
        psi.CreateNoWindow = True
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardOutputEncoding = System.Text.Encoding.UTF8
        psi.StandardErrorEncoding = System.Text.Encoding.UTF8
        ' Stay out of C:\WINDOWS\system32 — winget should never need to find tools there.
        psi.WorkingDirectory = System.IO.Path.GetTempPath()

        Dim output As String = ""
        Using proc = Diagnostics.Process.Start(psi)
            If proc Is Nothing Then Return New List(Of MissingUpdate)()
            Dim outTask = proc.StandardOutput.ReadToEndAsync()
            Dim errTask = proc.StandardError.ReadToEndAsync()
            If Not proc.WaitForExit(60000) Then
                Try : proc.Kill(True) : Catch : End Try
                AgentLog("WindowsUpdateScanner: winget scan timed out after 60s, killed")
                Return New List(Of MissingUpdate)()
            End If
            output = WaitForText(outTask)
            Dim errText As String = WaitForText(errTask)
            If Not String.IsNullOrEmpty(errText) AndAlso errText.Trim().Length > 0 Then
                AgentLog($"WindowsUpdateScanner: winget scan stderr: {Truncate(errText.Trim(), 240)}")
            End If
        End Using

        Return ParseWingetUpgradeTable(output)
    End Function

    ''' <summary>
    ''' Parses winget's ASCII upgrade table by fixed column slices. The
    ''' separator line (all '-' plus spaces) marks the table; the header line
    ''' above it defines the column boundaries, one at the start of each
    ''' label, and names the columns. Title
    ''' and ID slices are taken at those boundaries so multi-word names never
    ''' bleed. Output: one MissingUpdate per row, IDs prefixed with "WINGET::".
    ''' </summary>
    Friend Function ParseWingetUpgradeTable(output As String) As List(Of MissingUpdate)
        Dim results As New List(Of MissingUpdate)()
        If String.IsNullOrEmpty(output) Then Return results

        ' Normalize CRLF and split lines
        Dim lines = output.Replace(vbCrLf, vbLf).Split(CChar(vbLf))

        ' Find the separator (the line of dashes + spaces between header and data)
        Dim dashLine As Integer = -1
        For i As Integer = 0 To lines.Length - 1
            Dim t = lines(i).Trim()
            If t.Length >= 3 AndAlso t.All(Function(c) c = "-"c OrElse c = " "c) AndAlso t.IndexOf("-"c) >= 0 Then
                dashLine = i
                Exit For
            End If
        Next

        If dashLine < 1 Then
            AgentLog("WindowsUpdateScanner: ParseWingetUpgradeTable found no separator line")
            Return results
        End If

        ' Header line sits one line above the separator
        Dim headerLine As String = lines(dashLine - 1)

        ' Compute column boundaries from the header line: winget's separator is one unbroken dash
        ' run, so each label is one column, starting at the label's offset.
        Dim colStarts As New List(Of Integer)()
        Dim cursor As Integer = 0
        While cursor < headerLine.Length
            If headerLine(cursor) <> " "c Then
                colStarts.Add(cursor)
                While cursor < headerLine.Length AndAlso headerLine(cursor) <> " "c
                    cursor += 1
                End While
            Else
                cursor += 1
            End If
        End While

        If colStarts.Count < 2 Then
            AgentLog($"WindowsUpdateScanner: only {colStarts.Count} columns in header — bailing")
            Return results
        End If

        ' Labels for each column, sliced at the exact column boundaries.
        Dim colLabels As New List(Of String)()
        For col As Integer = 0 To colStarts.Count - 1
            Dim startIdx As Integer = colStarts(col)
            Dim endIdx As Integer = If(col + 1 < colStarts.Count, colStarts(col + 1), Integer.MaxValue)
            If startIdx >= headerLine.Length Then
                colLabels.Add("")
                Continue For
            End If
            Dim toIdx As Integer = Math.Min(endIdx, headerLine.Length)
            colLabels.Add(headerLine.Substring(startIdx, toIdx - startIdx).Trim())
        Next

        ' Find the Id column by its header label (case-insensitive).
        Dim idIdx As Integer = -1
        For col As Integer = 0 To colLabels.Count - 1
            If String.Equals(colLabels(col), "Id", StringComparison.OrdinalIgnoreCase) Then
                idIdx = col
                Exit For
            End If
        Next
        If idIdx < 0 Then idIdx = 1 ' canonical winget output is: Name | Id | ...

        If idIdx >= colStarts.Count Then Return results

        ' Walk data rows below the separator until the first blank line.
        For i As Integer = dashLine + 1 To lines.Length - 1
            Dim rowRaw As String = lines(i)
            Dim t = rowRaw.Trim()
            If t.Length = 0 Then Exit For ' blank line = end of table
            If t.StartsWith("-"c) Then Continue For ' stray separator duplicate
            ' Stop at a row that ends before the first column
            If colStarts(0) >= rowRaw.Length Then Exit For

            ' Slice by explicit column start→end (end = next column's start, or
            ' end-of-line) so each slice can never bleed into the next column:
            '   Title = [col 0 start .. col 1 start)
            '   ID    = [idIdx start .. idIdx+1 start)   (idIdx defaults to 1)
            Dim titleStart As Integer = colStarts(0)
            Dim titleEnd As Integer = colStarts(1)
            Dim title As String = SafeSubstring(rowRaw, titleStart, titleEnd).Trim()

            Dim idStart As Integer = colStarts(idIdx)
            Dim idEnd As Integer = If(idIdx + 1 < colStarts.Count, colStarts(idIdx + 1), Integer.MaxValue)
            Dim rawId As String = SafeSubstring(rowRaw, idStart, idEnd).Trim()

            If String.IsNullOrWhiteSpace(title) OrElse String.IsNullOrWhiteSpace(rawId) OrElse
               rawId.StartsWith("-"c) OrElse title.StartsWith("-"c) Then
                Continue For
            End If

            results.Add(New MissingUpdate() With {
                .UpdateID = WingetPrefix & rawId,
                .Title = title,
                .Description = "Third-party update via winget"
            })
        Next
        Return results
    End Function

    ' Line slice tolerant of rows that end before the separator's column
    ' offsets. Returns empty string instead of throwing.
    Private Function SafeSubstring(line As String, startIdx As Integer, endIdx As Integer) As String
        If line Is Nothing OrElse startIdx >= line.Length Then Return ""
        Dim toIdx As Integer = Math.Min(endIdx, line.Length)
        If toIdx <= startIdx Then Return ""
        Return line.Substring(startIdx, toIdx - startIdx)
    End Function

#End Region

#Region "Install"

    ''' <summary>
    ''' Structured outcome of a patch install, so failures reach the
    ''' dashboard. RebootRequired is aggregated across both engines.
    ''' TotalWindows vs MatchedWindows shows requested updates that the
    ''' endpoint's WUA catalog no longer offers.
    ''' </summary>
    Public Class InstallResult
        Public Property MatchedWindows As Integer = 0
        Public Property TotalWindows As Integer = 0
        Public Property MatchedWinget As Integer = 0
        Public Property TotalWinget As Integer = 0
        Public Property RebootRequired As Boolean = False
        ' Per-engine failure detail.
        Public Property ErrorMessage As String = ""
    End Class

    Private Class EngineResult
        Public Property Matched As Integer = 0
        Public Property RebootRequired As Boolean = False
        Public Property ErrorMessage As String = ""
    End Class

    ' True while an install is in progress on this agent, so a duplicate
    ' request can't start a second concurrent install. The lock only wraps
    ' the flag, never the (multi-minute) install work.
    Private _installLock As New Object()
    Private _installBusy As Boolean = False

    ''' <summary>
    ''' Installs the requested update IDs. IDs carrying the "WINGET::" prefix
    ''' route to winget upgrade --id; all others through the WUA searcher.
    ''' After install, rescans and POSTs the refreshed inventory to the
    ''' dashboard. Failures are returned in the InstallResult.
    ''' </summary>
    Public Async Function InstallUpdatesAsync(updateIds As List(Of String), serverUrl As String, agentGuid As String, Optional connection As HubConnection = Nothing) As Task(Of InstallResult)
        Dim result As New InstallResult()
        If updateIds Is Nothing Then updateIds = New List(Of String)()

        ' Reject a second concurrent install; the flag is cleared on every
        ' exit path of the install below.
        SyncLock _installLock
            If _installBusy Then
                AgentLog("WindowsUpdateScanner: InstallUpdatesAsync rejected — another install is already in progress")
                result.ErrorMessage = "Another install is already in progress on this agent — wait for it to finish before starting another."
                Return result
            End If
            _installBusy = True
        End SyncLock

        Try
            Return Await InstallUpdatesCoreAsync(updateIds, serverUrl, agentGuid, result, connection)
        Finally
            SyncLock _installLock
                _installBusy = False
            End SyncLock
        End Try
    End Function

    Private Async Function InstallUpdatesCoreAsync(updateIds As List(Of String), serverUrl As String, agentGuid As String, result As InstallResult, Optional connection As HubConnection = Nothing) As Task(Of InstallResult)

        ' Survive a log-off: persist the requested IDs so a later session can
        ' resume. The file is cleared once the install completes (whatever
        ' the outcome).
        SavePendingUpdates(updateIds)

        Try
            Dim wuaIds = updateIds.Where(Function(id) Not id.StartsWith(WingetPrefix)).ToList()
            Dim wingetIds = updateIds.Where(Function(id) id.StartsWith(WingetPrefix) AndAlso id <> WingetMissingId).ToList()

            ' Totals are what was requested per engine; the error text carries
            ' actual engine failures.
            result.TotalWindows = wuaIds.Count
            result.TotalWinget = wingetIds.Count

            ' Both engines run on a background thread.
            Await Task.Run(Sub()
                               Dim needsReboot As Boolean = False

                               ' --- WUA phase ---
                               If wuaIds.Count > 0 Then
                                   Dim w As EngineResult = RunWuaInstall(wuaIds)
                                   result.MatchedWindows = w.Matched
                                   result.RebootRequired = result.RebootRequired OrElse w.RebootRequired
                                   needsReboot = w.RebootRequired
                                   If Not String.IsNullOrEmpty(w.ErrorMessage) Then
                                       result.ErrorMessage = AppendError(result.ErrorMessage, "WUA: " & w.ErrorMessage)
                                   End If
                               End If

                               ' --- Winget phase ---
                               If wingetIds.Count > 0 Then
                                   Dim g As EngineResult = RunWingetInstall(wingetIds)
                                   result.MatchedWinget = g.Matched
                                   result.RebootRequired = result.RebootRequired OrElse g.RebootRequired
                                   If Not String.IsNullOrEmpty(g.ErrorMessage) Then
                                       result.ErrorMessage = AppendError(result.ErrorMessage, "Winget: " & g.ErrorMessage)
                                   End If
                                   If g.RebootRequired AndAlso Not needsReboot Then
                                       ' Only winget left a reboot pending: schedule the restart here.
                                       ' When WUA also required one, the WUA pass already scheduled it.
                                       TrySchedulePostInstallReboot("winget post-install")
                                   End If
                               End If
                           End Sub)

        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner.InstallUpdatesAsync: unhandled error — {ex.Message}")
            result.ErrorMessage = AppendError(result.ErrorMessage, ex.Message)
        End Try

        ClearPendingUpdates()

        ' --- Post-install rescan & POST (always posts) ---
        Await ScanAndUploadAsync(serverUrl, agentGuid, connection)

        Return result
    End Function

#End Region

    Private ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(60)}

    ''' <summary>
    ''' Checks for a pending-updates file left by an interrupted session. If
    ''' found, rescans; the IDs that are still missing are installed again,
    ''' otherwise the inventory is re-uploaded.
    ''' </summary>
    Public Async Function ResumeIfPendingAsync(serverUrl As String, agentGuid As String, Optional connection As HubConnection = Nothing) As Task
        If Not IO.File.Exists(PendingUpdatesPath) Then Return

        Try
            Dim json As String = IO.File.ReadAllText(PendingUpdatesPath)
            Dim ids = JsonConvert.DeserializeObject(Of List(Of String))(json)
            If ids Is Nothing OrElse ids.Count = 0 Then
                ClearPendingUpdates()
                Return
            End If

            AgentLog($"WindowsUpdateScanner: found {ids.Count} pending update(s) from previous session — rescanning")

            ' Drop the pending IDs that are no longer missing.
            Dim missingList = Await Task.Run(Function() RunScan())

            Dim missingIds As New HashSet(Of String)(
                missingList.Select(Function(u) u.UpdateID),
                StringComparer.OrdinalIgnoreCase
            )

            Dim remaining = ids.Where(Function(id) missingIds.Contains(id)).ToList()
            If remaining.Count = 0 Then
                AgentLog("WindowsUpdateScanner: all pending updates already installed — clearing file")
                ClearPendingUpdates()
                Await ScanAndUploadAsync(serverUrl, agentGuid, connection)
                Return
            End If

            AgentLog($"WindowsUpdateScanner: {remaining.Count} of {ids.Count} update(s) still needed — resuming install")
            Await InstallUpdatesAsync(remaining, serverUrl, agentGuid, connection)
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: resume failed — {ex.Message}")
            ClearPendingUpdates()
        End Try
    End Function

    ''' <summary>
    ''' Performs a full scan, POSTs the results to the dashboard, and then
    ''' invokes NotifyScanComplete on the SignalR hub so the dashboard knows
    ''' to refresh its missing updates.
    ''' </summary>
    Public Async Function ScanAndUploadAsync(serverUrl As String, agentGuid As String, Optional connection As HubConnection = Nothing) As Task
        Try
            Dim missing = Await Task.Run(Function() RunScan())
            Dim json As String = JsonConvert.SerializeObject(missing)
            Await PostResultAsync(serverUrl, agentGuid, json)
            ' Tell the hub the scan is complete so the dashboard refreshes.
            If connection IsNot Nothing Then
                Await connection.InvokeAsync("NotifyScanComplete", agentGuid)
            End If
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: unhandled error — {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' One-shot scan that returns JSON rows of (Source, PatchId, Title):
    ''' Source is "Winget" or "Windows", and PatchId is the update ID without
    ''' the winget prefix.
    ''' </summary>
    Public Async Function ScanForPatchReportAsync() As Task(Of String)
        Dim missing As List(Of MissingUpdate) = Await Task.Run(Function() RunScan())
        Dim projected = missing.Select(Function(u) New With {
            .Source = If(u.UpdateID IsNot Nothing AndAlso u.UpdateID.StartsWith(WingetPrefix), "Winget", "Windows"),
            .PatchId = If(u.UpdateID IsNot Nothing AndAlso u.UpdateID.StartsWith(WingetPrefix),
                          u.UpdateID.Substring(WingetPrefix.Length),
                          u.UpdateID),
            .Title = u.Title
        }).ToList()
        Return JsonConvert.SerializeObject(projected)
    End Function

    ''' <summary>
    ''' POSTs the scan results as JSON to the server's upload-inventory
    ''' endpoint, on the scheme and host of serverUrl.
    ''' </summary>
    Private Async Function PostResultAsync(serverUrl As String, agentGuid As String, json As String) As Task
        Try
            Dim uri As New Uri(serverUrl)
            Dim baseUrl As String = $"{uri.Scheme}://{uri.Authority}"
            Dim uploadUrl As String = $"{baseUrl}/api/upload-inventory/{agentGuid}"
            Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
            Dim resp = Await _http.PostAsync(uploadUrl, content)
            If resp.IsSuccessStatusCode Then
                AgentLog($"WindowsUpdateScanner: inventory uploaded to {uploadUrl}")
            Else
                AgentLog($"WindowsUpdateScanner: server returned {CInt(resp.StatusCode)} for {uploadUrl}")
            End If
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: POST failed — {ex.Message}")
        End Try
    End Function

#Region "Patch install with failure reporting"

    Private Function IsRebootPending() As Boolean
        ' Three indicators, each read on its own: component servicing,
        ' Windows Update, and pending file renames.
        Try
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Component Based Servicing\RebootPending")
                If key IsNot Nothing Then Return True
            End Using
        Catch
        End Try
        Try
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired")
                If key IsNot Nothing Then Return True
            End Using
        Catch
        End Try
        Try
            Using key = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager")
                If key IsNot Nothing Then
                    Dim renamePending = key.GetValue("PendingFileRenameOperations")
                    If renamePending IsNot Nothing Then
                        Dim vals = TryCast(renamePending, String())
                        If vals IsNot Nothing AndAlso vals.Length > 0 Then Return True
                    End If
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    ' Coerces the awaited Task(Of String) result to a safe value.
    Private Function WaitForText(t As Task(Of String)) As String
        Try
            If t Is Nothing Then Return ""
            t.Wait(10000) ' bounded wait
            Return If(t.IsCompletedSuccessfully, t.Result, "")
        Catch
            Return ""
        End Try
    End Function

    Private Function Truncate(s As String, max As Integer) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return If(s.Length <= max, s, s.Substring(0, max) & "…")
    End Function

    ' winget exit codes that mean there was nothing to do; counted as success.
    Private Const WingetExit_NoApplicableUpgrade As Integer = -1978335189 ' 0x8A15002B
    Private Const WingetExit_PackageAlreadyAtLatest As Integer = -1978334966 ' 0x8A15010A
    Private Const WingetExit_NoInstalledItem As Integer = -1978335109 ' 0x8A15007B

    Private Function IsWingetSuccessNoOp(exitCode As Integer) As Boolean
        Return exitCode = WingetExit_NoApplicableUpgrade OrElse
               exitCode = WingetExit_PackageAlreadyAtLatest OrElse
               exitCode = WingetExit_NoInstalledItem
    End Function

    ''' <summary>
    ''' Runs a direct winget upgrade for each package ID, capturing the real
    ''' exit code and output. Failure details are returned in the
    ''' EngineResult's ErrorMessage. Matched counts successful upgrades and
    ''' "nothing to do" exit codes; IsWingetSuccessNoOp() distinguishes those
    ''' from actual failures.
    ''' </summary>
    Private Function RunWingetInstall(wingetIds As List(Of String)) As EngineResult
        Dim result As New EngineResult()

        Dim wingetPath = GetWingetPath()
        If wingetPath Is Nothing Then
            AgentLog("WindowsUpdateScanner: RunWingetInstall — winget not found, aborting")
            result.ErrorMessage = "winget not found on agent."
            Return result
        End If

        Dim failCount As Integer = 0
        Dim firstError As String = Nothing

        For Each directPackageId As String In wingetIds
            If directPackageId.StartsWith(WingetPrefix, StringComparison.OrdinalIgnoreCase) Then
                directPackageId = directPackageId.Substring(WingetPrefix.Length)
            End If
            directPackageId = directPackageId.Trim()
            If String.IsNullOrEmpty(directPackageId) Then Continue For

            Try
                AgentLog($"WindowsUpdateScanner: winget upgrading {directPackageId}")
                ' Arguments are passed one by one, so a package ID can't add options of its own.
                Dim psi = New ProcessStartInfo(wingetPath)
                For Each arg As String In New String() {"upgrade", "--id", directPackageId, "--exact", "--source", "winget", "--silent", "--disable-interactivity",
                                                        "--accept-package-agreements", "--accept-source-agreements"}
                    psi.ArgumentList.Add(arg)
                Next
                psi.CreateNoWindow = True
                psi.UseShellExecute = False
                psi.RedirectStandardOutput = True
                psi.RedirectStandardError = True
                ' Read winget's output as UTF-8.
                psi.StandardOutputEncoding = System.Text.Encoding.UTF8
                psi.StandardErrorEncoding = System.Text.Encoding.UTF8
                ' Stay out of C:\WINDOWS\system32 — winget should never need to find tools there.
                psi.WorkingDirectory = System.IO.Path.GetTempPath()

                Dim exitCode As Integer
                Dim stdoutText As String
                Dim stderrText As String
                Using proc = Diagnostics.Process.Start(psi)
                    If proc Is Nothing Then
                        failCount += 1
                        Continue For
                    End If
                    ' Bounded wait so a hung winget can't block the install pass.
                    Dim outTask = proc.StandardOutput.ReadToEndAsync()
                    Dim errTask = proc.StandardError.ReadToEndAsync()
                    If Not proc.WaitForExit(300000) Then ' 5 minutes
                        Try : proc.Kill(True) : Catch : End Try
                        AgentLog($"WindowsUpdateScanner: winget timed out after 5 minutes for {directPackageId} — killed")
                        failCount += 1
                        If firstError Is Nothing Then firstError = $"{directPackageId}: timed out after 5 minutes"
                        Continue For
                    End If
                    stdoutText = WaitForText(outTask)
                    stderrText = WaitForText(errTask)
                    ' Give the process a moment to finish exiting if it hasn't yet.
                    If Not proc.HasExited Then
                        proc.WaitForExit(5000)
                    End If
                    exitCode = -1
                    Try
                        exitCode = proc.ExitCode
                    Catch
                    End Try
                End Using

                Dim outputTrim As String = (If(stdoutText, "")).Trim()
                Dim errTrim As String = (If(stderrText, "")).Trim()
                AgentLog($"WindowsUpdateScanner: winget exit 0x{exitCode:X8} for {directPackageId}; " &
                         $"stdout={Truncate(outputTrim, 240)} stderr={Truncate(errTrim, 240)}")
                If exitCode = 0 Then
                    result.Matched += 1
                ElseIf IsWingetSuccessNoOp(exitCode) Then
                    ' Nothing to do for this package — terminal state, not a failure.
                    AgentLog($"WindowsUpdateScanner: winget no-op for {directPackageId} (exit 0x{exitCode:X8}) — counting as success")
                    result.Matched += 1
                Else
                    failCount += 1
                    If firstError Is Nothing Then
                        ' Prefer stderr, fall back to stdout summary.
                        Dim errDetail As String = If(errTrim.Length > 0, errTrim, If(outputTrim.Length > 0, outputTrim, $"exit code 0x{exitCode:X8}"))
                        firstError = $"{directPackageId}: {Truncate(errDetail.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(), 200)}"
                    End If
                End If
            Catch ex As Exception
                AgentLog($"WindowsUpdateScanner: winget install failed for {directPackageId} — {ex.Message}")
                failCount += 1
                If firstError Is Nothing Then firstError = $"{directPackageId}: {ex.Message}"
            End Try
        Next

        If failCount > 0 Then
            result.ErrorMessage = $"{failCount} of {wingetIds.Count} winget upgrade(s) failed" &
                If(firstError IsNot Nothing, $" — first error: {firstError}", " — check agent log for details.")
        End If

        ' Reboot-pending state after the winget pass
        If result.Matched > 0 AndAlso IsRebootPending() Then
            result.RebootRequired = True
            AgentLog("WindowsUpdateScanner: winget pass left a reboot pending — flagging RebootRequired")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the WUA category searches, picks the updates whose IDs were
    ''' requested, accepts their EULAs, then downloads and installs them.
    ''' Returns the matched count and any pending reboot; errors are returned
    ''' in ErrorMessage instead of being thrown.
    ''' </summary>
    Private Function RunWuaInstall(updateIds As List(Of String)) As EngineResult
        Dim result As New EngineResult()
        Try
            AgentLog($"WindowsUpdateScanner: WUA installing {updateIds.Count} update(s)")
            Dim session As WUApiLib.UpdateSession = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("4CB43D7F-7EEE-4906-8698-60DA1C38F2FE"))), WUApiLib.UpdateSession)
            session.ClientApplicationID = "RemoteControlAgent"
            ' Same Microsoft Update registration as the scan pass.
            TryRegisterMicrosoftUpdate()
            Dim searcher As WUApiLib.IUpdateSearcher = session.CreateUpdateSearcher()
            AgentLog($"WindowsUpdateScanner: install source = {ServerSelectionName(searcher.ServerSelection)}")

            ' Mirror the scan's three searches so the pending IDs are found
            ' even if an update moved between categories since the scan.
            Dim pendingSet As New HashSet(Of String)(updateIds, StringComparer.OrdinalIgnoreCase)
            Dim updatesToInstall As New WUApiLib.UpdateCollection()
            For idx As Integer = 0 To _wuaCategories.GetUpperBound(0)
                Dim category As String = _wuaCategories(idx, 0)
                Dim filter As String = _wuaCategories(idx, 1)
                Try
                    Dim searchResult As WUApiLib.ISearchResult = searcher.Search(filter)
                    For i As Integer = 0 To searchResult.Updates.Count - 1
                        Dim upd As WUApiLib.IUpdate = searchResult.Updates(i)
                        If pendingSet.Contains(upd.Identity.UpdateID) Then
                            If Not upd.EulaAccepted Then
                                Try
                                    upd.AcceptEula()
                                Catch ex As Exception
                                    AgentLog($"WindowsUpdateScanner: AcceptEula failed for {upd.Identity.UpdateID} — {ex.Message}")
                                End Try
                            End If
                            updatesToInstall.Add(upd)
                        End If
                    Next
                Catch ex As Exception
                    AgentLog($"WindowsUpdateScanner: install-search [{category}] failed — {ex.Message}")
                End Try
            Next

            ' Matched counts the updates found and attempted this round.
            result.Matched = updatesToInstall.Count
            If updatesToInstall.Count = 0 Then
                AgentLog("WindowsUpdateScanner: no matching WUA updates found")
                result.ErrorMessage = $"None of the {updateIds.Count} requested WUA update(s) matched what's currently available — the dashboard data may be stale; rescan and try again."
                Return result
            End If
            AgentLog($"WindowsUpdateScanner: matched {updatesToInstall.Count} of {updateIds.Count} requested update(s)")

            Dim downloader As WUApiLib.UpdateDownloader = session.CreateUpdateDownloader()
            downloader.Updates = updatesToInstall
            Dim dlResult As WUApiLib.IDownloadResult = downloader.Download()
            AgentLog($"WindowsUpdateScanner: WUA download result = {CInt(dlResult.ResultCode)}")
            ' 4 (orcFailed) and 5 (orcAborted) mean the operation did not complete.
            If CInt(dlResult.ResultCode) >= 4 Then result.ErrorMessage = $"WUA download ended with result code {CInt(dlResult.ResultCode)}"

            Dim installer As WUApiLib.IUpdateInstaller = session.CreateUpdateInstaller()
            installer.Updates = updatesToInstall
            Dim installResult As WUApiLib.IInstallationResult = installer.Install()
            AgentLog($"WindowsUpdateScanner: WUA install result = {CInt(installResult.ResultCode)}, RebootRequired = {installResult.RebootRequired}")
            If CInt(installResult.ResultCode) >= 4 Then result.ErrorMessage = $"WUA install ended with result code {CInt(installResult.ResultCode)}"

            ' Reboot-pending state
            result.RebootRequired = installResult.RebootRequired
            If installResult.RebootRequired Then
                AgentLog("WindowsUpdateScanner: reboot required — scheduling restart in 10 minutes")
                Diagnostics.Process.Start("shutdown.exe", "/r /t 600 /c ""IT Patching Complete. Your computer will restart in 10 minutes. Please save your work.""")
            End If
        Catch ex As COMException
            AgentLog($"WindowsUpdateScanner: WUA COM error ({ex.ErrorCode:X8}) — {ex.Message}")
            result.ErrorMessage = $"WUA COM error 0x{ex.ErrorCode:X8}: {ex.Message}"
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: WUA install error — {ex.Message}")
            result.ErrorMessage = ex.Message
        End Try
        Return result
    End Function

    Private Sub TrySchedulePostInstallReboot(reason As String)
        Try
            AgentLog($"WindowsUpdateScanner: scheduling restart in 10 minutes ({reason})")
            Diagnostics.Process.Start("shutdown.exe", "/r /t 600 /c ""IT Patching Complete. Your computer will restart in 10 minutes. Please save your work.""")
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: shutdown scheduling failed: {ex.Message}")
        End Try
    End Sub

    Private Sub AgentLog(msg As String)
        If Not Program.LoggingEnabled Then Return
        Try
            Dim dir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RemoteControlAgent")
            Dim path As String = IO.Path.Combine(dir, "agent.log")
            IO.Directory.CreateDirectory(dir)
            IO.File.AppendAllText(path, $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {msg}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    ' ============================================================================
    '  Pending-updates persistence (log-off resilience)
    ' ============================================================================
    ' The requested update IDs are saved to a small JSON file during an
    ' install, so that an interrupted session can resume (install if needed)
    ' or re-scan and re-POST to the inventory endpoint.
    Private ReadOnly PendingUpdatesPath As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "RemoteControlAgent", "pending_updates.json")

    Private Sub SavePendingUpdates(updateIds As List(Of String))
        Try
            Dim dir As String = IO.Path.GetDirectoryName(PendingUpdatesPath)
            IO.Directory.CreateDirectory(dir)
            IO.File.WriteAllText(PendingUpdatesPath, JsonConvert.SerializeObject(updateIds))
            AgentLog($"WindowsUpdateScanner: saved {updateIds.Count} pending update(s) to disk")
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: failed to save pending updates — {ex.Message}")
        End Try
    End Sub

    Private Sub ClearPendingUpdates()
        Try
            If IO.File.Exists(PendingUpdatesPath) Then
                IO.File.Delete(PendingUpdatesPath)
                AgentLog("WindowsUpdateScanner: cleared pending updates file")
            End If
        Catch ex As Exception
            AgentLog($"WindowsUpdateScanner: failed to clear pending updates — {ex.Message}")
        End Try
    End Sub

#End Region

End Module
