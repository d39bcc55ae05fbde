''' <summary>Windows-only paths that must fail softly on Linux (no user32/wtsapi32, no registry, no named maps).</summary>
Public Class WindowsPathTests

    <Fact>
    Public Sub VideoEngineWithBogusNamesExitsWithAnExitCodeAndLogsTheFailedStep()
        Dim log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RemoteControlAgent", "agent.log")
        ' The test records the current end of the log so that only text written by this run is
        ' checked; the offset is 0 when the log does not exist yet.
        Dim start = If(File.Exists(log), New FileInfo(log).Length, 0L)

        Dim rc = Program.Main({"--videoengine", "Global\bogus_mmf", "Global\bogus_evt", "30", "4000", "1"})

        Dim added As String
        ' The log is opened with FileShare.ReadWrite so the read does not clash with a writer that
        ' still holds it open.
        Using fs As New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), rd As New StreamReader(fs)
            fs.Seek(start, SeekOrigin.Begin)
            added = rd.ReadToEnd()
        End Using
        Assert.Contains(rc, {VideoEngineHost.EXIT_IPC_FAILED, VideoEngineHost.EXIT_RUNTIME_ERR})
        ' The expected log line depends on which exit code came back.
        Assert.Contains(If(rc = VideoEngineHost.EXIT_IPC_FAILED, "FATAL — cannot open MMF 'Global\bogus_mmf'", "CRASH in RunPipeline"), added)
    End Sub
End Class
