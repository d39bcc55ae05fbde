' Defines a progress report shape and two internal scan helpers: a bounded min-heap keeping the
' largest ScanNode entries by Size, and a holder for file, byte and folder counts. Nodes enter the
' heap one at a time through TryAdd, and Snapshot returns them largest first.
#Region "Progress DTO"
Public Class DiskScanProgressDto
    Public Property Phase As String
    Public Property FilesScanned As Long
    Public Property BytesScanned As Long
    Public Property CurrentPath As String
End Class
#End Region

#Region "Private Helpers"
Friend Class TopFilesHeap
    Private ReadOnly _capacity As Integer
    Private ReadOnly _heap As New List(Of DiskAnalyzer.ScanNode)()

    Public Sub New(capacity As Integer)
        _capacity = capacity
    End Sub

    ''' <summary>
    ''' Fills up to capacity, then swaps out the root (the smallest kept) only for a strictly larger
    ''' node. For example, with capacity 3 holding 5, 7 and 9, an 8 replaces 5 but another 5 is
    ''' ignored.
    ''' </summary>
    Public Sub TryAdd(node As DiskAnalyzer.ScanNode)
        If _heap.Count < _capacity Then
            _heap.Add(node)
            BubbleUp(_heap.Count - 1)
        ElseIf node.Size > _heap(0).Size Then
            _heap(0) = node
            BubbleDown(0)
        End If
    End Sub

    Private Sub BubbleUp(idx As Integer)
        While idx > 0
            Dim parent = (idx - 1) \ 2
            If _heap(idx).Size >= _heap(parent).Size Then Exit While
            Swap(idx, parent)
            idx = parent
        End While
    End Sub

    Private Sub BubbleDown(idx As Integer)
        Dim n = _heap.Count
        While True
            Dim l = idx * 2 + 1, r = idx * 2 + 2, smallest = idx
            If l < n AndAlso _heap(l).Size < _heap(smallest).Size Then smallest = l
            If r < n AndAlso _heap(r).Size < _heap(smallest).Size Then smallest = r
            If smallest = idx Then Exit While
            Swap(idx, smallest)
            idx = smallest
        End While
    End Sub

    Private Sub Swap(a As Integer, b As Integer)
        Dim t = _heap(a) : _heap(a) = _heap(b) : _heap(b) = t
    End Sub

    ''' <summary>
    ''' Sorting a copy leaves the heap order intact, so TryAdd can keep running after a snapshot.
    ''' </summary>
    Public Function Snapshot() As List(Of DiskAnalyzer.ScanNode)
        Dim list = _heap.ToList()
        list.Sort(Function(x, y) y.Size.CompareTo(x.Size))
        Return list
    End Function
End Class

Friend Class ScanStats
    Public Files As Long, Bytes As Long, Folders As Long
End Class
#End Region
