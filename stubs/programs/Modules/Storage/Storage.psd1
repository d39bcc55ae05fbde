# Stand-in for Windows' Storage PowerShell module (its manifest): exports the four commands that
# DriveOptimiser's script calls. The layout puts the folder above this one on PSModulePath.
@{
    RootModule        = 'Storage.psm1'
    ModuleVersion     = '1.0'
    GUID              = 'b3d7e2a4-5c19-4f6e-8a0d-71e9c4f2a658'
    Description       = 'Stand-in for the Storage module: reports the volumes that the layout writes to volumes.csv.'
    FunctionsToExport = @('Get-Volume', 'Get-Partition', 'Get-PhysicalDisk', 'Optimize-Volume')
    CmdletsToExport   = @()
    AliasesToExport   = @()
    VariablesToExport = @()
}
