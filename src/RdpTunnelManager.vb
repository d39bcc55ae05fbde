Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.AspNetCore.SignalR.Client

Public Module RdpTunnelManager

    ' Map of tunnelId → source Loopback TcpClient + CTS
    Private ReadOnly _tunnels As New Concurrent.ConcurrentDictionary(Of String, TunnelEntry)(StringComparer.OrdinalIgnoreCase)

    Private Class TunnelEntry
        Public Property Client As TcpClient
        Public Property Cts As CancellationTokenSource
    End Class

    ' Only the standard RDP port. Broadening this is a security footgun:
    ' widening this opens arbitrary-port tunnelling to every paired controller.
    Private ReadOnly _allowedPorts() As Integer = {3389}

    Public Sub CloseAll()
        ' The keys are snapshotted so removals don't disturb the enumeration. Unlike CloseAsync,
        ' this sends no CloseRdpTunnel to the server.
        For Each tunnelId In _tunnels.Keys.ToList()
            Dim entry As TunnelEntry = Nothing
            If _tunnels.TryRemove(tunnelId, entry) Then
                Try : entry.Cts.Cancel() : Catch : End Try
                Try : entry.Cts.Dispose() : Catch : End Try
                Try : entry.Client.Close() : Catch : End Try
                Try : entry.Client.Dispose() : Catch : End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the HKLM fDenyTSConnections registry value to tell whether RDP
    ''' is administratively disabled (1 = disabled, 0 = enabled).
    ''' </summary>
    Private Function IsRdpDisabledByRegistry() As Boolean
        Try
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Terminal Server", False)
                ' A missing key or an unreadable value counts as enabled, leaving the connect
                ' attempt to report failure.
                If key Is Nothing Then Return False
                Dim v As Object = key.GetValue("fDenyTSConnections", 0)
                Dim i As Integer = 0
                If v IsNot Nothing AndAlso Integer.TryParse(v.ToString(), i) Then
                    Return i <> 0
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the configured RDP listener port from the
    ''' HKLM\System\CurrentControlSet\Control\Terminal Server\WinStations\RDP-Tcp\PortNumber
    ''' registry value, or 3389 if it cannot be read or is invalid.
    ''' </summary>
    Friend Function GetConfiguredRdpPort() As Integer
        Try
            Using key64 = Microsoft.Win32.RegistryKey.OpenBaseKey(
                Microsoft.Win32.RegistryHive.LocalMachine,
                Microsoft.Win32.RegistryView.Registry64)
                Using rdpKey = key64.OpenSubKey("SYSTEM\CurrentControlSet\Control\Terminal Server\WinStations\RDP-Tcp", False)
                    If rdpKey Is Nothing Then Return 3389
                    Dim raw As Object = rdpKey.GetValue("PortNumber", 3389)
                    Dim parsed As Integer = 0
                    ' Only 1–65535 is accepted. A value of 0 or 70000 falls back to 3389.
                    If raw IsNot Nothing AndAlso Integer.TryParse(raw.ToString(), parsed) _
                       AndAlso parsed > 0 AndAlso parsed <= 65535 Then
                        Return parsed
                    End If
                End Using
            End Using
        Catch
        End Try
        Return 3389
    End Function

    ''' <summary>Read pump that forwards bytes from the local RDP service to the server via RdpTunnelData invocations.</summary>
    Private Async Function PumpAsync(connection As HubConnection, tunnelId As String, ct As CancellationToken) As Task
        Dim entry As TunnelEntry = Nothing
        ' If the tunnel was closed before the pump started, it exits without notifying anyone.
        If Not _tunnels.TryGetValue(tunnelId, entry) Then Return
        ' Ids of 8 characters or fewer, and Nothing, are logged unchanged.
        Dim shortId = If(tunnelId IsNot Nothing AndAlso tunnelId.Length > 8, tunnelId.Substring(0, 8), tunnelId)

        ' A VB array bound is the upper index, so this buffer holds 65536 bytes.
        Dim buf(65535) As Byte
        Dim firstRead = True
        Dim totalBytes As Long = 0

        Try
            Dim stream = entry.Client.GetStream()
            Do While Not ct.IsCancellationRequested
                Dim n = Await stream.ReadAsync(buf, 0, buf.Length, ct)
                ' A read of zero means the local RDP service closed its side.
                If n <= 0 Then Exit Do

                If firstRead Then
                    firstRead = False
                    DiagBridge.SendForTunnel(tunnelId, "RDP-1stRead",
                        $"tunnelId={shortId} first bytes received from local RDP service ({n} B) — forwarding to controller")
                End If

                totalBytes += n
                ' The hub sends the whole array, so a copy of exactly n bytes keeps stale bytes
                ' from earlier reads out. A read of 1200 bytes sends a 1200-byte array.
                Dim slice(n - 1) As Byte
                Buffer.BlockCopy(buf, 0, slice, 0, n)

                ' Send this chunk. If it fails, stop the pump so the source TcpClient
                ' closes and the tunnel is torn down.
                Dim sendFailed As Boolean = False
                Try
                    Await connection.InvokeAsync("RdpTunnelData", tunnelId, slice, ct)
                Catch ex As Exception
                    DiagBridge.SendForTunnel(tunnelId, "RDP-SendFail", $"tunnelId={shortId} RdpTunnelData hub send failed: {ex.GetType().Name}: {ex.Message}")
                    sendFailed = True
                End Try
                If sendFailed Then Exit Do
            Loop
        Catch ex As Exception
            ' This also catches the cancellation raised when CloseAsync cancels the token.
            DiagBridge.SendForTunnel(tunnelId, "RDP-PumpErr", $"tunnelId={shortId} pump exception: {ex.GetType().Name}: {ex.Message}")
        End Try

        ' If the tunnel was already removed elsewhere, this CloseAsync finds no entry and sends
        ' nothing.
        DiagBridge.SendForTunnel(tunnelId, "RDP-PumpExit", $"tunnelId={shortId} pump exited — bytes forwarded: {totalBytes:N0}")
        ' Both sides must learn about the closure.
        Await CloseAsync(connection, tunnelId)
    End Function

    ''' <summary>Handles OpenRdpTunnel from the server: connects to 127.0.0.1:port, acks readiness.</summary>
    Public Async Function OpenAsync(connection As HubConnection, tunnelId As String, port As Integer) As Task
        ' Full tracing so we can see exactly where the flow stops.
        Dim shortId = If(tunnelId IsNot Nothing AndAlso tunnelId.Length > 8, tunnelId.Substring(0, 8), tunnelId)
        DiagBridge.SendForTunnel(tunnelId, "RDP-Open", $"OpenRdpTunnel received — tunnelId={shortId} port={port}")

        ' 1. Allowlist: never 0 / negative / high random ports.
        If Not _allowedPorts.Contains(port) Then
            ' The doubled braces print literal braces, for example {3389}.
            DiagBridge.SendForTunnel(tunnelId, "RDP-Reject", $"tunnelId={shortId} REJECTED — port {port} not in agent allowlist {{{String.Join(",", _allowedPorts)}}}")
            Try
                Await connection.InvokeAsync("RdpTunnelReady", tunnelId, False,
                    $"Agent refuses tunnel to 127.0.0.1:{port} — port is not in the agent's allowlist.")
            Catch
            End Try
            Return
        End If

        ' 2. Duplicate id: a re-sent open mid-connect must not spawn a second
        '    TcpClient / NetworkStream on the same socket.
        If _tunnels.ContainsKey(tunnelId) Then
            DiagBridge.SendForTunnel(tunnelId, "RDP-Dup", $"tunnelId={shortId} duplicate (id already in agent's tunnel table) — ignoring")
            Try
                Await connection.InvokeAsync("RdpTunnelReady", tunnelId, False, "duplicate tunnel id")
            Catch
            End Try
            Return
        End If

        ' 3. Resolve effective port.  Controller always requests 3389; if the
        '    registry says RDP is listening on a different port, tunnel there instead.
        Dim effectivePort = port
        ' The allowlist is checked against the requested port, but the connect goes to the
        ' registry port. With PortNumber 3390, a request for 3389 connects to 3390.
        If port = 3389 Then
            Dim configured = GetConfiguredRdpPort()
            If configured <> 3389 Then
                DiagBridge.SendForTunnel(tunnelId, "RDP-PortSwap", $"tunnelId={shortId} — controller asked for 3389 but registry says RDP is on port {configured}; tunneling there instead.")
            End If
            effectivePort = configured
        End If

        ' 4. Refuse early if RDP is disabled in the registry.
        If port = 3389 AndAlso IsRdpDisabledByRegistry() Then
            DiagBridge.SendForTunnel(tunnelId, "RDP-OSDisabled", $"tunnelId={shortId} — RDP disabled in registry (fDenyTSConnections=1). Tell user to enable RDP.")
            Try
                Await connection.InvokeAsync("RdpTunnelReady", tunnelId, False,
                    "Remote Desktop is disabled on this machine (fDenyTSConnections=1). Enable it via Settings → System → Remote Desktop, or have an admin run ""reg add ""HKLM\System\CurrentControlSet\Control\Terminal Server"" /v fDenyTSConnections /t REG_DWORD /d 0 /f""")
            Catch
            End Try
            Return
        End If

        ' 5. TCP connect to local RDP listener on effective port, with a hard 8-second deadline.
        DiagBridge.SendForTunnel(tunnelId, "RDP-TCP", $"tunnelId={shortId} — connecting to 127.0.0.1:{effectivePort} (8 s deadline)…")
        Dim tcp As TcpClient = Nothing
        Dim connErr As String = Nothing
        Try
            tcp = New TcpClient()
            tcp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            ' Disabling Nagle keeps small interactive RDP packets from being held back for
            ' coalescing.
            tcp.NoDelay = True

            Dim connTask = tcp.ConnectAsync("127.0.0.1", effectivePort)
            Dim timeoutTask = Task.Delay(TimeSpan.FromSeconds(8))
            Dim done = Await Task.WhenAny(connTask, timeoutTask)

            If done IsNot connTask Then
                Throw New TimeoutException($"Could not connect to 127.0.0.1:{effectivePort} within 8 s — service may not be running.")
            End If

            ' WhenAny never throws. A refused or failed connect only surfaces when connTask is
            ' awaited here.
            Await connTask   ' re-throws original exception if connect failed
        Catch ex As Exception
            connErr = ex.Message
        End Try

        If connErr IsNot Nothing Then
            DiagBridge.SendForTunnel(tunnelId, "RDP-TCPFail", $"tunnelId={shortId} TCP connect to 127.0.0.1:{effectivePort} FAILED: {connErr}")
            ' The null check covers a TcpClient constructor that threw before tcp was
            ' assigned.
            Try : tcp?.Dispose() : Catch : End Try
            Try
                Await connection.InvokeAsync("RdpTunnelReady", tunnelId, False, connErr)
            Catch
            End Try
            Return
        End If

        DiagBridge.SendForTunnel(tunnelId, "RDP-TCPOK", $"tunnelId={shortId} TCP connected to 127.0.0.1:{effectivePort}")

        Dim cts As New CancellationTokenSource()
        Dim entry As New TunnelEntry() With {.Client = tcp, .Cts = cts}
        ' The entry is registered before RdpTunnelReady is sent, so data the server forwards right
        ' after the ack already finds it in HandleDataAsync. TryAdd also re-checks the duplicate
        ' test above, because the connect awaits in between.
        If Not _tunnels.TryAdd(tunnelId, entry) Then
            ' Another thread already registered this tunnelId (shouldn't happen
            ' in practice, but guard against pathological retries / parallel opens).
            Try : cts.Cancel() : Catch : End Try
            Try : cts.Dispose() : Catch : End Try
            Try : tcp.Close() : Catch : End Try
            Try : tcp.Dispose() : Catch : End Try
            Try
                Await connection.InvokeAsync("RdpTunnelReady", tunnelId, False, "duplicate tunnel id (race)")
            Catch
            End Try
            Return
        End If

        Try
            Await connection.InvokeAsync("RdpTunnelReady", tunnelId, True, "")
        Catch
        End Try

        DiagBridge.SendForTunnel(tunnelId, "RDP-Ready", $"tunnelId={shortId} READY — RdpTunnelReady sent to server; bytes can now flow")

        ' Launch read pump in background, bound to the controller-supplied tunnelId.
        Task.Run(Function() PumpAsync(connection, tunnelId, cts.Token))
    End Function

    ''' <summary>Handles incoming tunnel data from the server and writes it to the local Loopback TcpClient.</summary>
    Public Async Function HandleDataAsync(connection As HubConnection, tunnelId As String, data As Byte()) As Task
        Dim entry As TunnelEntry = Nothing
        ' Data for an unknown tunnel id, and null or empty chunks, are dropped silently.
        If _tunnels.TryGetValue(tunnelId, entry) AndAlso data IsNot Nothing AndAlso data.Length > 0 Then
            ' Write the chunk to the source's connected TcpClient.
            Dim writeFailed = False
            Try
                ' Writes ignore the tunnel token. A close disposes the client instead, the write
                ' fails, and the follow-up CloseAsync finds nothing to remove.
                Await entry.Client.GetStream().WriteAsync(data, 0, data.Length, CancellationToken.None)
            Catch
                writeFailed = True
            End Try

            ' A write failure means the source went away. Drop the tunnel and
            ' notify the server so the socket gets closed cleanly instead of
            ' silently half-open.
            If writeFailed Then
                Await CloseAsync(connection, tunnelId)
            End If
        End If
    End Function

    ''' <summary>Closes and disposes the tunnel with the given id, then notifies the server.</summary>
    Public Async Function CloseAsync(connection As HubConnection, tunnelId As String) As Task
        Dim entry As TunnelEntry = Nothing
        ' Only the caller whose TryRemove succeeds disposes the tunnel and sends CloseRdpTunnel. A
        ' close from the pump, a failed write and a server request can all arrive, but the server
        ' hears about the tunnel once.
        If _tunnels.TryRemove(tunnelId, entry) Then
            ' Cancelling first stops the pump's pending ReadAsync. Closing the client then ends
            ' any read or write still in flight.
            Try : entry.Cts.Cancel() : Catch : End Try
            Try : entry.Cts.Dispose() : Catch : End Try
            Try : entry.Client.Close() : Catch : End Try
            Try : entry.Client.Dispose() : Catch : End Try
            ' Tell the server so it can close the matching pipe.
            Try
                Await connection.InvokeAsync("CloseRdpTunnel", tunnelId)
            Catch
            End Try
        End If
    End Function

End Module
