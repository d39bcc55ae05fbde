''' <summary>
''' Settings for one named service: a check interval in seconds, alert-only and disable flags, and
''' start and end hours.
''' </summary>
Public Class ServiceRule
    Public Property ServiceName As String = ""
    Public Property IntervalSeconds As Integer = 300
    Public Property AlertOnly As Boolean = True
    Public Property AlsoDisable As Boolean = False
    Public Property ActiveStartHour As Integer = 0
    Public Property ActiveEndHour As Integer = 0
End Class
