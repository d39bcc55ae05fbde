# Stand-in for Windows' Defender PowerShell module (its manifest): exports Get-MpComputerStatus, which
# DefenderManager's PowerShell fallback calls. The layout puts the folder above this one on PSModulePath.
@{
    RootModule        = 'Defender.psm1'
    ModuleVersion     = '1.0'
    GUID              = '6f1a3c52-7d0e-4b8a-9a55-2c4e1f0b7d31'
    Description       = 'Stand-in for the Defender module: reports the state file that the MpCmdRun.exe stand-in keeps.'
    FunctionsToExport = @('Get-MpComputerStatus')
    CmdletsToExport   = @()
    AliasesToExport   = @()
    VariablesToExport = @()
}
