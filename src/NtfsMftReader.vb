' Reads the NTFS master file table straight from the raw volume and turns it into a folder tree
' with sizes. TryScanCore checks the boot sector and reads MFT record 0 to learn where the table
' lies. It then reads every data run in chunks and hands each record to ParseRecord, storing the
' result at its record number. BuildTree makes a ScanNode for each entry, links it to its parent
' by that number, rolls sizes up from root record 5, and fills the largest-file and largest-folder
' heaps into a CachedScan. Every validation failure or exception, cancellation included, ends in
' Nothing.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Module NtfsMftReader

    ' =========================================================================
    ' Win32 constants / P-Invoke
    ' =========================================================================
    Private Const GENERIC_READ As UInteger = &H80000000UI
    ''' <summary>
    ''' These share flags let other readers and writers keep the volume open while the MFT is read.
    ''' </summary>
    Private Const FILE_SHARE_READ As UInteger = &H1
    Private Const FILE_SHARE_WRITE As UInteger = &H2
    Private Const OPEN_EXISTING As UInteger = 3
    ''' <summary>
    ''' CreateFile returns a handle value of -1 on failure, and TryScanCore compares it through
    ''' ToInt64.
    ''' </summary>
    Private Const INVALID_HANDLE As Long = -1L

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function CreateFile(lpFileName As String, dwDesiredAccess As UInteger,
                                 dwShareMode As UInteger, lpSecurityAttributes As IntPtr,
                                 dwCreationDisposition As UInteger, dwFlagsAndAttributes As UInteger,
                                 hTemplateFile As IntPtr) As IntPtr
    End Function

    ' =========================================================================
    ' MFT attribute / record constants
    ' =========================================================================
    Private Const ATTR_STANDARD_INFO As UInteger = &H10
    Private Const ATTR_ATTRIBUTE_LIST As UInteger = &H20
    Private Const ATTR_FILE_NAME As UInteger = &H30
    Private Const ATTR_DATA As UInteger = &H80
    ''' <summary>
    ''' This type value ends an attribute walk in both ParseRecord and ParseDataRuns.
    ''' </summary>
    Private Const ATTR_END As UInteger = &HFFFFFFFFUI

    ''' <summary>
    ''' These are bits of the record flags word at offset 22. A free record lacks bit 0x1, and
    ''' ParseRecord drops it.
    ''' </summary>
    Private Const FLAG_IN_USE As UShort = &H1
    Private Const FLAG_DIRECTORY As UShort = &H2

    ''' <summary>
    ''' These are the namespace byte of a FILE_NAME attribute. NsScore ranks them when a record
    ''' carries several names.
    ''' </summary>
    Private Const NS_POSIX As Byte = 0
    Private Const NS_WIN32 As Byte = 1
    Private Const NS_DOS As Byte = 2
    Private Const NS_WIN32_DOS As Byte = 3

    ''' <summary>
    ''' Record number of the root directory. BuildTree uses it as the tree root and gives it the
    ''' drive name.
    ''' </summary>
    Private Const ROOT_MFT_INDEX As Integer = 5
    ''' <summary>
    ''' Block size that TryApplyFixup steps through. The last two bytes of each block carry the
    ''' check value.
    ''' </summary>
    Private Const NTFS_FIXUP_STRIDE As Integer = 512

    ' =========================================================================
    ' Internal structures
    ' =========================================================================
    Private Class MftEntry
        ''' <summary>
        ''' Record number, equal to this entry's slot in the entries array.
        ''' </summary>
        Public Index As Long
        ''' <summary>
        ''' Record number of the parent directory, taken as the low 48 bits of the FILE_NAME parent
        ''' reference.
        ''' </summary>
        Public Parent As Long
        Public Name As String
        Public Size As Long
        Public IsDir As Boolean
        ''' <summary>
        ''' DateTime.MinValue when the record had no usable timestamp.
        ''' </summary>
        Public Modified As DateTime
        ''' <summary>
        ''' Filled by BuildTree and Nothing until then.
        ''' </summary>
        Public Node As DiskAnalyzer.ScanNode
    End Class

    ''' <summary>
    ''' One extent of the $MFT. Lcn is its first cluster, or -1 for a sparse run that has no
    ''' clusters on disk.
    ''' </summary>
    Public Class DataRun
        Public Property Lcn As Long
        Public Property Clusters As Long
    End Class

    ' =========================================================================
    ' Public entry point.
    ' =========================================================================
    Friend Function TryScan(driveRoot As String, ct As Threading.CancellationToken,
                             onProgress As Action(Of DiskScanProgressDto)) As DiskAnalyzer.CachedScan
        ' Every exception, including the OperationCanceledException raised through ct, becomes
        ' Nothing, so the caller sees cancellation and failure alike.
        Try
            Return TryScanCore(driveRoot, ct, onProgress)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function TryScanCore(driveRoot As String, ct As Threading.CancellationToken,
                                  onProgress As Action(Of DiskScanProgressDto)) As DiskAnalyzer.CachedScan
        ' Started before the volume is opened and stopped in BuildTree, so DurationMs covers both
        ' reading and tree building.
        Dim sw = Stopwatch.StartNew()
        ' Only the first character counts, so "c:\" gives the raw volume path \\.\C:. An empty
        ' driveRoot throws here, and TryScan turns that into Nothing.
        Dim letter = driveRoot.Substring(0, 1).ToUpperInvariant()
        Dim volumePath = "\\.\" & letter & ":"

        ' --- Open volume ---
        Dim hVol = CreateFile(volumePath, GENERIC_READ,
                               FILE_SHARE_READ Or FILE_SHARE_WRITE,
                               IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        ' A failed open leaves no handle to close, so returning before the SafeFileHandle exists
        ' leaks nothing.
        If hVol.ToInt64() = INVALID_HANDLE Then Return Nothing

        ' The SafeFileHandle owns the raw handle, so every Return below closes the volume when the
        ' Using blocks end.
        Using safeFile As New Microsoft.Win32.SafeHandles.SafeFileHandle(hVol, ownsHandle:=True)
            Using fs As New FileStream(safeFile, FileAccess.Read, 4096, isAsync:=False)

                ' --- Read boot sector (512 bytes min) ---
                Dim boot(511) As Byte
                fs.Position = 0
                ' A single Read must deliver the whole sector; a short read counts as failure.
                If fs.Read(boot, 0, 512) <> 512 Then Return Nothing

                ' Validate NTFS signature: "NTFS    " at offset 3
                If boot(3) <> &H4E OrElse boot(4) <> &H54 OrElse boot(5) <> &H46 OrElse boot(6) <> &H53 Then
                    Return Nothing
                End If

                ' These are boot-sector parameter fields. With 512-byte sectors and 8 sectors per
                ' cluster, bytesPerCluster is 4096 and the MFT starts at byte mftStartLCN * 4096.
                Dim bytesPerSector As Integer = BitConverter.ToUInt16(boot, 11)
                Dim sectorsPerCluster As Integer = boot(13)
                Dim bytesPerCluster As Integer = bytesPerSector * sectorsPerCluster
                Dim mftStartLCN As Long = BitConverter.ToInt64(boot, 48)

                ' MFT record size: offset 64, signed byte
                Dim recSizeFlag As SByte = CSByte(If(boot(64) > 127, CInt(boot(64)) - 256, CInt(boot(64))))
                Dim recSize As Integer
                ' Byte 0xF6 (246) becomes -10 above, giving 1 << 10 = 1024 bytes. A positive value
                ' such as 1 with 4096-byte clusters gives 4096.
                If recSizeFlag > 0 Then
                    recSize = CInt(recSizeFlag) * bytesPerCluster
                Else
                    ' negative = 2^(-value) bytes
                    recSize = 1 << (-recSizeFlag)
                End If

                ' The 64 KB cap keeps recSize below the 1 MiB chunk, so chunkSize stays positive
                ' after alignment.
                If recSize <= 0 OrElse recSize > 65536 Then Return Nothing
                ' Rejects a zero cluster size, which would give zero-length runs and no records,
                ' and caps the size at 1 MiB.
                If bytesPerCluster <= 0 OrElse bytesPerCluster > 1024 * 1024 Then Return Nothing

                ' --- Read MFT record 0 ($MFT itself) to find data runs ---
                Dim mft0 = ReadAt(fs, mftStartLCN * bytesPerCluster, recSize)
                ' ReadAt yields Nothing on a short read or an I/O error.
                If mft0 Is Nothing Then Return Nothing

                ' Validate FILE signature
                If mft0(0) <> &H46 OrElse mft0(1) <> &H49 OrElse mft0(2) <> &H4C OrElse mft0(3) <> &H45 Then
                    Return Nothing
                End If

                ' Apply fixup for MFT record 0
                If Not TryApplyFixup(mft0) Then Return Nothing

                ' Parse $DATA attribute data runs
                Dim dataRuns = ParseDataRuns(mft0, recSize)
                ' Nothing means there is no non-resident $DATA attribute or the run list is
                ' malformed. An empty list means the run list began with its terminator.
                If dataRuns Is Nothing OrElse dataRuns.Count = 0 Then Return Nothing

                ' --- Count total MFT entries ---
                Dim totalRecords As Long = 0
                For Each run As DataRun In dataRuns
                    ' For example 100 clusters of 4096 bytes with 1024-byte records gives
                    ' 409600 \ 1024 = 400 records.
                    totalRecords += run.Clusters * bytesPerCluster \ recSize
                Next

                ' Record numbers index an Integer-sized array, so a table with more than
                ' Integer.MaxValue records is refused. Sparse runs are counted too, which keeps
                ' indices equal to record numbers.
                If totalRecords <= 0 OrElse totalRecords > Integer.MaxValue Then Return Nothing

                ' --- Allocate entry array ---
                Dim entries(CInt(totalRecords) - 1) As MftEntry
                ' Counts parsed entries, used only for progress reports.
                Dim validCount As Integer = 0

                ' --- Read and parse MFT in chunks ---
                Dim globalRecordIndex As Long = 0
                ' 1 MiB, cut down to whole records. 1024-byte records leave it unchanged, while
                ' 12288-byte records (3 clusters of 4096) give 1048576 - 4096 = 1044480.
                Dim chunkSize As Integer = 1024 * 1024
                ' Align chunk to record boundary
                chunkSize = chunkSize - (chunkSize Mod recSize)
                Dim chunkBuf(chunkSize - 1) As Byte
                Dim progressCounter As Long = 0

                ' globalRecordIndex advances across all runs in order, so each record lands at its
                ' MFT record number even when the table is fragmented.
                For Each run As DataRun In dataRuns
                    ' Cancellation throws here or in the inner loop, and TryScan turns it into
                    ' Nothing.
                    ct.ThrowIfCancellationRequested()
                    Dim physByteOffset = run.Lcn * bytesPerCluster
                    Dim totalBytes = run.Clusters * bytesPerCluster
                    ' Used only to skip the record numbers a sparse run would hold.
                    Dim runRecordCount = run.Clusters * bytesPerCluster \ recSize

                    If run.Lcn < 0 Then
                        ' Sparse run: skip
                        globalRecordIndex += runRecordCount
                        Continue For
                    End If

                    Dim bytesLeft As Long = totalBytes
                    ' The stream is positioned once per run; later reads in the run continue
                    ' sequentially.
                    fs.Position = physByteOffset

                    While bytesLeft > 0
                        ct.ThrowIfCancellationRequested()
                        Dim toRead = CInt(Math.Min(chunkSize, bytesLeft))
                        ' Align to record boundary
                        toRead = toRead - (toRead Mod recSize)
                        ' Fewer bytes left than one record means the run has nothing more to
                        ' parse.
                        If toRead <= 0 Then Exit While

                        ' A single Read may return less than toRead, so only whole records within
                        ' bytesRead are parsed below.
                        Dim bytesRead = fs.Read(chunkBuf, 0, toRead)
                        ' End of stream stops this run and moves on to the next one.
                        If bytesRead <= 0 Then Exit While

                        Dim offset As Integer = 0
                        While offset + recSize <= bytesRead
                            ' Free, unsigned or malformed records return Nothing and leave their
                            ' slot in entries empty.
                            Dim entry = ParseRecord(chunkBuf, offset, recSize, globalRecordIndex)
                            If entry IsNot Nothing Then
                                ' Storing by record number lets BuildTree find a parent with a
                                ' direct array lookup.
                                entries(CInt(globalRecordIndex)) = entry
                                validCount += 1
                            End If
                            globalRecordIndex += 1
                            offset += recSize
                            progressCounter += 1

                            ' Fires every 50,000 records, for example after records 50000 and
                            ' 100000. BytesScanned is not tracked in this phase.
                            If progressCounter Mod 50000 = 0 AndAlso onProgress IsNot Nothing Then
                                onProgress(New DiskScanProgressDto() With {
                                    .Phase = "Reading MFT",
                                    .FilesScanned = validCount,
                                    .BytesScanned = 0,
                                    .CurrentPath = $"MFT record #{globalRecordIndex:N0}"
                                })
                            End If
                        End While

                        ' Subtracting what was actually read keeps the loop going after a short
                        ' read.
                        bytesLeft -= bytesRead
                    End While
                Next

                ' --- Build tree ---
                Return BuildTree(entries, driveRoot, sw, onProgress)
            End Using
        End Using
    End Function

    ' =========================================================================
    ' Parse a single MFT record from a buffer at the given offset.
    ' Returns Nothing if the record is not in-use or cannot be parsed.
    ' =========================================================================
    Private Function ParseRecord(buf As Byte(), offset As Integer, recSize As Integer,
                                  recordIndex As Long) As MftEntry
        ' Check FILE signature
        If buf(offset + 0) <> &H46 OrElse buf(offset + 1) <> &H49 OrElse
           buf(offset + 2) <> &H4C OrElse buf(offset + 3) <> &H45 Then
            ' Slots without the signature, such as never-used records, are rejected here before
            ' any copy is made.
            Return Nothing
        End If

        ' Copy record into a separate buffer before fixup (fixup modifies in place)
        Dim rec(recSize - 1) As Byte
        ' rec always holds exactly recSize bytes, so every later offset is relative to the record
        ' start.
        Array.Copy(buf, offset, rec, 0, recSize)

        ' Apply fixup
        If Not TryApplyFixup(rec) Then Return Nothing

        ' Record flags at offset 22
        Dim flags As UShort = BitConverter.ToUInt16(rec, 22)
        If (flags And FLAG_IN_USE) = 0 Then Return Nothing ' deleted/free record

        ' Directories get size 0 below, so only file $DATA sizes reach the totals.
        Dim isDirectory As Boolean = (flags And FLAG_DIRECTORY) <> 0

        ' Parse attributes starting at offset 20
        Dim attrOffset As Integer = BitConverter.ToUInt16(rec, 20)

        ' Track best filename (prefer Win32 or POSIX over DOS-only)
        Dim bestName As String = Nothing
        ' Because this starts at the DOS namespace and bestName starts as Nothing, the first
        ' FILE_NAME seen is always taken.
        Dim bestNameNs As Byte = NS_DOS
        ' -1 marks that no parent was found; masked parent references are never negative.
        Dim bestParent As Long = -1
        Dim dataSize As Long = 0
        ' Only the first unnamed $DATA attribute sets dataSize.
        Dim hasData As Boolean = False
        Dim hasAttributeList As Boolean = False
        ' Raw FILETIME. 0 means none was seen and yields DateTime.MinValue.
        Dim modifiedTime As Long = 0

        ' Stops 8 bytes short of the end so the type and length fields can still be read.
        While attrOffset < recSize - 8
            Dim attrType As UInteger = BitConverter.ToUInt32(rec, attrOffset)
            If attrType = ATTR_END Then Exit While

            Dim attrLength As UInteger = BitConverter.ToUInt32(rec, attrOffset + 4)
            ' A zero length would loop forever, and a length that runs past the record means
            ' corrupt data. Either case ends the walk with whatever was found so far.
            If attrLength = 0UI OrElse attrOffset + CLng(attrLength) > recSize Then Exit While

            ' Byte 8 of the attribute header is the non-resident flag and byte 9 the name length
            ' in UTF-16 characters. A nonzero name length marks a named stream.
            Dim nonResidentFlag As Boolean = rec(attrOffset + 8) = 1
            Dim attrNameLen As Byte = rec(attrOffset + 9)

            Select Case attrType
                ' The flag is only noted here. The extension records this attribute lists are not
                ' followed, and the check after the loop uses the flag.
                Case ATTR_ATTRIBUTE_LIST
                    ' Mark records whose attributes span extension records.
                    hasAttributeList = True

                Case ATTR_FILE_NAME
                    If Not nonResidentFlag Then
                        ' FILE_NAME is always resident
                        Dim contentOffset As UShort = BitConverter.ToUInt16(rec, attrOffset + 20)
                        Dim contentStart As Integer = attrOffset + contentOffset
                        ' The low 48 bits are the parent's record number and the high 16 bits a
                        ' sequence number, so a reference of 0x0005000000000005 gives 5.
                        Dim parentFrn As Long = BitConverter.ToInt64(rec, contentStart) And &HFFFFFFFFFFFFL
                        ' The name length in characters is at content offset 64, the namespace at
                        ' 65, and the UTF-16 name itself starts at 66.
                        Dim fnNameLen As Byte = rec(contentStart + 64)
                        Dim fnNamespace As Byte = rec(contentStart + 65)

                        Dim candidateScore As Integer = NsScore(fnNamespace)
                        Dim bestScore As Integer = NsScore(bestNameNs)

                        ' A later name replaces the current one only when it scores strictly
                        ' better. A DOS short name seen first gives way to a Win32 name, but a
                        ' POSIX name after a Win32 one does not.
                        If bestName Is Nothing OrElse candidateScore < bestScore Then
                            ' Read name as UTF-16LE
                            Dim nameByteLen As Integer = fnNameLen * 2
                            ' The name must fit inside the record. A 12-character name needs 24
                            ' bytes from contentStart + 66, otherwise the candidate is ignored.
                            If contentStart + 66 + nameByteLen <= recSize Then
                                bestName = Encoding.Unicode.GetString(rec, contentStart + 66, nameByteLen)
                                bestParent = parentFrn
                                bestNameNs = fnNamespace
                            End If
                        End If
                    End If

                Case ATTR_STANDARD_INFO
                    If Not nonResidentFlag Then
                        ' Modification time at offset 8 of the attribute content
                        Dim contentOffset As UShort = BitConverter.ToUInt16(rec, attrOffset + 20)
                        Dim contentStart As Integer = attrOffset + contentOffset
                        ' This is the 8-byte FILETIME at content offset 8 of the attribute (0 is
                        ' creation, 16 the record change, 24 last access); it becomes Modified.
                        modifiedTime = BitConverter.ToInt64(rec, contentStart + 8)
                    End If

                Case ATTR_DATA
                    ' Take the primary (unnamed) data stream
                    If attrNameLen = 0 AndAlso Not hasData Then
                        ' Non-resident headers keep the real data size as 8 bytes at offset 48.
                        ' Resident ones hold a 4-byte content length at offset 16.
                        If nonResidentFlag Then
                            ' DataReal (actual content size) at offset 48
                            dataSize = BitConverter.ToInt64(rec, attrOffset + 48)
                        Else
                            ' Resident: ContentSize at offset 16
                            dataSize = BitConverter.ToUInt32(rec, attrOffset + 16)
                        End If
                        hasData = True
                    End If
            End Select

            ' attrLength was already checked to fit in the record, so CInt cannot overflow.
            attrOffset += CInt(attrLength)
        End While

        ' No filename found -> can't include this entry
        If bestName Is Nothing Then Return Nothing
        If bestParent < 0 Then Return Nothing

        ' Skip records that have an ATTR_LIST (extension records)
        ' We can't accurately resolve their full path/size in a single-pass MFT scan.
        If hasAttributeList AndAlso Not isDirectory AndAlso Not hasData Then
            ' Has attribute list but no DATA attribute found -> multi-extent or ADS
            Return Nothing
        End If

        Dim modifiedDt As DateTime = DateTime.MinValue
        ' FILETIME values out of range for DateTime make FromFileTimeUtc throw, and the empty
        ' Catch keeps MinValue.
        If modifiedTime > 0 Then
            Try
                modifiedDt = DateTime.FromFileTimeUtc(modifiedTime).ToLocalTime()
            Catch
            End Try
        End If

        Return New MftEntry() With {
            .Index = recordIndex,
            .Parent = bestParent,
            .Name = bestName,
            .Size = If(isDirectory, 0, dataSize),
            .IsDir = isDirectory,
            .Modified = modifiedDt
        }
    End Function

    ' Namespace priority: lower = higher priority (Win32=0, then POSIX, DOS)
    Private Function NsScore(ns As Byte) As Integer
        ' Win32 and the combined Win32/DOS name tie at 0. Unknown namespace values score 3, so
        ' such a name is kept only when it came first.
        Select Case ns
            Case NS_WIN32, NS_WIN32_DOS : Return 0
            Case NS_POSIX : Return 1
            Case NS_DOS : Return 2
            Case Else : Return 3
        End Select
    End Function

    ' =========================================================================
    ' Apply NTFS fixup (update sequence) to a mutable record buffer.
    ' TryApplyFixup modifies rec in place. Returns True on success.
    ' =========================================================================
    Private Sub ApplyFixup(rec As Byte())
        TryApplyFixup(rec)
    End Sub

    ''' <summary>
    ''' Undoes the update sequence in place. The array's offset is at record offset 4 and its entry
    ''' count at 6, and every 512-byte block must end with the check value before its saved bytes
    ''' are put back. A mismatch in any block, or an array that does not fit, rejects the whole
    ''' record; blocks restored before the mismatch stay changed.
    ''' </summary>
    Private Function TryApplyFixup(rec As Byte()) As Boolean
        Dim usaOffset As Integer = BitConverter.ToUInt16(rec, 4)
        Dim usaCount As Integer = BitConverter.ToUInt16(rec, 6)

        ' Fewer than two entries leaves no block to restore.
        If usaCount < 2 Then Return False
        ' The whole array must lie inside the buffer before any entry is read.
        If usaOffset + usaCount * 2 > rec.Length Then Return False

        ' The first array entry is the check value itself, so a 1024-byte record has usaCount 3
        ' and two 512-byte blocks to restore.
        Dim numSectors = usaCount - 1
        ' NTFS protects every 512-byte block, whatever the volume's sector size, so the stride
        ' is fixed; on a 4096-byte-sector volume a 4096-byte record has usaCount 9.
        If numSectors * NTFS_FIXUP_STRIDE > rec.Length Then Return False

        Dim usa0 = rec(usaOffset)
        Dim usa1 = rec(usaOffset + 1)

        For i As Integer = 0 To numSectors - 1
            ' The last two bytes of each 512-byte block hold the update sequence number on disk;
            ' these are offsets 510 and 1022 of a 1024-byte record.
            Dim sectorEnd = (i + 1) * NTFS_FIXUP_STRIDE - 2
            If rec(sectorEnd) <> usa0 OrElse rec(sectorEnd + 1) <> usa1 Then Return False
            ' Entry i + 1 holds block i's original two bytes. For i = 1, the bytes at usaOffset +
            ' 4 and + 5 go back to offsets 1022 and 1023.
            rec(sectorEnd) = rec(usaOffset + 2 + i * 2)
            rec(sectorEnd + 1) = rec(usaOffset + 3 + i * 2)
        Next

        Return True
    End Function

    ' =========================================================================
    ' Parse $DATA attribute data runs from MFT record 0.
    ' =========================================================================
    Private Function ParseDataRuns(rec As Byte(), recSize As Integer) As List(Of DataRun)
        ' As in ParseRecord, the first attribute's offset sits in the record header at offset 20.
        Dim attrOffset As Integer = BitConverter.ToUInt16(rec, 20)

        While attrOffset < recSize - 8
            Dim attrType As UInteger = BitConverter.ToUInt32(rec, attrOffset)
            If attrType = ATTR_END Then Exit While

            Dim attrLength As UInteger = BitConverter.ToUInt32(rec, attrOffset + 4)
            If attrLength = 0UI Then Exit While

            ' Takes the first non-resident $DATA attribute, since a resident one has no run list.
            If attrType = ATTR_DATA AndAlso rec(attrOffset + 8) = 1 Then
                ' Offset 32 of a non-resident header points to the run list, which extends to the
                ' end of the attribute.
                Dim runOffset As UShort = BitConverter.ToUInt16(rec, attrOffset + 32)
                Dim runStart As Integer = attrOffset + runOffset
                Dim runEnd As Integer = attrOffset + CInt(attrLength)
                Return DecodeRunList(rec, runStart, runEnd)
            End If

            attrOffset += CInt(attrLength)
        End While

        ' Without a non-resident $DATA attribute, TryScanCore gives up.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each run starts with a header byte. Its low nibble is the byte count of the length field and
    ''' its high nibble that of the offset field, and offsets are signed deltas from the previous
    ''' run's LCN. Bytes 31 40 00 00 0C give a 64-cluster run starting at cluster 0x0C0000 = 786432.
    ''' </summary>
    Private Function DecodeRunList(buf As Byte(), startPos As Integer, endPos As Integer) As List(Of DataRun)
        Dim runs As New List(Of DataRun)
        Dim lcn As Long = 0
        Dim i As Integer = startPos

        While i < endPos
            Dim header As Byte = buf(i)
            If header = 0 Then Exit While

            Dim lenSize As Integer = header And &HF
            Dim offSize As Integer = (header >> 4) And &HF
            i += 1

            ' A run needs a length field, and no field may exceed the 8 bytes of a Long.
            If lenSize < 1 OrElse lenSize > 8 OrElse offSize > 8 Then
                Return Nothing
            End If

            ' Both fields must lie before endPos, or the whole list is rejected.
            If i + lenSize + offSize > endPos Then
                Return Nothing
            End If

            ' Read run length (unsigned)
            Dim length As Long = ReadVarLong(buf, i, lenSize, isSigned:=False)
            i += lenSize

            ' Read run offset delta (signed)
            Dim delta As Long = 0
            If offSize > 0 Then
                delta = ReadVarLong(buf, i, offSize, isSigned:=True)
                i += offSize
            End If

            ' A run without an offset field is sparse. lcn is left as is, so the next delta still
            ' counts from the last real run.
            If offSize = 0 Then
                ' Sparse run
                runs.Add(New DataRun() With {.Lcn = -1, .Clusters = length})
            Else
                ' Deltas can be negative when a run lies before the previous one on disk.
                lcn += delta
                runs.Add(New DataRun() With {.Lcn = lcn, .Clusters = length})
            End If
        End While

        Return runs
    End Function

    ''' <summary>
    ''' Reads size bytes at pos as a little-endian number.
    ''' </summary>
    Private Function ReadVarLong(buf As Byte(), pos As Integer, size As Integer, isSigned As Boolean) As Long
        Dim val As Long = 0
        For i As Integer = 0 To size - 1
            val = val Or CLng(buf(pos + i)) << (8 * i)
        Next
        ' Sign-extend for signed values
        If isSigned AndAlso size > 0 AndAlso size < 8 AndAlso (buf(pos + size - 1) And &H80) <> 0 Then
            ' Fills the bits above the field with ones. Bytes FF FF with size 2 give 0xFFFF, and
            ' the mask -1 << 16 then makes it -1. An 8-byte field is already full width.
            Dim mask As Long = (-1L) << (8 * size)
            val = val Or mask
        End If
        Return val
    End Function

    ' =========================================================================
    ' Read exactly `length` bytes from stream at the given byte offset.
    ' =========================================================================
    Private Function ReadAt(stream As FileStream, position As Long, length As Integer) As Byte()
        ' Seek errors, read errors and a stream that ends early all give Nothing.
        Try
            stream.Position = position
            Dim buf(length - 1) As Byte
            Dim totalRead As Integer = 0
            ' Unlike the single boot-sector read, this repeats Read until length bytes arrive.
            While totalRead < length
                Dim n = stream.Read(buf, totalRead, length - totalRead)
                If n <= 0 Then Return Nothing
                totalRead += n
            End While
            Return buf
        Catch
            Return Nothing
        End Try
    End Function

    ' =========================================================================
    ' Build ScanNode tree from parsed MftEntry array, then rollup.
    ' =========================================================================
    Private Function BuildTree(entries As MftEntry(), driveRoot As String,
                                sw As Stopwatch, onProgress As Action(Of DiskScanProgressDto)) As DiskAnalyzer.CachedScan
        ' Reported once, with zero counts, before tree building starts.
        If onProgress IsNot Nothing Then
            onProgress(New DiskScanProgressDto() With {
                .Phase = "Building tree",
                .FilesScanned = 0,
                .BytesScanned = 0,
                .CurrentPath = ""
            })
        End If

        ' Create ScanNode for each valid entry
        For i As Integer = 0 To entries.Length - 1
            Dim e = entries(i)
            If e Is Nothing Then Continue For
            ' Only directories get a Children list. Files keep Nothing, which Rollup and
            ' CollectTop treat as a leaf.
            e.Node = New DiskAnalyzer.ScanNode() With {
                .Name = e.Name,
                .IsFolder = e.IsDir,
                .Size = If(e.IsDir, 0, e.Size),
                .Modified = e.Modified,
                .Children = If(e.IsDir, New List(Of DiskAnalyzer.ScanNode)(), Nothing)
            }
        Next

        ' Find root node (MFT record index 5)
        If ROOT_MFT_INDEX >= entries.Length Then Return Nothing
        Dim rootEntry = entries(ROOT_MFT_INDEX)
        ' Without a parsed root record there is nothing to hang the tree on.
        If rootEntry Is Nothing Then Return Nothing
        rootEntry.Node.Name = driveRoot

        ' Wire parent-child
        For i As Integer = 0 To entries.Length - 1
            ' The NTFS root lists itself as its parent. Adding it to its own Children would make
            ' Rollup and CollectTop recurse forever.
            If i = ROOT_MFT_INDEX Then Continue For
            Dim e = entries(i)
            If e Is Nothing Then Continue For
            If e.Parent >= 0 AndAlso e.Parent < entries.Length Then
                Dim parentEntry = entries(CInt(e.Parent))
                ' An entry whose parent slot is empty, out of range or not a directory stays
                ' detached. Because Rollup and CollectTop start at the root, it is left out of
                ' every total.
                If parentEntry IsNot Nothing AndAlso parentEntry.IsDir Then
                    parentEntry.Node.Children.Add(e.Node)
                    e.Node.Parent = parentEntry.Node
                End If
            End If
        Next

        ' Rollup folder sizes bottom-up
        Dim stats = New ScanStats()
        ' Rollup adds onto node sizes, so it must run exactly once on a freshly built tree, where
        ' folder sizes start at 0.
        Rollup(rootEntry.Node, stats)

        ' Collect top files and folders
        Dim topFiles = New TopFilesHeap(DiskAnalyzer.MaxTopFiles)
        Dim topFolders = New TopFilesHeap(DiskAnalyzer.MaxTopFolders)
        ' Runs after Rollup so the folder sizes offered to the heap are final.
        CollectTop(rootEntry.Node, topFiles, topFolders)

        sw.Stop()
        ' One timestamp serves both ScannedAt and LastAccessed.
        Dim now = DateTime.UtcNow
        Return New DiskAnalyzer.CachedScan() With {
            .Drive = driveRoot,
            .Root = rootEntry.Node,
            .TopFiles = topFiles.Snapshot(),
            .TopFolders = topFolders.Snapshot(),
            .TotalFiles = stats.Files,
            .TotalBytes = stats.Bytes,
            .TotalFolders = stats.Folders,
            .DurationMs = sw.ElapsedMilliseconds,
            .ScanMethod = "MFT",
            .ScannedAt = now,
            .LastAccessed = now
        }
    End Function

    ' =========================================================================
    ' Recursively roll up folder sizes and counts.
    ' =========================================================================
    Private Sub Rollup(node As DiskAnalyzer.ScanNode, stats As ScanStats)
        ' Subfolders are rolled up before being added to their parent (post-order)
        If node.Children IsNot Nothing Then
            For Each child In node.Children
                If child.IsFolder Then
                    ' Recursion depth equals folder nesting depth.
                    Rollup(child, stats)
                    node.Size += child.Size
                    node.FileCount += child.FileCount
                    ' A folder counts itself plus its subfolders, so a child with 2 subfolders
                    ' adds 3.
                    node.FolderCount += child.FolderCount + 1
                    ' stats counts folders below the root but never the root itself. stats.Bytes
                    ' sums file sizes only.
                    stats.Folders += 1
                Else
                    node.Size += child.Size
                    node.FileCount += 1
                    stats.Files += 1
                    stats.Bytes += child.Size
                End If
            Next
        End If
    End Sub

    ' =========================================================================
    ' Collect largest files and folders into top-K heaps.
    ' =========================================================================
    Private Sub CollectTop(node As DiskAnalyzer.ScanNode, topFiles As TopFilesHeap, topFolders As TopFilesHeap)
        ' Files have no Children list, so the recursion ends here.
        If node.Children Is Nothing Then Return
        For Each child In node.Children
            If child.IsFolder Then
                CollectTop(child, topFiles, topFolders)
                ' The null-conditional call lets a caller pass Nothing for either heap. The root
                ' itself is never offered.
                topFolders?.TryAdd(child)
            Else
                topFiles?.TryAdd(child)
            End If
        Next
    End Sub

End Module
