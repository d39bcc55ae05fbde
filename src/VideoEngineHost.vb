Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Vortice.DXGI

''' <summary>
''' Entry-point for the isolated video engine helper process (session 1+ user process).
'''
''' Screen capture and H.264 encoding (hardware MFT, or the software MFT as fallback) run
''' here, in the session where the user's display desktop lives.  The MMF created by the
''' parent Session 0 Agent is opened as a read/write view; encoded H.264 NAL units are
''' written directly into it and the DataReady event is signalled to wake the Agent.
'''
''' Shared memory layout (written by this process, read by Session 0 Agent):
'''   [0..3]   int32  payload_length   N (bytes of H.264 NAL data following the length field)
'''   [4..N+3] uint8[]  H.264 Annex B NAL data
'''
''' Optional events:
'''   Consumed  — the Agent signals it has read the previous frame (backpressure).
'''   ForceIDR  — the Agent requests a keyframe for a newly connected viewer.
''' </summary>
Module VideoEngineHost

    ''' <summary>Clean operator stop (Ctrl+C).</summary>
    Friend Const EXIT_OK           As Integer =  0
    ''' <summary>MMF or DataReady EventWaitHandle could not be opened — Session 0 Agent must create them first.</summary>
    Friend Const EXIT_IPC_FAILED   As Integer =  2
    ''' <summary>No H.264 MFT (hardware or software) could be created.</summary>
    Friend Const EXIT_ENCODER_FAIL As Integer =  3
    ''' <summary>Unrecoverable runtime exception inside the capture loop.</summary>
    Friend Const EXIT_RUNTIME_ERR  As Integer =  4

    Private Const MAX_CONSECUTIVE_ERRORS As Integer = 10

    ' HRESULT constants used in the init retry loop and mid-capture recovery (signed 32-bit, as Exception.HResult)
    Private Const DXGI_ERROR_UNSUPPORTED  As Integer = &H887A0004   ' 0x887A0004
    ''' <summary>
    ''' Unsuffixed VB hex literals with the top bit set are negative Integers, which is what
    ''' Exception.HResult holds, so the equality tests need no conversion.
    ''' </summary>
    Private Const DXGI_ERROR_ACCESS_LOST  As Integer = &H887A0026   ' 0x887A0026
    Private Const E_ACCESSDENIED          As Integer = &H80070005   ' 0x80070005

    ' WTS API (wtsapi32 / kernel32) for session diagnostics
    Private Const WTS_CURRENT_SERVER_HANDLE As Integer = 0
    ' WTSEnumerateSessions: enumerate session IDs and names
    <System.Runtime.InteropServices.DllImport("Wtsapi32.dll", SetLastError:=True)>
    Private Function WTSEnumerateSessions(
            hServer     As IntPtr,
            reserved    As Integer,
            version     As Integer,
            ByRef ppSessionInfo As IntPtr,
            ByRef pCount As Integer) As Integer
    End Function
    ''' <summary>
    ''' Every buffer returned by WTSEnumerateSessions or WTSQuerySessionInformation must be released
    ''' through this call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Wtsapi32.dll")>
    Private Sub WTSFreeMemory(pMemory As IntPtr)
    End Sub
    ''' <summary>
    ''' With DllImport's default ANSI character set, the runtime binds to the A export. That is why
    ''' user names are read with PtrToStringAnsi and WTS_SESSION_INFO is declared Ansi.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Wtsapi32.dll", SetLastError:=True)>
    Private Function WTSQuerySessionInformation(
            hServer As IntPtr,
            sessionId As Integer,
            infoClass As Integer,
            ByRef ppBuffer As IntPtr,
            ByRef pBytesReturned As Integer) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Private Function ProcessIdToSessionId(processId As UInteger, ByRef sessionId As UInteger) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="WTSGetActiveConsoleSessionId")>
    Private Function WTSGetActiveConsoleSessionId() As UInteger
    End Function
    Private Const WTS_INFO_USERNAME As Integer = 5 ' WTS_INFO_CLASS value

    Private _desktopMgr      As DesktopManager = Nothing
    Private _running         As Boolean        = True

    ' Session diagnostic state populated by LogWtsSessionState at RunPipeline() startup.
    ' Used for log enrichment in the capture loop and for backend selection logic.
    Private _sessionDiagSummary As String  = "(not initialised)"
    Private _hasActiveUserSession As Boolean = False

    ''' <summary>
    ''' Main entry point called from Program.Main when "--videoengine" is on the command line.
    ''' Opens the pre-existing MMF and DataReady event, runs the capture pipeline
    ''' (capture → H.264 encode → MMF → signal Agent), then exits
    ''' with one of the EXIT_* constants.
    ''' </summary>
    Friend Function Run(mmfName As String,
                        eventName As String,
                        fps As Integer,
                        bitrateKbps As Integer,
                        monitorIndex As Integer,
                        Optional encoderPref As String = "auto",
                        Optional consumedEventName As String = "",
                        Optional forceIDREventName As String = "") As Integer
        _running = True

        ' Ctrl+C — set the stop flag; the capture loop checks _running each iteration
        ' and drains cleanly before returning EXIT_OK.
        AddHandler Console.CancelKeyPress,
            Sub(s, ev)
                Console.WriteLine("[VideoEngine] Stop signal received — draining pipeline")
                _running = False
                ' Cancelling the default termination keeps the process alive, so the loop can see
                ' _running = False and the Finally block can dispose resources.
                ev.Cancel = True
            End Sub

        Program.InternalLog(
            $"[VideoEngine] Starting — " &
            $"mmf='{mmfName}'  event='{eventName}'  " &
            $"consumed='{consumedEventName}'  " &
            $"fps={fps}  bitrate={bitrateKbps} kbps  " &
            $"gdiMonitorIndex={monitorIndex}  " &
            $"pid={Environment.ProcessId}")

        ' Log anything that escapes, so a crash leaves a trace in the log file
        ' before the process exits.
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(sender, args)
                Try
                    Dim ex As Exception = TryCast(args.ExceptionObject, Exception)
                    Dim detail As String
                    If ex IsNot Nothing Then
                        ' X8 prints the HRESULT as its 8-digit unsigned form, for example
                        ' 0x887A0026, even though HResult is negative.
                        detail = $"{ex.GetType().FullName}: 0x{ex.HResult:X8} {ex.Message}{Environment.NewLine}{ex.StackTrace}"
                    Else
                        detail = args.ExceptionObject?.ToString()
                    End If
                    Program.InternalLog($"[VideoEngine] *** UNHANDLED EXCEPTION (isTerminating={args.IsTerminating}) ***{Environment.NewLine}{detail}")
                    Program.InternalLog("[VideoEngine] *** Process is about to die — check the lines above for the last logged MF/COM call ***")
                Catch
                End Try
            End Sub
        AddHandler TaskScheduler.UnobservedTaskException,
            Sub(sender, args)
                Try
                    Program.InternalLog($"[VideoEngine] *** UnobservedTaskException: {args.Exception}")
                    ' Marking the exception observed means this handler is the only place it is
                    ' reported.
                    args.SetObserved()
                Catch
                End Try
            End Sub

        Try
            ' DesktopManager creation and Initialise run before RunPipeline's inner Try. An
            ' exception there reaches this Catch, and the Finally that disposes resources never
            ' runs.
            Return RunPipeline(mmfName, eventName, fps, bitrateKbps, monitorIndex, encoderPref, consumedEventName, forceIDREventName)
        Catch ex As Exception
            Program.InternalLog($"[VideoEngine] CRASH in RunPipeline — {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}{Environment.NewLine}{ex.StackTrace}")
            Return EXIT_RUNTIME_ERR
        End Try
    End Function

    ' ── Inner pipeline ────────────────────────────────────────────────────────

    Private Function RunPipeline(mmfName As String,
                                 eventName As String,
                                 fps As Integer,
                                 bitrateKbps As Integer,
                                 monitorIndex As Integer,
                                 encoderPref As String,
                                 consumedEventName As String,
                                 forceIDREventName As String) As Integer

        ' ── Session topology diagnostic ───────────────────────────────────────
        ' Log which Windows session this helper process is running in, the active
        ' console session ID, and enumerate all WTS sessions with their state and
        ' username.  This helps detect the RDP-vs-console mis-launch scenario, and
        ' records whether a user is logged in (used for backend selection below).
        LogWtsSessionState()

        ' ── Win11 24H2+ host detection ──────────────────────────────────────
        ' On 24H2 (build 26100+) DXGI Desktop Duplication can stall under
        ' Multi-Plane Overlay (MPO).  Log the build number so the issue can be
        ' identified from the log.
        Dim osBuild As Integer = Environment.OSVersion.Version.Build
        If osBuild >= 26100 Then
            Program.InternalLog(
                $"[VideoEngine] Host OS build {osBuild} — Win11 24H2+ detected. " &
                "DXGI Desktop Duplication can stall under Multi-Plane Overlay; " &
                "staleness watchdog will rebuild on detection.")
        Else
            Program.InternalLog($"[VideoEngine] Host OS build {osBuild}")
        End If

        ' Create DesktopManager and do the initial desktop switch NOW, before any DXGI calls.
        _desktopMgr = New DesktopManager()
        _desktopMgr.Initialise()

        Dim mmf           As MemoryMappedFile         = Nothing
        Dim viewAccessor  As MemoryMappedViewAccessor = Nothing
        Dim dataReadyEvt  As EventWaitHandle          = Nothing   ' Signal to the Agent
        Dim consumedEvt   As EventWaitHandle          = Nothing   ' Reader-ready gate
        Dim forceIDREvt   As EventWaitHandle          = Nothing   ' Request-IDR signal
        Dim capture       As IScreenCaptureBackend    = Nothing
        ' On Win11 24H2+ with a logged-in user, skip the DXGI bootstrap and
        ' start with WGC directly (known MPO regression).  At the login screen
        ' (no user session) DXGI is used, since WGC needs a user session.
        ' This must run after LogWtsSessionState, which is what sets _hasActiveUserSession. Before
        ' that call the flag is still False and DXGI would always be chosen.
        Dim useWgcFallback    As Boolean = (osBuild >= 26100) AndAlso _hasActiveUserSession
        If useWgcFallback Then
            Program.InternalLog(
                $"[VideoEngine] OS build {osBuild} ≥ 26100 (Win11 24H2+) AND active " &
                "user logged in — defaulting to WGC backend from start (skipping " &
                "doomed DXGI bootstrap due to known MPO regression).")
        ElseIf osBuild >= 26100 AndAlso Not _hasActiveUserSession Then
            ' Win11 24H2+ in Winlogon/login-screen state: use DXGI (not WGC).
            Program.InternalLog(
                $"[VideoEngine] OS build {osBuild} ≥ 26100 (Win11 24H2+) but no user " &
                "logged in — using DXGI (Winlogon desktop, MPO doesn't apply here; " &
                "WGC would fail with 0x80070424 without user session context).")
        End If
        Dim encoder       As HwH264Encoder            = Nothing
        Dim frameCount      As Long                     = 0
        Dim consumedAbsentCount As Integer              = -1    ' <0 = reader not yet seen; 0 = connected; positive = consecutive timeout count

        Try
            ' ── Step 1: open pre-existing MMF + event (created by Session 0 Agent) ─────────
            Program.InternalLog($"[VideoEngine] Step 1 — opening MMF '{mmfName}'")
            Try
                mmf = MemoryMappedFile.OpenExisting(
                    mmfName,
                    MemoryMappedFileRights.ReadWrite)
                Program.InternalLog("[VideoEngine] MMF opened OK")
            Catch ex As Exception
                Program.InternalLog(
                    $"[VideoEngine] FATAL — cannot open MMF '{mmfName}': " &
                    $"{ex.GetType().Name}: {ex.Message}")
                Program.InternalLog("[VideoEngine] The Session 0 Agent must create the MMF before spawning this process.")
                Return EXIT_IPC_FAILED
            End Try

            Program.InternalLog($"[VideoEngine] Step 1b — opening DataReady event '{eventName}'")
            Try
                dataReadyEvt = EventWaitHandle.OpenExisting(eventName)
                Program.InternalLog("[VideoEngine] DataReady event opened OK")
            Catch ex As Exception
                Program.InternalLog(
                    $"[VideoEngine] FATAL — cannot open event '{eventName}': " &
                    $"{ex.GetType().Name}: {ex.Message}")
                Return EXIT_IPC_FAILED
            End Try

            ' Optional ping-pong handshake event.  When present we wait on it
            ' before every MMF write so the Agent has finished reading the
            ' previous frame.  When absent or name empty, the pipeline runs
            ' open-loop.
            If Not String.IsNullOrEmpty(consumedEventName) Then
                Program.InternalLog($"[VideoEngine] Step 1c — opening Consumed event '{consumedEventName}'")
                Try
                    consumedEvt = EventWaitHandle.OpenExisting(consumedEventName)
                    Program.InternalLog("[VideoEngine] Consumed event opened OK — ping-pong backpressure active")
                Catch ex As Exception
                    Program.InternalLog(
                        $"[VideoEngine] WARNING — cannot open Consumed event '{consumedEventName}': " &
                        $"{ex.GetType().Name}: {ex.Message}. " &
                        "Backpressure disabled — MMF race remains possible.")
                    consumedEvt = Nothing
                End Try
            Else
                Program.InternalLog("[VideoEngine] No consumedEventName supplied — backpressure disabled")
            End If

            ' Optional ForceIDR event: signalled by the Agent when a new
            ' viewer connects and needs a fresh keyframe without restarting
            ' this process.  With an empty name the engine runs without
            ' IDR-on-demand.
            If Not String.IsNullOrEmpty(forceIDREventName) Then
                Program.InternalLog($"[VideoEngine] Step 1d — opening ForceIDR event '{forceIDREventName}'")
                Try
                    forceIDREvt = EventWaitHandle.OpenExisting(forceIDREventName)
                    Program.InternalLog("[VideoEngine] ForceIDR event opened OK")
                Catch ex As Exception
                    Program.InternalLog(
                        $"[VideoEngine] WARNING — cannot open ForceIDR event: " &
                        $"{ex.GetType().Name}: {ex.Message}. " &
                        "ForceIDR signals will be ignored.")
                    forceIDREvt = Nothing
                End Try
            End If

            viewAccessor = mmf.CreateViewAccessor(0, 0, MemoryMappedFileAccess.ReadWrite)
            Dim mmfCapacity As Long = viewAccessor.Capacity
            ' Integer division truncates, so a view under 1 MB logs as 0 MB.
            Program.InternalLog($"[VideoEngine] MMF accessor ready — {mmfCapacity:N0} bytes ({mmfCapacity \ 1024 \ 1024} MB)")

            ' ── Step 2: initialise capture backend ───────────────────────────────
            ' DXGI output index resolution.
            '
            ' monitorIndex is a 1-based GDI screen index (1 = primary, 2 = second monitor, etc.).
            ' DXGI output indices are 0-based in the adapter/output enumeration order,
            ' which is not guaranteed to match the GDI ordering.
            ' So we convert GDI index → DXGI ordinal before calling the capture constructor.

            Dim dxgiOutputIndex As Integer = ResolveDxgiIndex(monitorIndex)
            Program.InternalLog($"[VideoEngine] Step 2a — GDI index {monitorIndex} resolved to DXGI ordinal {dxgiOutputIndex}")

            ' Switch the current thread desktop BEFORE creating DXGI.
            ' DXGI Desktop Duplication binds its capture context to the thread's desktop at
            ' creation time.
            _desktopMgr.SwitchToCurrentDesktop()

            Program.InternalLog($"[VideoEngine] Step 2 — DXGI init for DXGI ordinal {dxgiOutputIndex} (GDI index {monitorIndex})")

            ' We retry on DXGI_ERROR_UNSUPPORTED (0x887A0004) and E_ACCESSDENIED (0x80070005):
            '   - RDP console-less session
            '   - Secure desktop active (UAC prompt or lock screen)
            '   - Transient startup condition before session is fully active
            ' These are rarely permanent; 1-second polls are cheap.
            Dim initRetries As Integer = 0
            ' Init retries continue indefinitely while _running. ArgumentOutOfRangeException and
            ' any HRESULT other than the two listed end the process at once.
            While capture Is Nothing AndAlso _running
                Try
                    capture = CreateCaptureBackend(dxgiOutputIndex, useWgcFallback)
                Catch ex As ArgumentOutOfRangeException
                    Program.InternalLog($"[VideoEngine] FATAL — bad DXGI ordinal {dxgiOutputIndex} (GDI index {monitorIndex}): {ex.Message}")
                    Return EXIT_RUNTIME_ERR
                Catch ex As Exception When ex.HResult = DXGI_ERROR_UNSUPPORTED OrElse ex.HResult = E_ACCESSDENIED
                    ' 0x887A0004 desktop duplication not supported on that output, or
                    ' 0x80070005 access denied (wrong desktop)
                    initRetries += 1
                    Dim reason = If(ex.HResult = E_ACCESSDENIED, "E_ACCESSDENIED (wrong desktop)", "DXGI_ERROR_UNSUPPORTED")
                    Program.InternalLog($"[VideoEngine] {reason} (retry #{initRetries}) on DXGI ordinal {dxgiOutputIndex} (GDI index {monitorIndex}) — " &
                                        $"desktop duplication unavailable. Possible causes: RDP session, lock screen, UAC prompt, no physical display, headless VM. " &
                                        $"HResult=0x{ex.HResult:X8}")
                    ' Each retry re-checks the system default desktop.  If a UAC prompt
                    ' appeared or the lock screen activated, SwitchToCurrentDesktop will
                    ' move us to the right desktop so DXGI can start the capture.
                    _desktopMgr.SwitchToCurrentDesktop()
                    ' This hint is logged exactly once, on the fifth failure; retrying continues
                    ' after it.
                    If initRetries = 5 Then
                        Program.InternalLog("[VideoEngine] Still failing after 5 retries. " &
                            "If this machine is accessed via RDP, switch to the physical console session " &
                            "(mstsc /console) or use BitBlt fallback mode. If locked, will keep retrying until desktop is available.")
                    End If

                    ' Retry indefinitely: every second for the first 10 retries, then every 2 seconds.
                    Thread.Sleep(If(initRetries <= 10, 1000, 2000))
                Catch ex As Exception
                    Program.InternalLog($"[VideoEngine] FATAL — DXGI init failed: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}{Environment.NewLine}{ex.StackTrace}")
                    Return EXIT_RUNTIME_ERR
                End Try
            End While

            ' The init loop can exit without a capture only through Ctrl+C. That path returns
            ' EXIT_OK, and the Finally still disposes the IPC handles.
            If Not _running Then
                Program.InternalLog("[VideoEngine] Stop flag set during DXGI init — exiting cleanly")
                Return EXIT_OK
            End If

            Program.InternalLog($"[VideoEngine] DXGI capture ready — {capture.Width}×{capture.Height}  (after {initRetries} retries)")

            ' ── Step 3: initialise H.264 encoder ─────────────────────────────────────
            Dim bitrateBps As Integer = bitrateKbps * 1000
            ' Map the operator-chosen "videoencoder" preference string to a bool so
            ' HwH264Encoder.TryCreate can decide whether to probe NVENC/QuickSync/AMF.
            ' Accepted values: "software" (skip hardware), anything else (including
            ' "auto", "hardware", empty string) → try hardware first.
            Dim preferHardware As Boolean = Not encoderPref.Equals("software", StringComparison.OrdinalIgnoreCase)
            Program.InternalLog($"[VideoEngine] Step 3 — encoder init {capture.Width}×{capture.Height} @{fps} fps {bitrateKbps} kbps  encoderPref={encoderPref}  preferHardware={preferHardware}")

            encoder = HwH264Encoder.TryCreate(capture.Width, capture.Height, fps, bitrateBps, preferHardware)
            If encoder Is Nothing Then
                Program.InternalLog("[VideoEngine] FATAL — no H.264 MFT available. If a hardware encoder driver crash was logged above, add 'videoencoder=software' to agent.config and restart the service.")
                Return EXIT_ENCODER_FAIL
            End If
            If encoder.IsHardware Then
                Program.InternalLog("[VideoEngine] Encoder ready — hardware MFT (NVENC / QuickSync / AMF)")
            Else
                Program.InternalLog("[VideoEngine] Encoder ready — software fallback (Microsoft H.264 MFT). CPU usage will be higher.")
            End If

            ' ── Step 4: main capture + encode loop ───────────────────────────────────
            Program.InternalLog("[VideoEngine] Step 4 — entering capture/encode loop")
            Dim errorCount       As Integer = 0
            Dim missedFrames     As Long    = 0   ' consecutive GetNextFrame → False
            Dim bgraBuffer       As Byte()  = Nothing
            ' The first 4 bytes of the view hold the Int32 length, so at most capacity − 4 bytes
            ' of NAL data fit. CInt throws OverflowException for a view larger than
            ' Integer.MaxValue, and the outer Catch reports that as EXIT_RUNTIME_ERR.
            Dim bufferCapacity   As Integer = CInt(mmfCapacity) - 4
            Dim lastRealFrameTime As DateTime = DateTime.UtcNow ' for stale-DWM watchdog
            Dim lastMouseUpdate  As Long     = 0   ' LastMouseUpdateTime seen most recently
            Dim cursorOnlyCount  As Integer  = 0   ' cursor-only updates since last real frame
            Dim lastStaleRebuild As DateTime = DateTime.MinValue  ' last rebuild attempt time
            Dim staleRebuilds    As Integer  = 0   ' consecutive stale rebuilds (reset on success)

            Program.InternalLog("[VideoEngine] Timeout strategy: 0 ms for first 30 polls, then 300 ms blocking until first frame is captured")

            While _running
                ' ── DXGI timeout strategy ──────────────────────────────────────────────
                ' 0 ms for the first 30 polls, then a blocking 300 ms wait while no frame
                ' has arrived yet (a static desktop may not produce a new frame quickly).
                ' Once frames are flowing, polls are non-blocking with a 1 ms sleep.
                Dim dxgiTimeout As UInteger = CUInt(If(frameCount = 0 AndAlso missedFrames >= 30, 300, 0))

                ' Periodically re-check the system default desktop.
                If missedFrames > 0 AndAlso missedFrames Mod 30 = 0 Then
                    Dim switchOutcome = _desktopMgr.SwitchToCurrentDesktop()
                    ' The desktop actually changed (UAC, lock screen, RDP session swap) →
                    ' rebuild so DXGI lands on the new desktop. Missed frames alone are no
                    ' reason: a static desktop sends none, and a capture that stalls after
                    ' frames flowed is left to the staleness watchdog below.
                    If switchOutcome = SwitchResult.Switched Then
                        Dim reason As String = $"desktop changed to '{_desktopMgr.CurrentDesktopName}'"
                        Program.InternalLog($"[VideoEngine] {reason} — hard reset DXGI pipeline")
                        HardResetCapture(capture, encoder, dxgiOutputIndex, fps, bitrateKbps, preferHardware, missedFrames, frameCount,
                                         useWgcFallback)
                        Continue While
                    End If
                    ' Same desktop — DWM may just be slow on a static scene.  Fall
                    ' through to the normal GetNextFrame call.
                End If

                ' Rebuild the capture if a previous reset left it empty.
                If capture Is Nothing Then
                    ' Switch to desktop and let DWM settle, then recreate capture.
                    _desktopMgr.SwitchToCurrentDesktop()
                    Program.InternalLog($"[VideoEngine] capture is Nothing — attempting rebuild with DWM delay (backend={If(useWgcFallback, "WGC", "DXGI")})")
                    Thread.Sleep(300)   ' give DWM time to settle
                    Try
                        capture = CreateCaptureBackend(dxgiOutputIndex, useWgcFallback)
                        Program.InternalLog($"[VideoEngine] Capture recreated ({If(useWgcFallback, "WGC", "DXGI")}) — {capture.Width}x{capture.Height}")
                        ' Also recreate encoder since dimensions may change
                        If encoder IsNot Nothing Then
                            Try : encoder.Dispose() : Catch : End Try
                        End If
                        encoder = HwH264Encoder.TryCreate(capture.Width, capture.Height, fps, bitrateKbps * 1000, preferHardware)
                        If encoder Is Nothing Then
                            Program.InternalLog("[VideoEngine] FATAL — encoder reinit failed")
                            ' Unlike HardResetCapture, which retries an encoder failure, a failed
                            ' encoder here ends the process with EXIT_ENCODER_FAIL.
                            Return EXIT_ENCODER_FAIL
                        End If
                        missedFrames = 0 : frameCount = 0
                        Continue While  ' Try to get a frame immediately
                    Catch ex As Exception
                        ' A failed rebuild is retried indefinitely while _running: 2 s sleep here
                        ' plus the 300 ms settle delay, about every 2.3 s.
                        Program.InternalLog($"[VideoEngine] DXGI rebuild from null failed: 0x{ex.HResult:X8} {ex.Message} — retrying in 2 s")
                        Thread.Sleep(2000)
                        Continue While
                    End Try
                End If

                Dim gotFrame As Boolean
                Try
                    gotFrame = capture.GetNextFrame(bgraBuffer, dxgiTimeout)
                Catch ex As Exception When ex.HResult = DXGI_ERROR_UNSUPPORTED OrElse
                        ex.HResult = E_ACCESSDENIED OrElse
                        ex.HResult = DXGI_ERROR_ACCESS_LOST
                    Dim reason As String = If(ex.HResult = DXGI_ERROR_ACCESS_LOST, "DXGI_ACCESS_LOST",
                                             If(ex.HResult = E_ACCESSDENIED, "E_ACCESSDENIED",
                                                 "DXGI_ERROR_UNSUPPORTED"))
                    Program.InternalLog($"[VideoEngine] {reason} mid-loop — " &
                                        $"hard reset DXGI pipeline. HResult=0x{ex.HResult:X8}  " &
                                        $"desktop='{_desktopMgr.CurrentDesktopName}'")
                    ' Switch desktop first so DXGI is recreated on the correct active
                    ' desktop, then rebuild the whole capture pipeline.
                    _desktopMgr.SwitchToCurrentDesktop()
                    HardResetCapture(capture, encoder, dxgiOutputIndex, fps, bitrateKbps, preferHardware, missedFrames, frameCount,
                                     useWgcFallback)
                    Continue While
                Catch ex As Exception
                    ' Transient failure: re-check the desktop and try again shortly.
                    Program.InternalLog($"[VideoEngine] GetNextFrame EXCEPTION: " &
                                        $"{ex.GetType().Name} 0x{ex.HResult:X8}: {ex.Message}")
                    _desktopMgr.SwitchToCurrentDesktop()
                    ' The 33 ms pause, about one frame at 30 fps, keeps a repeating failure from
                    ' spinning the CPU.
                    Thread.Sleep(33)
                    Continue While
                End Try

                If Not gotFrame Then
                    ' No new frame within the timeout.
                    missedFrames += 1

                    ' Late-start escalation: DXGI never produced a first frame while a user
                    ' is logged in — switch to the WGC backend.
                    If frameCount = 0 AndAlso Not useWgcFallback AndAlso _hasActiveUserSession AndAlso missedFrames >= 35 Then
                        Program.InternalLog($"[VideoEngine] *** DXGI produced no first frame after {missedFrames} polls — escalating to WGC backend ***  " &
                                            "(typical signature of Win11 24H2 MPO regression).")
                        useWgcFallback = True
                        Try
                            If capture IsNot Nothing Then capture.Dispose()
                        Catch
                        End Try
                        ' Leaving both capture and encoder as Nothing routes the next iteration
                        ' through the null-capture path. That path rebuilds the capture with WGC
                        ' and creates a new encoder sized to it.
                        capture = Nothing
                        Try
                            encoder?.Dispose()
                        Catch
                        End Try
                        encoder = Nothing
                        missedFrames = 0
                    Else
                        ' ── Staleness watchdog ─────────────────────────────────────────
                        ' Cursor updates keep arriving but no real content frame does:
                        ' the duplication is stale.  Rebuild it, at most every 5 s.
                        Dim mouseTime As Long = capture.LastMouseUpdateTime
                        ' Each distinct, non-zero LastMouseUpdateTime counts once. Repeated polls
                        ' returning the same timestamp do not inflate the count.
                        If mouseTime <> 0 AndAlso mouseTime <> lastMouseUpdate Then
                            cursorOnlyCount += 1
                            lastMouseUpdate = mouseTime
                        End If
                        Dim secondsSinceRealFrame As Double = (DateTime.UtcNow - lastRealFrameTime).TotalSeconds
                        Dim secondsSinceRebuild As Double = (DateTime.UtcNow - lastStaleRebuild).TotalSeconds
                        ' All four conditions must hold. Frames have flowed before, at least 3 s
                        ' have passed since the last real frame, at least 30 distinct cursor
                        ' timestamps arrived, and at least 5 s have passed since the last rebuild.
                        ' For example, 3.2 s with 31 cursor moves trips it, unless a rebuild
                        ' happened 4 s ago.
                        If frameCount > 0 AndAlso secondsSinceRealFrame >= 3 AndAlso cursorOnlyCount >= 30 AndAlso secondsSinceRebuild >= 5 Then
                            staleRebuilds += 1
                            Program.InternalLog("[VideoEngine] Staleness watchdog tripped — " &
                                                $"{secondsSinceRealFrame:F1}s with no real-content frame, " &
                                                $"{cursorOnlyCount} cursor-only frames in that window " &
                                                $"(LastPresentTime={capture.LastPresentTime}, " &
                                                $"LastMetadataBytes={capture.LastTotalMetadataBufferSize}). " &
                                                $"Attempt #{staleRebuilds} — rebuilding IDXGIOutputDuplication.")
                            Try
                                capture.RebuildDuplication()
                                ' The rebuilt duplication starts a new capture stream, so the next
                                ' encoded frame is made a keyframe that decodes on its own.
                                encoder.ForceNextKeyFrame()
                                Program.InternalLog("[VideoEngine] RebuildDuplication succeeded; ForceIDR queued.")
                                lastRealFrameTime = DateTime.UtcNow
                                cursorOnlyCount = 0
                                lastStaleRebuild = DateTime.UtcNow
                                missedFrames = 0
                                Continue While
                            Catch ex As Exception
                                Program.InternalLog("[VideoEngine] RebuildDuplication failed: " &
                                                    $"{ex.GetType().Name}: {ex.Message} — escalating to HardResetCapture")
                                If Not useWgcFallback AndAlso staleRebuilds >= 2 Then
                                    Program.InternalLog($"[VideoEngine] *** {staleRebuilds} consecutive DXGI rebuild attempts failed — promoting to WGC backend ***")
                                    useWgcFallback = True
                                End If
                                _desktopMgr.SwitchToCurrentDesktop()
                                HardResetCapture(capture, encoder, dxgiOutputIndex, fps, bitrateKbps, preferHardware, missedFrames, frameCount,
                                                 useWgcFallback)
                                ' HardResetCapture sets frameCount to 0 on success, which disables
                                ' the watchdog until a new frame is sent. It also re-arms the
                                ' first-frame timeout and the late-start escalation.
                                lastRealFrameTime = DateTime.UtcNow
                                cursorOnlyCount = 0
                                lastStaleRebuild = DateTime.UtcNow
                                Continue While
                            End Try
                        End If

                        If missedFrames = 1 Then
                            Program.InternalLog(
                                "[VideoEngine] AcquireNextFrame: no frame yet " &
                                "(screen unchanged since DXGI init). Will switch to " &
                                "300 ms blocking timeout at poll 30.")
                        ElseIf missedFrames = 30 Then
                            Program.InternalLog(
                                "[VideoEngine] 30 idle polls — switching to 300 ms blocking " &
                                "timeout to force initial frame on static desktop")
                        ElseIf frameCount = 0 AndAlso missedFrames Mod 10 = 0 Then
                            ' Still waiting for the first frame: log the context every 10 polls.
                            Dim hint As String
                            If Not _hasActiveUserSession Then
                                hint = " *** No user logged in — capturing the Winlogon screen.  DXGI waits for any visible change (clock tick, operator typing username, etc.).  This may take up to a minute on a fully idle login screen. If frames never arrive: fall back to Standard Mode (JPEG/GDI) which uses BitBlt and captures static screens immediately. ***"
                            ElseIf osBuild >= 26100 Then
                                hint = " *** Win11 24H2+ (build " & osBuild & ") with logged-in user — MPO regression is most-likely cause ***"
                            Else
                                hint = " (osBuild=" & osBuild & ")"
                            End If
                            Program.InternalLog("[VideoEngine] Still no first frame after " &
                                                $"{missedFrames} polls " &
                                                $"(dxgiTimeout={dxgiTimeout} ms, monitorGdiIdx={monitorIndex}, dxgiIdx={dxgiOutputIndex}, " &
                                                $"captureSize={If(capture IsNot Nothing, String.Format("{0}x{1}", capture.Width, capture.Height), "n/a")}, " &
                                                $"desktop='{_desktopMgr.CurrentDesktopName}', " &
                                                $"WTS=[{_sessionDiagSummary}])." & hint)
                        ElseIf frameCount > 0 AndAlso missedFrames Mod 3000 = 0 Then
                            Program.InternalLog(
                                "[VideoEngine] Screen idle — no new frames " &
                                $"for ~{missedFrames \ 1000} s " &
                                $"(total sent={frameCount})")
                        End If

                        ' When the 300 ms timeout is in use the capture call already blocked, so
                        ' the extra sleep is only needed for 0 ms polls.
                        If dxgiTimeout = 0 Then Thread.Sleep(1)
                    End If
                    Continue While
                End If

                ' ── Frame delivered ────────────────────────────────────────────────────────
                If frameCount = 0 Then
                    Program.InternalLog(
                        "[VideoEngine] *** First DXGI frame captured *** " &
                        $"after {missedFrames} idle polls. " &
                        $"BGRA={If(bgraBuffer IsNot Nothing, bgraBuffer.Length, 0):N0} bytes  " &
                        $"dxgiTimeout={dxgiTimeout} ms")
                End If
                missedFrames    = 0
                lastRealFrameTime = DateTime.UtcNow
                cursorOnlyCount = 0                            ' reset cursor-only counter
                ' The baseline is the cursor time of the delivered frame. Only newer cursor
                ' timestamps count as cursor-only updates afterwards.
                lastMouseUpdate = capture.LastMouseUpdateTime  ' baseline for cursor-only detection
                staleRebuilds   = 0                            ' healthy — reset rebuild counter

                Dim nalData As Byte() = Nothing
                Try
                    nalData = encoder.Encode(bgraBuffer)
                Catch ex As COMException
                    errorCount += 1
                    Program.InternalLog($"[VideoEngine] Encode COMException #{errorCount}: 0x{ex.HResult:X8} {ex.Message}")
                    ' With the 33 ms sleep, ten consecutive failures end the process after roughly
                    ' a third of a second of encoder errors.
                    If errorCount >= MAX_CONSECUTIVE_ERRORS Then
                        Program.InternalLog($"[VideoEngine] FATAL — {MAX_CONSECUTIVE_ERRORS} consecutive COMExceptions from encoder. Exiting.")
                        Return EXIT_RUNTIME_ERR
                    End If
                    Thread.Sleep(33)
                    Continue While
                Catch ex As Exception
                    errorCount += 1
                    Program.InternalLog($"[VideoEngine] Encode error #{errorCount}: {ex.GetType().Name}: {ex.Message}")
                    If errorCount >= MAX_CONSECUTIVE_ERRORS Then
                        Program.InternalLog("[VideoEngine] FATAL — too many consecutive encode errors. Exiting.")
                        Return EXIT_RUNTIME_ERR
                    End If
                    Thread.Sleep(33)
                    Continue While
                End Try

                ' An empty output neither increments frameCount nor resets errorCount. The 300 ms
                ' first-frame timeout and the first-frame log line therefore stay active while the
                ' encoder primes.
                If nalData Is Nothing OrElse nalData.Length = 0 Then
                    If frameCount = 0 Then
                        Program.InternalLog("[VideoEngine] Encoder priming — no NAL output yet (normal for first 1-3 frames)")
                    End If
                    Thread.Sleep(1)
                    Continue While
                End If

                ' Successfully encoded a frame — reset error counter.
                errorCount = 0
                frameCount += 1

                ' ── Write to shared memory ────────────────────────────────────────────────
                If nalData.Length > bufferCapacity Then
                    Program.InternalLog(
                        $"[VideoEngine] Frame {frameCount} oversized " &
                        $"({nalData.Length:N0} > {bufferCapacity:N0} bytes) — skipped. " &
                        "Reduce bitrate or increase MMF size.")
                    Continue While
                End If

                Try

                    ' ── ForceIDR signal handling ───────────────────────────
                    ' Poll the optional ForceIDR event without waiting; if set, tell
                    ' the encoder to produce an IDR frame on the next Encode() call.
                    If forceIDREvt IsNot Nothing AndAlso forceIDREvt.WaitOne(0) Then
                        encoder.ForceNextKeyFrame()
                        Program.InternalLog(
                            $"[VideoEngine] Frame {frameCount}: ForceIDR event received — IDR forced for next encode call")
                    End If

                    ' ── Backpressure handshake: WaitOne(Consumed) ────────────────────
                    ' Block until the reader signals it has finished with the last frame, OR a
                    ' 500 ms timeout fires (reader absent).  On timeout we write anyway to keep
                    ' the encoder's pipeline alive.
                    If consumedEvt IsNot Nothing Then
                        ' With no reader this wait caps the loop at about 2 frames per second. A
                        ' timeout falls through and writes anyway, so the MMF may be overwritten
                        ' while the previous frame is unread.
                        Dim readerReady As Boolean = consumedEvt.WaitOne(500)
                        If readerReady Then
                            ' The IDR is forced only on an absent-to-present transition (count >
                            ' 0). The first ever connection, from -1, does not force one.
                            If consumedAbsentCount > 0 Then
                                ' Transition from absent → present.  Force IDR so the
                                ' decoder gets a clean decodable frame.
                                Program.InternalLog(
                                    $"[VideoEngine] Frame {frameCount}: reader RECONNECTED " &
                                    $"(was absent for {consumedAbsentCount} frame(s)) — " &
                                    "forcing IDR keyframe for bootstrap")
                                encoder.ForceNextKeyFrame()
                            End If
                            ' Both -1 and a positive count collapse to 0 here. From then on a
                            ' later timeout run counts as a reconnect that forces an IDR.
                            If consumedAbsentCount <> 0 Then consumedAbsentCount = 0
                        Else
                            ' Timed out — reader absent.
                            ' Log on entering absence, then every 30 timeouts.
                            consumedAbsentCount = Math.Max(0, consumedAbsentCount) + 1
                            If consumedAbsentCount = 2 Then
                                Program.InternalLog(
                                    $"[VideoEngine] Frame {frameCount}: reader absent — " &
                                    "Consumed timing out (normal before viewer opens). " &
                                    "Writing anyway to keep encoder pipeline alive.")
                            ElseIf consumedAbsentCount Mod 30 = 0 Then
                                Program.InternalLog(
                                    $"[VideoEngine] Frame {frameCount}: reader still absent " &
                                    $"({consumedAbsentCount} consecutive Consumed timeouts). " &
                                    "Hot loop running at ~2 fps.")
                            End If
                        End If
                    End If

                    ' Write new frame length field.
                    viewAccessor.Write(0, nalData.Length)

                    ' Write H.264 NAL data offset 4.
                    viewAccessor.WriteArray(4, nalData, 0, nalData.Length)

                    ' Signal the Agent.
                    dataReadyEvt.Set()
                Catch ex As Exception
                    Program.InternalLog($"[VideoEngine] MMF write / signal FAILED: {ex.GetType().Name}: {ex.Message}")
                    Continue While
                End Try

                ' ── Diagnostics ───────────────────────────────────────────────────────────
                ' Log at frames 1–5, then each multiple of 10 up to 60, then every 300 thereafter.
                If frameCount <= 5 OrElse (frameCount <= 60 AndAlso frameCount Mod 10 = 0) Then
                    Dim nalTypesSeen As List(Of Integer) = ScanNalTypes(nalData)
                    ' A frame counts as a keyframe in the log if it carries an IDR slice or an
                    ' SPS.
                    Dim hasKeyframe  As Boolean          = nalTypesSeen.Contains(5) OrElse nalTypesSeen.Contains(7)
                    Program.InternalLog(
                        $"[VideoEngine] Frame {frameCount}: {nalData.Length:N0} B  " &
                        $"NALs=[{String.Join(",", nalTypesSeen.Select(Function(t) NalName(t)))}]  " &
                        $"keyframe={hasKeyframe}  readerAbsent={consumedAbsentCount}")
                ElseIf frameCount = 30 Then
                    Program.InternalLog("[VideoEngine] 30 frames sent — steady state")
                ElseIf frameCount Mod 300 = 0 Then
                    Program.InternalLog($"[VideoEngine] {frameCount} frames sent")
                End If

            End While

            Program.InternalLog($"[VideoEngine] *** Capture loop exited cleanly — {frameCount} frames total ***")
            Return EXIT_OK

        Catch ex As Exception
            Program.InternalLog("[VideoEngine] *** FATAL — RunPipeline exception after " & frameCount & " frames ***")
            Program.InternalLog(ex.ToString())
            Return EXIT_RUNTIME_ERR

        Finally
            Program.InternalLog("[VideoEngine] Disposing resources")
            Try : encoder?.Dispose()             : Catch ex As Exception : Program.InternalLog($"[VideoEngine] encoder dispose error: {ex.Message}") : End Try
            Try
                If capture IsNot Nothing Then capture.Dispose()
            Catch ex As Exception
                Program.InternalLog($"[VideoEngine] capture dispose error: {ex.Message}")
            End Try
            Try : viewAccessor?.Dispose()        : Catch : End Try
            Try : mmf?.Dispose()                 : Catch : End Try
            Try : dataReadyEvt?.Dispose()        : Catch : End Try
            Try : consumedEvt?.Dispose()         : Catch : End Try
            Try : forceIDREvt?.Dispose()         : Catch : End Try
            Try : _desktopMgr?.Dispose()         : Catch : End Try
            Program.InternalLog("[VideoEngine] Shutdown complete")
        End Try

    End Function

    ''' <summary>Create the appropriate capture backend for the current session.</summary>
    Private Function CreateCaptureBackend(dxgiIdx As Integer, useWgcFallback As Boolean) As IScreenCaptureBackend
        ' WGC receives the same DXGI ordinal that was resolved for Desktop Duplication.
        If useWgcFallback Then
            Program.InternalLog($"[VideoEngine] Creating WGC backend for output {dxgiIdx} (DXGI fallback path)")
            Return New WgcCapture(dxgiIdx)
        Else
            Return New DxgiCapture(dxgiIdx)
        End If
    End Function

    ''' <summary>
    ''' Hard-reset: destroy and recreate the capture backend and encoder from scratch.
    ''' Called when a fatal COM error (ACCESS_LOST / UNSUPPORTED / ACCESSDENIED) is detected
    ''' mid-capture, when a desktop change invalidates the old DXGI output, or when the
    ''' capture has gone stale.  The encoder is recreated too because the backend could
    ''' return a different resolution.  Makes up to 5 attempts with progressive backoff;
    ''' if all fail, capture is left Nothing and the loop's null-capture path retries.
    ''' </summary>

    Private Sub HardResetCapture(ByRef capture As IScreenCaptureBackend,
                                 ByRef encoder As HwH264Encoder,
                                 dxgiIdx As Integer,
                                 fps As Integer,
                                 bitrateKbps As Integer,
                                 preferHw As Boolean,
                                 ByRef missedFrames As Long,
                                 ByRef frameCount As Long,
                                 useWgcFallback As Boolean)
        ' Release old resources
        Try : capture?.Dispose() : Catch : End Try : capture = Nothing
        ' The encoder is discarded along with the capture, because the recreated backend may
        ' report a different Width×Height than the encoder was built for.
        Try : encoder?.Dispose() : Catch : End Try : encoder = Nothing

        ' Wait for DWM to initialise the new swapchain before trying to capture.
        Program.InternalLog("[VideoEngine] Hard reset — waiting 500 ms for DWM to initialise new swapchain")
        Thread.Sleep(500)

        Dim attempt As Integer = 1
        ' If _running turns False mid-reset, the loop ends with capture Nothing. The caller's
        ' While _running then exits normally.
        While _running AndAlso attempt <= 5
            ' Switch to the correct desktop first so the capture is created on the right thread desktop.
            _desktopMgr.SwitchToCurrentDesktop()

            Try
                capture = CreateCaptureBackend(dxgiIdx, useWgcFallback)
                Program.InternalLog($"[VideoEngine] Hard reset — capture recreated on attempt {attempt} (backend={If(useWgcFallback, "WGC", "DXGI")}) — " &
                                    $"{capture.Width}x{capture.Height}  desktop='{_desktopMgr.CurrentDesktopName}'")
                encoder = HwH264Encoder.TryCreate(capture.Width, capture.Height, fps, bitrateKbps * 1000, preferHw)
                If encoder Is Nothing Then
                    Program.InternalLog("[VideoEngine] Hard reset — encoder init failed, retrying...")
                    Try : capture.Dispose() : Catch : End Try : capture = Nothing
                    Thread.Sleep(500)
                Else
                    ' Resetting frameCount makes the loop behave as if freshly started: 300 ms
                    ' blocking polls after 30 misses, first-frame logging, and possible WGC
                    ' escalation. This also means frameCount is not a lifetime total.
                    missedFrames = 0 : frameCount = 0
                    Return      ' success
                End If
            Catch ex As Exception
                Program.InternalLog($"[VideoEngine] Hard reset attempt {attempt}/5 failed: " &
                                    $"0x{ex.HResult:X8} {ex.Message}")
                Try : capture?.Dispose() : Catch : End Try : capture = Nothing

                Thread.Sleep(300 + attempt * 200)   ' progressive backoff
            End Try
            attempt += 1
        End While

        If capture Is Nothing Then
            Program.InternalLog("[VideoEngine] Hard reset — all 5 attempts failed. Will retry via null-capture path on next loop iteration.")
        End If
    End Sub

    ' ── Command-line helper ───────────────────────────────────────────
    ''' <summary>
    ''' Parses an optional integer from the command-line args array at the given index.
    ''' Returns the parsed value, or <paramref name="defaultValue"/> if the index is
    ''' out of range or the argument cannot be parsed as an integer.
    ''' </summary>
    Friend Function ParseInt(args As String(), index As Integer, defaultValue As Integer) As Integer
        ' A missing or non-numeric argument, such as "abc", yields defaultValue.
        If index >= args.Length Then Return defaultValue
        Dim v As Integer
        Return If(Integer.TryParse(args(index), v), v, defaultValue)
    End Function
    ' ── NAL type helpers ──────────────────────────────────────────────────────

    ''' <summary>Scan *data* for Annex B start codes and return every NAL unit type found.</summary>
    Private Function ScanNalTypes(data As Byte()) As List(Of Integer)
        Dim result As New List(Of Integer)()
        ' Fewer than 4 bytes cannot hold a start code plus a header, so the result is an empty
        ' list.
        If data Is Nothing OrElse data.Length < 4 Then Return result

        Dim i As Integer = 0
        ' Stopping at Length − 3 guarantees data(i + 2) is in range for the 3-byte test. A start
        ' code in the last three bytes has no header byte to read anyway.
        While i < data.Length - 3
            ' 4-byte start code: 00 00 00 01
            Dim is4Byte As Boolean = (i + 3 < data.Length) AndAlso
                                     data(i) = 0 AndAlso data(i + 1) = 0 AndAlso
                                     data(i + 2) = 0 AndAlso data(i + 3) = 1
            ' 3-byte start code: 00 00 01
            Dim is3Byte As Boolean = Not is4Byte AndAlso
                                     data(i) = 0 AndAlso data(i + 1) = 0 AndAlso data(i + 2) = 1
            If is4Byte Then
                Dim nalAt As Integer = i + 4
                ' The low five bits of the byte after the start code are nal_unit_type. For
                ' example, 00 00 00 01 67 gives 0x67 And 0x1F = 7 (SPS), and 00 00 01 65 gives 5
                ' (IDR).
                If nalAt < data.Length Then result.Add(data(nalAt) And &H1F)
                ' Scanning resumes after the header byte, so that byte is never re-read as part of
                ' a start code.
                i = nalAt + 1
            ElseIf is3Byte Then
                Dim nalAt As Integer = i + 3
                If nalAt < data.Length Then result.Add(data(nalAt) And &H1F)
                i = nalAt + 1
            Else
                i += 1
            End If
        End While
        Return result
    End Function

    ''' <summary>
    ''' Resolves a GDI monitor index (1-based) to the correct 0-based DXGI output index
    ''' by matching the GDI device name.
    ''' GetMonitors returns in GDI order and each MonitorInfo.DeviceName
    ''' contains the GDI device path (e.g. "\\.\DISPLAY2").
    ''' We enumerate DXGI outputs to find the one whose OutputDescription.DeviceName
    ''' matches, and return its 0-based ordinal.
    '''
    ''' If GDI enumeration fails or the device name is not found, falls back to
    ''' returning gdiMonitorIndex - 1.
    ''' </summary>
    Private Function ResolveDxgiIndex(gdiMonitorIndex As Integer) As Integer
        ' Zero or negative indices are clamped to 1, so they resolve like the primary (first) GDI
        ' monitor.
        Dim gdiMonitorNum As Integer = Math.Max(1, gdiMonitorIndex)  ' 1-based GDI → ordinal
        Dim monitors      As List(Of ScreenCapture.MonitorInfo) = Nothing
        Try
            monitors = ScreenCapture.GetMonitors()
        Catch ex As Exception
            Program.InternalLog($"[MonitorMap] FATAL — ScreenCapture.GetMonitors() threw: {ex.GetType().Name}: {ex.Message}")
            Dim safeFallback As Integer = Math.Max(0, gdiMonitorNum - 1)
            Program.InternalLog($"[MonitorMap] *** ARITHMETIC FALLBACK *** GDI {gdiMonitorNum} → DXGI {safeFallback} (monitor enumeration failed)")
            Return safeFallback
        End Try
        If monitors Is Nothing OrElse monitors.Count = 0 Then
            Dim safeFallback As Integer = Math.Max(0, gdiMonitorNum - 1)
            Program.InternalLog($"[MonitorMap] *** ARITHMETIC FALLBACK *** GDI {gdiMonitorNum} → DXGI {safeFallback} (GetMonitors returned empty list)")
            Return safeFallback
        End If

        ' Log full GDI monitor list so we know exactly what GDI sees.
        Program.InternalLog($"[MonitorMap] GDI monitor list ({monitors.Count} entries):")
        For Each monitor As ScreenCapture.MonitorInfo In monitors
            Program.InternalLog($"[MonitorMap]   GDI[{monitor.Index}] device='{monitor.DeviceName}' bounds=({monitor.X},{monitor.Y}) {monitor.Width}×{monitor.Height}" &
                                $"{If(monitor.IsPrimary, " [primary]", "")}")
        Next

        ' This matches MonitorInfo.Index against the 1-based number, not the list position.
        Dim gdiMon As ScreenCapture.MonitorInfo = monitors.FirstOrDefault(Function(m) m.Index = gdiMonitorNum)
        If gdiMon Is Nothing OrElse String.IsNullOrEmpty(gdiMon.DeviceName) Then
            Dim safeFallback As Integer = Math.Max(0, gdiMonitorNum - 1)
            Program.InternalLog($"[MonitorMap] *** ARITHMETIC FALLBACK *** GDI {gdiMonitorNum} → DXGI {safeFallback} (GDI index not found in monitor list)")
            Return safeFallback
        End If

        ' Trim the trailing '\0' that GDI pads device_name with.
        Dim targetDevice As String = gdiMon.DeviceName.TrimEnd(ChrW(0))
        Program.InternalLog($"[MonitorMap] Resolving GDI {gdiMonitorNum} device='{targetDevice}'")

        ' dxgiOrdinal is a flat count across all adapters in enumeration order. For example, with
        ' two outputs on adapter 0 and one on adapter 1, the adapter 1 output is ordinal 2.
        Dim dxgiOrdinal As Integer = 0
        Try
            Using factory As IDXGIFactory1 = Vortice.DXGI.DXGI.CreateDXGIFactory1(Of IDXGIFactory1)()
                Dim adapterIdx As UInteger = 0UI
                While True
                    Dim adapter As IDXGIAdapter1 = Nothing
                    If factory.EnumAdapters1(adapterIdx, adapter).Failure Then Exit While
                    Try
                        Dim outputIdx As UInteger = 0UI
                        While True
                            Dim output As IDXGIOutput = Nothing
                            If adapter.EnumOutputs(outputIdx, output).Failure Then Exit While
                            Try
                                Dim desc As OutputDescription = output.Description
                                Dim deviceName As String = desc.DeviceName.TrimEnd(ChrW(0))
                                ' The comparison ignores case, and both names have trailing NULs
                                ' removed first.
                                Dim isMatch As Boolean = String.Equals(targetDevice, deviceName, StringComparison.OrdinalIgnoreCase)
                                Program.InternalLog($"[MonitorMap]   DXGI[{dxgiOrdinal}] adapter={adapterIdx} output={outputIdx} device='{deviceName}'" &
                                                    $" rect=({desc.DesktopCoordinates.Left},{desc.DesktopCoordinates.Top}," &
                                                    $"{desc.DesktopCoordinates.Right},{desc.DesktopCoordinates.Bottom})" &
                                                    $" attached={desc.AttachedToDesktop} → {If(isMatch, "*** MATCH ***", "skip")}")
                                If isMatch Then
                                    Program.InternalLog($"[MonitorMap] SUCCESS: GDI {gdiMonitorNum} '{targetDevice}' → DXGI ordinal {dxgiOrdinal}")
                                    Return dxgiOrdinal
                                End If
                                ' The ordinal advances only past non-matching outputs, so the
                                ' value returned on a match is the count of outputs enumerated
                                ' before it.
                                dxgiOrdinal += 1
                            Finally
                                output?.Dispose()
                            End Try
                            outputIdx += 1UI
                        End While
                    Finally
                        adapter?.Dispose()
                    End Try
                    adapterIdx += 1UI
                End While
            End Using
        Catch ex As Exception
            Program.InternalLog($"[MonitorMap] DXGI enumeration exception: {ex.GetType().Name}: {ex.Message}")
        End Try

        ' This is reached when no output matched or enumeration threw. For example, GDI 2 falls
        ' back to DXGI 1, which may name a different monitor than GDI 2.
        Dim safeFallback2 As Integer = Math.Max(0, gdiMonitorNum - 1)
        Program.InternalLog($"[MonitorMap] *** ARITHMETIC FALLBACK *** GDI {gdiMonitorNum} '{targetDevice}' → DXGI {safeFallback2} (no DXGI output matched device name after {dxgiOrdinal} outputs enumerated)")
        Return safeFallback2
    End Function

    ' ── WTS session enumeration (wtsapi32) ──────────────────────────────
    ''' <summary>WTS_SESSION_INFO structure for WTSEnumerateSessions (CharSet=ANSI).</summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Ansi)>
    Private Structure WTS_SESSION_INFO
        ''' <summary>
        ''' The field order and types mirror the native layout: DWORD session id, ANSI string
        ''' pointer, then the connect-state enum. Marshal.SizeOf of this struct gives the array
        ''' stride.
        ''' </summary>
        Public SessionId As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
        Public WinStationName As String
        Public State As Integer
    End Structure

    Private Function NalName(nalType As Integer) As String
        Select Case nalType
            Case 1 : Return "P"       ' non-IDR slice (P-frame)
            Case 2 : Return "DPA"     ' data partition A
            Case 3 : Return "DPB"     ' data partition B
            Case 4 : Return "DPC"     ' data partition C
            Case 5 : Return "IDR"     ' IDR slice (I-frame keyframe)
            Case 6 : Return "SEI"     ' supplemental enhancement information
            Case 7 : Return "SPS"     ' sequence parameter set
            Case 8 : Return "PPS"     ' picture parameter set
            Case 9 : Return "AUD"     ' access unit delimiter
            Case 10 : Return "EndSeq"
            Case 11 : Return "EndStream"
            Case 12 : Return "Filler"
            Case Else : Return $"NAL{nalType}"
        End Select
    End Function

    ' ── WTS session diagnostic ────────────────────────────────────────────────

    ''' <summary>
    ''' WTS session state code to human-readable name (WTS_CONNECTSTATE_CLASS, wtsapi32.h).
    ''' </summary>
    Private Function WtsStateName(state As Integer) As String
        Select Case state
            Case 0 : Return "Active"
            Case 1 : Return "Connected"
            Case 2 : Return "ConnectQuery"
            Case 3 : Return "Shadow"
            Case 4 : Return "Disconnected"
            Case 5 : Return "Idle"
            Case 6 : Return "Listen"
            Case 7 : Return "Reset"
            Case 8 : Return "Down"
            Case 9 : Return "Init"
            Case Else : Return $"State{state}"
        End Select
    End Function

    ''' <summary>
    ''' Log a human-readable snapshot of Windows session topology so operators can see
    ''' at a glance whether the video helper is running in the same session
    ''' that actually has the logged-in user's desktop.  Also records whether an
    ''' active user session exists (used to choose between DXGI and WGC) and builds
    ''' a short summary for later log lines.
    ''' </summary>
    Private Sub LogWtsSessionState()
        Try
            ' ── Current session ID ──────────────────────────────────────────────
            Dim currentPid As UInteger = CUInt(Environment.ProcessId)
            Dim currentSessionId As UInteger = 0UI
            ' The return value is ignored. On failure currentSessionId stays 0, and the logs will
            ' report session 0.
            ProcessIdToSessionId(currentPid, currentSessionId)

            Dim consoleSessionId As UInteger = 0UI
            ' UInt32.MaxValue (0xFFFFFFFF) is the same value the API returns when no session is
            ' attached to the console.
            Try : consoleSessionId = WTSGetActiveConsoleSessionId() : Catch : consoleSessionId = UInt32.MaxValue : End Try

            Program.InternalLog(
                $"[VideoEngine] Helper running in WinSession={currentSessionId}.  " &
                $"WTSGetActiveConsoleSessionId={consoleSessionId}.  Enumerating all sessions:")
            _sessionDiagSummary = $"sess={currentSessionId} console={consoleSessionId}"

            ' ── Enumerate sessions via WTSEnumerateSessions ───────────────────────────
            Dim ppSessionInfo As IntPtr = IntPtr.Zero
            Dim count As Integer = 0
            ' The API requires Reserved = 0 and Version = 1. IntPtr.Zero selects the local server,
            ' and a zero return means failure.
            If WTSEnumerateSessions(IntPtr.Zero, 0, 1, ppSessionInfo, count) = 0 OrElse
                                     ppSessionInfo = IntPtr.Zero Then
                Program.InternalLog(
                    $"[VideoEngine] WTSEnumerateSessions failed: Win32={Marshal.GetLastWin32Error()}. " &
                    "Cannot determine session topology.")
                Return
            End If

            Try
                Dim structSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                Dim cur As IntPtr = ppSessionInfo
                ' A count of 0 skips the loop. The buffer is still freed in the Finally.
                For i As Integer = 0 To count - 1
                    Dim si As WTS_SESSION_INFO = Marshal.PtrToStructure(Of WTS_SESSION_INFO)(cur)
                    Dim userName As String = QuerySessionUserName(si.SessionId)
                    Program.InternalLog(
                        $"[VideoEngine]   Session {si.SessionId}: " &
                        $"name='{si.WinStationName}' state={WtsStateName(si.State)} " &
                        $"user='{If(String.IsNullOrEmpty(userName), "(none)", userName)}'" &
                        $"{If(si.SessionId = CInt(currentSessionId), "  ← THIS HELPER PROCESS", "")}")
                    ' The native result is a contiguous array, so each element is reached by
                    ' adding structSize to the previous pointer.
                    cur = IntPtr.Add(cur, structSize)
                Next
            Finally
                WTSFreeMemory(ppSessionInfo)
            End Try

            ' ── Active user session check ─────────────
            Dim activeSessionId As Integer = -1
            Dim activeUserName As String = ""
            FindActiveUserSession(activeSessionId, activeUserName)

            ' This is True when any session is Active with a user name, not necessarily this
            ' helper's session.
            _hasActiveUserSession = (activeSessionId >= 0)

            If activeSessionId >= 0 Then
                If CUInt(activeSessionId) <> currentSessionId Then
                    _sessionDiagSummary = $"sess={currentSessionId} console={consoleSessionId} activeUser=sess{activeSessionId}({activeUserName}) MISMATCH"
                    Program.InternalLog(
                        $"[VideoEngine] *** LIKELY SESSION MISMATCH *** — helper is in session {currentSessionId}, " &
                        $"but session {activeSessionId} is Active with logged-in user '{activeUserName}'. " &
                        "DXGI in session " & currentSessionId & " is capturing an empty/locked desktop " &
                        "while the user is interacting with session " & activeSessionId & ". " &
                        "This is the classic 'RDP user vs console helper' mismatch — the agent's " &
                        "SessionLauncher.LaunchInUserSession picks the console session, not the RDP one.")
                Else
                    _sessionDiagSummary = $"sess={currentSessionId} console={consoleSessionId} activeUser=sess{activeSessionId}({activeUserName}) OK"
                End If
            Else
                _sessionDiagSummary = $"sess={currentSessionId} console={consoleSessionId} NO-ACTIVE-USER"
                Program.InternalLog(
                    "[VideoEngine] *** NO ACTIVE USER SESSION FOUND *** — " &
                    "no WTS session reports state=Active with a logged-in user. " &
                    "The desktop is empty or sitting at the login screen.  " &
                    "WGC will not work (CreateForMonitor needs a user session); " &
                    "DXGI Desktop Duplication will be used instead.")
            End If
        Catch ex As Exception
            ' Never crash the helper just because logging failed.
            _sessionDiagSummary = $"(session diag threw: {ex.GetType().Name})"
            Program.InternalLog($"[VideoEngine] LogWtsSessionState threw: {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Query the username associated with the given WTS session ID.
    ''' Returns empty string if the session has no user (login screen / disconnected guest).
    ''' </summary>
    Private Function QuerySessionUserName(sessionId As Integer) As String
        Try
            Dim ppBuffer As IntPtr = IntPtr.Zero
            Dim bytesReturned As Integer = 0
            ' A failed query returns "" rather than throwing. Callers cannot tell a failure from a
            ' session with no user.
            If WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTS_INFO_USERNAME, ppBuffer, bytesReturned) = 0 Then
                Return ""
            End If
            Try
                ' A null string pointer becomes "", so callers only ever need to test for an empty
                ' result.
                Return If(Marshal.PtrToStringAnsi(ppBuffer), "")
            Finally
                WTSFreeMemory(ppBuffer)
            End Try
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Scan all WTS sessions and return the first one that is in the "Active" state (state=0)
    ''' with a non-empty username — i.e. a user is logged in and interacting.
    ''' Sets foundSessionId = -1 and foundUserName = "" if no such session exists.
    ''' </summary>
    Private Sub FindActiveUserSession(ByRef foundSessionId As Integer, ByRef foundUserName As String)
        foundSessionId = -1
        foundUserName = ""
        Dim ppSessionInfo As IntPtr = IntPtr.Zero
        Dim count As Integer = 0
        If WTSEnumerateSessions(IntPtr.Zero, 0, 1, ppSessionInfo, count) = 0 OrElse
           ppSessionInfo = IntPtr.Zero Then Return
        Try
            Dim structSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
            Dim cur As IntPtr = ppSessionInfo
            For i As Integer = 0 To count - 1
                Dim si As WTS_SESSION_INFO = Marshal.PtrToStructure(Of WTS_SESSION_INFO)(cur)
                ' State 0 is WTSActive. Sessions in other states are skipped even if a user is
                ' logged on.
                If si.State = 0 Then  ' WTSActive
                    Dim userName As String = QuerySessionUserName(si.SessionId)
                    If Not String.IsNullOrEmpty(userName) Then
                        foundSessionId = si.SessionId
                        foundUserName = userName
                        ' The first match in enumeration order wins. The Finally block still frees
                        ' the buffer on this early return.
                        Return
                    End If
                End If
                cur = IntPtr.Add(cur, structSize)
            Next
        Finally
            WTSFreeMemory(ppSessionInfo)
        End Try
    End Sub

End Module
