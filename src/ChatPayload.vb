' Plain data holder pairing a sender, message text and timestamp string.
Imports System

Public Class ChatPayload
    Public Property Sender As String
    Public Property Message As String
    Public Property Timestamp As String
End Class
