''' <summary>
''' One logging profile pushed from the cloud for a device (<c>LogProfileMsg</c>).
''' </summary>
Public Class LogProfileMsg
    Public Property DeviceId As String = ""
    Public Property ProgId As String = ""
    Public Property IntervalSeconds As Integer = 60
    Public Property Mode As String = "Local"
    Public Property Deadband As Double = 0.0
    Public Property Enabled As Boolean = True
    ''' <summary>
    ''' Order matters: StartOrUpdate compares items by position, so a reordered list restarts the
    ''' job.
    ''' </summary>
    Public Property Items As List(Of String) = New List(Of String)()
End Class
