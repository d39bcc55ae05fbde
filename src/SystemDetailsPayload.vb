''' <summary>
''' Property bags that describe one machine: a SystemDetailsPayload holds OS details, a license key,
''' Office and security product lists, a HardwareDetailsPayload (with its NetworkAdapterInfo list)
''' and a DeviceInfoPayload of identity, network, login and uptime data.
''' </summary>
Public Class SystemDetailsPayload
    Public Property OsEdition As String
    Public Property OsArch As String
    Public Property OsBuild As String
    Public Property OsVersion As String
    Public Property WindowsKey As String
    ''' <summary>
    ''' OfficeProducts, Antivirus and Firewall have no initializer, so they stay Nothing until
    ''' assigned and readers must check for Nothing rather than assume an empty list.
    ''' </summary>
    Public Property OfficeProducts As List(Of OfficeProductInfo)
    Public Property Antivirus As List(Of SecurityProductInfo)
    Public Property Firewall As List(Of SecurityProductInfo)
    Public Property Hardware As HardwareDetailsPayload
    Public Property DeviceInfo As DeviceInfoPayload
End Class

Public Class HardwareDetailsPayload
    Public Property Vendor As String
    Public Property Model As String
    Public Property SerialNumber As String
    Public Property BoardManufacturer As String
    Public Property BoardProduct As String
    Public Property BiosManufacturer As String
    Public Property BiosVersion As String
    Public Property BiosDate As String
    Public Property Processor As String
    Public Property TotalMemoryGb As Double
    Public Property VideoCard As String
    Public Property SoundCard As String
    ''' <summary>
    ''' Unlike the lists in SystemDetailsPayload, this one starts as an empty list, so callers can
    ''' Add adapters without creating it first.
    ''' </summary>
    Public Property NetworkAdapters As New List(Of NetworkAdapterInfo)
End Class

Public Class NetworkAdapterInfo
    Public Property Description As String
    Public Property MacAddress As String
End Class

Public Class DeviceInfoPayload
    Public Property MachineName As String
    Public Property Domain As String
    Public Property CurrentUser As String
    Public Property PublicIp As String
    Public Property PrivateIp As String
    Public Property LastLogin As String
    Public Property LastReboot As String
    ''' <summary>
    ''' UptimeDays is numeric while UptimeDisplay is separate text; nothing here keeps the two in
    ''' step.
    ''' </summary>
    Public Property UptimeDays As Double
    Public Property UptimeDisplay As String
    Public Property TimeZone As String
End Class
