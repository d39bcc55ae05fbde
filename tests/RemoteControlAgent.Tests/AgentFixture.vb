Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

''' <summary>
''' The program as a user starts it: stubs/HubServer on a loopback port, and the agent, with an
''' agent.config pointing at that hub, in a stand-in Windows machine laid out by
''' stubs/programs/lay-out-machine.sh. Tests play the controller through POST /send and read the
''' hub's printed lines.
''' </summary>
Public Class AgentFixture
    Implements IDisposable

    Public Const Tfm As String = "net10.0-windows10.0.19041.0"
    Public ReadOnly Repo As String
    Public ReadOnly Machine As String
    Public ReadOnly WorkDir As String
    Public ReadOnly AgentGuid As String = Guid.NewGuid().ToString()
    Private ReadOnly _lines As New List(Of String)()
    Private ReadOnly _http As New HttpClient()
    Private ReadOnly _hubUrl As String
    Private ReadOnly _hub As Process
    Private ReadOnly _agent As Process

    Public Sub New()
        Me.New(True)
    End Sub

    ''' <param name="hubAnswers">False: no HubServer is started, so the agent's hub URL answers nothing.</param>
    Friend Sub New(hubAnswers As Boolean)
        Repo = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(Repo, "RemoteControlAgent.slnx"))
            Repo = Path.GetDirectoryName(Repo.TrimEnd("/"c))
        End While
        Machine = Path.Combine(Path.GetTempPath(), "rca-machine-" & Guid.NewGuid().ToString("N"))
        WorkDir = Path.Combine(Machine, "Windows", "System32")

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        _hubUrl = $"http://127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}"
        listener.Stop()
        If hubAnswers Then _hub = Start("dotnet", {Path.Combine(Repo, "stubs", "HubServer", "bin", "Debug", "net10.0", "HubServer.dll"), "--urls", _hubUrl})

        ' The agent runs from its own folder on the machine, with agent.config beside it.
        Dim agentDir = Path.Combine(Machine, "Program Files", "RemoteControlAgent")
        CopyDir(Path.Combine(Repo, "src", "bin", "Debug", Tfm), agentDir)
        File.WriteAllLines(Path.Combine(agentDir, "agent.config"),
                           {$"serverurl={_hubUrl}/remotehub", $"agentguid={AgentGuid}", "customername=TestCustomer"})
        Dim script = $"eval ""$('{Path.Combine(Repo, "stubs", "programs", "lay-out-machine.sh")}' '{Machine}')"" && exec dotnet '{Path.Combine(agentDir, "RemoteControlAgent.dll")}'"
        _agent = Start("bash", {"-c", script})
        If hubAnswers Then WaitFor("RegisterAgent", AgentGuid, 90)
    End Sub

    Private Function Start(exe As String, args As String()) As Process
        Dim psi As New ProcessStartInfo(exe) With {.RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        For Each a In args : psi.ArgumentList.Add(a) : Next
        Dim p = Process.Start(psi)
        AddHandler p.OutputDataReceived, Sub(s, e) Add(e.Data)
        AddHandler p.ErrorDataReceived, Sub(s, e) Add(e.Data)
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    Private Sub Add(line As String)
        If line Is Nothing Then Return
        SyncLock _lines
            _lines.Add(line)
        End SyncLock
    End Sub

    Private Shared Sub CopyDir(src As String, dest As String)
        For Each d In Directory.GetDirectories(src, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(d.Replace(src, dest))
        Next
        Directory.CreateDirectory(dest)
        For Each f In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            File.Copy(f, f.Replace(src, dest), True)
        Next
    End Sub

    ''' <summary>Pushes a hub → agent message with these arguments, as the controller would.</summary>
    Public Sub Send(message As String, ParamArray args As Object())
        Dim body As New StringContent(JsonSerializer.Serialize(args), Encoding.UTF8, "application/json")
        _http.PostAsync($"{_hubUrl}/send/{message}", body).Result.EnsureSuccessStatusCode()
    End Sub

    ''' <summary>
    ''' Waits for a line `Name [args]` printed by the hub (or an agent log line starting with name) that
    ''' contains every given text, and returns its arguments, or the whole line as a JSON string.
    ''' </summary>
    Public Function WaitFor(name As String, contains As String, Optional seconds As Integer = 30) As JsonElement
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        Do
            SyncLock _lines
                For Each line In _lines
                    If line.StartsWith(name) AndAlso line.Contains(contains) Then
                        Return If(line.StartsWith(name & " ["), JsonDocument.Parse(line.Substring(name.Length + 1)).RootElement,
                                  JsonDocument.Parse(JsonSerializer.Serialize(line)).RootElement)
                    End If
                Next
            End SyncLock
            If DateTime.UtcNow > deadline Then Throw New TimeoutException($"no '{name}' line containing '{contains}'; lines:{vbLf}{String.Join(vbLf, Snapshot())}")
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>Every line seen so far, the hub's and the agent's console.</summary>
    Public Function Snapshot() As List(Of String)
        SyncLock _lines
            Return _lines.ToList()
        End SyncLock
    End Function

    ''' <summary>The reply payload (second argument) of a `Name [ctl, payload]` line, parsed.</summary>
    Public Function Reply(name As String, ctl As String, Optional seconds As Integer = 30) As JsonElement
        Dim payload = WaitFor(name, ctl, seconds)(1)
        Return If(payload.ValueKind = JsonValueKind.String, JsonDocument.Parse(payload.GetString()).RootElement, payload)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In {_agent, _hub}
            Try : p.Kill(True) : p.WaitForExit(5000) : Catch : End Try
        Next
        Try : Directory.Delete(Machine, True) : Catch : End Try
    End Sub
End Class

<CollectionDefinition("Agent")>
Public Class AgentCollection
    Implements ICollectionFixture(Of AgentFixture)
End Class
