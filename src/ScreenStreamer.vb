Imports Microsoft.AspNetCore.SignalR.Client

''' <summary>
''' The Session 0 side of screen streaming: creates the shared map and events, starts the
''' --videoengine helper in the capture session, and hands each encoded frame to the viewers.
''' One helper serves every viewer; it stops when the last viewer leaves.
''' </summary>
Friend Class ScreenStreamer
    Private ReadOnly _hub As HubConnection
    Private ReadOnly _lock As New Object()
    Private ReadOnly _viewers As New HashSet(Of String)()
    Private _ipc As VideoIpcHandles
    Private _helper As Process
    Private _watcher As SecureDesktopWatcher
    Private _cts As CancellationTokenSource

    Public Sub New(hub As HubConnection)
        _hub = hub
    End Sub

    Public Sub Start(viewer As String, monitorIndex As Integer, fps As Integer, bitrateKbps As Integer)
        SyncLock _lock
            If _ipc IsNot Nothing Then
                ' The running helper is shared; the new viewer needs a keyframe to start decoding.
                _viewers.Add(viewer)
                RequestKeyFrame()
                Return
            End If
            Dim stage = "find the capture session"
            Try
                Dim sessionId = WtsSessionFinder.FindCaptureSession()
                If sessionId < 0 Then Throw New InvalidOperationException("no user session to capture")
                stage = "create the shared map and events"
                ' The helper runs with the agent's own token, so the DACL names the agent's SID.
                Using self = Security.Principal.WindowsIdentity.GetCurrent()
                    _ipc = VideoIpcHandles.Create(self.User)
                End Using
                stage = "launch the video engine"
                _helper = SessionLauncher.LaunchInUserSession(sessionId,
                    $"""{Environment.ProcessPath}"" --videoengine {_ipc.MmfName} {_ipc.EventName} {fps} {bitrateKbps} {monitorIndex} {AgentConfig.VideoEncoder} {_ipc.ConsumedEventName} {_ipc.ForceIDREventName}")
            Catch ex As Exception
                Program.InternalLog($"[Stream] {stage} failed: {ex.GetType().Name}: {ex.Message}")
                StopHelper()
                SendError(viewer, $"{stage} failed: {ex.Message}")
                Return
            End Try
            _viewers.Add(viewer)
            _cts = New CancellationTokenSource()
            Dim ipc = _ipc, helper = _helper, token = _cts.Token
            Task.Run(Sub() Pump(ipc, helper, token))
            _watcher = New SecureDesktopWatcher()
            AddHandler _watcher.DesktopChanged, Sub(name) RequestKeyFrame()
            _watcher.Start()
        End SyncLock
    End Sub

    ''' <summary>Asks the helper for an IDR frame through the ForceIDR event.</summary>
    Public Sub RequestKeyFrame()
        Try
            _ipc?.ForceIDRHandle.Set()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub [Stop](viewer As String)
        SyncLock _lock
            _viewers.Remove(viewer)
            If _viewers.Count = 0 Then StopHelper()
        End SyncLock
    End Sub

    Public Sub StopAll()
        SyncLock _lock
            _viewers.Clear()
            StopHelper()
        End SyncLock
    End Sub

    ''' <summary>Caller holds _lock.</summary>
    Private Sub StopHelper()
        _cts?.Cancel()
        _watcher?.Stop()
        Try
            If _helper IsNot Nothing AndAlso Not _helper.HasExited Then _helper.Kill()
        Catch
        End Try
        _ipc?.Dispose()
        _cts = Nothing : _watcher = Nothing : _helper = Nothing : _ipc = Nothing
    End Sub

    ''' <summary>
    ''' Per DataReady: reads the length-prefixed NAL data, sets Consumed so the helper may write the
    ''' next frame, then sends the data to every viewer; a failed send is logged and the pump goes
    ''' on. A helper that exits ends the stream.
    ''' </summary>
    Private Sub Pump(ipc As VideoIpcHandles, helper As Process, token As CancellationToken)
        Try
            Using view = ipc.Mmf.CreateViewAccessor()
                While Not token.IsCancellationRequested
                    If Not ipc.DataReadyHandle.WaitOne(500) Then
                        If helper.HasExited Then
                            Dim message = $"video engine exited with code {helper.ExitCode}"
                            Program.InternalLog($"[Stream] {message}")
                            SyncLock _lock
                                If token.IsCancellationRequested Then Return
                                For Each v In _viewers : SendError(v, message) : Next
                                _viewers.Clear()
                                StopHelper()
                            End SyncLock
                            Return
                        End If
                        Continue While
                    End If
                    Dim length = view.ReadInt32(0)
                    Dim nal(length - 1) As Byte
                    view.ReadArray(4, nal, 0, length)
                    ipc.ConsumedHandle.Set()
                    Dim viewers As String()
                    SyncLock _lock
                        viewers = _viewers.ToArray()
                    End SyncLock
                    For Each v In viewers
                        Try
                            _hub.InvokeAsync("ScreenFrame", v, nal).Wait()
                        Catch ex As Exception
                            Program.InternalLog($"[Stream] ScreenFrame to {v} failed: {ex.GetBaseException().Message}")
                        End Try
                    Next
                End While
            End Using
        Catch ex As Exception When Not token.IsCancellationRequested
            Program.InternalLog($"[Stream] frame pump failed: {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub

    Private Sub SendError(viewer As String, message As String)
        _hub.InvokeAsync("ScreenStreamError", viewer, message).ContinueWith(
            Sub(t) Program.InternalLog($"[Stream] ScreenStreamError send failed: {t.Exception.GetBaseException().Message}"),
            TaskContinuationOptions.OnlyOnFaulted)
    End Sub
End Class
