''' <summary>
''' Holds one rule's settings for an ImageName. The defaults are a 300-second interval, AlertOnly
''' and KillTree on, InstantKill off, and all other numbers 0.
''' </summary>
Public Class BlockRule
    Property ImageName As String = ""
    Property MatchMode As Integer = 0
    Property IntervalSeconds As Integer = 300
    Property AlertOnly As Boolean = True
    Property KillTree As Boolean = True
    Property InstantKill As Boolean = False
    Property KillAfterMinutes As Integer = 0
    Property ActiveStartHour As Integer = 0
    Property ActiveEndHour As Integer = 0
End Class
