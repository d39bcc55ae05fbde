''' <summary>
''' One piece of a text split by TextClipboardChunker.ChunkText; chunks of one text share GroupId.
''' </summary>
Public Class TextChunk
    Public Property GroupId As String
    Public Property ChunkIndex As Integer
    Public Property Data As Byte()
    Public Property TotalSize As Integer
    Public Property Timestamp As Long
End Class
