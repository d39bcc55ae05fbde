' Keeps the newest bytes, up to a fixed capacity, in a circular array. Write copies incoming bytes
' in at most two segments starting at the write index. When the buffer overflows, Write moves the
' read index forward so that it always points at the oldest surviving byte. DrainAll copies the
' bytes out in order, starting at the read index and unwrapping the wrap-around. It then resets
' both indexes through Clear.
Imports System

''' <summary>
''' 單執行緒 byte[] 環形佇列（FIFO），支援批次 Write 與一次 DrainAll 回傳 byte[]。
''' 容量為固定值；Write 超過容量時從最舊的位元組開始淘汰，僅保留最新的資料。
''' 非執行緒安全，需由呼叫端以 SyncLock 保護。
''' </summary>
Friend Class ByteRingBuffer

    ' ============================================================
    '  欄位
    ' ============================================================
    ' 底層固定大小陣列，容量由建構子指定，永不變動
    Private ReadOnly _buf As Byte()

    ' 讀取端標記：下一個要讀出的位元組在 _buf 中的索引
    Private _readIdx As Integer

    ' 寫入端標記：下一個要寫入的位元組在 _buf 中的索引
    Private _writeIdx As Integer

    ' 目前存了幾個有效位元組（用以判斷是否已滿、是否為空）
    Private _count As Integer

    ' ============================================================
    '  建構子
    ' ============================================================
    ''' <summary>
    ''' 建立指定容量的環形佇列。
    ''' </summary>
    Public Sub New(capacity As Integer)
        ' A zero capacity would make the later Mod cap calculations divide by zero.
        If capacity <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(capacity))
        End If
        _buf = New Byte(capacity - 1) {}
    End Sub

    ' ============================================================
    '  唯讀屬性
    ' ============================================================
    ''' <summary>容量（只看大小，不代表有幾個有效資料）</summary>
    Public ReadOnly Property Capacity As Integer
        Get
            Return _buf.Length
        End Get
    End Property

    ''' <summary>目前已存在的有效位元組數</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    ' ============================================================
    '  清空
    ' ============================================================
    ''' <summary>丟棄所有資料，讀寫游標歸零。</summary>
    Public Sub Clear()
        _readIdx = 0
        _writeIdx = 0
        _count = 0
    End Sub

    ' ============================================================
    '  寫入
    ' ============================================================
    ''' <summary>
    ''' 批次寫入資料。超過容量時自動淘汰最舊的位元組，僅保留最新的資料。
    ''' </summary>
    Public Sub Write(src As Byte(), srcOffset As Integer, count As Integer)
        If count <= 0 Then Return
        Dim cap = _buf.Length

        ' 本次寫入量 >= 整圈容量：保留 src 尾端等長的資料，原有資料全部淘汰
        If count >= cap Then
            ' This keeps only the last cap bytes. Example: cap 8, srcOffset 2, count 20 gives
            ' start 14, so src(14) through src(21) fill the whole array.
            Dim start = srcOffset + count - cap
            Buffer.BlockCopy(src, start, _buf, 0, cap)
            _readIdx = 0
            _writeIdx = 0
            _count = cap
            Return
        End If

        ' 一般情況：分兩段寫入（跨越陣列尾端時繞回開頭）
        Dim firstSeg = Math.Min(count, cap - _writeIdx)
        Buffer.BlockCopy(src, srcOffset, _buf, _writeIdx, firstSeg)
        Dim secondSeg = count - firstSeg
        If secondSeg > 0 Then
            Buffer.BlockCopy(src, srcOffset + firstSeg, _buf, 0, secondSeg)
        End If

        ' 更新寫入端標記，Mod cap 讓指標繞圈
        _writeIdx = (_writeIdx + count) Mod cap

        ' 更新有效數量；溢出時連讀取端一起往前推（淘汰舊的最前面資料）
        Dim newCount = _count + count
        ' count is below cap here, so overflow is always less than cap. Example: _count 6 plus
        ' count 5 gives 11, so overflow is 3 and the read index moves forward 3.
        If newCount > cap Then
            Dim overflow = newCount - cap
            _readIdx = (_readIdx + overflow) Mod cap
            _count = cap
        Else
            _count = newCount
        End If
    End Sub

    ' ============================================================
    '  讀出
    ' ============================================================
    ''' <summary>
    ''' 一次讀出全部有效資料並回傳 byte[]，同時清空緩衝。空時回傳 Nothing。
    ''' </summary>
    Public Function DrainAll() As Byte()
        ' An empty buffer returns Nothing rather than an empty array.
        If _count = 0 Then Return Nothing
        Dim result As Byte() = New Byte(_count - 1) {}
        Dim cap = _buf.Length
        ' The first segment runs from the oldest byte to the array end, and the second segment
        ' holds the wrapped part.
        Dim firstSeg = Math.Min(_count, cap - _readIdx)
        Buffer.BlockCopy(_buf, _readIdx, result, 0, firstSeg)
        Dim secondSeg = _count - firstSeg
        If secondSeg > 0 Then
            Buffer.BlockCopy(_buf, 0, result, firstSeg, secondSeg)
        End If
        Clear()     ' 讀完清空，讓緩衝可再次寫入新資料
        Return result
    End Function

End Class
