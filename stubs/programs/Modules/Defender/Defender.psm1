# Stand-in for Windows' Defender PowerShell module: Get-MpComputerStatus, reporting from the state file that
# the MpCmdRun.exe stand-in keeps at $env:ProgramData/Microsoft/Windows Defender/defender-state.json, under
# the property names of MSFT_MpComputerStatus that DefenderManager.TryQueryDefenderPowerShell reads.
# Signature ages are whole days since each signature's last update. Without the state file it fails as
# Get-MpComputerStatus does when the Defender service is not there.

function Get-MpComputerStatus {
    [CmdletBinding()]
    param()

    $statePath = if ($env:ProgramData) {
        Join-Path $env:ProgramData 'Microsoft/Windows Defender/defender-state.json'
    }
    if (-not $statePath -or -not (Test-Path -LiteralPath $statePath)) {
        $err = [System.Management.Automation.ErrorRecord]::new(
            [System.InvalidOperationException]::new('The Windows Defender service is not available (no state file under ProgramData).'),
            'HRESULT 0x800106ba', [System.Management.Automation.ErrorCategory]::NotSpecified, $null)
        $PSCmdlet.ThrowTerminatingError($err)
    }
    $s = Get-Content -LiteralPath $statePath -Raw | ConvertFrom-Json

    $age = {
        param($when)
        if ($null -eq $when) { return 65535 }
        [int][Math]::Floor(((Get-Date).ToUniversalTime() - ([datetime]$when).ToUniversalTime()).TotalDays)
    }

    [pscustomobject]@{
        AMEngineVersion                 = $s.AMEngineVersion
        AMProductVersion                = $s.AMProductVersion
        AMServiceEnabled                = [bool]$s.AMServiceEnabled
        AMServiceVersion                = $s.AMServiceVersion
        AntispywareEnabled              = [bool]$s.AntispywareEnabled
        AntispywareSignatureAge         = & $age $s.AntispywareSignatureLastUpdated
        AntispywareSignatureLastUpdated = $s.AntispywareSignatureLastUpdated
        AntispywareSignatureVersion     = $s.AntispywareSignatureVersion
        AntivirusEnabled                = [bool]$s.AntivirusEnabled
        AntivirusSignatureAge           = & $age $s.AntivirusSignatureLastUpdated
        AntivirusSignatureLastUpdated   = $s.AntivirusSignatureLastUpdated
        AntivirusSignatureVersion       = $s.AntivirusSignatureVersion
        BehaviorMonitorEnabled          = [bool]$s.BehaviorMonitorEnabled
        FullScanEndTime                 = $s.FullScanEndTime
        FullScanInProgress              = [bool]$s.FullScanInProgress
        FullScanStartTime               = $s.FullScanStartTime
        IoavProtectionEnabled           = [bool]$s.IoavProtectionEnabled
        IsTamperProtected               = [bool]$s.IsTamperProtected
        NISSignatureAge                 = & $age $s.NISSignatureLastUpdated
        NISSignatureLastUpdated         = $s.NISSignatureLastUpdated
        NISSignatureVersion             = $s.NISSignatureVersion
        OnAccessProtectionEnabled       = [bool]$s.OnAccessProtectionEnabled
        QuickScanEndTime                = $s.QuickScanEndTime
        QuickScanInProgress             = [bool]$s.QuickScanInProgress
        QuickScanStartTime              = $s.QuickScanStartTime
        RealTimeProtectionEnabled       = [bool]$s.RealTimeProtectionEnabled
    }
}

Export-ModuleMember -Function Get-MpComputerStatus
