# Stand-in for Windows' Storage PowerShell module: Get-Volume, Get-Partition -DriveLetter, Get-PhysicalDisk
# and Optimize-Volume -DriveLetter X -ReTrim, the calls in DriveOptimiser's script, with the members it
# reads. The volumes are those in volumes.csv, which the layout writes in System32 (four folders above
# this one): DriveLetter, DriveType, DiskNumber, MediaType, Size (bytes) and Folder (the folder that plays
# the volume, relative to System32). A drive letter that no volume has gives a non-terminating
# ObjectNotFound error, as the real commands do.

function Read-Volumes {
    $system32 = [System.IO.Path]::GetFullPath([System.IO.Path]::Combine($PSScriptRoot, '../../../..'))
    # .NET file calls, because PowerShell's own path handling here takes the '\' in 'C:\' for a separator.
    [System.IO.File]::ReadAllLines([System.IO.Path]::Combine($system32, 'volumes.csv')) | ConvertFrom-Csv | ForEach-Object {
        $_.Folder = [System.IO.Path]::Combine($system32, $_.Folder)
        $_
    }
}

function Find-Volume($Cmdlet, [char]$DriveLetter) {
    $volume = Read-Volumes | Where-Object DriveLetter -eq $DriveLetter
    if (-not $volume) {
        $Cmdlet.WriteError([System.Management.Automation.ErrorRecord]::new(
            [System.Management.Automation.ItemNotFoundException]::new("No volume has the drive letter '$DriveLetter'."),
            'VolumeNotFound', [System.Management.Automation.ErrorCategory]::ObjectNotFound, $DriveLetter))
    }
    $volume
}

function Get-Volume {
    [CmdletBinding()]
    param()
    Read-Volumes | ForEach-Object { [pscustomobject]@{ DriveLetter = [char]$_.DriveLetter; DriveType = $_.DriveType } }
}

function Get-Partition {
    [CmdletBinding()]
    param([Parameter(Mandatory)][char]$DriveLetter)
    Find-Volume $PSCmdlet $DriveLetter | ForEach-Object { [pscustomobject]@{ DiskNumber = [uint32]$_.DiskNumber } }
}

function Get-PhysicalDisk {
    [CmdletBinding()]
    param()
    Read-Volumes | Sort-Object DiskNumber -Unique |
        ForEach-Object { [pscustomobject]@{ DeviceId = $_.DiskNumber; MediaType = $_.MediaType } }
}

# Rounded down to two decimals, so that a little used space still shows in the free space.
function Format-Bytes([double]$Bytes) {
    foreach ($unit in 'bytes', 'KB', 'MB', 'GB') {
        if ($Bytes -lt 1024 -or $unit -eq 'GB') { return ('{0:0.00} {1}' -f ([System.Math]::Floor($Bytes * 100) / 100), $unit) }
        $Bytes /= 1024
    }
}

# Retrim tells the disk which of the volume's blocks are free: here the volume's size less its files.
function Optimize-Volume {
    [CmdletBinding()]
    param([Parameter(Mandatory)][char]$DriveLetter, [switch]$ReTrim)
    $volume = Find-Volume $PSCmdlet $DriveLetter
    if (-not $volume) { return }
    $files = [System.IO.Directory]::GetFiles($volume.Folder, '*', [System.IO.SearchOption]::AllDirectories) |
        ForEach-Object { [System.IO.FileInfo]::new($_) }
    $used = [long]($files | Measure-Object Length -Sum).Sum
    $free = [long]$volume.Size - $used
    Write-Verbose "Retrim of $($volume.DriveLetter): started."
    Write-Verbose "Volume size $(Format-Bytes $volume.Size), used $(Format-Bytes $used) in $(@($files).Count) files, free $(Format-Bytes $free)."
    Write-Verbose "Retrim of $($volume.DriveLetter): finished, $(Format-Bytes $free) of free space trimmed."
}

Export-ModuleMember -Function Get-Volume, Get-Partition, Get-PhysicalDisk, Optimize-Volume
