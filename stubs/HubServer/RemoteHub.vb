' The plain stand-in for the portal's hub (a server that commands other machines, not rebuilt).
' One method per agent -> hub message, each printing one line `Name <args as JSON array>` to stdout.
' A reply's payload is taken as a JsonElement, so a JSON string and an object both bind.
Imports System.Text.Json
Imports Microsoft.AspNetCore.SignalR

Public Class RemoteHub
    Inherits Hub

    Public Sub SendConnectivityOutput(ctl As String, jobId As String, line As String)
        Print(NameOf(SendConnectivityOutput), ctl, jobId, line)
    End Sub

    Public Sub SendConnectivityComplete(ctl As String, jobId As String, success As Boolean, summary As String)
        Print(NameOf(SendConnectivityComplete), ctl, jobId, success, summary)
    End Sub

    Public Sub SendDriveOptimiseOutput(ctl As String, jobId As String, line As String)
        Print(NameOf(SendDriveOptimiseOutput), ctl, jobId, line)
    End Sub

    Public Sub SendDriveOptimiseComplete(ctl As String, jobId As String, success As Boolean, summary As String)
        Print(NameOf(SendDriveOptimiseComplete), ctl, jobId, success, summary)
    End Sub

    Public Sub RdpTunnelData(tunnelId As String, bytes As Byte())
        Print(NameOf(RdpTunnelData), tunnelId, bytes)
    End Sub

    Public Sub RdpTunnelReady(tunnelId As String, ok As Boolean, message As String)
        Print(NameOf(RdpTunnelReady), tunnelId, ok, message)
    End Sub

    Public Sub CloseRdpTunnel(tunnelId As String)
        Print(NameOf(CloseRdpTunnel), tunnelId)
    End Sub

    Public Sub NotifyScanComplete(agentGuid As String)
        Print(NameOf(NotifyScanComplete), agentGuid)
    End Sub

    Public Sub RegisterAgent(agentGuid As String, customerName As String, siteId As String, tenantId As String)
        Print(NameOf(RegisterAgent), agentGuid, customerName, siteId, tenantId)
    End Sub

    Public Sub AgentDiagnostic(tunnelId As String, tag As String, message As String)
        Print(NameOf(AgentDiagnostic), tunnelId, tag, message)
    End Sub

    ''' <summary>Answers the number of rows in the batch (the JSON array's elements); -1 when the text is
    ''' no JSON.</summary>
    Public Function UploadLogSamples(agentGuid As String, json As String) As Integer
        Print(NameOf(UploadLogSamples), agentGuid, json)
        Try
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                If root.ValueKind = JsonValueKind.Array Then Return root.GetArrayLength()
                Return 0
            End Using
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentNullException
            Return -1
        End Try
    End Function

    Public Sub DiskDrives(ctl As String, payload As JsonElement)
        Print(NameOf(DiskDrives), ctl, payload)
    End Sub

    Public Sub DiskScanProgress(ctl As String, payload As JsonElement)
        Print(NameOf(DiskScanProgress), ctl, payload)
    End Sub

    Public Sub DiskScanComplete(ctl As String, payload As JsonElement)
        Print(NameOf(DiskScanComplete), ctl, payload)
    End Sub

    Public Sub DiskScanError(ctl As String, payload As JsonElement)
        Print(NameOf(DiskScanError), ctl, payload)
    End Sub

    Public Sub DiskSummary(ctl As String, payload As JsonElement)
        Print(NameOf(DiskSummary), ctl, payload)
    End Sub

    Public Sub DiskFolderDetail(ctl As String, payload As JsonElement)
        Print(NameOf(DiskFolderDetail), ctl, payload)
    End Sub

    Public Sub DefenderResult(ctl As String, payload As JsonElement)
        Print(NameOf(DefenderResult), ctl, payload)
    End Sub

    Public Sub UpdatesInstalled(ctl As String, payload As JsonElement)
        Print(NameOf(UpdatesInstalled), ctl, payload)
    End Sub

    Public Sub PatchReport(ctl As String, payload As JsonElement)
        Print(NameOf(PatchReport), ctl, payload)
    End Sub

    Public Sub AppHistory(ctl As String, payload As JsonElement)
        Print(NameOf(AppHistory), ctl, payload)
    End Sub

    Public Sub MouseSwap(ctl As String, payload As JsonElement)
        Print(NameOf(MouseSwap), ctl, payload)
    End Sub

    Public Sub ChatHistoryResponse(ctl As String, payload As JsonElement)
        Print(NameOf(ChatHistoryResponse), ctl, payload)
    End Sub

    Public Sub ScreenFrame(viewer As String, bytes As Byte())
        Print(NameOf(ScreenFrame), viewer, bytes)
    End Sub

    Public Sub ScreenStreamError(viewer As String, message As String)
        Print(NameOf(ScreenStreamError), viewer, message)
    End Sub

End Class
