Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' 视频流 IPC 共享资源（命名 MMF + 事件）的生命周期管理。
''' </summary>
Friend NotInheritable Class VideoIpcHandles
    Implements IDisposable

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Integer
    End Structure

    Private Const PAGE_READWRITE As UInt32 = 4
    Private Const GENERIC_ALL As Integer = &H10000000

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateFileMappingW(hFile As IntPtr, lpAttributes As IntPtr, flProtect As UInt32, dwMaximumSizeHigh As UInt32, dwMaximumSizeLow As UInt32, lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>MMF 名称</summary>
    Public ReadOnly Property MmfName As String

    ''' <summary>IDR 信号事件名称</summary>
    Public ReadOnly Property EventName As String

    ''' <summary>消费回执事件名称</summary>
    Public ReadOnly Property ConsumedEventName As String

    ''' <summary>MMF 实例</summary>
    Public ReadOnly Property Mmf As MemoryMappedFile

    ''' <summary>等待句柄</summary>
    Public ReadOnly Property WaitHandle As Threading.EventWaitHandle

    ''' <summary>消费回执句柄</summary>
    Public ReadOnly Property ConsumedHandle As Threading.EventWaitHandle

    ''' <summary>
    ''' 12 × 1024 × 1024 = 12,582,912 bytes.
    ''' </summary>
    Public Const MmfSize As Long = 12 * 1024 * 1024 ' 12 MB

    ''' <summary>强制关键帧请求事件名</summary>
    Public ReadOnly Property ForceIDREventName As String

    ''' <summary>强制关键帧请求句柄</summary>
    Public ReadOnly Property ForceIDRHandle As Threading.EventWaitHandle

    Private _disposed As Boolean = False

    ''' <summary>
    ''' Private, so only code inside this class can create instances.
    ''' </summary>
    Private Sub New(mmfName As String, eventName As String, consumedEventName As String, forceIDREventName As String,
                    mmf As MemoryMappedFile, waitHandle As Threading.EventWaitHandle,
                    consumedHandle As Threading.EventWaitHandle, forceIDRHandle As Threading.EventWaitHandle)
        Me.MmfName = mmfName
        Me.EventName = eventName
        Me.ConsumedEventName = consumedEventName
        Me.ForceIDREventName = forceIDREventName
        Me.Mmf = mmf
        Me.WaitHandle = waitHandle
        Me.ConsumedHandle = consumedHandle
        Me.ForceIDRHandle = forceIDRHandle
    End Sub

    ''' <summary>
    ''' 构建安全描述符：授权指定用户完全访问。
    ''' </summary>
    ''' <param name="sid">允许访问共享对象的用户 SID。</param>
    Private Shared Function BuildSd(sid As SecurityIdentifier) As Byte()
        ' Capacity 1 holds the single ACE below; any principal not granted here gets no access
        ' through this DACL.
        Dim dacl As New DiscretionaryAcl(False, False, 1)
        dacl.AddAccess(AccessControlType.Allow, sid, GENERIC_ALL, InheritanceFlags.None, PropagationFlags.None)

        ' DiscretionaryAclPresent makes Windows enforce the DACL. Without it, the object would
        ' have no access restriction. Owner, group and SACL are left unset.
        Dim psd As New CommonSecurityDescriptor(False, False,
            ControlFlags.DiscretionaryAclPresent,
            Nothing, Nothing, Nothing, dacl)

        ' The array is sized to exactly BinaryLength so GetBinaryForm fills it from offset 0 with
        ' no slack.
        Dim sdBytes(psd.BinaryLength - 1) As Byte
        psd.GetBinaryForm(sdBytes, 0)
        Return sdBytes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set before any release, so a repeated call returns early even if one of the
        ' releases below throws.
        _disposed = True
        ' Each handle is released in its own Try, so one failure does not leave the remaining
        ' handles open.
        Try
            ForceIDRHandle?.Dispose()
        Catch
        End Try
        Try
            ConsumedHandle?.Dispose()
        Catch
        End Try
        Try
            WaitHandle?.Dispose()
        Catch
        End Try
        Try
            Mmf?.Dispose()
        Catch
        End Try
    End Sub
End Class
