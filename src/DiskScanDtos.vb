''' <summary>DTO summary of a disk scan.</summary>
Public Class DiskScanSummaryDto
    ''' <summary>
    ''' Defaults to 1 for every newly constructed summary, and callers can overwrite it.
    ''' </summary>
    Public Property ProtocolVersion As Integer = 1
    Public Property Drive As String
    Public Property TotalBytes As Long
    Public Property TotalFiles As Long
    Public Property TotalFolders As Long
    Public Property ScanDurationMs As Long
    Public Property ScanMethod As String
    Public Property ScannedAt As DateTime
    ''' <summary>
    ''' Top of the folder hierarchy. Nodes nest through their Children lists, and each node carries
    ''' its own Size, FileCount and FolderCount.
    ''' </summary>
    Public Property Root As DiskTreeNodeDto
    Public Property TopFiles As List(Of DiskFileItemDto)
    Public Property TopFolders As List(Of DiskTreeNodeDto)
End Class

''' <summary>Folder node.</summary>
Public Class DiskTreeNodeDto
    Public Property Name As String
    Public Property FullPath As String
    Public Property Size As Long
    Public Property FileCount As Long
    Public Property FolderCount As Long
    ''' <summary>
    ''' Nullable, so a folder may carry no modification time.
    ''' </summary>
    Public Property Modified As DateTime?
    Public Property Children As List(Of DiskTreeNodeDto)
    Public Property HasMoreChildren As Boolean
End Class

''' <summary>Individual file entry.</summary>
Public Class DiskFileItemDto
    Public Property Name As String
    Public Property FullPath As String
    Public Property Size As Long
    ''' <summary>
    ''' Nullable for the same reason as the folder node's Modified value.
    ''' </summary>
    Public Property Modified As DateTime?
    Public Property Extension As String
End Class

''' <summary>Folder listing.</summary>
Public Class FolderDetailDto
    Public Property Path As String
    Public Property Subfolders As List(Of DiskTreeNodeDto)
    Public Property Files As List(Of DiskFileItemDto)
    ''' <summary>
    ''' A plain string beside the listing, so a folder result can carry error text next to its
    ''' entries or in place of them.
    ''' </summary>
    Public Property ErrorMessage As String
    Public Property TopFilesAfterRefresh As List(Of DiskFileItemDto)
    Public Property TopFoldersAfterRefresh As List(Of DiskTreeNodeDto)
End Class
