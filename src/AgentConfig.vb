Option Strict On


Imports System.IO
Imports Microsoft.Win32

Public Module AgentConfig
    ' Built-in production server URL — the authoritative default.
    Public Const DefaultServerUrl As String = "http://portal.agent-host.example:9090/remotehub"

    ' Customer-specific tenant ID baked into this build; it seeds TenantId.
    Public Const ProvisionTenantId As String = ""

    Private ReadOnly ExeDir As String = AppContext.BaseDirectory
    Private ReadOnly ProgramDataDir As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "RemoteControlAgent")
    Private _configPath As String = String.Empty

    ' Unknown/extra keys from the config file are preserved across Save() calls.
    Private _unknownLines As New List(Of String)()

    Public ReadOnly Property ConfigPath As String
        Get
            Return _configPath
        End Get
    End Property

    ' Durable identity store. A moved executable or deleted agent.config must not rotate the
    ' agent into a duplicate device registration, so the GUID is mirrored in HKLM and takes
    ' precedence over the config copy on every Load.
    Private Const RegKeyPath As String = "SOFTWARE\RemoteControlAgent"
    Private Const RegGuidName As String = "AgentGuid"

    ''' <summary>
    ''' Returns the trimmed value only when it parses as a GUID. A missing key, a non-GUID value or
    ''' a read exception all yield Nothing, and Load then treats the registry copy as absent.
    ''' </summary>
    Private Function ReadRegistryGuid() As String
        Try
            Using key = Registry.LocalMachine.OpenSubKey(RegKeyPath, False)
                If key Is Nothing Then
                    Return Nothing
                End If

                Dim raw = TryCast(key.GetValue(RegGuidName), String)
                Dim parsed As Guid
                If Not String.IsNullOrWhiteSpace(raw) AndAlso Guid.TryParse(raw.Trim(), parsed) Then
                    Return raw.Trim()
                End If
            End Using
        Catch ex As Exception
            Program.InternalLog($"[AgentConfig] registry GUID read failed: {ex.Message}")
        End Try

        Return Nothing
    End Function

    Private Sub WriteRegistryGuid(guid As String)
        If String.IsNullOrWhiteSpace(guid) Then
            Return
        End If

        Try
            ' Skipping an unchanged value keeps each Save from rewriting HKLM and logging again.
            ' The match ignores case, so a GUID differing only in letter case counts as the same.
            If String.Equals(ReadRegistryGuid(), guid, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            Using key = Registry.LocalMachine.CreateSubKey(RegKeyPath)
                key.SetValue(RegGuidName, guid, RegistryValueKind.String)
            End Using

            Program.InternalLog($"[AgentConfig] anchored AgentGuid to HKLM\{RegKeyPath}: {guid}")
        Catch ex As Exception
            Program.InternalLog($"[AgentConfig] registry GUID write failed (non-fatal): {ex.Message}")
        End Try
    End Sub

    Public ServerUrl As String = DefaultServerUrl
    Public CustomerName As String = Environment.MachineName
    Public AgentGuid As String = String.Empty
    Public UpdateManifestUrl As String = String.Empty
    Public UnattendedCaptureMode As Boolean = False
    Public SiteID As String = String.Empty

    Public LocalSqlInstance As String = ".\SQLEXPRESS"
    Public LocalSqlDatabase As String = "RcLog"
    Public ForwardIntervalSeconds As Integer = 30
    Public ForwardBatchSize As Integer = 500
    Public LocalRetentionDays As Integer = 30
    Public MaxLocalBufferDays As Integer = 0

    ' WebRTC TURN relay configuration, read from agent.config.
    Public TurnUrl As String = String.Empty
    Public TurnUsername As String = String.Empty
    Public TurnPassword As String = String.Empty

    Public ServiceBinaryPath As String = String.Empty
    Public ServiceName As String = String.Empty

    ' Tenant ID scopes this agent to a specific customer so multiple tenants can share one
    ' Remote Control Admin portal.
    Public TenantId As String = TenantHelper.NormalizeOrDefault(ProvisionTenantId)
    Public VideoEncoder As String = "auto"
    Public VideoEncoderRaw As String = String.Empty

    ' PowerShell launcher preference.
    ' True  (default) — prefer pwsh 7 where it is installed.
    ' False           — force Windows PowerShell 5.1.
    Public PreferPwsh7 As Boolean = True

    Public Sub Load()
        Dim registryGuid As String = ReadRegistryGuid()
        Dim primaryPath As String = Path.Combine(ExeDir, "agent.config")
        Dim fallbackPath As String = Path.Combine(ProgramDataDir, "agent.config")

        If File.Exists(primaryPath) Then
            _configPath = primaryPath
        ElseIf File.Exists(fallbackPath) Then
            _configPath = fallbackPath
        Else
            ' A newly created file always goes next to the executable, never into the ProgramData
            ' fallback.
            _configPath = primaryPath
            ' With no config file in either location, the registry GUID is reused so a deleted
            ' agent.config keeps the same device identity. A new GUID is minted only when the
            ' registry holds none.
            AgentGuid = If(Not String.IsNullOrWhiteSpace(registryGuid), registryGuid, Guid.NewGuid().ToString())
            Save()
            If String.IsNullOrWhiteSpace(registryGuid) Then
                WriteRegistryGuid(AgentGuid)
            End If
            Return
        End If

        ' Cleared before parsing so that repeated Loads do not duplicate preserved lines on the
        ' next Save.
        _unknownLines.Clear()

        For Each line In File.ReadAllLines(_configPath)
            Dim t = line.Trim()
            If t = String.Empty Then
                Continue For
            End If

            ' Comment lines are kept verbatim, but Save writes them after the known keys, so their
            ' original position is lost.
            If t.StartsWith("#"c) OrElse t.StartsWith(";"c) Then
                _unknownLines.Add(line)
                Continue For
            End If

            ' The line is split at the first '=' only, so values may contain '='. For example,
            ' "turnpassword=a=b" gives "a=b".
            Dim parts = line.Split("="c, 2)
            If parts.Length <> 2 Then
                _unknownLines.Add(line)
                Continue For
            End If

            ' Keys are lowercased, so "ServerUrl=" and "serverurl=" both match.
            Dim key = parts(0).Trim().ToLower()
            Dim value = parts(1).Trim()

            Select Case key
                Case "serverurl"
                    If Not String.IsNullOrWhiteSpace(value) Then ServerUrl = value
                Case "customername"
                    CustomerName = If(String.IsNullOrWhiteSpace(value), Environment.MachineName, value)
                Case "agentguid"
                    If Not String.IsNullOrWhiteSpace(value) Then AgentGuid = value
                Case "updatemanifesturl"
                    If Not String.IsNullOrWhiteSpace(value) Then UpdateManifestUrl = value
                Case "siteid"
                    ' Unlike most keys, siteid and the turn keys accept an empty value and clear
                    ' the setting.
                    SiteID = value
                Case "localsqlinstance"
                    If Not String.IsNullOrWhiteSpace(value) Then LocalSqlInstance = value
                Case "localsqldatabase"
                    If Not String.IsNullOrWhiteSpace(value) Then LocalSqlDatabase = value
                Case "forwardintervalseconds"
                    Dim n As Integer
                    ' Zero, negative or unparsable values keep the current setting.
                    ' maxlocalbufferdays below is the only count that accepts 0.
                    If Integer.TryParse(value, n) AndAlso n > 0 Then ForwardIntervalSeconds = n
                Case "forwardbatchsize"
                    Dim n As Integer
                    If Integer.TryParse(value, n) AndAlso n > 0 Then ForwardBatchSize = n
                Case "localretentiondays"
                    Dim n As Integer
                    If Integer.TryParse(value, n) AndAlso n > 0 Then LocalRetentionDays = n
                Case "maxlocalbufferdays"
                    Dim n As Integer
                    If Integer.TryParse(value, n) AndAlso n >= 0 Then MaxLocalBufferDays = n
                Case "turnurl"
                    TurnUrl = value
                Case "turnusername"
                    TurnUsername = value
                Case "turnpassword"
                    TurnPassword = value
                Case "servicebinarypath"
                    If Not String.IsNullOrWhiteSpace(value) Then ServiceBinaryPath = value
                Case "servicename"
                    If Not String.IsNullOrWhiteSpace(value) Then ServiceName = value
                Case "tenantid"
                    ' An invalid tenant ID leaves TenantId at its current value.
                    Dim normalized = TenantHelper.NormalizeTenantId(value)
                    If normalized IsNot Nothing Then
                        TenantId = normalized
                    Else
                        Program.InternalLog($"[AgentConfig] WARNING: invalid tenantid value '{value}' — using 'default'")
                    End If
                Case "videoencoder"
                    ' Only "software" changes the effective encoder; any other value leaves
                    ' "auto". Save writes the effective value, so an unrecognised raw value
                    ' becomes "auto" on the next Save.
                    VideoEncoderRaw = value
                    If value.Equals("software", StringComparison.OrdinalIgnoreCase) Then
                        VideoEncoder = "software"
                    End If
                Case "preferpwsh7"
                    Dim b As Boolean
                    If Boolean.TryParse(value, b) Then PreferPwsh7 = b
                Case "unattendedcapturemode"
                    Dim b As Boolean
                    If Boolean.TryParse(value, b) Then UnattendedCaptureMode = b
                Case Else
                    _unknownLines.Add(line)
            End Select
        Next

        ' Runs before the registry comparison, so when the registry GUID fills the gap, the
        ' mismatch branch below is not taken.
        If String.IsNullOrWhiteSpace(AgentGuid) Then
            AgentGuid = If(Not String.IsNullOrWhiteSpace(registryGuid), registryGuid, Guid.NewGuid().ToString())
            Save()
        End If

        ' The registry GUID overrides the config copy; the config is rewritten to match.
        If Not String.IsNullOrWhiteSpace(registryGuid) Then
            If Not String.Equals(registryGuid, AgentGuid, StringComparison.OrdinalIgnoreCase) Then
                Program.InternalLog($"[AgentConfig] config AgentGuid '{AgentGuid}' differs from the durable registry GUID '{registryGuid}' — using the registry GUID to avoid a duplicate device registration")
                AgentGuid = registryGuid
                Save()
            End If
        Else
            WriteRegistryGuid(AgentGuid)
        End If

        ' Distinguishes a missing videoencoder key from one that was present but empty or
        ' unrecognised.
        Dim rawDisplay As String = If(String.IsNullOrEmpty(VideoEncoderRaw), "(key absent — default applied)", VideoEncoderRaw)
        Program.InternalLog($"[AgentConfig] Loaded — path={_configPath}")
        Program.InternalLog($"[AgentConfig] videoencoder  raw={rawDisplay}  effective={VideoEncoder}")
        Program.InternalLog($"[AgentConfig] serverurl={ServerUrl}  agentguid={AgentGuid}  siteid={SiteID}  tenantid={TenantId}")
    End Sub

    Public Sub Save()
        Try
            ' Save never throws: any failure is only logged, and Load carries on with the
            ' in-memory values.
            Dim dir As String = Path.GetDirectoryName(_configPath)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If

            Dim lines As New List(Of String) From {
                $"serverurl={ServerUrl}",
                $"customername={CustomerName}",
                $"agentguid={AgentGuid}",
                $"siteid={SiteID}",
                $"tenantid={TenantId}",
                $"localsqlinstance={LocalSqlInstance}",
                $"localsqldatabase={LocalSqlDatabase}",
                $"forwardintervalseconds={ForwardIntervalSeconds}",
                $"forwardbatchsize={ForwardBatchSize}",
                $"localretentiondays={LocalRetentionDays}",
                $"maxlocalbufferdays={MaxLocalBufferDays}",
                $"videoencoder={VideoEncoder}",
                $"preferpwsh7={PreferPwsh7}",
                $"unattendedcapturemode={UnattendedCaptureMode}"
            }

            ' Optional keys are written only when set, so on reload an absent key leaves the field
            ' at its default.
            If Not String.IsNullOrWhiteSpace(ServiceBinaryPath) Then
                lines.Add($"servicebinarypath={ServiceBinaryPath}")
            End If

            If Not String.IsNullOrWhiteSpace(ServiceName) Then
                lines.Add($"servicename={ServiceName}")
            End If

            If Not String.IsNullOrWhiteSpace(UpdateManifestUrl) Then
                lines.Add($"updatemanifesturl={UpdateManifestUrl}")
            End If

            If Not String.IsNullOrWhiteSpace(TurnUrl) Then
                lines.Add($"turnurl={TurnUrl}")
            End If
            If Not String.IsNullOrWhiteSpace(TurnUsername) Then
                lines.Add($"turnusername={TurnUsername}")
            End If
            If Not String.IsNullOrWhiteSpace(TurnPassword) Then
                lines.Add($"turnpassword={TurnPassword}")
            End If

            If _unknownLines.Count > 0 Then
                ' The blank separator is skipped on reload, so it does not pile up across Save
                ' cycles.
                lines.Add(String.Empty)
                lines.AddRange(_unknownLines)
            End If

            File.WriteAllLines(_configPath, lines)
            ' The registry is updated only after the file write succeeds; a failed write leaves
            ' HKLM unchanged.
            WriteRegistryGuid(AgentGuid)
            Program.InternalLog($"[AgentConfig] Saved — videoencoder={VideoEncoder}  agentguid={AgentGuid}  path={_configPath}")
        Catch ex As Exception
            Program.InternalLog($"[AgentConfig] Save FAILED: {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub
End Module
