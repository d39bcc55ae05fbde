Imports System.Diagnostics.Eventing.Reader
Imports System.Management

Public Module DefenderManager

    ' Lookback window for the event-log read (most recent scans / quarantines).
    ' Defender's own log retention is typically 30 days; we only need the
    ' most-recent window. 90 days captures a typical scan cadence with a
    ' comfortable margin; below this size the read finishes in milliseconds
    ' on a healthy event log.
    Private Const EventLogLookbackMs As Long = 90L * 24 * 60 * 60 * 1000

    ''' <summary>Gather threat history from MSFT_MpThreat (current state)
    ''' and MSFT_MpThreatDetection (which carries the file paths Defender
    ''' resolved the threat to). We JOIN the two lists by ThreatID so an
    ''' operator looking at a single row sees both the threat name and the
    ''' path(es) without having to cross-reference. Sorted newest →
    ''' oldest by detection time.</summary>
    Private Function GatherThreatsWithDetectionResources() As List(Of DefenderThreatHistoryItem)
        Dim list As New List(Of DefenderThreatHistoryItem)()
        Try
            Dim scope As New ManagementScope("\\.\root\Microsoft\Windows\Defender")
            scope.Connect()

            ' Detection details (where the file actually lives).
            Dim detectionsByThreatId As New Dictionary(Of Long, HashSet(Of String))()
            Try
                Using searcher As New ManagementObjectSearcher(scope,
                        New ObjectQuery("SELECT ThreatID, Resources FROM MSFT_MpThreatDetection"))
                    For Each item As ManagementObject In searcher.Get()
                        Using item
                            Dim threatId As Long = ReadLong(item, "ThreatID")
                            ' ReadLong returns 0 for a missing or unparseable ID, so 0 cannot key
                            ' the join and is skipped. Threats with ID 0 therefore get no paths.
                            If threatId = 0 Then Continue For
                            Dim paths As HashSet(Of String) = Nothing
                            If Not detectionsByThreatId.TryGetValue(threatId, paths) Then
                                ' The set is case-insensitive, so the same path reported with
                                ' different casing appears once.
                                paths = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                detectionsByThreatId(threatId) = paths
                            End If
                            ' Resources may arrive as a string array or as a single value; a
                            ' scalar is kept as one path.
                            Dim resources As String() = TryCast(item("Resources"), String())
                            If resources IsNot Nothing Then
                                For Each r In resources
                                    If Not String.IsNullOrWhiteSpace(r) Then paths.Add(r)
                                Next
                            Else
                                Dim raw As String = ReadString(item, "Resources")
                                If Not String.IsNullOrWhiteSpace(raw) Then paths.Add(raw)
                            End If
                        End Using
                    Next
                End Using
            Catch ex As Exception
                ' A failed detection read leaves the map empty. Threats are still listed, just
                ' without paths.
                AgentLog($"[Defender] MpThreatDetection enumeration failed: {ex.Message}")
            End Try

            ' Threat instances (current state, status, severity).
            Using searcher As New ManagementObjectSearcher(scope,
                    New ObjectQuery("SELECT * FROM MSFT_MpThreat"))
                For Each item As ManagementObject In searcher.Get()
                    Using item
                        Dim tid As Long = ReadLong(item, "ThreatID")
                        Dim matchedPaths As String = ""
                        Dim ph As HashSet(Of String) = Nothing
                        If detectionsByThreatId.TryGetValue(tid, ph) AndAlso ph.Count > 0 Then
                            ' Paths are joined with " | " in set enumeration order, which is not
                            ' sorted.
                            matchedPaths = String.Join(" | ", ph)
                        End If
                        list.Add(New DefenderThreatHistoryItem With {
                            .ThreatId = tid,
                            .ThreatName = ReadString(item, "ThreatName"),
                            .Severity = SeverityName(ReadInt(item, "SeverityID")),
                            .Category = CategoryName(ReadInt(item, "CategoryID")),
                            .Status = RollupStatusName(ReadInt(item, "RollupStatus")),
                            .Resources = matchedPaths,
                            .InitialDetectionTime = ReadDateTime(item, "InitialDetectionTime"),
                            .LastThreatStatusChangeTime = ReadDateTime(item, "LastThreatStatusChangeTime"),
                            .IsActive = ReadBool(item, "IsActive")
                        })
                    End Using
                Next
            End Using
        Catch ex As Exception
            ' Rows read before a failure are still returned.
            AgentLog($"[Defender] threat history gather failed: {ex.Message}")
        End Try
        ' The sort key is the last status change, or the first detection when that is missing.
        ' Rows with neither date sort last.
        Return list.OrderByDescending(Function(x) If(x.LastThreatStatusChangeTime, x.InitialDetectionTime)).ToList()
    End Function

    ''' <summary>
    ''' IDs not listed keep their raw number in the text so unmapped values stay visible.
    ''' CategoryName and RollupStatusName follow the same rule.
    ''' </summary>
    Private Function SeverityName(id As Integer) As String
        Select Case id
            Case 1 : Return "Low"
            Case 2 : Return "Moderate"
            Case 4 : Return "High"
            Case 5 : Return "Severe"
            Case Else : Return $"Unknown ({id})"
        End Select
    End Function

    Private Function CategoryName(id As Integer) As String
        Select Case id
            Case 1 : Return "Adware"
            Case 2 : Return "Spyware"
            Case 3 : Return "Password Stealer"
            Case 4 : Return "Trojan Downloader"
            Case 5 : Return "Worm"
            Case 6 : Return "Backdoor"
            Case 7 : Return "Remote Access Trojan"
            Case 8 : Return "Trojan"
            Case 10 : Return "Keylogger"
            Case 11 : Return "Dialer"
            Case 12 : Return "Monitoring Software"
            Case 13 : Return "Browser Modifier"
            Case 25 : Return "Remote Control Software"
            Case 27 : Return "Potentially Unwanted Software"
            Case 30 : Return "Exploit"
            Case 31 : Return "File-sharing Program"
            Case 32 : Return "Malware Creation Tool"
            Case 34 : Return "Tool"
            Case 36 : Return "Trojan (Denial of Service)"
            Case 37 : Return "Trojan Dropper"
            Case 42 : Return "Virus"
            Case 46 : Return "Behaviour-monitor Detection"
            Case 47 : Return "Vulnerability"
            Case 49 : Return "Enterprise Unwanted Software"
            Case 50 : Return "Ransomware"
            Case 51 : Return "Network Intrusion (HIPS)"
            Case Else : Return $"Other ({id})"
        End Select
    End Function

    Private Function RollupStatusName(id As Integer) As String
        Select Case id
            Case 1 : Return "Clean"
            Case 2 : Return "Quarantined"
            Case 3 : Return "Removed"
            Case 4 : Return "Allowed"
            Case 5 : Return "Blocked"
            Case 6 : Return "Quarantine Failed"
            Case 7 : Return "Remove Failed"
            Case 8 : Return "Allow Failed"
            Case 9 : Return "Abandoned"
            Case 10 : Return "Block Failed"
            Case Else : Return $"Unknown ({id})"
        End Select
    End Function

    ''' <summary>Read Defender scan history from the
    ''' Microsoft-Windows-Windows Defender/Operational event log. Defender
    ''' does NOT expose a WMI class for scan history, but it DOES emit
    ''' structured events for every scan start (1000), completion (1001),
    ''' stop (1002), or failure (1005). Each event contains the scan type
    ''' as text (Quick / Full / Custom), the user that initiated it
    ''' (SYSTEM for scheduled or remote-initiated, the interactive user
    ''' for manual ones), and the result. We pair start+complete events
    ''' to give operators a clean "scan history" view without needing to
    ''' poll MpCmdRun.exe.</summary>
    Private Function GatherScanHistoryFromEventLog() As List(Of DefenderScanHistoryItem)
        Dim scans As New List(Of DefenderScanHistoryItem)()
        ' Two-pass: collect the scan events with their timestamps, then
        ' pair each start with its matching complete. Defender's event log
        ' doesn't carry the scan ID directly. We use chronological
        ' pairing.
        Dim scanEvents As New List(Of Tuple(Of DateTime, Integer, String))()
        Try
            ' The lookback constant is a Long because 90 days in milliseconds is 7,776,000,000,
            ' which is past the Integer range. timediff compares against milliseconds, so only
            ' events created within the last 90 days pass.
            Dim query As String = "*[System[(EventID=1000 or EventID=1001 or EventID=1002 or EventID=1005) " _
                & $"and TimeCreated[timediff(@SystemTime) <= {EventLogLookbackMs}]]]"
            Dim q As New EventLogQuery("Microsoft-Windows-Windows Defender/Operational",
                PathType.LogName, query)
            Using reader As New EventLogReader(q)
                Dim evt As EventRecord = reader.ReadEvent()
                While evt IsNot Nothing
                    Using evt
                        ' Events without a timestamp cannot be placed in the chronological
                        ' pairing, so they are dropped.
                        If evt.TimeCreated.HasValue Then
                            ' Times are converted to UTC so that the sort and the running-scan
                            ' duration, which subtracts from DateTime.UtcNow, compare like with
                            ' like.
                            scanEvents.Add(Tuple.Create(
                                evt.TimeCreated.Value.ToUniversalTime(),
                                evt.Id,
                                ScanTypeFromEvent(evt)
                            ))
                        End If
                    End Using
                    evt = reader.ReadEvent()
                End While
            End Using
        Catch ex As Exception
            AgentLog($"[Defender] scan-history event-log read failed: {ex.Message}")
            ' A read failure returns an empty history. Events read before the failure are
            ' discarded rather than half-paired.
            Return scans
        End Try

        ' Pair start (1000) with the next complete (1001/1002/1005).
        ' A start followed by another start is rendered as an
        ' "Incomplete" row with no end time.
        scanEvents.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
        Dim pendingStart As DateTime? = Nothing
        Dim pendingType As String = ""
        For Each t In scanEvents
            If t.Item2 = 1000 Then
                If pendingStart.HasValue Then
                    ' Two starts in a row → previous one was incomplete.
                    scans.Add(New DefenderScanHistoryItem With {
                        .ScanType = pendingType,
                        .StartTime = pendingStart,
                        .EndTime = Nothing,
                        .DurationSeconds = 0,
                        .Result = "Incomplete"
                    })
                End If
                pendingStart = t.Item1
                pendingType = t.Item3
            Else
                ' Only 1000, 1001, 1002 and 1005 pass the query filter, so any non-start event
                ' other than 1001 or 1002 is a 1005 and is shown as Failed.
                Dim res As String = If(t.Item2 = 1001, "Completed",
                                      If(t.Item2 = 1002, "Stopped", "Failed"))
                ' A completion with no pending start takes its scan type from its own payload and
                ' gets no StartTime and a duration of 0, so orphaned completions still appear as
                ' rows.
                Dim scanTypeText As String = If(String.IsNullOrEmpty(pendingType), t.Item3, pendingType)
                Dim duration As Long = If(pendingStart.HasValue,
                    CLng((t.Item1 - pendingStart.Value).TotalSeconds), 0)
                scans.Add(New DefenderScanHistoryItem With {
                    .ScanType = scanTypeText,
                    .StartTime = pendingStart,
                    .EndTime = t.Item1,
                    .DurationSeconds = duration,
                    .Result = res
                })
                ' Clearing the pending start keeps a later orphan completion from pairing with a
                ' start that was already consumed.
                pendingStart = Nothing
                pendingType = ""
            End If
        Next

        ' Trailing unmatched start → scan still in progress.
        If pendingStart.HasValue Then
            ' A start still pending after the last event is reported as Running, with its duration
            ' measured to now: a start at 10:00:00Z read at 10:05:30Z gives 330 seconds.
            scans.Add(New DefenderScanHistoryItem With {
                .ScanType = pendingType,
                .StartTime = pendingStart,
                .EndTime = Nothing,
                .DurationSeconds = CLng((DateTime.UtcNow - pendingStart.Value).TotalSeconds),
                .Result = "Running"
            })
        End If

        ' Rows without a start time sort by their end time; newest rows come first.
        Return scans.OrderByDescending(Function(x) If(x.StartTime, x.EndTime)).ToList()
    End Function

    ' Pull the scan type out of a Defender scan event. The event payload's
    ' text differs: events keep the value under "Scan Type" either as a
    ' numeric ID (1=Quick, 2=Full, 3=Custom) or as a *string* —
    ' we map both back to the same TEXT. The empty-string fallback is a
    ' valid value the panel renders directly.
    Private Function ScanTypeFromEvent(evt As EventRecord) As String
        Try
            ' Direct property bag lookup avoids parsing the rendered
            ' message — robust against locale variations because the
            ' property is structural.
            If evt.Properties IsNot Nothing AndAlso evt.Properties.Count > 1 Then
                Dim raw = evt.Properties(1)?.Value
                If raw IsNot Nothing Then
                    Dim mapped = MapScanTypeText(raw.ToString())
                    ' A mapped value is taken only when mapping changed the text, meaning the
                    ' property held a recognised number or keyword. When the mapped text equals
                    ' the raw text (an unrecognised value, or one already reading exactly Quick,
                    ' Full or Custom), the XML lookup by field name runs instead.
                    If Not String.IsNullOrEmpty(mapped) AndAlso
                            Not mapped.Equals(raw.ToString(), StringComparison.Ordinal) Then
                        Return mapped
                    End If
                End If
            End If
        Catch
            ' Property access blew up on a syntactically-broken event.
            ' Fall through to the XML extraction.
        End Try
        ' Fallback: read the "Scan Type" data field from the event XML.
        Try
            Dim xml As String = evt.ToXml()
            ' The XML payload is namespaced; register the event namespace
            ' so the XPath query can find the "Scan Type" data block.
            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(xml)
            Dim nsMgr As New Xml.XmlNamespaceManager(doc.NameTable)
            nsMgr.AddNamespace("e", "http://schemas.microsoft.com/win/2004/08/events/event")
            For Each node As Xml.XmlNode In doc.SelectNodes("//e:EventData/e:Data", nsMgr)
                Dim attrName As String = node.Attributes?("Name")?.Value
                If attrName IsNot Nothing AndAlso attrName.Equals("Scan Type",
                        StringComparison.OrdinalIgnoreCase) Then
                    ' The first Data element named "Scan Type" wins. Unrecognised text comes back
                    ' trimmed.
                    Return MapScanTypeText(node.InnerText)
                End If
            Next
        Catch
        End Try
        ' An empty scan type lets the pairing step fall back to the completion event's own type.
        Return ""
    End Function

    Private Function MapScanTypeText(raw As String) As String
        If String.IsNullOrWhiteSpace(raw) Then Return ""
        Dim trimmed As String = raw.Trim()
        ' Numeric IDs are checked before the word search, so a bare "2" never reaches the
        ' substring tests.
        Select Case trimmed
            Case "1" : Return "Quick"
            Case "2" : Return "Full"
            Case "3" : Return "Custom"
        End Select
        ' This is a substring search, so "Quick Scan" maps to Quick. When the text contains more
        ' than one keyword, quick beats full and full beats custom.
        If trimmed.IndexOf("quick", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Quick"
        If trimmed.IndexOf("full", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Full"
        If trimmed.IndexOf("custom", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Custom"
        Return trimmed
    End Function

    ''' <summary>Read Defender exclusions from MSFT_MpPreference (the
    ''' running configuration). Exclusions are stored in the registry under
    ''' HKLM\SOFTWARE\Microsoft\Windows Defender\Exclusions, but reading
    ''' the registry key directly is restricted. MSFT_MpPreference returns
    ''' the merged active view as string-arrays — same data, without an
    ''' explicit registry read.</summary>
    Private Function GatherExclusionsFromWmi() As DefenderExclusionsReport
        ' Starting from empty lists lets ReadStringArray append directly, and a failed read still
        ' returns four empty lists rather than null.
        Dim report As DefenderExclusionsReport = EmptyExclusions()
        Try
            Dim scope As New ManagementScope("\\.\root\Microsoft\Windows\Defender")
            scope.Connect()
            Using searcher As New ManagementObjectSearcher(scope,
                    New ObjectQuery("SELECT * FROM MSFT_MpPreference"))
                ' If several instances are returned, their exclusions are appended into the same
                ' lists.
                For Each item As ManagementObject In searcher.Get()
                    Using item
                        ReadStringArray(item, "ExclusionPath", report.Paths)
                        ReadStringArray(item, "ExclusionExtension", report.Extensions)
                        ReadStringArray(item, "ExclusionProcess", report.Processes)
                        ReadStringArray(item, "ExclusionIpAddress", report.IpAddresses)
                    End Using
                Next
            End Using
        Catch ex As Exception
            AgentLog($"[Defender] exclusions gather failed: {ex.Message}")
        End Try
        Return report
    End Function

    ''' <summary>
    ''' Errors are swallowed per property, so one unreadable property does not stop the others. A
    ''' scalar value is added as one entry, and blank entries are skipped.
    ''' </summary>
    Private Sub ReadStringArray(item As ManagementObject, propName As String, target As List(Of String))
        Try
            Dim v = item(propName)
            If v Is Nothing Then Return
            Dim arr = TryCast(v, String())
            If arr IsNot Nothing Then
                target.AddRange(arr.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
            ElseIf Not String.IsNullOrWhiteSpace(v.ToString()) Then
                target.Add(v.ToString())
            End If
        Catch
        End Try
    End Sub

    Private Function EmptyExclusions() As DefenderExclusionsReport
        Return New DefenderExclusionsReport With {
            .Paths = New List(Of String)(),
            .Extensions = New List(Of String)(),
            .Processes = New List(Of String)(),
            .IpAddresses = New List(Of String)()
        }
    End Function

    ''' <summary>Synchronous Defender status gather. WMI-based primarily,
    ''' with a PowerShell Get-MpComputerStatus fallback for systems where
    ''' the MSFT_MpComputerStatus class is unreachable (e.g. Win 11 with
    ''' tamper protection blocking direct WMI ExecMethod calls). Fallback
    ''' costs ~150ms process spawn but populates the panel reliably.</summary>
    Private Function GatherStatusSync() As DefenderStatus
        ' Threats starts as an empty list so the serialized status always carries [] even when no
        ' detections are read.
        Dim result As New DefenderStatus With {
            .LastRefreshed = DateTime.UtcNow,
            .Threats = New List(Of ThreatInfo)()
        }

        ' Pull a rough "which AV is running" hint from SecurityCenter2 —
        ' surfaces the right product name when Defender is disabled and a
        ' third-party AV is the active solution. Non-fatal: we fall back
        ' to "Windows Defender" name when missing.
        Dim securityCenterProduct As SecurityProductInfo = TryQuerySecurityCenter2()
        If securityCenterProduct IsNot Nothing Then
            result.AntivirusProductName = securityCenterProduct.DisplayName
            result.RealTimeProtectionEnabled = securityCenterProduct.RealTimeEnabled
            ' 999 is the signature-age sentinel that DefenderStatus documents. SecurityCenter2
            ' only says up to date or not, so the age here is 0 or 999, never a real day count.
            result.AntivirusSignatureAge = If(securityCenterProduct.SignatureUpToDate, 0, 999)
        End If

        ' Only attempt the Defender WMI provider when either (a) AV name is
        ' already Defender-ish, or (b) SecurityCenter2 returned nothing
        ' (we need its fields too). Skips the WMI cost when a third-party
        ' AV is the active solution — we'd otherwise fail with "access
        ' denied" on machines where the Defender provider isn't installed.
        Dim isDefenderAV As Boolean = (securityCenterProduct IsNot Nothing) _
                AndAlso (securityCenterProduct.DisplayName.IndexOf("Defender", StringComparison.OrdinalIgnoreCase) >= 0)
        ' DisplayName comes from ReadString and is never Nothing, so IndexOf is safe here. The
        ' Defender provider is queried when SecurityCenter2 gave nothing or named a Defender
        ' product; a third-party name skips it.
        If securityCenterProduct Is Nothing OrElse isDefenderAV Then
            Try
                EnrichWithDefenderWmi(result)
                ' The default name is applied only after the provider read succeeded. A failed
                ' read leaves the name empty, which lets the PowerShell step run.
                If String.IsNullOrEmpty(result.AntivirusProductName) Then
                    result.AntivirusProductName = "Windows Defender"
                End If
            Catch ex As System.Management.ManagementException
                ' Provider errors are surfaced only when SecurityCenter2 also gave nothing.
                ' Otherwise its name and flags stand as the report.
                If securityCenterProduct Is Nothing Then
                    result.ErrorMessage = $"WMI: {ex.Message}"
                End If
            Catch ex As Runtime.InteropServices.COMException
                If securityCenterProduct Is Nothing Then
                    result.ErrorMessage = $"WMI COM error 0x{ex.HResult:X8}: {ex.Message}"
                End If
            Catch ex As UnauthorizedAccessException
                If securityCenterProduct Is Nothing Then
                    result.ErrorMessage = $"WMI access denied: {ex.Message}"
                End If
            Catch ex As Exception
                If securityCenterProduct Is Nothing Then
                    result.ErrorMessage = ex.Message
                End If
            End Try
        End If

        ' PowerShell fallback for the case where WMI is entirely
        ' unavailable but Defender is still running and returning real
        ' data. Tried when WMI didn't populate signature version OR the
        ' product name is still empty (WMI denied but SC2 also missed).
        If (String.IsNullOrEmpty(result.AntivirusProductName) OrElse
            String.IsNullOrEmpty(result.AntivirusSignatureVersion)) AndAlso
           TryQueryDefenderPowerShell(result) Then
            ' PowerShell sets these fields — clear any stale WMI error
            ' message since the fallback succeeded.
            result.ErrorMessage = ""
        End If

        ' Final safety net — if everything above failed to populate the
        ' core fields, surface a clear error so the panel doesn't render
        ' an empty modal with no explanation.
        If securityCenterProduct Is Nothing AndAlso String.IsNullOrEmpty(result.ErrorMessage) AndAlso
           String.IsNullOrEmpty(result.AntivirusProductName) Then
            ' Reached only when SecurityCenter2 gave nothing, no step recorded an error, and no
            ' name was set. This way the panel always has either a name or an error text.
            result.ErrorMessage =
                "No AV provider responded — SecurityCenter2, Defender WMI, " &
                "and PowerShell all empty."
        End If

        Return result
    End Function

    ''' <summary>Query the SecurityCenter2 WMI namespace for the
    ''' AntiVirusProduct class. Surfaces the AV product display name and
    ''' a coarse real-time signal that works even when Defender isn't
    ''' the active solution. Non-Defender-specific so the caller can
    ''' overlay Defender-WMI-enriched fields afterwards.</summary>
    Private Function TryQuerySecurityCenter2() As SecurityProductInfo
        Try
            Dim scope As New ManagementScope("\\.\root\SecurityCenter2")
            scope.Connect()
            Using searcher As New ManagementObjectSearcher(scope,
                    New ObjectQuery("SELECT * FROM AntiVirusProduct"))
                For Each item As ManagementObject In searcher.Get()
                    Using item
                        Dim displayName As String = ReadString(item, "displayName")
                        ' productState is a bitfield — byte 2 = provider,
                        ' byte 1 = real-time state, byte 0 = signature
                        ' status. 0x10 (decimal 16) / 0x11 (17) in byte 1
                        ' means real-time enabled.
                        Dim stateVal = item("productState")
                        Dim s As ULong = 0
                        If stateVal IsNot Nothing Then
                            ' A missing or unparseable productState leaves s at 0, which reads as
                            ' real-time off and signatures up to date.
                            ULong.TryParse(stateVal.ToString(), s)
                        End If
                        ' Worked example: 397312 is 0x061000, giving rtBits = 0x10 (real-time on)
                        ' and sigBits = 0x00 (up to date). 393472 is 0x060100, giving rtBits =
                        ' 0x01, so real-time reads as off.
                        Dim rtBits As Integer = CInt((s >> 8) And &HFFUL)
                        Dim sigBits As Integer = CInt(s And &HFFUL)
                        Dim rt As Boolean = (rtBits = &H10 OrElse rtBits = &H11)
                        Dim sigOk As Boolean = (sigBits = 0) ' 0 = up-to-date
                        ' Only the first AntiVirusProduct instance is returned. When several
                        ' products are registered, the first one enumerated decides the name and
                        ' the caller's Defender check.
                        Return New SecurityProductInfo With {
                            .DisplayName = displayName,
                            .RealTimeEnabled = rt,
                            .SignatureUpToDate = sigOk
                        }
                    End Using
                Next
            End Using
        Catch ex As Exception
            AgentLog($"[Defender] SecurityCenter2 query failed: {ex.Message}")
        End Try
        Return Nothing
    End Function

    ''' <summary>Pull richer status (scan progress, tamper protection,
    ''' signature versions, detection resources) using the Defender-
    ''' specific WMI provider. Raises on access-denied or provider-missing
    ''' so the caller can fall back to PowerShell.</summary>
    Private Sub EnrichWithDefenderWmi(result As DefenderStatus)
        ' Unlike the detail gathers, connection and query errors here are not caught.
        ' GatherStatusSync relies on them propagating so it can record the error message.
        Dim scope As New ManagementScope("\\.\root\Microsoft\Windows\Defender")
        scope.Connect()

        Using searcher As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT * FROM MSFT_MpComputerStatus"))
            ' Fields set from SecurityCenter2 are overwritten here. If several instances are
            ' returned, the last one wins.
            For Each item As ManagementObject In searcher.Get()
                Using item
                    result.RealTimeProtectionEnabled = ReadBool(item, "RealTimeProtectionEnabled")
                    ' ReadInt yields 0 when the property is missing, which replaces any 999 set
                    ' from SecurityCenter2.
                    result.AntivirusSignatureAge = ReadInt(item, "AntivirusSignatureAge")
                    result.AntivirusSignatureVersion = ReadString(item, "AntivirusSignatureVersion")
                    result.AntivirusSignatureLastUpdated = ReadDateTime(item, "AntivirusSignatureLastUpdated")
                    result.AntispywareSignatureVersion = ReadString(item, "AntispywareSignatureVersion")
                    result.AntispywareSignatureLastUpdated = ReadDateTime(item, "AntispywareSignatureLastUpdated")
                    result.NISSignatureVersion = ReadString(item, "NISSignatureVersion")
                    result.NISSignatureLastUpdated = ReadDateTime(item, "NISSignatureLastUpdated")
                    result.AMEngineVersion = ReadString(item, "AMEngineVersion")
                    result.AMProductVersion = ReadString(item, "AMProductVersion")
                    result.AMServiceVersion = ReadString(item, "AMServiceVersion")
                    result.IsTamperProtected = ReadBool(item, "IsTamperProtected")
                    result.BehaviorMonitorEnabled = ReadBool(item, "BehaviorMonitorEnabled")
                    result.OnAccessProtectionEnabled = ReadBool(item, "OnAccessProtectionEnabled")
                    result.IoavProtectionEnabled = ReadBool(item, "IoavProtectionEnabled")
                    result.LastQuickScanTime = ReadDateTime(item, "QuickScanStartTime")
                    result.QuickScanInProgress = ReadBool(item, "QuickScanInProgress")
                    result.FullScanInProgress = ReadBool(item, "FullScanInProgress")
                End Using
            Next
        End Using

        ' Surface the most recent threat detections, if any. MSFT_MpThreat
        ' is the canonical list; MSFT_MpThreatDetection holds per-detection
        ' metadata. The combined lookup here is intentionally small — we
        ' just want "is something nasty currently open?" data for the badge.
        Try
            ' Failures reading detections are swallowed so that the status fields already read
            ' above are kept.
            Using searcher As New ManagementObjectSearcher(scope,
                    New ObjectQuery("SELECT * FROM MSFT_MpThreatDetection"))
                For Each item As ManagementObject In searcher.Get()
                    Using item
                        Dim name As String = ReadString(item, "ThreatName")
                        Dim path As String = ReadString(item, "Resources")
                        ' Threats with no name are labelled by their ThreatID so the row is never
                        ' blank.
                        If String.IsNullOrEmpty(name) Then name = $"ThreatID {ReadString(item, "ThreatID")}"
                        result.Threats.Add(New ThreatInfo With {
                            .Name = name,
                            .Resource = path,
                            .DetectedAt = ReadDateTime(item, "InitialDetectionTime")
                        })
                    End Using
                Next
            End Using
        Catch
            ' Best-effort.
        End Try
    End Sub

    ''' <summary>Shell out to PowerShell to run Get-MpComputerStatus as
    ''' JSON and parse into result. Used when WMI is blocked by tamper
    ''' protection or the Defender provider is unregistered. Intentionally
    ''' no async — the caller wraps this in Task.Run so the UI thread
    ''' doesn't freeze for the ~150 ms subprocess startup.</summary>
    Private Function TryQueryDefenderPowerShell(result As DefenderStatus) As Boolean
        Try
            Dim psi As New ProcessStartInfo With {
                .FileName = "powershell.exe",
                .Arguments = "-NoProfile -NonInteractive -ExecutionPolicy Bypass -Command " &
                             """Get-MpComputerStatus | ConvertTo-Json -Compress""",
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            Using proc = Process.Start(psi)
                If proc Is Nothing Then Return False
                ' Both pipes drain in the background, so a full stderr buffer cannot block the
                ' child and the 15 s timeout still applies.
                Dim outTask = proc.StandardOutput.ReadToEndAsync()
                Dim errTask = proc.StandardError.ReadToEndAsync()
                ' Kill(True) ends the whole process tree. A failure to kill, such as the process
                ' having just exited, is ignored.
                If Not proc.WaitForExit(15000) Then
                    Try
                        proc.Kill(True)
                    Catch
                    End Try
                    AgentLog("[Defender] PowerShell Get-MpComputerStatus timed out")
                    Return False
                End If
                Dim stdout As String = outTask.Result
                Dim stderr As String = errTask.Result
                ' A non-zero exit or empty output returns False, leaving the WMI results and any
                ' WMI error message in place.
                If proc.ExitCode <> 0 OrElse String.IsNullOrWhiteSpace(stdout) Then
                    AgentLog($"[Defender] PowerShell Get-MpComputerStatus exit={proc.ExitCode} stderr={stderr.Trim()}")
                    Return False
                End If

                ' JObject.Parse accepts only a single JSON object. Any other output throws, is
                ' caught below, and returns False.
                Dim jo = Newtonsoft.Json.Linq.JObject.Parse(stdout.Trim())
                ' This replaces any name taken from SecurityCenter2.
                result.AntivirusProductName = "Windows Defender Antivirus"
                ' Defender's JSON payload names already match MSFT_MpComputerStatus
                ' property names, so a direct property lookup returns the
                ' value.
                result.RealTimeProtectionEnabled = jo.Value(Of Boolean?)("RealTimeProtectionEnabled").GetValueOrDefault(False)
                ' A missing age falls back to the 999 sentinel, as on the SecurityCenter2 path.
                result.AntivirusSignatureAge = jo.Value(Of Integer?)("AntivirusSignatureAge").GetValueOrDefault(999)
                ' Appending "" turns a missing value into an empty string, so the caller's
                ' IsNullOrEmpty checks and the serialized JSON see "" rather than null.
                result.AntivirusSignatureVersion = jo.Value(Of String)("AntivirusSignatureVersion") & ""
                result.AntispywareSignatureVersion = jo.Value(Of String)("AntispywareSignatureVersion") & ""
                result.NISSignatureVersion = jo.Value(Of String)("NISSignatureVersion") & ""
                result.AMEngineVersion = jo.Value(Of String)("AMEngineVersion") & ""
                result.AMProductVersion = jo.Value(Of String)("AMProductVersion") & ""
                result.AMServiceVersion = jo.Value(Of String)("AMServiceVersion") & ""
                result.IsTamperProtected = jo.Value(Of Boolean?)("IsTamperProtected").GetValueOrDefault(False)
                result.BehaviorMonitorEnabled = jo.Value(Of Boolean?)("BehaviorMonitorEnabled").GetValueOrDefault(False)
                result.OnAccessProtectionEnabled = jo.Value(Of Boolean?)("OnAccessProtectionEnabled").GetValueOrDefault(False)
                result.IoavProtectionEnabled = jo.Value(Of Boolean?)("IoavProtectionEnabled").GetValueOrDefault(False)
                result.QuickScanInProgress = jo.Value(Of Boolean?)("QuickScanInProgress").GetValueOrDefault(False)
                result.FullScanInProgress = jo.Value(Of Boolean?)("FullScanInProgress").GetValueOrDefault(False)

                ' Dates come back as strings from ConvertTo-Json; parse
                ' per-field. A malformed date drops that field rather than
                ' blowing up the rest of the parse.
                Dim dateStr = jo.Value(Of String)("AntivirusSignatureLastUpdated")
                Dim dateVal As DateTime
                If Not String.IsNullOrWhiteSpace(dateStr) AndAlso
                   DateTime.TryParse(dateStr, dateVal) Then
                    result.AntivirusSignatureLastUpdated = dateVal
                End If
                dateStr = jo.Value(Of String)("AntispywareSignatureLastUpdated")
                If Not String.IsNullOrWhiteSpace(dateStr) AndAlso
                   DateTime.TryParse(dateStr, dateVal) Then
                    result.AntispywareSignatureLastUpdated = dateVal
                End If
                dateStr = jo.Value(Of String)("QuickScanStartTime")
                If Not String.IsNullOrWhiteSpace(dateStr) AndAlso
                   DateTime.TryParse(dateStr, dateVal) Then
                    result.LastQuickScanTime = dateVal
                End If
                AgentLog("[Defender] Populated via PowerShell fallback (WMI was unavailable)")
                ' True means the JSON parsed; individual fields may still hold their defaults.
                Return True
            End Using
        Catch ex As Exception
            AgentLog($"[Defender] PowerShell fallback failed: {ex.GetType().Name}: {ex.Message}")
            Return False
        End Try
    End Function

    Private Function GetMpCmdRunPath() As String
        ' MpCmdRun.exe lives in C:\ProgramData\... on modern Windows
        ' (versioned folder like "4.18.xxxxx.0") and falls back to the
        ' classic Program Files location on older builds. We probe the
        ' ProgramData layout first — picking the alphabetically last
        ' folder.
        Try
            Dim programData As String = If(Environment.GetEnvironmentVariable("ProgramData"),
                                           "C:\ProgramData")
            Dim platformDir As String = IO.Path.Combine(programData, "Microsoft", "Windows Defender", "Platform")
            If IO.Directory.Exists(platformDir) Then
                ' Only the last-named Platform folder is probed. If it lacks MpCmdRun.exe, the
                ' Program Files path is checked next rather than earlier folders.
                Dim latest = New IO.DirectoryInfo(platformDir).GetDirectories() _
                    .OrderByDescending(Function(d) d.Name).FirstOrDefault()
                If latest IsNot Nothing Then
                    Dim candidate As String = IO.Path.Combine(latest.FullName, "MpCmdRun.exe")
                    If IO.File.Exists(candidate) Then Return candidate
                End If
            End If
        Catch
        End Try
        Dim programFiles As String = If(Environment.GetEnvironmentVariable("ProgramFiles"),
                                        "C:\Program Files")
        Dim legacy As String = IO.Path.Combine(programFiles, "Windows Defender", "MpCmdRun.exe")
        If IO.File.Exists(legacy) Then Return legacy
        ' An empty string is the not-found signal that RunMpCmdRunAsync checks.
        Return ""
    End Function

    ''' <summary>
    ''' A non-Boolean value is parsed from its text, so a numeric 1 reads as False. Missing values
    ''' also read as False.
    ''' </summary>
    Private Function ReadBool(obj As ManagementObject, name As String) As Boolean
        Dim v = obj(name)
        If v Is Nothing Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        Dim b As Boolean
        Return If(Boolean.TryParse(v.ToString(), b), b, False)
    End Function

    Private Function ReadInt(obj As ManagementObject, name As String) As Integer
        Dim v = obj(name)
        If v Is Nothing Then Return 0
        Try
            ' Values outside the Integer range make CInt throw, and the text parse then fails too,
            ' so 0 is returned; 3000000000 gives 0. Convert.ToInt64 rounds fractional numbers.
            Return CInt(Convert.ToInt64(v))
        Catch
            Dim n As Integer
            Return If(Integer.TryParse(v.ToString(), n), n, 0)
        End Try
    End Function

    ''' <summary>ReadInt for 64-bit values such as ThreatID, which often exceed the Integer range.</summary>
    Private Function ReadLong(obj As ManagementObject, name As String) As Long
        Dim v = obj(name)
        If v Is Nothing Then Return 0
        Dim n As Long
        Return If(Long.TryParse(v.ToString(), n), n, 0)
    End Function

    Private Function ReadString(obj As ManagementObject, name As String) As String
        Dim v = obj(name)
        Return If(v Is Nothing, "", v.ToString())
    End Function

    Private Sub AgentLog(msg As String)
        ' Write to the same agent.log that Program.Log uses so Defender
        ' diagnostics land in C:\ProgramData\RemoteControlAgent\agent.log.
        ' Honors the same Program.LoggingEnabled gate.
        If Not Program.LoggingEnabled Then Return
        Try
            Dim logDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RemoteControlAgent")
            Dim logFile As String = IO.Path.Combine(logDir, "agent.log")
            IO.Directory.CreateDirectory(logDir)
            ' Log timestamps are local time, while report fields are UTC. The detail sections log
            ' concurrently, and a write that fails on a busy file is dropped silently.
            IO.File.AppendAllText(logFile, $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {msg}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    Private Function ReadDateTime(obj As ManagementObject, name As String) As DateTime?
        Dim v = obj(name)
        If v Is Nothing Then Return Nothing
        Dim dt As DateTime
        If TypeOf v Is DateTime Then
            dt = CDate(v)
        ElseIf TypeOf v Is String Then
            ' Try ManagementDateTimeConverter first for the CIM raw format,
            ' fall back to DateTime.TryParse for already-converted strings.
            ' Pin to UTC so the panel gets a consistent reference
            ' regardless of agent box TZ.
            Try
                ' ManagementDateTimeConverter parses the CIM DMTF form (yyyymmddHHMMSS.mmmmmmsUUU)
                ' and returns local time. Strings parsed by TryParse without zone information are
                ' also treated as local by ToUniversalTime.
                dt = ManagementDateTimeConverter.ToDateTime(CStr(v))
            Catch
                If Not DateTime.TryParse(CStr(v), dt) Then Return Nothing
            End Try
        Else
            Return Nothing
        End If
        ' DateTime.MinValue is treated as no date, so an unset CIM timestamp shows as null rather
        ' than year 1.
        If dt = DateTime.MinValue Then Return Nothing
        Return dt.ToUniversalTime()
    End Function

    ' ─────────────────────────────────────────────────────────────
    ' Public models & entry points
    ' ─────────────────────────────────────────────────────────────

    Public Class ThreatInfo
        Public Property Name As String
        Public Property Resource As String
        Public Property DetectedAt As DateTime?
    End Class

    Public Class DefenderStatus
        ' High-level AV posture.
        Public Property AntivirusProductName As String
        Public Property RealTimeProtectionEnabled As Boolean
        ' Days since last update; 999 = never updated / disabled.
        Public Property AntivirusSignatureAge As Integer

        ' Signature version strings (e.g. "1.429.140.0"). Lets the panel
        ' distinguish a fresh install with updates off from real-time
        ' protection that's simply toggled off.
        Public Property AntivirusSignatureVersion As String
        Public Property AntivirusSignatureLastUpdated As DateTime?
        Public Property AntispywareSignatureVersion As String
        Public Property AntispywareSignatureLastUpdated As DateTime?
        Public Property NISSignatureVersion As String
        Public Property NISSignatureLastUpdated As DateTime?

        ' Scan-engine and product versions.
        Public Property AMEngineVersion As String
        Public Property AMProductVersion As String
        Public Property AMServiceVersion As String

        ' Tamper-protection state.
        Public Property IsTamperProtected As Boolean

        ' Per-feature toggles. Under EDR operators often disable some of
        ' these to avoid behaviour-monitor false positives — readable
        ' here without diffing the registry across the fleet.
        Public Property BehaviorMonitorEnabled As Boolean
        Public Property OnAccessProtectionEnabled As Boolean
        Public Property IoavProtectionEnabled As Boolean

        ' Scan markers. Real-time scan-type progress isn't in
        ' MSFT_MpComputerStatus — only start-time markers are.
        Public Property LastQuickScanTime As DateTime?
        Public Property QuickScanInProgress As Boolean
        Public Property FullScanInProgress As Boolean

        Public Property LastRefreshed As DateTime
        Public Property Threats As List(Of ThreatInfo)
        Public Property ErrorMessage As String
    End Class

    ''' <summary>Wrap a blocking Func in a hard time limit. Used by
    ''' <see cref="GatherDetailsAsync"/> so a wedged WMI / event-log query
    ''' in one section can't block the whole report. Returns
    ''' <paramref name="fallback"/> when <paramref name="work"/> doesn't
    ''' complete before <paramref name="timeout"/> elapses. Task.Run
    ''' dispatches the blocking work to the thread pool so the calling
    ''' thread isn't held; Task.WhenAny races the worker against a
    ''' <c>Task.Delay</c> gate. Defensive catch: any other exception
    ''' also returns the fallback rather than propagating.</summary>
    Private Async Function RunWithTimeoutAsync(Of T)(
            work As Func(Of T),
            timeout As TimeSpan,
            fallback As T,
            sectionName As String) As Task(Of T)
        Try
            ' On timeout the worker is not cancelled. It keeps running on the thread pool, and its
            ' eventual result or exception is discarded.
            Dim workerTask = Task.Run(work)
            Dim winner = Await Task.WhenAny(workerTask, Task.Delay(timeout))
            ' Awaiting the finished worker rethrows any exception it raised, and the catch below
            ' turns that into the fallback.
            If winner Is workerTask Then
                Return Await workerTask
            Else
                AgentLog($"[Defender] {sectionName} section timed out after {timeout.TotalSeconds:0}s")
                Return fallback
            End If
        Catch ex As Exception
            AgentLog($"[Defender] {sectionName} section failed: {ex.Message}")
            Return fallback
        End Try
    End Function

    ''' <summary>Quick / Full scan launcher via MpCmdRun.exe. Spawns the
    ''' scan in the background — returns immediately; the caller polls
    ''' <see cref="GatherStatusAsync"/> to see when it completes.</summary>
    Public Async Function StartQuickScanAsync() As Task(Of String)
        ' ScanType 1 starts a quick scan and 2 a full scan. An empty return string means the
        ' process started; anything else is error text for the operator.
        Return Await RunMpCmdRunAsync("-Scan -ScanType 1", "QuickScan")
    End Function

    Public Async Function StartFullScanAsync() As Task(Of String)
        Return Await RunMpCmdRunAsync("-Scan -ScanType 2", "FullScan")
    End Function

    Public Async Function UpdateSignaturesAsync() As Task(Of String)
        Return Await RunMpCmdRunAsync("-SignatureUpdate", "UpdateSignatures")
    End Function

    Private Async Function RunMpCmdRunAsync(args As String, actionLabel As String) As Task(Of String)
        ' An empty path means MpCmdRun.exe was found in neither location. This is reported as an
        ' error string rather than an exception.
        Dim exe As String = GetMpCmdRunPath()
        If String.IsNullOrEmpty(exe) Then
            Return $"{actionLabel} failed: MpCmdRun.exe not found"
        End If
        Try
            ' Spawn detached — we don't wait for MpCmdRun to finish.
            Dim psi As New ProcessStartInfo With {
                .FileName = exe,
                .Arguments = args,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            ' Disposing the Process object only releases the handle. MpCmdRun keeps running, and
            ' its exit code is never read.
            Dim p As Process = Process.Start(psi)
            p?.Dispose() ' We don't care about its exit; the scan keeps going.
            ' Task.Yield keeps the method asynchronous even though nothing else is awaited.
            Await Task.Yield()
            Return ""
        Catch ex As Exception
            Return $"{actionLabel} failed: {ex.Message}"
        End Try
    End Function

    Public Async Function GatherStatusAsync() As Task(Of DefenderStatus)
        ' Task.Run + Task.WhenAny with a 30 s timeout. The WMI query
        ' can block indefinitely during a Defender restart or WMI
        ' provider issue — the timeout returns an error placeholder
        ' so the agent never hangs on the admin's click. The Task.Run
        ' thread itself may still be blocked in WMI until WMI gives
        ' up, but the admin sees the response within ~30 s predictably.
        Dim workerTask = Task.Run(Function() GatherStatusSync())
        Dim timeoutTask = Task.Delay(TimeSpan.FromSeconds(30))
        Dim winner = Await Task.WhenAny(workerTask, timeoutTask)
        ' The placeholder keeps the same shape as a real result, with an empty Threats list and
        ' the refresh time set. The worker keeps running in the background after this returns.
        If winner IsNot workerTask Then
            Dim placeholder As New DefenderStatus With {
                .LastRefreshed = DateTime.UtcNow,
                .Threats = New List(Of ThreatInfo)(),
                .ErrorMessage = "WMI call timed out after 30 s — Defender provider may be wedged."
            }
            AgentLog($"[Defender] {placeholder.ErrorMessage}")
            Return placeholder
        End If
        Dim resultStatus = Await workerTask
        If Not String.IsNullOrEmpty(resultStatus.ErrorMessage) Then
            AgentLog($"[Defender] gather failed: {resultStatus.ErrorMessage}")
        End If
        Return resultStatus
    End Function

    Public Async Function GatherStatusJsonAsync() As Task(Of String)
        Dim status = Await GatherStatusAsync()
        Return Newtonsoft.Json.JsonConvert.SerializeObject(status)
    End Function

    ' ─────────────────────────────────────────────────────────────
    ' Detail view: history + exclusion lists
    ' ─────────────────────────────────────────────────────────────

    ''' <summary>Defender threat-history row. Combines
    ''' MSFT_MpThreatDetection (filesystem path the threat was found at —
    ''' this is the actionable field operators need to remove/quarantine)
    ''' with MSFT_MpThreat (severity / category / rollup status / threat
    ''' name). One row per threat; all detection paths are joined into
    ''' Resources.</summary>
    Public Class DefenderThreatHistoryItem
        Public Property ThreatId As Long
        Public Property ThreatName As String
        Public Property Severity As String
        Public Property Category As String
        Public Property Status As String
        Public Property Resources As String
        Public Property InitialDetectionTime As DateTime?
        Public Property LastThreatStatusChangeTime As DateTime?
        Public Property IsActive As Boolean
    End Class

    ''' <summary>Reconstructed scan-history row. Defender's event log
    ''' doesn't carry an explicit scan ID, so we pair start (1000) +
    ''' complete (1001/1002/1005) events chronologically. ScanType comes
    ''' from the event payload's "Scan Type" property (Quick / Full /
    ''' Custom). Result text maps from the completion-event ID:
    ''' "Completed" (1001), "Stopped" (1002), "Failed" (1005). A trailing
    ''' start with no end means the scan is in progress.</summary>
    Public Class DefenderScanHistoryItem
        Public Property ScanType As String
        ' Nullable: nothing on the wire when the source event lacked them.
        Public Property StartTime As DateTime?
        Public Property EndTime As DateTime?
        ' Seconds. 0 when the start is missing or the scan was incomplete.
        Public Property DurationSeconds As Long
        Public Property Result As String
    End Class

    Public Class DefenderExclusionsReport
        Public Property Paths As List(Of String)
        Public Property Extensions As List(Of String)
        Public Property Processes As List(Of String)
        Public Property IpAddresses As List(Of String)
    End Class

    ''' <summary>Outer wrapper for the detail-view payload — separates the
    ''' gather timestamp from the list payloads so the panel renders a
    ''' "refreshed N seconds ago" stamp without scraping it from sibling
    ''' fields.</summary>
    Public Class DefenderDetailsReport
        Public Property GatheredAt As DateTime
        Public Property Threats As List(Of DefenderThreatHistoryItem)
        Public Property Scans As List(Of DefenderScanHistoryItem)
        Public Property Exclusions As DefenderExclusionsReport
        Public Property ErrorMessage As String
    End Class

    ''' <summary>Gather threat history, scan history, and exclusions in a
    ''' single wrapped report. Heavy WMI round-trips — only the detail
    ''' modal triggers this, so the periodic heartbeat path stays light.</summary>
    Public Async Function GatherDetailsAsync() As Task(Of DefenderDetailsReport)
        ' Section-level timeouts: event-log/WMI edges can block
        ' for 30+s on a wedged Defender service. Bounded fallbacks keep
        ' the report shape stable.
        Dim report As New DefenderDetailsReport With {
            .GatheredAt = DateTime.UtcNow,
            .Threats = New List(Of DefenderThreatHistoryItem)(),
            .Scans = New List(Of DefenderScanHistoryItem)(),
            .Exclusions = EmptyExclusions()
        }

        ' The three sections start at once, so the report takes at most about 20 s, the longest
        ' section limit, rather than the sum of all three.
        Dim threatsTask = RunWithTimeoutAsync(
            Function() GatherThreatsWithDetectionResources(),
            TimeSpan.FromSeconds(20),
            New List(Of DefenderThreatHistoryItem)(),
            "threats")
        Dim scansTask = RunWithTimeoutAsync(
            Function() GatherScanHistoryFromEventLog(),
            TimeSpan.FromSeconds(20),
            New List(Of DefenderScanHistoryItem)(),
            "scans")
        Dim exclTask = RunWithTimeoutAsync(
            Function() GatherExclusionsFromWmi(),
            TimeSpan.FromSeconds(10),
            EmptyExclusions(),
            "exclusions")
        ' RunWithTimeoutAsync never throws, so WhenAll cannot fault. The awaits below only collect
        ' each result or its fallback.
        Await Task.WhenAll(threatsTask, scansTask, exclTask)

        report.Threats = Await threatsTask
        report.Scans = Await scansTask
        report.Exclusions = Await exclTask
        Return report
    End Function

    Public Async Function GatherDetailsJsonAsync() As Task(Of String)
        Dim report = Await GatherDetailsAsync()
        Return Newtonsoft.Json.JsonConvert.SerializeObject(report)
    End Function
End Module
