Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.Versioning
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports NAudio.Wave
Imports SIPSorcery.Net
Imports SIPSorceryMedia.Abstractions
Imports Microsoft.Win32
Imports Windows.Win32 ' Access to CsWin32's PInvoke class
Imports Windows.Win32.Foundation ' Access to Win32 types
Imports Windows.Win32.UI.WindowsAndMessaging ' Access to Windows GDI API
Imports System.Net.Security

Imports SIPSorcery.Media
Imports System.ComponentModel
Imports System.Net.Mime.MediaTypeNames
Imports NAudio.Dmo
Imports System.Runtime.Caching
Imports System.Windows.Input
Imports System.Net.Http
Imports System.Reflection.Metadata.Ecma335
Imports System.Windows.Forms
Imports SIPSorcery

#Region "VP8 RTP Header Parsing/Reassembly"
''' <summary>
''' Represents parsed VP8 RTP packet header information
''' </summary>
Public Class VP8RtpHeader
    Public Property Marker As Boolean ' RTP marker bit (last packet of frame)
    Public Property PartitionId As Integer ' From VP8 payload descriptor
    Public Property StartOfPartition As Boolean ' S bit
    Public Property KeyFrame As Boolean ' Whether this is a keyframe
    Public Property PayloadOffset As Integer ' First byte after the payload descriptor
End Class

''' <summary>
''' Parses VP8 RTP headers per RFC 7741
''' </summary>
Public Class VP8RtpParser
    ''' <summary>
    ''' Parses VP8 payload descriptor from RTP payload
    ''' </summary>
    ''' <param name="payload">RTP payload data</param>
    ''' <param name="keyFrame">Output: whether frame is a keyframe</param>
    ''' <returns>Parsed header information</returns>
    Public Shared Function ParseVP8PayloadDescriptor(payload As Byte(), ByRef keyFrame As Boolean) As VP8RtpHeader
        ' Cleared first so every early return reports a non-keyframe.
        keyFrame = False
        
        ' Only null or empty input returns Nothing, and the caller still gets keyFrame False.
        If payload Is Nothing OrElse payload.Length < 1 Then
            Return Nothing
        End If
        
        Dim header As New VP8RtpHeader()
        Dim index As Integer = 0
        Dim firstByte As Byte = payload(index)
        
        Dim extensionBit As Boolean = (firstByte And &H80) <> 0 ' Bit 7: Extension
        Dim nonReference As Boolean = (firstByte And &H20) <> 0 ' Bit 5: Non-reference
        header.StartOfPartition = (firstByte And &H10) <> 0 ' Bit 4: Start of Partition
        
        index += 1
        
        ' Parse optional extensions if X bit is set
        If extensionBit Then
            ' A truncated extension returns a partial header with KeyFrame False.
            If index >= payload.Length Then Return header
            
            Dim extByte As Byte = payload(index)
            Dim pictureIdPresent As Boolean = (extByte And &H80) <> 0    ' Bit 7: PictureID
            header.PartitionId = (extByte >> 4) And &H07                  ' Bits 4-6: TL0PICIDX/Partition
            index += 1
            
            ' Skip PictureID if present
            If pictureIdPresent Then
                If index >= payload.Length Then Return header
                ' The high bit of the first PictureID byte selects the two-byte form.
                If (payload(index) And &H80) <> 0 Then ' 16-bit PictureID
                    index += 2
                Else
                    index += 1
                End If
            End If
            ' Skip TL0PICIDX (L bit) and the TID/Y/KEYIDX byte (T or K bit) if present
            If (extByte And &H40) <> 0 Then index += 1
            If (extByte And &H30) <> 0 Then index += 1
            
            ' VP8 is always TL0 (base layer) in our implementation
            header.PartitionId = 0
        End If
        
        header.PayloadOffset = index
        
        ' Detect keyframe: S bit set AND PartitionId=0 AND N bit clear
        keyFrame = (header.StartOfPartition AndAlso header.PartitionId = 0 AndAlso Not nonReference)
        header.KeyFrame = keyFrame
        
        Return header
    End Function
End Class

''' <summary>
''' Reassembles VP8 RTP packets into complete frames
''' </summary>
Public Class VP8Reassembler
    ''' <summary>
    ''' Holds copies of each payload in arrival order. No reordering by sequence number happens
    ''' here.
    ''' </summary>
    Private _buffer As List(Of Byte())
    Private _totalLength As Integer
    ''' <summary>
    ''' Sticky: any keyframe packet sets it, and only Reset clears it.
    ''' </summary>
    Private _hasKeyFrame As Boolean
    
    Public Sub New()
        _buffer = New List(Of Byte())()
        _totalLength = 0
        _hasKeyFrame = False
    End Sub
    
    ''' <summary>
    ''' Adds a packet to the current frame being reassembled
    ''' </summary>
    Public Sub AddPacket(payload As Byte(), marker As Boolean)
        ' Payloads of one byte or less are dropped without touching the buffer.
        If payload Is Nothing OrElse payload.Length <= 1 Then Return
        
        ' Check if packet has keyframe marker
        Dim keyFrame As Boolean = False
        Dim header = VP8RtpParser.ParseVP8PayloadDescriptor(payload, keyFrame)
        If keyFrame Then
            _hasKeyFrame = True
        End If
        
        ' Add the VP8 data after the payload descriptor to the buffer
        Dim offset As Integer = Math.Min(header.PayloadOffset, payload.Length)
        Dim packetCopy As Byte() = New Byte(payload.Length - offset - 1) {}
        ' Copied so the caller can reuse its receive buffer after the call.
        Array.Copy(payload, offset, packetCopy, 0, packetCopy.Length)
        _buffer.Add(packetCopy)
        _totalLength += packetCopy.Length
    End Sub
    
    ''' <summary>
    ''' Gets the complete reassembled frame if ready
    ''' </summary>
    ''' <param name="completeFrame">Output: complete frame data or Nothing if incomplete</param>
    ''' <returns>True if a complete frame is ready</returns>
    Public Function TryGetCompleteFrame(ByRef completeFrame As Byte()) As Boolean
        completeFrame = Nothing
        
        ' Any buffered packet counts as ready. When a frame is complete depends on when the caller
        ' asks.
        If _buffer.Count = 0 OrElse _totalLength = 0 Then
            Return False
        End If
        
        ' Successful reassembly
        Dim frame As Byte() = New Byte(_totalLength - 1) {}
        Dim offset As Integer = 0
        ' The packets' VP8 data is joined in the order it was added.
        For Each packet In _buffer
            Array.Copy(packet, 0, frame, offset, packet.Length)
            offset += packet.Length
        Next
        
        completeFrame = frame
        ' Reset also clears the keyframe flag, so read IsKeyFrame before calling this.
        Reset()
        Return True
    End Function
    
    ''' <summary>
    ''' Checks if current frame is a keyframe
    ''' </summary>
    Public Function IsKeyFrame() As Boolean
        Return _hasKeyFrame
    End Function
    
    ''' <summary>
    ''' Resets the reassembler
    ''' </summary>
    Public Sub Reset()
        _buffer.Clear()
        _totalLength = 0
        _hasKeyFrame = False
    End Sub
End Class
#End Region

''' <summary>
''' Text Clipboard Chunking and Reassembly Helper
''' Splits text into 16KB chunks for transmission and reassembles them
''' </summary>
Public Class TextClipboardChunker
    ''' <summary>
    ''' Keyed by GroupId, with one buffer for each chunked text still in flight.
    ''' </summary>
    Private reassemblyBuffers As New ConcurrentDictionary(Of String, ReassemblyBuffer)()
    Private Const ChunkExpirationSeconds As Integer = 60
    
    ''' <summary>
    ''' Splits text into chunks of specified size
    ''' </summary>
    ''' <param name="text">Text to chunk</param>
    ''' <param name="chunkSizeBytes">Chunk size in bytes (default 16384 = MAX_TEXT_CHUNK_SIZE)</param>
    ''' <returns>List of text chunks with metadata</returns>
    Public Function ChunkText(text As String, Optional chunkSizeBytes As Integer = 16384) As List(Of TextChunk)
        Dim chunks As New List(Of TextChunk)
        ' Each call gets a fresh group id, so chunks from two calls never merge.
        Dim chunkGroupId As String = Guid.NewGuid().ToString()
        
        ' Null or empty text returns an empty list, so nothing is sent.
        If String.IsNullOrEmpty(text) Then
            Return chunks
        End If
        
        ' Sizes are counted in UTF-8 bytes, so a multi-byte character can straddle two chunks.
        ' This is harmless because decoding happens only after all bytes are joined.
        Dim textBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Dim totalSize As Integer = textBytes.Length
        Dim offset As Integer = 0
        Dim chunkIndex As Integer = 0
        
        While offset < totalSize
            Dim remainingBytes As Integer = totalSize - offset
            ' Example: 40,000 bytes at 16,384 per chunk gives chunks of 16,384, 16,384 and 7,232
            ' bytes, with indices 0 to 2.
            Dim currentChunkSize As Integer = Math.Min(chunkSizeBytes, remainingBytes)
            Dim chunkBytes(currentChunkSize - 1) As Byte
            
            Array.Copy(textBytes, offset, chunkBytes, 0, currentChunkSize)
            
            ' Every chunk carries the full byte size, so whichever chunk arrives first can create
            ' the reassembly buffer.
            Dim chunk As New TextChunk With {
                .GroupId = chunkGroupId,
                .ChunkIndex = chunkIndex,
                .Data = chunkBytes,
                .TotalSize = totalSize,
                .Timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
            }
            
            chunks.Add(chunk)
            offset += currentChunkSize
            chunkIndex += 1
        End While
        
        Return chunks
    End Function
    
    ''' <summary>
    ''' Accumulates a chunk and returns reassembled text if all chunks received
    ''' </summary>
    ''' <param name="chunk">Chunk to add</param>
    ''' <returns>Reassembled text if complete, Nothing otherwise</returns>
    Public Function AddChunk(chunk As TextChunk) As String
        ' The first chunk seen for a group fixes the expected size. TotalSize on later chunks is
        ' ignored.
        Dim buffer As ReassemblyBuffer = reassemblyBuffers.GetOrAdd(chunk.GroupId, Function(gid) New ReassemblyBuffer(chunk.TotalSize))
        
        buffer.AddChunk(chunk.ChunkIndex, chunk.Data)
        
        If buffer.IsComplete Then
            Dim completeText As String = System.Text.Encoding.UTF8.GetString(buffer.GetReassembledData())
            ' Removed once complete, so a late duplicate for the same group starts a new buffer.
            reassemblyBuffers.TryRemove(chunk.GroupId, Nothing)
            Return completeText
        End If
        
        Return Nothing
    End Function
    
    ''' <summary>
    ''' Cleans up expired reassembly buffers
    ''' </summary>
    Public Sub CleanupExpired()
        Dim currentTime As Long = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        ' Age is measured from buffer creation, not from the last chunk. A transfer still arriving
        ' after 60 s is dropped.
        Dim expirationTime As Long = currentTime - (ChunkExpirationSeconds * 1000)
        
        ' ConcurrentDictionary allows removal during enumeration.
        For Each kvp In reassemblyBuffers
            If kvp.Value.CreatedTime < expirationTime Then
                reassemblyBuffers.TryRemove(kvp.Key, Nothing)
            End If
        Next
    End Sub
    
    ''' <summary>
    ''' Internal buffer for reassembling chunks
    ''' </summary>
    Private Class ReassemblyBuffer
        Private chunks As New Dictionary(Of Integer, Byte())
        Private totalBytesReceived As Integer = 0
        Private expectedTotalSize As Integer
        Private ReadOnly _createdTime As Long = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        
        Public Sub New(totalSize As Integer)
            expectedTotalSize = totalSize
        End Sub
        
        Public ReadOnly Property CreatedTime As Long
            Get
                Return _createdTime
            End Get
        End Property
        
        Public ReadOnly Property IsComplete As Boolean
            Get
                ' AddChunk rejects overruns, so received bytes never exceed the expected size and
                ' complete means exactly equal. The Count check requires at least one chunk to
                ' have arrived.
                Return totalBytesReceived >= expectedTotalSize AndAlso chunks.Count > 0
            End Get
        End Property
        
        Public Sub AddChunk(chunkIndex As Integer, chunkData As Byte())
            If chunkData Is Nothing OrElse chunkIndex < 0 Then Return
            ' Ignore chunks that would overrun the declared total size
            If chunkData.Length > expectedTotalSize - totalBytesReceived Then Return
            ' A repeated index is ignored, so duplicates never inflate the byte count.
            If Not chunks.ContainsKey(chunkIndex) Then
                chunks(chunkIndex) = chunkData
                totalBytesReceived += chunkData.Length
            End If
        End Sub
        
        Public Function GetReassembledData() As Byte()
            If Not IsComplete Then Return Nothing
            
            ' Chunks are laid back to back by index 0, 1, 2 and so on, relying on the sizes
            ' ChunkText produced.
            Dim result(expectedTotalSize - 1) As Byte
            Dim offset As Integer = 0
            
            ' Reassemble chunks in order by index
            For i As Integer = 0 To chunks.Count - 1
                If chunks.ContainsKey(i) Then
                    Dim chunkData As Byte() = chunks(i)
                    Array.Copy(chunkData, 0, result, offset, chunkData.Length)
                    offset += chunkData.Length
                End If
            Next
            
            Return result
        End Function
    End Class
End Class

''' <summary>
''' Bounded in-memory FIFO cache of recent viewer chat messages.
''' Used by the QueryChatHistory / ChatHistoryResponse flow so the AI
''' assistant can answer “what did the viewer just say?” without replaying
''' the entire conversation. Bounded both by message count and age.
''' Thread-safe via internal lock.
''' </summary>
Public Class RecentChatCache
    Private ReadOnly _lock As New Object()
    Private ReadOnly _items As New List(Of ChatHistoryEntry)()

    ' Mirror cap on the client so we never send more than the client allows
    Private Const MaxCachedItems As Integer = 12
    Private Const MaxSnippetChars As Integer = 280
    Private Const MaxAgeMinutes As Integer = 30

    ''' <summary>
    ''' Appends a viewer chat message, trimming text and dropping the oldest
    ''' entry on overflow. Safe to call from any thread.
    ''' </summary>
    Public Sub Append(sender As String, message As String)
        If String.IsNullOrWhiteSpace(message) Then Return
        Dim trimmed = message.Trim()
        ' Example: a 300-character message keeps 280 characters plus "...", 283 in all.
        If trimmed.Length > MaxSnippetChars Then
            trimmed = trimmed.Substring(0, MaxSnippetChars) & "..."
        End If
        SyncLock _lock
            ' A blank sender falls back to "Viewer".
            _items.Add(New ChatHistoryEntry With {
                .Sender = If(String.IsNullOrWhiteSpace(sender), "Viewer", sender.Trim()),
                .Message = trimmed,
                .TimestampUtc = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
            })
            ' Drops the oldest entries first, keeping at most 12.
            While _items.Count > MaxCachedItems
                _items.RemoveAt(0)
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns up to <paramref name="maxItems"/> entries, pruning out anything
    ''' older than <see cref="MaxAgeMinutes"/>. Oldest-first order.
    ''' </summary>
    Public Function Snapshot(Optional maxItems As Integer = MaxCachedItems) As List(Of ChatHistoryEntry)
        ' Age pruning happens here rather than in Append, so stale entries stay until the next
        ' snapshot.
        Dim cutoff = DateTimeOffset.UtcNow.AddMinutes(-MaxAgeMinutes).ToUnixTimeMilliseconds()
        SyncLock _lock
            ' Pruning is permanent, not just a filter on this result.
            _items.RemoveAll(Function(e) e.TimestampUtc < cutoff)
            Dim take = Math.Min(maxItems, _items.Count)
            ' Takes the newest entries and keeps them oldest-first. For example, 10 items with
            ' maxItems 4 returns indices 6 to 9.
            Dim startIdx = _items.Count - take
            ' GetRange returns a new list, so the caller can use it outside the lock. The entries
            ' themselves are shared.
            Return _items.GetRange(startIdx, take)
        End SyncLock
    End Function
End Class
