''' <summary>
''' One remote input event (mouse, keyboard, text or command).
''' </summary>
Public Class InputEvent
    ''' <summary>
    ''' The brackets let the VB keyword Type serve as the property name.
    ''' </summary>
    Public Property [Type] As String
    Public Property X As Integer
    Public Property Y As Integer
    Public Property Button As Integer
    Public Property KeyCode As Integer
    Public Property Delta As Integer
    Public Property Sequence As String
    Public Property Text As String
    Public Property Command As String
End Class
