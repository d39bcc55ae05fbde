''' <summary>
''' Data record for one operating-system update not yet installed.
''' </summary>
Public Class MissingUpdate
    Public Property UpdateID As String
    Public Property Title As String
    Public Property Description As String
    Public Property Category As String
    Public Property IsBrowseOnly As Boolean
    Public Property IsHidden As Boolean
End Class
