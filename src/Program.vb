Imports System.ServiceProcess

''' <summary>
''' Process entry point. "--videoengine" starts the capture/encode helper (VideoEngineHost);
''' anything else starts the agent, as a Windows service under the service manager or as a
''' console program.
''' </summary>
Public Module Program

    ''' <summary>Gate for agent.log; DefenderManager and WindowsUpdateScanner honour it too.</summary>
    Public LoggingEnabled As Boolean = True

    ''' <summary>True when every screen is shared; monitor numbers then count from the primary.</summary>
    Public shareAllScreens As Boolean = False

    Private ReadOnly _logLock As New Object()

    Public Function Main(args As String()) As Integer
        If args.Length > 0 AndAlso args(0).Equals("--videoengine", StringComparison.OrdinalIgnoreCase) Then
            ' --videoengine <mmf> <event> <fps> <kbps> <monitor> [encoder] [consumedEvent] [forceIdrEvent]
            Return VideoEngineHost.Run(If(args.Length > 1, args(1), ""),
                                       If(args.Length > 2, args(2), ""),
                                       VideoEngineHost.ParseInt(args, 3, 30),
                                       VideoEngineHost.ParseInt(args, 4, 4000),
                                       VideoEngineHost.ParseInt(args, 5, 1),
                                       If(args.Length > 6, args(6), "auto"),
                                       If(args.Length > 7, args(7), ""),
                                       If(args.Length > 8, args(8), ""))
        End If

        If Not Environment.UserInteractive Then
            ServiceBase.Run(New WindowsService())
            Return 0
        End If

        Dim service As New AgentService()
        Dim stopped As New ManualResetEventSlim(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               stopped.Set()
                                           End Sub
        service.StartAgent()
        stopped.Wait()
        service.StopAgent()
        Return 0
    End Function

    ''' <summary>
    ''' Appends a line to C:\ProgramData\RemoteControlAgent\agent.log (CommonApplicationData) and
    ''' echoes it to the console. A failed write is dropped.
    ''' </summary>
    Public Sub Log(msg As String)
        If Not LoggingEnabled Then Return
        Dim line = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {msg}"
        Try
            Console.WriteLine(line)
            Dim logDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RemoteControlAgent")
            SyncLock _logLock
                Directory.CreateDirectory(logDir)
                File.AppendAllText(Path.Combine(logDir, "agent.log"), line & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Sub InternalLog(msg As String)
        Log(msg)
    End Sub

    ''' <summary>The agent under the Windows service manager.</summary>
    Private Class WindowsService
        Inherits ServiceBase
        Private ReadOnly _agent As New AgentService()

        Protected Overrides Sub OnStart(args As String())
            _agent.StartAgent()
        End Sub

        Protected Overrides Sub OnStop()
            _agent.StopAgent()
        End Sub
    End Class

    ''' <summary>GDI device name (\\.\DISPLAYn) of the 1-based monitor number, or "" when unknown.</summary>
    Public Function GetDeviceName(monitorNumber As Integer) As String
        Dim mon = ScreenCapture.GetMonitors().FirstOrDefault(Function(m) m.Index = monitorNumber)
        Return If(mon Is Nothing, "", mon.DeviceName)
    End Function
End Module
