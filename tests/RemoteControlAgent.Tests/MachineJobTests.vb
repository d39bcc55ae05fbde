Imports System.Text.Json

''' <summary>
''' The jobs that start Windows programs or read Windows files, each through the agent and HubServer,
''' on the stand-in machine of stubs/programs (issue: stand-ins for the Windows programs).
''' </summary>
<Collection("Agent")>
Public Class MachineJobTests
    ''' <summary>
    ''' This shares the collection fixture with AgentJobTests, so ids must be unique to tell this
    ''' test's lines apart.
    ''' </summary>
    Private ReadOnly _f As AgentFixture

    Public Sub New(f As AgentFixture)
        _f = f
    End Sub

    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub Ping_streams_its_output_and_completes_and_an_invalid_target_is_rejected()
        Dim ctl = NewId(), job = NewId(), bad = NewId()
        ' The arguments are ctl, tool, target and the job id. Output and completion lines carry
        ' the job id.
        _f.Send("StartConnectivityCheck", ctl, "ping", "127.0.0.1", job)
        Dim done = _f.WaitFor("SendConnectivityComplete", job, 60)
        ' Argument 2 of the completion is the success flag. The whole completion is the failure
        ' message.
        Assert.True(done(2).GetBoolean(), done.ToString())
        ' The search text matches the printed argument list, where the job id is followed directly
        ' by an output line starting "Reply from".
        Assert.Contains("Reply from 127.0.0.1", _f.WaitFor("SendConnectivityOutput", job & """,""Reply from").ToString())

        ' Appending ";reboot" must make the target invalid. The completion then carries False and
        ' a reason starting "Rejected target".
        _f.Send("StartConnectivityCheck", ctl, "ping", "127.0.0.1;reboot", bad)
        Dim rejected = _f.WaitFor("SendConnectivityComplete", bad)
        Assert.False(rejected(2).GetBoolean())
        Assert.StartsWith("Rejected target", rejected(3).GetString())
    End Sub

    ''' <summary>
    ''' Starts a job, starts it again under the same id while it runs, waits for the first run's
    ''' cancelled completion, then cancels the id: the second run must end cancelled as well.
    ''' </summary>
    Private Sub RestartThenCancel(start As String, startArgs As Object(), cancel As String, complete As String, job As String)
        ' An Object array passed to a ParamArray is used as that array, so each element becomes
        ' its own message argument.
        _f.Send(start, startArgs)
        ' The pause gives the first run time to start, so the second start lands while it is still
        ' running.
        Thread.Sleep(150)
        _f.Send(start, startArgs)
        ' Starting again under the same id must cancel the first run. Its completion reads False
        ' followed by "Cancelled after".
        _f.WaitFor(complete, job & """,false,""Cancelled after", 60)
        ' The cancel names only the id, and it must still reach the second run started under it.
        _f.Send(cancel, job)
        Dim deadline = DateTime.UtcNow.AddSeconds(60)
        Dim done As List(Of String)
        Do
            Thread.Sleep(100)
            ' The loop polls the full snapshot until two completions for this job appear (the
            ' first run's and the second's) or 60 seconds pass.
            done = _f.Snapshot().Where(Function(l) l.StartsWith(complete) AndAlso l.Contains(job)).ToList()
        Loop Until done.Count = 2 OrElse DateTime.UtcNow > deadline
        Assert.All(done, Sub(l) Assert.Contains("Cancelled after", l))
        Assert.Equal(2, done.Count)
    End Sub

    <Fact>
    Public Sub A_ping_started_again_under_its_id_can_still_be_cancelled()
        Dim job = NewId()
        RestartThenCancel("StartConnectivityCheck", {NewId(), "ping", "127.0.0.1", job}, "CancelConnectivityCheck", "SendConnectivityComplete", job)
    End Sub

    <Fact>
    Public Sub Drive_optimise_trims_the_ssd_defragments_the_hdd_and_completes()
        Dim ctl = NewId(), job = NewId()
        _f.Send("StartDriveOptimise", ctl, job)
        Dim done = _f.WaitFor("SendDriveOptimiseComplete", job, 120)
        Assert.True(done(2).GetBoolean(), done.ToString())
        ' C: (SSD) through the Storage stand-in's Optimize-Volume, D: (HDD) through defrag.exe's report.
        For Each line In {"[C:] SSD detected", "[C:] Retrim of C: finished", "[C:] TRIM complete (SSD)",
                          "[D:] HDD detected", "[D:]     Files         = 4", "[D:] Defrag complete (HDD)", "All drives processed."}
            ' Each expected output line must appear right after the job id in some
            ' SendDriveOptimiseOutput argument list.
            _f.WaitFor("SendDriveOptimiseOutput", job & """,""" & line)
        Next
    End Sub

    <Fact>
    Public Sub A_drive_optimise_started_again_under_its_id_can_still_be_cancelled()
        Dim job = NewId()
        RestartThenCancel("StartDriveOptimise", {NewId(), job}, "CancelDriveOptimise", "SendDriveOptimiseComplete", job)
    End Sub

    <Fact>
    Public Sub Defender_quick_scan_then_status_shows_it()
        Dim ctl = NewId()
        _f.Send("DefenderAction", ctl, "quickscan")
        ' An empty argument 1 is the expected reply to a scan that succeeded.
        Assert.Equal("", _f.WaitFor("DefenderResult", ctl, 120)(1).GetString())
        Dim ctl2 = NewId()
        _f.Send("DefenderAction", ctl2, "status")
        Dim status = _f.Reply("DefenderResult", ctl2, 120)
        Assert.Equal("", status.GetProperty("ErrorMessage").GetString())
        ' After the quick scan, the status must report its time as a string and not null.
        Assert.Equal(JsonValueKind.String, status.GetProperty("LastQuickScanTime").ValueKind)
    End Sub

    <Fact>
    Public Sub Update_scan_uploads_the_winget_rows_and_notifies()
        _f.Send("ScanUpdates")
        ' The wait is for the hub's upload line for this agent that mentions the 7-Zip row.
        Dim upload = _f.WaitFor("upload-inventory " & _f.AgentGuid, "WINGET::7zip.7zip", 120)
        Assert.Contains(upload.EnumerateArray(), Function(u) u.GetProperty("UpdateID").GetString() = "WINGET::7zip.7zip" AndAlso u.GetProperty("Title").GetString() = "7-Zip 23.01 (x64)")
        ' After uploading, the agent must also notify the hub that the scan finished.
        _f.WaitFor("NotifyScanComplete", _f.AgentGuid)
    End Sub

    <Fact>
    Public Sub Installing_a_winget_update_matches_it_and_the_rescan_drops_it()
        Dim ctl = NewId()
        ' The string array travels as a single JSON array argument after ctl.
        _f.Send("InstallUpdates", ctl, {"WINGET::Mozilla.Firefox"})
        Dim result = _f.Reply("UpdatesInstalled", ctl, 120)
        Assert.Equal(1, result.GetProperty("MatchedWinget").GetInt32())
        Dim ctl2 = NewId()
        _f.Send("GetPatchReport", ctl2)
        ' Patch report ids carry no "WINGET::" prefix, so bare package ids are compared.
        Dim ids = _f.Reply("PatchReport", ctl2, 120).EnumerateArray().Select(Function(r) r.GetProperty("PatchId").GetString()).ToList()
        Assert.Contains("7zip.7zip", ids)
        Assert.DoesNotContain("Mozilla.Firefox", ids)
    End Sub

    <Fact>
    Public Sub App_history_aggregates_the_srum_rows_per_app()
        Dim ctl = NewId()
        _f.Send("GetAppHistory", ctl)
        Dim history = _f.Reply("AppHistory", ctl, 120)
        Assert.Equal("", history.GetProperty("Error").GetString())
        ' ToDictionary throws on a repeated name, so every app must appear exactly once: rows are
        ' aggregated per app.
        Dim entries = history.GetProperty("Entries").EnumerateArray().ToDictionary(Function(e) e.GetProperty("Name").GetString())
        ' Users can't be resolved here (no SIDs on Linux), so alice's and bob's notepad rows merge.
        Assert.Equal(6300, entries("\Device\HarddiskVolume3\Windows\System32\notepad.exe").GetProperty("NetworkBytes").GetInt64())
        Dim calc = entries("Microsoft.WindowsCalculator_8wekyb3d8bbwe")
        Assert.Equal(10240, calc.GetProperty("NetworkBytes").GetInt64())
        ' Calculator's rows sum to 10240 network bytes and two notifications.
        Assert.Equal(2, calc.GetProperty("NotificationCount").GetInt32())
    End Sub

    <Fact>
    Public Sub A_logging_profile_polls_the_bridge_with_its_items()
        Dim dev = "poll-" & NewId()
        Dim reads = Path.Combine(_f.Machine, "Program Files", "OpcBridge", "opc-reads.log")
        _f.Send("StartOrLogDevices", New With {.DeviceId = dev, .ProgId = "Sim.OpcServer.1", .IntervalSeconds = 1, .Mode = "Local", .Enabled = True, .Items = {"Line1.Count", "Line1.Running"}})
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        ' The bridge log is expected to record the prog id followed by the items joined with
        ' commas.
        While Not (File.Exists(reads) AndAlso File.ReadAllText(reads).Contains("Sim.OpcServer.1 Line1.Count,Line1.Running"))
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("the bridge was not polled")
            Thread.Sleep(200)
        End While
        ' The profile is ended so the shared agent stops polling it for later tests.
        _f.Send("EndLogDevice", dev)
    End Sub
End Class
