Imports Microsoft.AspNetCore.SignalR.Client

''' <summary>
''' Per-tunnel diagnostics: each line goes to the agent log and, while connected, to the hub as
''' AgentDiagnostic(tunnelId, tag, message).
''' </summary>
Public Module DiagBridge
    Public Hub As HubConnection

    Public Sub SendForTunnel(tunnelId As String, tag As String, message As String)
        Program.InternalLog($"[{tag}] {message}")
        Dim conn = Hub
        If conn Is Nothing OrElse conn.State <> HubConnectionState.Connected Then Return
        conn.InvokeAsync("AgentDiagnostic", tunnelId, tag, message).ContinueWith(
            Sub(t) Program.InternalLog($"[{tag}] AgentDiagnostic send failed: {t.Exception.GetBaseException().Message}"),
            TaskContinuationOptions.OnlyOnFaulted)
    End Sub
End Module
