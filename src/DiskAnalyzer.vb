Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Microsoft.Extensions.Logging

''' <summary>
''' Builds an in-memory file-system tree (`ScanNode`) of a drive on
''' demand so the controller can render its disk usage.  The lifecycle:
''' 
'''   1. StartScan       — full walk (MFT read when possible, otherwise an
'''                        iterative Directory.GetDirectories walk),
'''                        maintains top-N heaps for files and folders, caches
'''                        the result keyed by "C:\".  Streams progress every
'''                        5 000 files.
'''   2. GetSummaryJson  — serves cached tree pruned to N levels deep, plus
'''                        flat top-N lists.
'''   3. RefreshFolder   — re-walks ONE folder's subtree, splices the new
'''                        nodes into the existing cached tree (so its
'''                        ancestors' Size / FileCount / FolderCount stay
'''                        consistent), and returns a small delta to the
'''                        controller.
''' </summary>
Public Module DiskAnalyzer

    ''' <summary>
    ''' Stays Nothing until SetLogger is called. Every use goes through ?., so until then
    ''' logging is skipped.
    ''' </summary>
    Private _logger As ILogger

    ''' <summary>Inject the ILogger so all scan / refresh messages land
    ''' in the agent's log.</summary>
    Public Sub SetLogger(logger As ILogger)
        _logger = logger
    End Sub

    ' === Tunables =====================================================
    Friend Const MaxTopFiles As Integer = 1000
    Friend Const MaxTopFolders As Integer = 500
    Private Const CacheTtlMinutes As Integer = 30
    Private Const ProgressEvery As Integer = 5000

    ' === Singleton state ==============================================
    ' Only one scan or refresh may run at a time across the whole agent.
    ' A new StartScan request while one is in progress is rejected with
    ' a friendly "busy" message so the controller's UX stays consistent
    ' (and so the cache dictionary is never touched from two threads at
    ' once during a long scan).
    Private _currentLock As New Object()
    Private _busy As Boolean = False
    Private _currentCts As CancellationTokenSource
    Private _currentDrive As String
    Private _currentController As String
    Private _currentOperation As String

    ''' <summary>
    ''' Generation counter.  Bumped each time a scan starts; captured by
    ''' StartScan at request time and checked before the cache write at
    ''' completion.  Only the latest-generation result is allowed to
    ''' overwrite `_cache[drive]`, so an overtaken scan never replaces a
    ''' newer one.
    ''' </summary>
    Private _generation As Long = 0

    ' === Cache ========================================================
    Private _cache As New Dictionary(Of String, CachedScan)()
    Private _cacheLock As New Object()

    ''' <summary>
    ''' In-memory snapshot of a completed scan.  Held in `_cache` keyed
    ''' by drive root, e.g. "C:\".  Pruned on a 30-min sliding window
    ''' from LastAccessed.
    ''' </summary>
    Friend Class CachedScan
        Public Property Drive As String
        Public Property Root As ScanNode
        Public Property TopFiles As List(Of ScanNode)
        Public Property TopFolders As List(Of ScanNode)
        Public Property TotalFiles As Long
        Public Property TotalBytes As Long
        Public Property TotalFolders As Long
        Public Property DurationMs As Long
        Public Property ScanMethod As String
        Public Property ScannedAt As DateTime
        Public Property LastAccessed As DateTime
    End Class

    ''' <summary>
    ''' One node in the in-memory tree.  Public so the MFT scan path
    ''' (NtfsMftReader) can populate the cache directly without
    ''' going through the walk code path.  `Parent` is null for the
    ''' scan root; `_fullPathCache` memoises the reconstructed path.
    ''' </summary>
    Public Class ScanNode
        Public Property Name As String
        Public Property IsFolder As Boolean
        Public Property Size As Long
        Public Property FileCount As Long
        Public Property FolderCount As Long
        Public Property Modified As DateTime
        Public Property Parent As ScanNode
        Public Property Children As List(Of ScanNode)
        Private _fullPathCache As String

        ''' <summary>
        ''' The path is memoised on the first call, so renaming a node or changing its Parent
        ''' afterwards leaves the cached value stale. The separator test avoids doubling it
        ''' after a root name such as "C:\", giving "C:\Users" rather than "C:\\Users".
        ''' </summary>
        Public Function FullPath() As String
            If _fullPathCache IsNot Nothing Then Return _fullPathCache
            If Parent Is Nothing Then
                _fullPathCache = Name
            Else
                Dim parentPath = Parent.FullPath()
                If parentPath.EndsWith(Path.DirectorySeparatorChar) Then
                    _fullPathCache = parentPath & Name
                Else
                    _fullPathCache = parentPath & Path.DirectorySeparatorChar & Name
                End If
            End If
            Return _fullPathCache
        End Function

        Public ReadOnly Property Extension As String
            Get
                If IsFolder Then Return ""
                ' Appending "" turns a Nothing result into an empty string before lowercasing;
                ' "Photo.JPG" yields ".jpg".
                Return (Path.GetExtension(Name) & "").ToLowerInvariant()
            End Get
        End Property
    End Class

    ' === Public API: drive selector ============================================================================================================================

    Public Function GetDrivesJson() As String
        Dim drives = DriveInfo.GetDrives().
            Where(Function(d)
                      ' A drive that throws while being queried is dropped, as are drives that
                      ' are not ready and CD-ROMs.
                      Try
                          Return d.IsReady AndAlso d.DriveType <> DriveType.CDRom
                      Catch
                          Return False
                      End Try
                  End Function).
            Select(Function(d)
                       Dim label = ""
                       Dim fs = ""
                       Dim total As Long = 0
                       Dim free As Long = 0
                       ' Each property is read in its own Try, so one failing value falls back
                       ' to "" or 0 without losing the drive.
                       Try : label = d.VolumeLabel : Catch : End Try
                       Try : fs = d.DriveFormat : Catch : End Try
                       Try : total = d.TotalSize : Catch : End Try
                       Try : free = d.AvailableFreeSpace : Catch : End Try
                       Return New With {
                           .Name = d.Name,
                           .Label = label,
                           .Format = fs,
                           .TotalSize = total,
                           .FreeSpace = free,
                           .DriveType = d.DriveType.ToString()}
                   End Function).ToList()
        Return JsonConvert.SerializeObject(drives)
    End Function

    ' === Public API: StartScan ========================================================================================================================

    ''' <summary>
    ''' Kicks off a full scan on a background thread.  `onProgress` is
    ''' called while the scan runs; `onComplete` is called once
    ''' with the summary; `onError` is called on any failure (including
    ''' cancellation) with a user-friendly message.
    ''' </summary>
    Public Sub StartScan(drive As String,
                         controllerConnectionId As String,
                         onProgress As Action(Of DiskScanProgressDto),
                         onComplete As Action(Of DiskScanSummaryDto),
                         onError As Action(Of String))

        ' Checked before NormalizeDriveRoot, which calls Trim and needs a non-null string.
        If String.IsNullOrWhiteSpace(drive) Then
            onError?.Invoke("No drive specified.")
            Return
        End If

        Dim driveRoot = NormalizeDriveRoot(drive)

        Dim cts As CancellationTokenSource
        Dim myGeneration As Long
        SyncLock _currentLock
            ' _busy is shared with RefreshFolder, so a scan is also refused while a refresh
            ' runs. The controller id is cut to its first 8 characters; Math.Min covers ids
            ' shorter than that.
            If _busy Then
                Dim otherCtl = If(String.IsNullOrEmpty(_currentController),
                                  "another controller",
                                  $"controller {_currentController.Substring(0, Math.Min(8, _currentController.Length))}…")
                Dim op = If(_currentOperation, "operation")
                onError?.Invoke($"A {op} of {_currentDrive} is already in progress (started by {otherCtl}).  Cancel it first or wait for it to finish.")
                Return
            End If
            _busy = True
            ' Incremented in the same lock that sets the busy flag, so each started scan gets
            ' a distinct generation.
            _generation += 1
            myGeneration = _generation
            _currentCts = New CancellationTokenSource()
            _currentDrive = driveRoot
            _currentController = controllerConnectionId
            _currentOperation = "scan"
            cts = _currentCts
        End SyncLock

        Task.Run(
            Sub()
                Try
                    ' Two strategies, picked automatically:
                    '
                    ' 1. MFT scan via NtfsMftReader — much faster on big
                    '    drives; returns Nothing when it can't be used.
                    '
                    ' 2. Iterative walk via Directory.GetDirectories — the
                    '    fallback for every other case.
                    Dim cached As CachedScan = Nothing
                    Try
                        ' Returns Nothing when MFT reading can't be used, which falls through
                        ' to WalkScan. Any other exception is logged below and handled the
                        ' same way.
                        cached = NtfsMftReader.TryScan(driveRoot, cts.Token, onProgress)
                        If cached IsNot Nothing Then
                            _logger?.LogInformation(
                                $"DiskAnalyzer: MFT scan of {driveRoot} succeeded " &
                                $"({cached.TotalFiles:N0} files in {cached.DurationMs} ms)")
                        End If
                    Catch ex As OperationCanceledException
                        ' Cancellation is rethrown rather than treated as an MFT failure. A
                        ' cancelled request then reaches the outer handler and reports "Scan
                        ' cancelled." instead of starting the slow walk.
                        Throw
                    Catch ex As Exception
                        _logger?.LogWarning(
                            $"DiskAnalyzer: MFT path threw {ex.GetType().Name}: {ex.Message} — falling back to walk")
                        cached = Nothing
                    End Try

                    If cached Is Nothing Then
                        _logger?.LogInformation($"DiskAnalyzer: Walking {driveRoot} (slow path)")
                        cached = WalkScan(driveRoot, cts.Token, onProgress)
                    End If

                    If cached Is Nothing Then
                        onError?.Invoke("Scan returned no result.")
                        Return
                    End If

                    ' Only cache if our generation is still the latest —
                    ' otherwise a newer scan has overtaken us.
                    SyncLock _cacheLock
                        If myGeneration = _generation Then
                            ' Replaces any earlier scan of the same drive.
                            _cache(driveRoot) = cached
                        Else
                            _logger?.LogInformation(
                                $"DiskAnalyzer: stale scan result for {driveRoot} " &
                                $"(gen {myGeneration} vs current {_generation}) — not cached")
                            Return
                        End If
                    End SyncLock

                    ' The completion summary carries a tree 4 folder levels deep and the full
                    ' top-N caps.
                    onComplete?.Invoke(BuildSummaryDto(cached, maxDepth:=4, topNFiles:=MaxTopFiles, topNFolders:=MaxTopFolders))

                Catch ex As OperationCanceledException
                    onError?.Invoke("Scan cancelled.")
                Catch ex As Exception
                    _logger?.LogWarning($"DiskAnalyzer: scan of {driveRoot} failed: {ex.GetType().Name}: {ex.Message}")
                    onError?.Invoke($"Scan failed: {ex.Message}")
                Finally
                    ' Runs on every exit, including failure, cancellation and a stale result,
                    ' so the busy flag is always released. _currentCts and _currentDrive keep
                    ' their last values until the next operation replaces them.
                    SyncLock _currentLock
                        _busy = False
                        _currentController = Nothing
                        _currentOperation = Nothing
                    End SyncLock
                End Try
            End Sub)
    End Sub

    Public Sub CancelScan()
        SyncLock _currentLock
            ' Cancels whichever operation owns the current source, scan or refresh. The lock
            ' keeps this from reading the field while a new source is being installed.
            _currentCts?.Cancel()
        End SyncLock
    End Sub

    ' === Public API: RefreshFolder ========================================================================================================================


    ''' <summary>
    ''' Re-walks one folder and splices the new subtree into the cached
    ''' tree, propagating Size / FileCount / FolderCount deltas up the
    ''' ancestor chain so the parent totals stay consistent.  Returns a
    ''' JSON-serialised FolderDetailDto with the freshly-scanned subtree
    ''' at depth=1 plus the drive's current top-1000 file list and the
    ''' (now possibly different) top-500 folder list.
    ''' 
    ''' Runs synchronously.  The busy flag ensures only one scan/refresh
    ''' runs at a time; cache mutations happen under _cacheLock.
    ''' </summary>
    Public Function RefreshFolder(drive As String,
                                  folderPath As String,
                                  controllerConnectionId As String,
                                  onProgress As Action(Of DiskScanProgressDto)) As String
        Dim driveRoot = NormalizeDriveRoot(drive)
        Dim detail As New FolderDetailDto With {
            .Path = folderPath,
            .Subfolders = New List(Of DiskTreeNodeDto)(),
            .Files = New List(Of DiskFileItemDto)()
        }

        Dim cts As CancellationTokenSource
        SyncLock _currentLock
            If _busy Then
                Dim op = If(_currentOperation, "operation")
                detail.ErrorMessage = $"A {op} of {_currentDrive} is already in progress.  Wait or cancel it first."
                Return JsonConvert.SerializeObject(detail)
            End If
            _busy = True
            _currentCts = New CancellationTokenSource()
            _currentDrive = driveRoot
            _currentController = controllerConnectionId
            _currentOperation = "refresh"
            cts = _currentCts
        End SyncLock

        Try
            ' Find the CachedScan + the target ScanNode under it.
            Dim scan As CachedScan = Nothing
            SyncLock _cacheLock
                _cache.TryGetValue(driveRoot, scan)
                If scan IsNot Nothing Then scan.LastAccessed = DateTime.UtcNow
            End SyncLock
            If scan Is Nothing Then
                detail.ErrorMessage = $"SCAN_EXPIRED: The scan of {driveRoot} is no longer cached.  Click Scan to refresh."
                Return JsonConvert.SerializeObject(detail)
            End If

            Dim oldNode = ResolveNode(scan.Root, folderPath)
            ' Only folders already in the cached tree are found, so a folder created after the
            ' scan is reported as not found here.
            If oldNode Is Nothing OrElse Not oldNode.IsFolder Then
                detail.ErrorMessage = $"Folder not found in scan: {folderPath}"
                Return JsonConvert.SerializeObject(detail)
            End If

            _logger?.LogInformation($"DiskAnalyzer: refreshing {folderPath}")

            Dim sw = Stopwatch.StartNew()

            ' Build a fresh subtree shaped exactly like the cached one.
            Dim newSubtree As New ScanNode With {
                .Name = oldNode.Name,
                .IsFolder = True,
                .Parent = Nothing,
                .Children = New List(Of ScanNode)()
            }
            Dim nodePath = oldNode.FullPath()
            Try
                ' If the timestamp can't be read, Modified stays MinValue and is later sent as
                ' null.
                newSubtree.Modified = Directory.GetLastWriteTime(nodePath)
            Catch
            End Try

            ' The walk starts at the resolved node's own path, so "" or "C:" for the root walks
            ' the drive root. It fills a detached node whose Parent is Nothing and runs outside
            ' _cacheLock. Readers of the cache keep seeing the old subtree and totals until
            ' the splice below. Both heaps are passed as Nothing; the top-N lists are rebuilt
            ' after the splice. A fresh ScanStats makes progress counts start from zero for
            ' this folder.
            Try
                WalkSubtreeInto(newSubtree, nodePath, cts.Token, onProgress _
                                , topFiles:=Nothing, topFolders:=Nothing, stats:=New ScanStats())
            Catch ex As OperationCanceledException
                detail.ErrorMessage = "Refresh cancelled."
                Return JsonConvert.SerializeObject(detail)
            Catch ex As Exception
                _logger?.LogWarning($"DiskAnalyzer: RefreshFolder({folderPath}) failed: {ex.GetType().Name}: {ex.Message}")
                detail.ErrorMessage = $"Refresh failed: {ex.Message}"
                Return JsonConvert.SerializeObject(detail)
            End Try

            ' Splice + propagate deltas + refresh caches under the lock.
            Dim deltaSize As Long
            Dim deltaFiles As Long
            Dim deltaFolders As Long
            SyncLock _cacheLock
                Dim oldSize As Long = oldNode.Size
                Dim oldFileCount As Long = oldNode.FileCount
                Dim oldFolderCount As Long = oldNode.FolderCount

                ' Only oldNode's contents are replaced. The oldNode object itself stays in its
                ' parent's Children and in the kept top-N lists, so those references remain
                ' valid. Each moved child must be re-pointed from the discarded newSubtree to
                ' oldNode, or its FullPath would resolve through the detached node.
                oldNode.Children = newSubtree.Children
                For Each c In oldNode.Children
                    c.Parent = oldNode
                Next
                oldNode.Size = newSubtree.Size
                oldNode.FileCount = newSubtree.FileCount
                oldNode.FolderCount = newSubtree.FolderCount
                oldNode.Modified = newSubtree.Modified

                ' Deltas carry the change, not the new value, up the tree. Example: a folder
                ' going from 10 GB to 12 GB yields deltaSize = +2 GB, added to every ancestor
                ' and to TotalBytes. A shrinking folder gives a negative delta.
                deltaSize = oldNode.Size - oldSize
                deltaFiles = oldNode.FileCount - oldFileCount
                deltaFolders = oldNode.FolderCount - oldFolderCount

                Dim ancestor = oldNode.Parent
                While ancestor IsNot Nothing
                    ancestor.Size += deltaSize
                    ancestor.FileCount += deltaFiles
                    ancestor.FolderCount += deltaFolders
                    ancestor = ancestor.Parent
                End While

                scan.TotalBytes += deltaSize
                scan.TotalFiles += deltaFiles
                scan.TotalFolders += deltaFolders
                scan.LastAccessed = DateTime.UtcNow

                ' Refresh cached top-N heaps:
                '   1. Drop entries whose FullPath starts with the old
                '      subtree path — those entries' Size / count values
                '      are stale now.  The cached heaps are at most
                '      1 000 (files) + 500 (folders) entries, so a
                '      path-prefix scan is fast.
                '   2. Add every node from the fresh subtree (in full,
                '      not just direct children) back through TryAdd,
                '      so deeply-nested files inside the refreshed
                '      folder can enter the global top-N.
                Dim oldPrefix As String = oldNode.FullPath().
                    TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) &
                    CStr(Path.DirectorySeparatorChar)

                ' The trailing separator makes the prefix match only true descendants. For
                ' "C:\Users\Bob" the prefix is "C:\Users\Bob\", so "C:\Users\Bobby\a.txt" is
                ' kept. oldNode itself and its ancestors don't match the prefix and stay in
                ' the kept lists. They are the same objects updated above, so they re-enter
                ' the heaps carrying their new sizes.
                Dim keptFiles As New List(Of ScanNode)()
                If scan.TopFiles IsNot Nothing Then
                    For Each f In scan.TopFiles
                        If Not f.FullPath().StartsWith(oldPrefix, StringComparison.OrdinalIgnoreCase) Then
                            keptFiles.Add(f)
                        End If
                    Next
                End If
                Dim keptFolders As New List(Of ScanNode)()
                If scan.TopFolders IsNot Nothing Then
                    For Each f In scan.TopFolders
                        If Not f.FullPath().StartsWith(oldPrefix, StringComparison.OrdinalIgnoreCase) Then
                            keptFolders.Add(f)
                        End If
                    Next
                End If

                Dim newFiles As New List(Of ScanNode)()
                Dim newFolders As New List(Of ScanNode)()
                ' oldNode itself is not collected; it returns through keptFolders instead. The
                ' new nodes are taken from oldNode after the splice, so their Parent chains
                ' and FullPath reach the drive root.
                CollectSubtree(oldNode, newFiles, newFolders)

                ' TopFilesHeap is reused for folders. Both heaps start empty and are refilled
                ' from the kept and new entries, capped at MaxTopFiles and MaxTopFolders.
                Dim newTopFiles As New TopFilesHeap(MaxTopFiles)
                Dim newTopFolders As New TopFilesHeap(MaxTopFolders)
                For Each p In keptFiles
                    newTopFiles.TryAdd(p)
                Next
                For Each f In newFiles
                    newTopFiles.TryAdd(f)
                Next
                For Each p In keptFolders
                    newTopFolders.TryAdd(p)
                Next
                For Each f In newFolders
                    newTopFolders.TryAdd(f)
                Next

                scan.TopFiles = newTopFiles.Snapshot()
                scan.TopFolders = newTopFolders.Snapshot()
            End SyncLock

            sw.Stop()
            _logger?.LogInformation(
                $"DiskAnalyzer: refreshed {folderPath} in {sw.ElapsedMilliseconds} ms " &
                $"(Δ size = {deltaSize:N0}, Δ files = {deltaFiles:N0})")

            ' Build the FolderDetailDto OUTSIDE the lock.
            For Each subFolder In oldNode.Children.
                        Where(Function(c) c.IsFolder).
                        OrderByDescending(Function(c) c.Size).ToList()
                ' Subfolders are expanded one level and ordered largest first; files below are
                ' ordered the same way.
                detail.Subfolders.Add(SerializeTree(subFolder, 1))
            Next
            For Each f In oldNode.Children.
                        Where(Function(c) Not c.IsFolder).
                        OrderByDescending(Function(c) c.Size)
                detail.Files.Add(SerializeFile(f))
            Next
            detail.TopFilesAfterRefresh = scan.TopFiles.Select(AddressOf SerializeFile).ToList()
            ' Serialized at depth 0, so each folder entry carries totals without children.
            detail.TopFoldersAfterRefresh = scan.TopFolders.Select(Function(n) SerializeTree(n, 0)).ToList()

            Return JsonConvert.SerializeObject(detail)

        Finally
            SyncLock _currentLock
                _busy = False
                _currentController = Nothing
                _currentOperation = Nothing
            End SyncLock
        End Try
    End Function

    ' === Public API: GetCachedSummary / GetFolderDetail ====================================================================================================

    Public Function GetSummaryJson(drive As String, maxDepth As Integer, topN As Integer) As String
        Dim driveRoot = NormalizeDriveRoot(drive)
        Dim cached As CachedScan = Nothing
        SyncLock _cacheLock
            PruneExpired()
            If _cache.TryGetValue(driveRoot, cached) Then cached.LastAccessed = DateTime.UtcNow
        End SyncLock
        ' Answered with a literal JSON error object rather than a DiskScanSummaryDto.
        If cached Is Nothing Then Return "{""error"":""no cached scan""}"
        ' topN limits only the file list; the folder list is always capped at MaxTopFolders.
        Return JsonConvert.SerializeObject(BuildSummaryDto(cached, maxDepth, topN, MaxTopFolders))
    End Function

    Public Function GetFolderDetailJson(drive As String, path As String, maxDepth As Integer) As String
        Dim driveRoot = NormalizeDriveRoot(drive)
        Dim cached As CachedScan = Nothing
        SyncLock _cacheLock
            PruneExpired()
            If _cache.TryGetValue(driveRoot, cached) Then cached.LastAccessed = DateTime.UtcNow
        End SyncLock

        Dim dto As New FolderDetailDto With {
            .Path = path,
            .Subfolders = New List(Of DiskTreeNodeDto)(),
            .Files = New List(Of DiskFileItemDto)()
        }
        If cached Is Nothing Then
            dto.ErrorMessage = $"SCAN_EXPIRED: The scan of {driveRoot} is no longer cached (agent restarted, or it has been more than {CacheTtlMinutes} minutes since the scan was last used).  Click Scan to refresh."
            Return JsonConvert.SerializeObject(dto)
        End If
        Dim node = ResolveNode(cached.Root, path)
        If node Is Nothing OrElse Not node.IsFolder Then
            dto.ErrorMessage = "Folder not found in scan."
            Return JsonConvert.SerializeObject(dto)
        End If
        If node.Children Is Nothing Then
            ' Nothing to list — return an empty but valid DTO.
            Return JsonConvert.SerializeObject(dto)
        End If

        ' Children are sent in stored order, unlike RefreshFolder, which sorts them by size.
        For Each child In node.Children
            If child.IsFolder Then
                dto.Subfolders.Add(SerializeTree(child, maxDepth))
            Else
                dto.Files.Add(SerializeFile(child))
            End If
        Next
        Return JsonConvert.SerializeObject(dto)
    End Function

    ' === WalkScan: full walk into a CachedScan ====================================================================================================

    ''' <summary>
    ''' Full walk of `driveRoot` (e.g. "C:\").  Builds the tree, maintains
    ''' top-N heaps, streams progress every ProgressEvery files.  All the
    ''' actual work happens in WalkSubtreeInto; this function just sets
    ''' up the root, the heaps, and the stats, then delegates.
    ''' </summary>
    Private Function WalkScan(driveRoot As String,
                              ct As CancellationToken,
                              onProgress As Action(Of DiskScanProgressDto)) As CachedScan
        Dim sw = Stopwatch.StartNew()
        Dim root As New ScanNode With {
            .Name = driveRoot,
            .IsFolder = True,
            .Children = New List(Of ScanNode)()
        }

        Dim topFiles As New TopFilesHeap(MaxTopFiles)
        Dim topFolders As New TopFilesHeap(MaxTopFolders)
        Dim stats As New ScanStats()

        WalkSubtreeInto(root, driveRoot, ct, onProgress, topFiles, topFolders, stats)

        sw.Stop()
        Dim now = DateTime.UtcNow
        Return New CachedScan With {
            .Drive = driveRoot,
            .Root = root,
            .TopFiles = topFiles.Snapshot(),
            .TopFolders = topFolders.Snapshot(),
            .TotalFiles = stats.Files,
            .TotalBytes = stats.Bytes,
            .TotalFolders = stats.Folders,
            .DurationMs = sw.ElapsedMilliseconds,
            .ScanMethod = "Walk",
            .ScannedAt = now,
            .LastAccessed = now
        }
    End Function

    ''' <summary>
    ''' Walk the directory `rootPath` and populate `rootNode` plus all
    ''' descendants.  Updates `topFiles` / `topFolders` heaps (these are
    ''' non-null for a full walk; they are Nothing for a refresh, whose
    ''' caller rebuilds the heaps itself).  Honours ct cancellation
    ''' with ThrowIfCancellationRequested at every iteration.
    ''' 
    ''' Implemented iteratively rather than recursively so that deeply
    ''' nested trees don't exhaust the thread stack; the explicit
    ''' Stack(WalkFrame) lives on the heap.
    ''' 
    ''' How it works: the stack carries (Node, FolderPath, Phase) frames.
    ''' Phase=0 = first visit: re-push the current frame with Phase=1,
    ''' then push the child folders (with Phase=0 themselves) above it and
    ''' add the child files directly to the node, so the Phase=1 visit
    ''' comes AFTER all its descendants finish.
    ''' Phase=1 = post-order: aggregate this folder's totals into
    ''' its parent (so the parent's Size / FileCount / FolderCount
    ''' include this entire subtree) and update the folder top-N heap.
    ''' </summary>
    Private Class WalkFrame
        Public Property Node As ScanNode
        Public Property FolderPath As String
        ''' <summary>0 = first visit (enumerate children).
        ''' 1 = post-order (children all done; aggregate to parent).</summary>
        Public Property Phase As Integer
    End Class

    Friend Sub WalkSubtreeInto(rootNode As ScanNode,
                               rootPath As String,
                               ct As CancellationToken,
                               onProgress As Action(Of DiskScanProgressDto),
                               topFiles As TopFilesHeap,
                               topFolders As TopFilesHeap,
                               stats As ScanStats)

        Dim stack As New Stack(Of WalkFrame)()
        stack.Push(New WalkFrame With {.Node = rootNode, .FolderPath = rootPath, .Phase = 0})

        While stack.Count > 0
            ct.ThrowIfCancellationRequested()
            Dim frame = stack.Pop()

            If frame.Phase = 1 Then
                ' Post-order: aggregate into parent + update top-N folders.
                If frame.Node IsNot rootNode Then
                    If frame.Node.Parent IsNot Nothing Then
                        frame.Node.Parent.Size += frame.Node.Size
                        frame.Node.Parent.FileCount += frame.Node.FileCount
                        ' The +1 counts this folder itself in its parent's FolderCount, on top
                        ' of everything below it. Example: a child holding 2 nested folders
                        ' has FolderCount 2, so its parent gains 3.
                        frame.Node.Parent.FolderCount += (frame.Node.FolderCount + 1)
                    End If
                    topFolders?.TryAdd(frame.Node)
                End If
                Continue While
            End If

            ' Phase 0: first visit — enumerate children.
            ' Re-push us with Phase=1 so we get a second visit AFTER all
            ' descendants (pushed above us on the stack) have completed.
            stack.Push(New WalkFrame With {.Node = frame.Node, .FolderPath = frame.FolderPath, .Phase = 1})

            ' Subfolders: add to the tree and push for their own visit.
            Dim subFolders() As String = Nothing
            ' An unreadable folder (access denied, removed mid-scan) counts as empty rather
            ' than failing the whole walk. The file listing below follows the same rule.
            Try
                subFolders = Directory.GetDirectories(frame.FolderPath)
            Catch
                subFolders = Array.Empty(Of String)()
            End Try
            ' Walking the array backwards and pushing onto a LIFO stack makes subfolders pop
            ' in the order GetDirectories returned them. Children, however, receives them in
            ' reverse of that order.
            For i = subFolders.Length - 1 To 0 Step -1
                Dim subPath = subFolders(i)
                Dim subName As String = Path.GetFileName(subPath)
                Dim subNode As New ScanNode With {
                    .Name = subName,
                    .IsFolder = True,
                    .Parent = frame.Node,
                    .Children = New List(Of ScanNode)()
                }
                Try
                    subNode.Modified = Directory.GetLastWriteTime(subPath)
                Catch
                End Try
                frame.Node.Children.Add(subNode)
                stats.Folders += 1
                stack.Push(New WalkFrame With {.Node = subNode, .FolderPath = subPath, .Phase = 0})
            Next

            ' Direct-children files belong to THIS folder's frame.
            Dim files() As String = Nothing
            Try
                files = Directory.GetFiles(frame.FolderPath)
            Catch
                files = Array.Empty(Of String)()
            End Try
            For Each filePath In files
                ' Checked per file as well as per frame, so a folder with a very large file
                ' list can still be cancelled promptly.
                ct.ThrowIfCancellationRequested()
                Try
                    Dim fi As New FileInfo(filePath)
                    Dim fileNode As New ScanNode With {
                        .Name = fi.Name,
                        .IsFolder = False,
                        .Size = fi.Length,
                        .Modified = fi.LastWriteTime,
                        .Parent = frame.Node
                    }
                    frame.Node.Children.Add(fileNode)
                    frame.Node.Size += fi.Length
                    frame.Node.FileCount += 1
                    topFiles?.TryAdd(fileNode)
                    stats.Files += 1
                    stats.Bytes += fi.Length
                    ' Fires on each exact multiple of ProgressEvery: 5 000, 10 000 and so on.
                    ' stats belongs to one walk, so a refresh counts from zero.
                    If stats.Files Mod ProgressEvery = 0 AndAlso onProgress IsNot Nothing Then
                        onProgress.Invoke(New DiskScanProgressDto With {
                            .Phase = "Walking",
                            .FilesScanned = stats.Files,
                            .BytesScanned = stats.Bytes,
                            .CurrentPath = frame.FolderPath
                        })
                    End If
                Catch
                    ' File vanished or perm-denied — skip it.
                End Try
            Next
        End While
    End Sub

    ' === Internal helpers ===============================================================================================================================

    Private Function NormalizeDriveRoot(drive As String) As String
        ' Accepts "c", "C", "C:", "C:\" — returns "C:\".
        Dim d = drive.Trim()
        If d.Length = 0 Then Return ""
        If d.Length = 1 Then Return d.ToUpperInvariant() & ":\"
        ' Only the first character is kept, so "D:\data" also yields "D:\". Whitespace-only
        ' input returns "".
        Dim letter = d.Substring(0, 1).ToUpperInvariant()
        Return $"{letter}:\"
    End Function

    ''' <summary>Drop cached scans idle for more than CacheTtlMinutes.</summary>
    Private Sub PruneExpired()
        ' Callers must hold _cacheLock. A scan expires once it has been idle for more than
        ' CacheTtlMinutes since LastAccessed. Every read resets LastAccessed, so the window
        ' slides.
        Dim now = DateTime.UtcNow
        Dim stale = _cache.Where(Function(kv) (now - kv.Value.LastAccessed).TotalMinutes > CacheTtlMinutes).
                           Select(Function(kv) kv.Key).
                           ToList()
        For Each k In stale
            _cache.Remove(k)
        Next
    End Sub

    ''' <summary>Find the ScanNode whose FullPath matches `fullPath`.
    ''' Walks the tree case-insensitively, segment-by-segment.  Returns
    ''' Nothing if any segment isn't found (e.g. the folder was added
    ''' since the last scan — the user needs to Scan, not Refresh).</summary>
    Private Function ResolveNode(root As ScanNode, fullPath As String) As ScanNode
        ' An empty path returns the scan root. Example: root "C:\" trims to "C:", and
        ' "C:\Users\Bob\" becomes the segments "Users" and "Bob". At each level the first
        ' child whose name matches case-insensitively wins.
        If String.IsNullOrEmpty(fullPath) Then Return root
        Dim target = fullPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim rootPathTrim = root.Name.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If String.Equals(target, rootPathTrim, StringComparison.OrdinalIgnoreCase) Then Return root
        If Not target.StartsWith(rootPathTrim, StringComparison.OrdinalIgnoreCase) Then Return Nothing

        ' Walk each remaining segment from root.
        Dim remainder = target.Substring(rootPathTrim.Length).TrimStart(Path.DirectorySeparatorChar)
        Dim segments = remainder.Split({Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
        Dim cur = root
        For Each seg In segments
            If cur.Children Is Nothing Then Return Nothing
            cur = cur.Children.FirstOrDefault(Function(c) String.Equals(c.Name, seg, StringComparison.OrdinalIgnoreCase))
            If cur Is Nothing Then Return Nothing
        Next
        Return cur
    End Function

    ' === DTO builders ===================================================================================================================================

    Private Function BuildSummaryDto(scan As CachedScan, maxDepth As Integer, topNFiles As Integer, topNFolders As Integer) As DiskScanSummaryDto
        Dim treeFolders As List(Of DiskTreeNodeDto)
        If scan.TopFolders Is Nothing Then
            treeFolders = New List(Of DiskTreeNodeDto)()
        Else
            ' Folder entries are serialized at depth 0, so each carries its own totals and
            ' HasMoreChildren but no subtree.
            treeFolders = scan.TopFolders.Take(topNFolders).Select(Function(n) SerializeTree(n, 0)).ToList()
        End If
        Return New DiskScanSummaryDto With {
            .ProtocolVersion = 1,
            .Drive = scan.Drive,
            .TotalBytes = scan.TotalBytes,
            .TotalFiles = scan.TotalFiles,
            .TotalFolders = scan.TotalFolders,
            .ScanDurationMs = scan.DurationMs,
            .ScanMethod = scan.ScanMethod,
            .ScannedAt = scan.ScannedAt,
            .Root = SerializeTree(scan.Root, maxDepth),
            .TopFiles = scan.TopFiles.Take(topNFiles).Select(AddressOf SerializeFile).ToList(),
            .TopFolders = treeFolders
        }
    End Function

    ''' <summary>
    ''' depth counts folder levels below this node, and files are never included. At depth 0 the
    ''' node carries no children, only HasMoreChildren. A Modified left at MinValue because its
    ''' timestamp couldn't be read is sent as null.
    ''' </summary>
    Private Function SerializeTree(node As ScanNode, depth As Integer) As DiskTreeNodeDto
        Dim d As New DiskTreeNodeDto With {
            .Name = node.Name,
            .FullPath = node.FullPath(),
            .Size = node.Size,
            .FileCount = node.FileCount,
            .FolderCount = node.FolderCount,
            .Modified = If(node.Modified = DateTime.MinValue, New DateTime?(), node.Modified),
            .Children = New List(Of DiskTreeNodeDto)()
        }
        If Not node.IsFolder OrElse node.Children Is Nothing Then Return d

        Dim orderedKids = node.Children.Where(Function(c) c.IsFolder).
                                      OrderByDescending(Function(c) c.Size).
                                      ToList()
        If depth <= 0 Then
            d.HasMoreChildren = orderedKids.Count > 0
            Return d
        End If
        For Each kid In orderedKids
            d.Children.Add(SerializeTree(kid, depth - 1))
        Next
        Return d
    End Function

    Private Function SerializeFile(node As ScanNode) As DiskFileItemDto
        Return New DiskFileItemDto With {
            .Name = node.Name,
            .FullPath = node.FullPath(),
            .Size = node.Size,
            .Modified = If(node.Modified = DateTime.MinValue, New DateTime?(), node.Modified),
            .Extension = node.Extension
        }
    End Function

    ''' <summary>DFS into `node`'s children (and their children…) and
    ''' append every file to `files` and every folder to `folders`.  Used
    ''' by the post-refresh heap re-build so deeply-nested nodes of the
    ''' refreshed subtree are considered for top-N insertion, without
    ''' re-walking the entire drive.</summary>
    Private Sub CollectSubtree(node As ScanNode, files As List(Of ScanNode), folders As List(Of ScanNode))
        ' Recurses once per folder level. The node passed in is not added itself; only its
        ' descendants are.
        If node Is Nothing OrElse node.Children Is Nothing Then Return
        For Each c In node.Children
            If c.IsFolder Then
                folders.Add(c)
                CollectSubtree(c, files, folders)
            Else
                files.Add(c)
            End If
        Next
    End Sub

End Module
