Imports System.ComponentModel
Imports System.IO.MemoryMappedFiles
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32.SafeHandles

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

    ''' <summary>DataReady 事件名称</summary>
    Public ReadOnly Property EventName As String

    ''' <summary>消费回执事件名称</summary>
    Public ReadOnly Property ConsumedEventName As String

    ''' <summary>MMF 实例</summary>
    Public ReadOnly Property Mmf As MemoryMappedFile

    ''' <summary>等待句柄</summary>
    Public ReadOnly Property DataReadyHandle As Threading.EventWaitHandle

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
                    mmf As MemoryMappedFile, dataReadyHandle As Threading.EventWaitHandle,
                    consumedHandle As Threading.EventWaitHandle, forceIDRHandle As Threading.EventWaitHandle)
        Me.MmfName = mmfName
        Me.EventName = eventName
        Me.ConsumedEventName = consumedEventName
        Me.ForceIDREventName = forceIDREventName
        Me.Mmf = mmf
        Me.DataReadyHandle = dataReadyHandle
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

    Private Shared ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    ''' <summary>
    ''' Creates one stream's IPC objects: the named MMF (MmfSize bytes) and the DataReady,
    ''' Consumed and ForceIDR events, all named "Global\RCA_Video_&lt;guid&gt;_..." so that each
    ''' call gets its own.  Only <paramref name="userSid"/> is granted access by the objects'
    ''' DACLs; the creator keeps working through the handles returned here.
    ''' </summary>
    ''' <param name="userSid">Account the video engine helper runs as (the agent's own).</param>
    ''' <remarks>
    ''' All events are auto-reset.  Consumed starts signalled: nothing is unread yet, so the
    ''' helper may write its first frame at once.  Win32 failures propagate to the caller
    ''' (DllNotFoundException / PlatformNotSupportedException where Windows is absent).
    ''' </remarks>
    Friend Shared Function Create(userSid As SecurityIdentifier) As VideoIpcHandles
        Dim baseName = $"Global\RCA_Video_{Guid.NewGuid():N}"
        Dim mmfName = baseName & "_MMF"
        Dim eventName = baseName & "_DataReady"
        Dim consumedEventName = baseName & "_Consumed"
        Dim forceIDREventName = baseName & "_ForceIDR"

        Dim mmf As MemoryMappedFile = Nothing
        Dim dataReadyHandle As Threading.EventWaitHandle = Nothing
        Dim consumedHandle As Threading.EventWaitHandle = Nothing
        Dim forceIDRHandle As Threading.EventWaitHandle = Nothing
        Try
            mmf = CreateMmf(mmfName, userSid)

            Dim eventSecurity As New EventWaitHandleSecurity()
            eventSecurity.AddAccessRule(New EventWaitHandleAccessRule(userSid, EventWaitHandleRights.FullControl, AccessControlType.Allow))
            dataReadyHandle = Threading.EventWaitHandleAcl.Create(False, Threading.EventResetMode.AutoReset, eventName, Nothing, eventSecurity)
            consumedHandle = Threading.EventWaitHandleAcl.Create(True, Threading.EventResetMode.AutoReset, consumedEventName, Nothing, eventSecurity)
            forceIDRHandle = Threading.EventWaitHandleAcl.Create(False, Threading.EventResetMode.AutoReset, forceIDREventName, Nothing, eventSecurity)

            Return New VideoIpcHandles(mmfName, eventName, consumedEventName, forceIDREventName,
                                       mmf, dataReadyHandle, consumedHandle, forceIDRHandle)
        Catch
            ' What was created before the failure is released; the exception goes to the caller.
            forceIDRHandle?.Dispose()
            consumedHandle?.Dispose()
            dataReadyHandle?.Dispose()
            mmf?.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' CreateFileMappingW with the BuildSd descriptor, the returned handle wrapped as a
    ''' MemoryMappedFile.  The handle is wrapped rather than reopened by name, so the creator needs
    ''' no access of its own through the DACL.
    ''' </summary>
    Private Shared Function CreateMmf(name As String, userSid As SecurityIdentifier) As MemoryMappedFile
        Dim sd = BuildSd(userSid)
        Dim sdPin = GCHandle.Alloc(sd, GCHandleType.Pinned)
        Dim saPtr As IntPtr = IntPtr.Zero
        Dim hMap As IntPtr = IntPtr.Zero
        Try
            Dim sa As New SECURITY_ATTRIBUTES()
            sa.nLength = Marshal.SizeOf(Of SECURITY_ATTRIBUTES)()
            sa.lpSecurityDescriptor = sdPin.AddrOfPinnedObject()
            sa.bInheritHandle = 0
            saPtr = Marshal.AllocHGlobal(sa.nLength)
            Marshal.StructureToPtr(sa, saPtr, False)

            ' Backed by the paging file (INVALID_HANDLE_VALUE); the size is split into high and low
            ' 32-bit halves.
            hMap = CreateFileMappingW(INVALID_HANDLE_VALUE, saPtr, PAGE_READWRITE,
                                      CUInt(MmfSize >> 32), CUInt(MmfSize And &HFFFFFFFFL), name)
            If hMap = IntPtr.Zero Then Throw New Win32Exception(Marshal.GetLastWin32Error(), $"CreateFileMappingW('{name}') failed")

            Dim handle As New SafeMemoryMappedFileHandle()
            Marshal.InitHandle(handle, hMap)
            hMap = IntPtr.Zero   ' now owned by the safe handle
            Try
                ' MemoryMappedFile has no public constructor taking a handle; its private one is
                ' the one OpenExisting uses for the handle it opens.
                Dim ctor = GetType(MemoryMappedFile).GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
                                                                     {GetType(SafeMemoryMappedFileHandle)}, Nothing)
                If ctor Is Nothing Then Throw New MissingMethodException(NameOf(MemoryMappedFile), ".ctor(SafeMemoryMappedFileHandle)")
                Return DirectCast(ctor.Invoke({handle}), MemoryMappedFile)
            Catch
                handle.Dispose()
                Throw
            End Try
        Finally
            If hMap <> IntPtr.Zero Then CloseHandle(hMap)
            If saPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(saPtr)
            sdPin.Free()
        End Try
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
            DataReadyHandle?.Dispose()
        Catch
        End Try
        Try
            Mmf?.Dispose()
        Catch
        End Try
    End Sub
End Class
