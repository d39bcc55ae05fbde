Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json

''' <summary>Each job through the agent and HubServer as the program joins them (issue: Start).</summary>
<Collection("Agent")>
Public Class AgentJobTests
    ''' <summary>
    ''' One AgentFixture (one hub and one agent) serves every test in the "Agent" collection, so
    ''' each test must find its own lines among everything printed so far.
    ''' </summary>
    Private ReadOnly _f As AgentFixture

    Public Sub New(f As AgentFixture)
        _f = f
    End Sub

    ''' <summary>
    ''' A fresh id per call lets WaitFor's substring match find this test's reply and not a line
    ''' left by an earlier test.
    ''' </summary>
    Private Shared Function NewCtl() As String
        Return "ctl-" & Guid.NewGuid().ToString("N")
    End Function

    Private ReadOnly Property DriveDir As String
        Get
            ' On Linux "C:\" is not a rooted path, so it becomes a folder literally named "C:\"
            ' under WorkDir. The tests put files there that they expect drive C to show.
            Return Path.Combine(_f.WorkDir, "C:\")
        End Get
    End Property

    <Fact>
    Public Sub Registers_with_its_configured_identity()
        ' Argument 1 must echo the customername the fixture wrote into agent.config.
        Dim args = _f.WaitFor("RegisterAgent", _f.AgentGuid)
        Assert.Equal("TestCustomer", args(1).GetString())
        Assert.Equal("default", args(3).GetString())
    End Sub

    <Fact>
    Public Sub GetDrives_answers_the_drive_list()
        Dim ctl = NewCtl()
        _f.Send("GetDrives", ctl)
        Dim drives = _f.Reply("DiskDrives", ctl)
        ' On this machine the drive list is expected to include the filesystem root "/".
        Assert.Contains(drives.EnumerateArray(), Function(d) d.GetProperty("Name").GetString() = "/")
    End Sub

    <Fact>
    Public Sub Disk_scan_then_folder_detail_and_refresh_after_a_file_grows()
        Dim ctl = NewCtl()
        Dim docs = Path.Combine(DriveDir, "Users", "alice", "Documents")
        Dim grown = Path.Combine(docs, "grows.bin")
        ' VB array bounds are inclusive, so New Byte(999) holds 1000 bytes. That is why the detail
        ' below expects Size 1000.
        File.WriteAllBytes(grown, New Byte(999) {})
        _f.Send("StartDiskScan", ctl, "C")
        Dim summary = _f.Reply("DiskScanComplete", ctl, 60)
        ' The summary is passed as the failure message, so a failed count shows the whole payload.
        Assert.True(summary.GetProperty("TotalFiles").GetInt64() >= 5, summary.ToString())

        Dim folder = Path.Combine("C:\", "Users", "alice", "Documents")  ' the form the scan reports its paths in
        ' On Linux this folder string is "C:\/Users/alice/Documents", because Path.Combine joins
        ' with '/'.
        _f.Send("GetFolderDetail", ctl, "C", folder, 1)
        Dim detail = _f.Reply("DiskFolderDetail", ctl)
        Assert.Contains(detail.GetProperty("Files").EnumerateArray(), Function(x) x.GetProperty("Name").GetString() = "grows.bin" AndAlso x.GetProperty("Size").GetInt64() = 1000)

        ' The file grows to 50000 bytes. The refresh must read the size again rather than reuse
        ' the 1000 reported by the scan.
        File.WriteAllBytes(grown, New Byte(49999) {})
        Dim ctl2 = NewCtl()
        ' A new ctl keeps the wait from matching the earlier DiskFolderDetail line, which still
        ' reports 1000.
        _f.Send("RefreshDiskFolder", ctl2, "C", folder)
        Dim refreshed = _f.Reply("DiskFolderDetail", ctl2, 60)
        Assert.Contains(refreshed.GetProperty("Files").EnumerateArray(), Function(x) x.GetProperty("Name").GetString() = "grows.bin" AndAlso x.GetProperty("Size").GetInt64() = 50000)
    End Sub

    <Fact>
    Public Sub A_second_disk_scan_while_one_runs_is_refused()
        Dim many = Path.Combine(DriveDir, "many")
        Directory.CreateDirectory(many)
        ' 20000 empty files make the first scan run long enough that the second request arrives
        ' while it is still running.
        For i = 1 To 20000
            File.WriteAllBytes(Path.Combine(many, $"f{i}.dat"), Array.Empty(Of Byte)())
        Next
        Dim first = NewCtl(), second = NewCtl()
        _f.Send("StartDiskScan", first, "C")
        _f.Send("StartDiskScan", second, "C")
        Dim err = _f.WaitFor("DiskScanError", second)(1)
        Assert.Contains("already", err.GetString())
        ' The test waits for the first scan to finish before deleting the folder, so the shared
        ' agent is not left scanning files that vanish under it.
        _f.Reply("DiskScanComplete", first, 120)
        Directory.Delete(many, True)
    End Sub

    <Fact>
    Public Sub Chat_message_then_history()
        Dim ctl = NewCtl()
        ' The surrounding spaces are expected to be trimmed. History builds up across tests on the
        ' shared agent, so the check reads only the last entry.
        _f.Send("ChatMessage", ctl, New With {.Sender = "Viewer1", .Message = "  hello " & ctl & "  ", .Timestamp = "now"})
        _f.Send("QueryChatHistory", ctl)
        Dim history = _f.Reply("ChatHistoryResponse", ctl)
        Dim last = history.EnumerateArray().Last()
        Assert.Equal("Viewer1", last.GetProperty("Sender").GetString())
        Assert.Equal("hello " & ctl, last.GetProperty("Message").GetString())
    End Sub

    <Fact>
    Public Sub Logging_profile_is_persisted_and_ended_and_a_disabled_one_is_not_started()
        Dim state = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RemoteControlAgent", "logjobs.json")
        Dim dev = "dev-" & Guid.NewGuid().ToString("N")
        Dim off = "off-" & Guid.NewGuid().ToString("N")
        _f.Send("StartOrLogDevices", New With {.DeviceId = dev, .ProgId = "Sim.OpcServer.1", .IntervalSeconds = 60, .Mode = "Local", .Enabled = True, .Items = {"Line1.Count"}})
        _f.Send("StartOrLogDevices", New With {.DeviceId = off, .ProgId = "Sim.OpcServer.1", .IntervalSeconds = 60, .Mode = "Local", .Enabled = False, .Items = {"Line1.Count"}})
        ' The enabled profile counts as persisted once its device id appears in logjobs.json.
        WaitUntil(Function() File.Exists(state) AndAlso File.ReadAllText(state).Contains(dev))
        ' The name "[" matches any line starting with a bracket, such as the agent log line
        ' reporting the disabled profile. WaitFor then returns that whole line as a JSON string.
        _f.WaitFor("[", off & " disabled")
        Assert.DoesNotContain(off, File.ReadAllText(state))
        _f.Send("EndLogDevice", dev)
        WaitUntil(Function() Not File.ReadAllText(state).Contains(dev))
    End Sub

    <Fact>
    Public Sub Rdp_tunnel_carries_bytes_both_ways_and_a_port_outside_the_allowlist_is_refused()
        ' This listener stands in for the local RDP service on port 3389, where the tunnel is
        ' expected to connect. Start fails if that port is already taken.
        Dim listener As New TcpListener(IPAddress.Loopback, 3389)
        listener.Start()
        Try
            Dim id = "tun-" & Guid.NewGuid().ToString("N")
            _f.Send("OpenRdpTunnel", id, 3389)
            ' AcceptTcpClient blocks until the agent opens its side of the tunnel.
            Using client = listener.AcceptTcpClient()
                Assert.True(_f.WaitFor("RdpTunnelReady", id)(1).GetBoolean())
                Dim stream = client.GetStream()
                stream.Write({1, 2, 3}, 0, 3)
                ' The three bytes written locally must reach the hub as Base64 text; "AQID" is the
                ' Base64 form of 1, 2, 3.
                Assert.Equal("AQID", _f.WaitFor("RdpTunnelData", id)(1).GetString())
                _f.Send("RdpTunnelData", id, Convert.ToBase64String({9, 8}))
                Dim buf(1) As Byte
                stream.ReadTimeout = 10000
                ' Data sent from the hub must arrive decoded: two bytes, 9 and 8. The ten-second
                ' ReadTimeout stops a missing reply from hanging the test.
                Assert.Equal(2, stream.Read(buf, 0, 2))
                Assert.Equal(New Byte() {9, 8}, buf)
                _f.Send("CloseRdpTunnel", id)
                _f.WaitFor("CloseRdpTunnel", id)
            End Using
        Finally
            listener.Stop()
        End Try

        Dim refused = "tun-" & Guid.NewGuid().ToString("N")
        ' Port 22 is expected to fall outside the allowlist. The reply then carries False and a
        ' reason that names the allowlist.
        _f.Send("OpenRdpTunnel", refused, 22)
        Dim ready = _f.WaitFor("RdpTunnelReady", refused)
        Assert.False(ready(1).GetBoolean())
        Assert.Contains("allowlist", ready(2).GetString())
    End Sub

    <Fact>
    Public Sub Mouse_swap_is_unknown_here_and_a_set_is_not_written()
        Dim ctl = NewCtl(), ctl2 = NewCtl()
        _f.Send("GetMouseSwap", ctl)
        ' A JSON null payload means the swap state is unknown on this machine.
        Assert.Equal(JsonValueKind.Null, _f.Reply("MouseSwap", ctl).ValueKind)
        _f.Send("SetMouseSwap", ctl2, True)
        Assert.Equal(JsonValueKind.Null, _f.Reply("MouseSwap", ctl2).ValueKind)
        ' The agent log line confirms that the set request was skipped and not written.
        _f.WaitFor("[", "SetSwapped skipped")
    End Sub

    <Fact>
    Public Sub Screen_stream_that_cannot_start_reports_the_failed_step()
        Dim viewer = "viewer-" & Guid.NewGuid().ToString("N")
        _f.Send("StartScreenStream", viewer, 1, 30, 4000)
        ' The error text must start with the name of the step that failed.
        Assert.StartsWith("find the capture session failed", _f.WaitFor("ScreenStreamError", viewer)(1).GetString())
    End Sub

    <Fact>
    Public Sub A_persisted_logging_profile_is_polled_after_a_start_while_the_hub_answers_nothing()
        Dim dev = "resume-" & Guid.NewGuid().ToString("N")
        Dim profile = New With {.DeviceId = dev, .ProgId = "Sim.OpcServer.1", .IntervalSeconds = 1, .Mode = "Local", .Enabled = True, .Items = {"Line1.Temperature"}}
        ' The state file is written before the second agent starts, so that agent finds the
        ' profile when it starts up.
        WithStateFile("logjobs.json", JsonSerializer.Serialize({profile}),
            Sub()
                ' With no hub there is no registration to wait for. Polling has to start from the
                ' persisted profile alone, while the shared agent keeps running beside this one.
                Using agent As New AgentFixture(hubAnswers:=False)
                    Dim reads = Path.Combine(agent.Machine, "Program Files", "OpcBridge", "opc-reads.log")
                    ' Each bridge poll is expected to leave the prog id and its items in this log.
                    ' With IntervalSeconds = 1, 60 seconds leaves room for the start-up.
                    WaitUntil(Function() File.Exists(reads) AndAlso File.ReadAllText(reads).Contains("Sim.OpcServer.1 Line1.Temperature"), 60)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub A_pending_winget_update_is_installed_on_connecting_and_the_rescan_uploaded_without_it()
        WithStateFile("pending_updates.json", "[""WINGET::Git.Git""]",
            Sub()
                Using agent As New AgentFixture()
                    ' The hub prints an upload line for this agent's guid. Its arguments are the
                    ' inventory rows.
                    Dim upload = agent.WaitFor("upload-inventory " & agent.AgentGuid, "WINGET::", 120)
                    Dim ids = upload.EnumerateArray().Select(Function(u) u.GetProperty("UpdateID").GetString()).ToList()
                    Assert.Contains("WINGET::Mozilla.Firefox", ids)
                    ' The pending update was installed on connect, so the rescan must no longer
                    ' list it.
                    Assert.DoesNotContain("WINGET::Git.Git", ids)
                End Using
            End Sub)
    End Sub

    ''' <summary>Runs body with the agent's state file of that name holding text, then puts back what was there.</summary>
    Private Shared Sub WithStateFile(name As String, text As String, body As Action)
        Dim state = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RemoteControlAgent", name)
        ' Nothing records that no file existed, so Finally deletes the file rather than restoring
        ' it.
        Dim before = If(File.Exists(state), File.ReadAllText(state), Nothing)
        ' The folder may not exist yet on a fresh machine, and WriteAllText would fail without it.
        Directory.CreateDirectory(Path.GetDirectoryName(state))
        File.WriteAllText(state, text)
        Try
            body()
        Finally
            If before Is Nothing Then File.Delete(state) Else File.WriteAllText(state, before)
        End Try
    End Sub

    ''' <summary>
    ''' The check runs at least once. It is retried every 100 ms until it holds, or a
    ''' TimeoutException is thrown once the deadline has passed.
    ''' </summary>
    Private Shared Sub WaitUntil(check As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        While Not check()
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("condition not met")
            Thread.Sleep(100)
        End While
    End Sub
End Class
