Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json

''' <summary>
''' The agent: connects to the portal's hub at AgentConfig.ServerUrl and hands each of its
''' messages to the module that does the work. Program.Main runs it as a service or a console
''' program.
''' </summary>
Public Class AgentService

    Private _hub As HubConnection
    Private _logging As LoggingEngine
    Private _stream As ScreenStreamer
    Private ReadOnly _chat As New RecentChatCache()
    Private ReadOnly _stopping As New CancellationTokenSource()

    Public Sub StartAgent()
        AgentConfig.Load()
        AppHistoryScanner.Log = AddressOf Program.Log
        DiskAnalyzer.SetLogger(New AgentLogger())
        _hub = New HubConnectionBuilder().WithUrl(AgentConfig.ServerUrl).WithAutomaticReconnect().Build()
        DiagBridge.Hub = _hub
        _logging = New LoggingEngine(AddressOf RunBridge, AddressOf ForwardSamplesAsync)
        ' Logging resumes whether or not the hub answers; samples wait in the local store.
        _logging.ResumeFromDisk()
        _logging.StartBackground()
        _stream = New ScreenStreamer(_hub)
        RegisterHandlers()
        AddHandler _hub.Reconnected, Function(id) OnConnectedAsync()
        AddHandler _hub.Closed, Function(ex) OnClosedAsync(ex)
        Task.Run(Function() ConnectAsync())
    End Sub

    Public Sub StopAgent()
        _stopping.Cancel()
        _logging?.StopAll()
        _stream?.StopAll()
        Try : _hub?.StopAsync().Wait(5000) : Catch : End Try
    End Sub

    Private Async Function ConnectAsync() As Task
        While Not _stopping.IsCancellationRequested
            Try
                Await _hub.StartAsync(_stopping.Token)
                Await OnConnectedAsync()
                Return
            Catch ex As Exception
                Program.InternalLog($"[Agent] connect to {AgentConfig.ServerUrl} failed: {ex.Message} — retrying in 5 s")
            End Try
            Try : Await Task.Delay(5000, _stopping.Token) : Catch : End Try
        End While
    End Function

    Private Async Function OnConnectedAsync() As Task
        Program.InternalLog($"[Agent] connected to {AgentConfig.ServerUrl}")
        Try
            Await _hub.InvokeAsync("RegisterAgent", AgentConfig.AgentGuid, AgentConfig.CustomerName, AgentConfig.SiteID, AgentConfig.TenantId)
        Catch ex As Exception
            Program.InternalLog($"[Agent] RegisterAgent failed: {ex.Message}")
        End Try
        Await WindowsUpdateScanner.ResumeIfPendingAsync(AgentConfig.ServerUrl, AgentConfig.AgentGuid, _hub)
    End Function

    Private Function OnClosedAsync(ex As Exception) As Task
        RdpTunnelManager.CloseAll()
        If Not _stopping.IsCancellationRequested Then
            Program.InternalLog($"[Agent] hub connection closed ({ex?.Message}) — reconnecting")
            Task.Run(Function() ConnectAsync())
        End If
        Return Task.CompletedTask
    End Function

    Private Sub RegisterHandlers()
        _hub.On(Of String, String, String, String)("StartConnectivityCheck", Sub(ctl, kind, target, jobId) ConnectivityChecker.Start(_hub, ctl, kind, target, jobId))
        _hub.On(Of String)("CancelConnectivityCheck", Sub(jobId) ConnectivityChecker.Cancel(jobId))
        _hub.On(Of String, String)("StartDriveOptimise", Sub(ctl, jobId) DriveOptimiser.Start(_hub, ctl, jobId))
        _hub.On(Of String)("CancelDriveOptimise", Sub(jobId) DriveOptimiser.Cancel(jobId))

        _hub.On(Of String)("GetDrives", Sub(ctl) Run("GetDrives", Function() Reply("DiskDrives", ctl, DiskAnalyzer.GetDrivesJson())))
        _hub.On(Of String, String)("StartDiskScan", Sub(ctl, drive) DiskAnalyzer.StartScan(drive, ctl,
            Sub(p) Post("DiskScanProgress", ctl, p), Sub(s) Post("DiskScanComplete", ctl, s), Sub(e) Post("DiskScanError", ctl, e)))
        _hub.On("CancelDiskScan", Sub() DiskAnalyzer.CancelScan())
        _hub.On(Of String, String, Integer, Integer)("GetDiskSummary", Sub(ctl, drive, maxDepth, topN) Run("GetDiskSummary", Function() Reply("DiskSummary", ctl, DiskAnalyzer.GetSummaryJson(drive, maxDepth, topN))))
        _hub.On(Of String, String, String, Integer)("GetFolderDetail", Sub(ctl, drive, path, maxDepth) Run("GetFolderDetail", Function() Reply("DiskFolderDetail", ctl, DiskAnalyzer.GetFolderDetailJson(drive, path, maxDepth))))
        _hub.On(Of String, String, String)("RefreshDiskFolder", Sub(ctl, drive, path) Run("RefreshDiskFolder", Function() Reply("DiskFolderDetail", ctl, DiskAnalyzer.RefreshFolder(drive, path, ctl, Sub(p) Post("DiskScanProgress", ctl, p)))))

        _hub.On(Of String, String)("DefenderAction", Sub(ctl, action) Run("DefenderAction", Function() Reply("DefenderResult", ctl, DefenderAsync(action))))
        _hub.On("ScanUpdates", Sub() Run("ScanUpdates", Function() WindowsUpdateScanner.ScanAndUploadAsync(AgentConfig.ServerUrl, AgentConfig.AgentGuid, _hub)))
        _hub.On(Of String, List(Of String))("InstallUpdates", Sub(ctl, ids) Run("InstallUpdates", Function() Reply("UpdatesInstalled", ctl, WindowsUpdateScanner.InstallUpdatesAsync(ids, AgentConfig.ServerUrl, AgentConfig.AgentGuid, _hub))))
        _hub.On(Of String)("GetPatchReport", Sub(ctl) Run("GetPatchReport", Function() Reply("PatchReport", ctl, WindowsUpdateScanner.ScanForPatchReportAsync())))
        _hub.On(Of String)("GetAppHistory", Sub(ctl) Run("GetAppHistory", Function() Reply("AppHistory", ctl, AppHistoryScanner.GetAppHistory())))

        _hub.On(Of LogProfileMsg)("StartOrLogDevices", Sub(msg) _logging.StartOrUpdate(msg))
        _hub.On(Of LogProfileMsg)("UpdateLogDevices", Sub(msg) _logging.StartOrUpdate(msg))
        _hub.On(Of String)("EndLogDevice", Sub(deviceId) _logging.StopDevice(deviceId))

        _hub.On(Of String, Integer)("OpenRdpTunnel", Sub(tunnelId, port) Run("OpenRdpTunnel", Function() RdpTunnelManager.OpenAsync(_hub, tunnelId, port)))
        _hub.On(Of String, Byte())("RdpTunnelData", Function(tunnelId, data) RdpTunnelManager.HandleDataAsync(_hub, tunnelId, data))
        _hub.On(Of String)("CloseRdpTunnel", Function(tunnelId) RdpTunnelManager.CloseAsync(_hub, tunnelId))

        _hub.On(Of String)("GetMouseSwap", Function(ctl) Reply("MouseSwap", ctl, MouseSettings.GetSwapped()))
        _hub.On(Of String, Boolean)("SetMouseSwap", Function(ctl, swapped)
                                                         MouseSettings.SetSwapped(swapped)
                                                         Return Reply("MouseSwap", ctl, MouseSettings.GetSwapped())
                                                     End Function)
        _hub.On(Of String, ChatPayload)("ChatMessage", Sub(ctl, chat) _chat.Append(chat?.Sender, chat?.Message))
        _hub.On(Of String)("QueryChatHistory", Function(ctl) Reply("ChatHistoryResponse", ctl, _chat.Snapshot()))

        _hub.On(Of String, Integer, Integer, Integer)("StartScreenStream", Sub(viewer, monitorIndex, fps, kbps) _stream.Start(viewer, monitorIndex, fps, kbps))
        _hub.On(Of String)("StopScreenStream", Sub(viewer) _stream.Stop(viewer))
        _hub.On(Of String)("RequestKeyFrame", Sub(viewer) _stream.RequestKeyFrame())
    End Sub

    Private Function DefenderAsync(action As String) As Task(Of String)
        Select Case If(action, "").ToLowerInvariant()
            Case "quickscan" : Return DefenderManager.StartQuickScanAsync()
            Case "fullscan" : Return DefenderManager.StartFullScanAsync()
            Case "updatesignatures" : Return DefenderManager.UpdateSignaturesAsync()
            Case "status" : Return DefenderManager.GatherStatusJsonAsync()
            Case "details" : Return DefenderManager.GatherDetailsJsonAsync()
        End Select
        Return Task.FromResult($"Unknown Defender action '{action}'")
    End Function

    ''' <summary>Sends a reply (ctl, payload); objects go as their JSON text, strings as they are.</summary>
    Private Function Reply(method As String, ctl As String, payload As Object) As Task
        Return _hub.InvokeAsync(method, ctl, If(TypeOf payload Is String, payload, JsonConvert.SerializeObject(payload)))
    End Function

    Private Async Function Reply(Of T)(method As String, ctl As String, payload As Task(Of T)) As Task
        Await Reply(method, ctl, Await payload)
    End Function

    ''' <summary>Reply from a job's callback thread, in order; a failed send is only logged.</summary>
    Private Sub Post(method As String, ctl As String, payload As Object)
        Try
            Reply(method, ctl, payload).Wait()
        Catch ex As Exception
            Program.InternalLog($"[Agent] {method} send failed: {ex.GetBaseException().Message}")
        End Try
    End Sub

    ''' <summary>Long jobs run off the hub's receive loop, so the next message is not held up.</summary>
    Private Sub Run(name As String, work As Func(Of Task))
        Task.Run(Async Function()
                     Try
                         Await work()
                     Catch ex As Exception
                         Program.InternalLog($"[Agent] {name} failed: {ex.GetType().Name}: {ex.Message}")
                     End Try
                 End Function)
    End Sub

    ''' <summary>The data-acquisition bridge: OpcBridge.exe with args, input on stdin, its stdout back.</summary>
    Private Function RunBridge(args As String(), input As String) As String
        Dim psi As New ProcessStartInfo("OpcBridge.exe") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .UseShellExecute = False, .CreateNoWindow = True}
        For Each a In args : psi.ArgumentList.Add(a) : Next
        Using p = Process.Start(psi)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Async Function ForwardSamplesAsync(json As String) As Task(Of Integer)
        Try
            Return Await _hub.InvokeAsync(Of Integer)("UploadLogSamples", AgentConfig.AgentGuid, json)
        Catch ex As Exception
            Program.InternalLog($"[Forward] UploadLogSamples failed: {ex.Message}")
            Return -1
        End Try
    End Function
End Class

''' <summary>Hands DiskAnalyzer's ILogger messages on to the agent log.</summary>
Friend Class AgentLogger
    Implements ILogger

    Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope
        Return Nothing
    End Function

    Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
        Return Program.LoggingEnabled
    End Function

    Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements ILogger.Log
        Program.Log($"[{logLevel}] {formatter(state, exception)}")
    End Sub
End Class
