Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public MustInherit Class ScreenCapture

    ''' <summary>One display monitor as GDI lists it.</summary>
    Public Class MonitorInfo
        ''' <summary>1-based position in EnumDisplayMonitors order.</summary>
        Public Property Index As Integer
        ''' <summary>GDI device name, e.g. "\\.\DISPLAY2".</summary>
        Public Property DeviceName As String
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property IsPrimary As Boolean
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure MONITORINFOEX
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szDevice As String
    End Structure

    Private Const MONITORINFOF_PRIMARY As Integer = 1

    Private Delegate Function MonitorEnumProc(hMonitor As IntPtr, hdcMonitor As IntPtr, lprcMonitor As IntPtr, dwData As IntPtr) As Boolean

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function EnumDisplayMonitors(hdc As IntPtr, lprcClip As IntPtr, lpfnEnum As MonitorEnumProc, dwData As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetMonitorInfoW", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
    Private Shared Function GetMonitorInfoW(hMonitor As IntPtr, ByRef lpmi As MONITORINFOEX) As Boolean
    End Function

    ''' <summary>The monitors of the desktop in GDI (EnumDisplayMonitors) order, Index 1-based.</summary>
    Public Shared Function GetMonitors() As List(Of MonitorInfo)
        Dim monitors As New List(Of MonitorInfo)()
        Dim callback As MonitorEnumProc =
            Function(hMonitor As IntPtr, hdcMonitor As IntPtr, lprcMonitor As IntPtr, dwData As IntPtr) As Boolean
                Dim info As New MONITORINFOEX With {.cbSize = Marshal.SizeOf(GetType(MONITORINFOEX))}
                If GetMonitorInfoW(hMonitor, info) Then
                    monitors.Add(New MonitorInfo With {
                        .Index = monitors.Count + 1,
                        .DeviceName = info.szDevice,
                        .X = info.rcMonitor.Left,
                        .Y = info.rcMonitor.Top,
                        .Width = info.rcMonitor.Right - info.rcMonitor.Left,
                        .Height = info.rcMonitor.Bottom - info.rcMonitor.Top,
                        .IsPrimary = (info.dwFlags And MONITORINFOF_PRIMARY) <> 0})
                End If
                Return True
            End Function
        If Not EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, callback, IntPtr.Zero) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
        GC.KeepAlive(callback)
        Return monitors
    End Function
End Class
