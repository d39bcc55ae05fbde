''' <summary>
''' One cached viewer chat message; TimestampUtc is Unix milliseconds.
''' </summary>
Public Class ChatHistoryEntry
    Public Property Sender As String
    Public Property Message As String
    Public Property TimestampUtc As Long
End Class
