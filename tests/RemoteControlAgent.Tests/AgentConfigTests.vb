''' <summary>
''' AgentConfig.Load/Save on agent.config next to the test binaries. AgentConfig is a Module (global
''' state), so these run in their own collection; the file found there first is put back after each test.
''' Registry calls fail here (Registry.LocalMachine is not there), which Load and Save must survive.
''' </summary>
<Collection("AgentConfig")>
Public Class AgentConfigTests
    Implements IDisposable

    ''' <summary>
    ''' The file sits beside the test binaries, which is where Load is expected to point ConfigPath.
    ''' </summary>
    Private ReadOnly _path As String = Path.Combine(AppContext.BaseDirectory, "agent.config")
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test snapshots the file that existed
    ''' before it ran.
    ''' </summary>
    Private ReadOnly _before As String = If(File.Exists(_path), File.ReadAllText(_path), Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing means there was no file before the test, so the test's file is removed rather
        ' than restored.
        If _before Is Nothing Then File.Delete(_path) Else File.WriteAllText(_path, _before)
    End Sub

    <Fact>
    Public Sub LoadParsesTheKeysWithoutARegistry()
        Dim id = Guid.NewGuid().ToString()
        ' These are preset to non-default values so the asserts show which keys Load overwrites.
        ' Interval 0 leaves 30 in place, while maxlocalbufferdays=0 and an empty siteid do replace
        ' 5 and "old".
        AgentConfig.ForwardIntervalSeconds = 30
        AgentConfig.MaxLocalBufferDays = 5
        AgentConfig.SiteID = "old"
        ' Keys differ in case and spacing ("ServerUrl = "). "turnpassword=a=b" checks that only
        ' the first '=' divides key from value.
        File.WriteAllLines(_path, {"ServerUrl = http://127.0.0.1:5000/remotehub", "agentguid=" & id, "turnpassword=a=b",
                                   "siteid=", "forwardintervalseconds=0", "maxlocalbufferdays=0", "tenantid=Acme",
                                   "videoencoder=Software", "preferpwsh7=false"})
        AgentConfig.Load()

        Assert.Equal(_path, AgentConfig.ConfigPath)
        Assert.Equal("http://127.0.0.1:5000/remotehub", AgentConfig.ServerUrl)
        Assert.Equal(id, AgentConfig.AgentGuid)
        Assert.Equal("a=b", AgentConfig.TurnPassword)
        Assert.Equal("", AgentConfig.SiteID)
        Assert.Equal(30, AgentConfig.ForwardIntervalSeconds)
        Assert.Equal(0, AgentConfig.MaxLocalBufferDays)
        ' Tenant and encoder values are expected back in lower case ("Acme" becomes "acme",
        ' "Software" becomes "software").
        Assert.Equal("acme", AgentConfig.TenantId)
        Assert.Equal("software", AgentConfig.VideoEncoder)
        Assert.False(AgentConfig.PreferPwsh7)
    End Sub

    <Fact>
    Public Sub UnknownLinesSurviveSavesOnceAndAMissingGuidIsMinted()
        ' The guid is cleared and the file has no agentguid line, so a valid guid afterwards can
        ' only have been created by Load.
        AgentConfig.AgentGuid = ""
        ' "bad id!" fails the tenant rules, so this preset value is expected to survive Load and
        ' be written by Save.
        AgentConfig.TenantId = "keep"
        Dim kept = {"# operator note", "futurekey=1", "not a pair"}
        File.WriteAllLines(_path, kept.Concat({"tenantid=bad id!", "serverurl=http://127.0.0.1:5001/remotehub"}))
        ' Load runs twice and then Save runs, so the assert below checks that each unknown line is
        ' written exactly once and never duplicated.
        AgentConfig.Load()
        AgentConfig.Load()
        AgentConfig.Save()

        Dim lines = File.ReadAllLines(_path)
        For Each line In kept
            Assert.Equal(1, lines.Count(Function(l) l = line))
        Next
        Dim g As Guid
        Assert.True(Guid.TryParse(AgentConfig.AgentGuid, g))
        Assert.Contains("agentguid=" & AgentConfig.AgentGuid, lines)
        Assert.Contains("tenantid=keep", lines)
        Assert.Contains("serverurl=http://127.0.0.1:5001/remotehub", lines)
    End Sub

    <Fact>
    Public Sub AMissingConfigIsCreatedNextToTheExecutable()
        ' With no file present, Load must create one and write a new agentguid into it.
        File.Delete(_path)
        AgentConfig.AgentGuid = ""
        AgentConfig.Load()

        Assert.Equal(_path, AgentConfig.ConfigPath)
        Dim g As Guid
        Assert.True(Guid.TryParse(AgentConfig.AgentGuid, g))
        Assert.Contains("agentguid=" & AgentConfig.AgentGuid, File.ReadAllLines(_path))
    End Sub
End Class
