''' <summary>Lightweight holder for the SecurityCenter2 probe result.
''' Surfaced to the caller so the status-gather path can decide
''' whether to run the heavier Defender-WMI query.</summary>
Public Class SecurityProductInfo
    Public Property DisplayName As String
    Public Property RealTimeEnabled As Boolean
    Public Property SignatureUpToDate As Boolean
End Class
