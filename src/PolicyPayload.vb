''' <summary>
''' Carries a policy as plain data: a ProfileId and Name, one Boolean per task, a patcher path, a
''' MonitoredServices string, and a SelfHealDiskThresholdGb that defaults to 10.
''' </summary>
Public Class PolicyPayload
    Property ProfileId As String = ""
    Property Name As String = ""
    Property CleanTempFiles As Boolean
    Property CleanRecycleBin As Boolean
    Property CleanPrefetch As Boolean
    Property RotateLogs As Boolean
    Property OptimizeDrives As Boolean
    Property RunSfc As Boolean
    Property RunDism As Boolean
    Property RunChkdsk As Boolean
    Property TriggerWindowsUpdate As Boolean
    Property ThirdPartyPatching As Boolean
    Property ThirdPartyPatcherPath As String = ""
    Property InstallWingetIfMissing As Boolean
    Property EnableSelfHealing As Boolean
    Property SelfHealDiskThresholdGb As Double = 10
    Property MonitoredServices As String = ""
End Class

''' <summary>
''' Starts as Succeeded with empty Output, so a result counts as a success until something sets it
''' otherwise.
''' </summary>
Public Class PolicyResult
    Property Succeeded As Boolean = True
    Property Output As String = ""
End Class
