''' <summary>The library-like helpers: ByteRingBuffer, TextClipboardChunker, the VP8 parser and reassembler, RecentChatCache.</summary>
Public Class ByteRingBufferTests

    <Fact>
    Public Sub DrainReturnsWhatWasWrittenAndEmpties()
        ' A capacity of 8 is enough here, so no bytes are dropped; only the first three of the
        ' four source bytes are written because the count is 3.
        Dim rb As New ByteRingBuffer(8)
        rb.Write(New Byte() {1, 2, 3, 9}, 0, 3)
        Assert.Equal(New Byte() {1, 2, 3}, rb.DrainAll())
        ' Draining an empty ring yields Nothing rather than an empty array.
        Assert.Null(rb.DrainAll())
        Assert.Equal(0, rb.Count)
    End Sub

    <Fact>
    Public Sub OverflowKeepsTheNewestBytesInOrder()
        Dim rb As New ByteRingBuffer(8)
        rb.Write(New Byte() {1, 2, 3, 4, 5, 6}, 0, 6)
        rb.Write(New Byte() {7, 8, 9, 10, 11}, 0, 5)
        rb.Write(New Byte() {12, 13}, 0, 2)
        ' The first two writes total 11 bytes against a capacity of 8, so 1, 2 and 3 are dropped,
        ' leaving 4 through 11; the next two bytes push out 4 and 5, leaving 6 through 13.
        Assert.Equal(New Byte() {6, 7, 8, 9, 10, 11, 12, 13}, rb.DrainAll())
    End Sub

    <Fact>
    Public Sub AWriteOfAFullRingOrMoreKeepsItsTail()
        Dim rb As New ByteRingBuffer(8)
        rb.Write(New Byte() {100, 101}, 0, 2)
        Dim src = Enumerable.Range(0, 12).Select(Function(i) CByte(i)).ToArray()
        rb.Write(src, 2, 10)
        ' The ten bytes src(2) through src(11) exceed the capacity, so only the last eight, src(4)
        ' through src(11), remain, and the earlier 100 and 101 are gone as well.
        Assert.Equal(src.Skip(4).ToArray(), rb.DrainAll())
    End Sub
End Class

Public Class TextClipboardChunkerTests

    <Fact>
    Public Sub ChunksReassembleInAnyOrder()
        Dim text = "héllo wörld ✓ " & New String("z"c, 20)
        Dim chunks = New TextClipboardChunker().ChunkText(text, 5)
        ' The size counts UTF-8 bytes, not characters. The 34 characters take 38 bytes (é and ö
        ' are two bytes each, ✓ is three), and 38 bytes in chunks of 5 make 8 chunks.
        Assert.Equal(8, chunks.Count)
        Dim receiver As New TextClipboardChunker()
        ' The order is chunks 4 to 7, then 3, 2 and 1, which holds chunk 0 back so the text can
        ' complete only on the final call.
        For Each c In chunks.Skip(4).Concat(chunks.Take(4).Reverse()).Take(chunks.Count - 1)
            Assert.Null(receiver.AddChunk(c))
        Next
        Assert.Equal(text, receiver.AddChunk(chunks(0)))
        ' Empty text produces no chunks at all.
        Assert.Empty(receiver.ChunkText(""))
    End Sub

    <Fact>
    Public Sub DuplicateAndOverrunningChunksAreIgnored()
        Dim chunker As New TextClipboardChunker()
        ' Ten bytes in chunks of 4 give three chunks of 4, 4 and 2 bytes.
        Dim c = chunker.ChunkText("0123456789", 4)
        ' Nine bytes at index 7 would reach far past TotalSize 10, so this chunk must not be
        ' stored.
        Dim overrun As New TextChunk With {.GroupId = c(0).GroupId, .ChunkIndex = 7, .Data = New Byte(8) {}, .TotalSize = 10}
        Assert.Null(chunker.AddChunk(c(0)))
        Assert.Null(chunker.AddChunk(c(0)))
        Assert.Null(chunker.AddChunk(overrun))
        Assert.Null(chunker.AddChunk(c(1)))
        Assert.Equal("0123456789", chunker.AddChunk(c(2)))
        ' A late duplicate of a finished text must not deliver it a second time.
        Assert.Null(chunker.AddChunk(c(2)))
    End Sub
End Class

Public Class VP8Tests

    ' The descriptors go: the last packet's is X + I (7-bit PictureID) + L (TL0PICIDX) + T (TID byte).
    <Fact>
    Public Sub ReassemblerJoinsCopiesOfTheVp8DataAfterEachDescriptorInArrivalOrder()
        Dim r As New VP8Reassembler()
        Dim p1 = New Byte() {&H10, 1, 2}
        r.AddPacket(p1, False)
        r.AddPacket(New Byte() {&H0}, False)
        r.AddPacket(New Byte() {&H0, 3}, False)
        r.AddPacket(New Byte() {&H80, &HE0, &H5, &H7, &H40, 4, 5}, True)
        ' Changing the caller's array after AddPacket must not alter the frame, which shows the
        ' reassembler copied the bytes.
        p1(1) = 99
        Dim frame As Byte() = Nothing
        Assert.True(r.TryGetCompleteFrame(frame))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, frame)
        ' Once the frame is taken the reassembler is empty, so a second call fails and clears the
        ' output.
        Assert.False(r.TryGetCompleteFrame(frame))
        Assert.Null(frame)
    End Sub

    ' RFC 7741 payload descriptor: |X|R|N|S|R|PID| — X=&H80, N=&H20, S=&H10, PID=low 3 bits.
    <Fact>
    Public Sub DescriptorBitsAreReadAsRfc7741LaysThemOut()
        Dim key As Boolean
        Dim h = VP8RtpParser.ParseVP8PayloadDescriptor(New Byte() {&H10, &H9D}, key)
        Assert.True(h.StartOfPartition)
        Assert.True(key)
        VP8RtpParser.ParseVP8PayloadDescriptor(New Byte() {&H90, &H80, &H81, &H23, &H9D}, key)
        Assert.True(key)
        ' This is the same payload byte as the first case, but here the N bit is also set.
        VP8RtpParser.ParseVP8PayloadDescriptor(New Byte() {&H30, &H9D}, key)
        Assert.False(key)
    End Sub

    <Fact>
    Public Sub ShortOrTruncatedDescriptorsReportNoKeyFrame()
        Dim key = True
        Assert.Null(VP8RtpParser.ParseVP8PayloadDescriptor(New Byte() {}, key))
        Assert.False(key)
        key = True
        ' The X bit promises an extension byte that is absent; the header is still returned, but
        ' no key frame is reported.
        Assert.NotNull(VP8RtpParser.ParseVP8PayloadDescriptor(New Byte() {&H90}, key))
        Assert.False(key)
    End Sub

    <Fact>
    Public Sub KeyFrameFlagLastsUntilTheFrameIsTaken()
        Dim r As New VP8Reassembler()
        r.AddPacket(New Byte() {&H10, &H9D}, False)
        r.AddPacket(New Byte() {&H0, 1}, True)
        Assert.True(r.IsKeyFrame())
        Dim frame As Byte() = Nothing
        r.TryGetCompleteFrame(frame)
        Assert.False(r.IsKeyFrame())
    End Sub
End Class

Public Class RecentChatCacheTests

    Private Shared Function Texts(entries As IEnumerable(Of ChatHistoryEntry)) As String
        Return String.Join("|", entries.Select(Function(e) e.Sender & ":" & e.Message))
    End Function

    <Fact>
    Public Sub AppendTrimsAndNamesBlankSendersViewer()
        Dim c As New RecentChatCache()
        c.Append("  Ann ", "  hello  ")
        ' A blank sender becomes Viewer after trimming.
        c.Append(" ", "second")
        ' A message that trims to nothing is not stored.
        c.Append("Bob", "   ")
        Assert.Equal("Ann:hello|Viewer:second", Texts(c.Snapshot()))
    End Sub

    <Fact>
    Public Sub LongMessagesAreCutTo280CharactersAndAnEllipsis()
        Dim c As New RecentChatCache()
        c.Append("a", New String("m"c, 300))
        Assert.Equal(New String("m"c, 280) & "...", c.Snapshot().Single().Message)
    End Sub

    <Fact>
    Public Sub CapKeepsTheNewestTwelveAndMaxItemsTakesTheNewest()
        Dim c As New RecentChatCache()
        For i = 1 To 15
            c.Append("v", "m" & i)
        Next
        ' Of the 15 messages, the cap keeps m4 through m15.
        Assert.Equal(Texts(Enumerable.Range(4, 12).Select(Function(i) New ChatHistoryEntry With {.Sender = "v", .Message = "m" & i})), Texts(c.Snapshot()))
        ' Snapshot(4) takes the newest four, still listed oldest first.
        Assert.Equal("v:m12|v:m13|v:m14|v:m15", Texts(c.Snapshot(4)))
    End Sub

    <Fact>
    Public Sub EntriesOlderThanThirtyMinutesArePruned()
        Dim c As New RecentChatCache()
        c.Append("v", "old")
        c.Append("v", "new")
        ' The test relies on Snapshot returning the cached entry objects, so backdating this one
        ' ages the stored entry.
        c.Snapshot()(0).TimestampUtc = DateTimeOffset.UtcNow.AddMinutes(-31).ToUnixTimeMilliseconds()
        Assert.Equal("v:new", Texts(c.Snapshot()))
    End Sub
End Class
