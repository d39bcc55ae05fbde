Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Keeps the calling thread on the desktop that receives user input ("Default", "Winlogon" for
''' the lock/logon/UAC screen, "Screen-saver"), so that DXGI objects created on this thread
''' capture what is on screen.
''' </summary>
''' <remarks>
''' SetThreadDesktop changes only the calling thread, so every member must be called from the
''' same thread (VideoEngineHost's pipeline thread).  It also fails while the thread owns
''' windows or hooks.
''' </remarks>
Friend Class DesktopManager
    Implements IDisposable

    Private Const GENERIC_ALL As UInteger = &H10000000UI

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetThreadDesktop(hDesktop As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetThreadDesktop(dwThreadId As UInteger) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function GetCurrentThreadId() As UInteger
    End Function

    ''' <summary>The thread's desktop before any switch; owned by the system, never closed here.</summary>
    Private _originalDesktop As IntPtr = IntPtr.Zero
    ''' <summary>The input desktop this class opened and set; closed after the next switch or in Dispose.</summary>
    Private _openedDesktop As IntPtr = IntPtr.Zero
    Private _desktopName As String = ""
    ''' <summary>Last failure text, so a failure repeated on every poll is logged once.</summary>
    Private _lastFailure As String = Nothing

    ''' <summary>Name of the desktop the thread is on ("" while unknown).</summary>
    Public ReadOnly Property CurrentDesktopName As String
        Get
            Return _desktopName
        End Get
    End Property

    ''' <summary>
    ''' Records the thread's own desktop and makes the first switch to the input desktop.  It does
    ''' not throw: a desktop that cannot be opened (no access to Winlogon, no user32) is logged and
    ''' the thread stays where it is.
    ''' </summary>
    Public Sub Initialise()
        Try
            _originalDesktop = GetThreadDesktop(GetCurrentThreadId())
            If _originalDesktop <> IntPtr.Zero Then _desktopName = SessionLauncher.GetDesktopName(_originalDesktop)
        Catch ex As Exception
            Program.InternalLog($"[DesktopManager] Thread desktop unknown — {ex.GetType().Name}: {ex.Message}")
        End Try
        Dim outcome = SwitchToCurrentDesktop()
        Program.InternalLog($"[DesktopManager] Initialised — {outcome}, desktop='{_desktopName}'")
    End Sub

    ''' <summary>
    ''' Moves the thread to the current input desktop.  NoChange when it is already there,
    ''' Switched when the thread moved, Failed when the input desktop could not be opened, named or
    ''' set; on Failed the thread and CurrentDesktopName keep their earlier state.
    ''' </summary>
    Public Function SwitchToCurrentDesktop() As SwitchResult
        Dim hInput As IntPtr = IntPtr.Zero
        Try
            hInput = SessionLauncher.OpenInputDesktop(0, False, GENERIC_ALL)
            If hInput = IntPtr.Zero Then Throw New Win32Exception(Marshal.GetLastWin32Error(), "OpenInputDesktop failed")
            Dim inputName = SessionLauncher.GetDesktopName(hInput)

            If String.Equals(inputName, _desktopName, StringComparison.OrdinalIgnoreCase) Then
                SessionLauncher.CloseDesktop(hInput)
                _lastFailure = Nothing
                Return SwitchResult.NoChange
            End If

            ' The last step that can fail: when it does, the thread is still on its earlier desktop.
            If Not SetThreadDesktop(hInput) Then Throw New Win32Exception(Marshal.GetLastWin32Error(), "SetThreadDesktop failed")

            ' The earlier handle is no longer the thread's desktop, so it can be closed now.
            If _openedDesktop <> IntPtr.Zero Then SessionLauncher.CloseDesktop(_openedDesktop)
            _openedDesktop = hInput
            Program.InternalLog($"[DesktopManager] Thread desktop '{_desktopName}' → '{inputName}'")
            _desktopName = inputName
            _lastFailure = Nothing
            Return SwitchResult.Switched
        Catch ex As Exception
            If hInput <> IntPtr.Zero AndAlso hInput <> _openedDesktop Then
                Try : SessionLauncher.CloseDesktop(hInput) : Catch : End Try
            End If
            Dim failure = $"{ex.GetType().Name}: {ex.Message}"
            If failure <> _lastFailure Then
                Program.InternalLog($"[DesktopManager] Switch failed, staying on '{_desktopName}' — {failure}")
            End If
            _lastFailure = failure
            Return SwitchResult.Failed
        End Try
    End Function

    ''' <summary>Returns the thread to its own desktop and closes the handle this class opened.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _openedDesktop = IntPtr.Zero Then Return
        Try
            ' A desktop still assigned to the thread cannot be closed, so switch back first.
            If _originalDesktop <> IntPtr.Zero Then SetThreadDesktop(_originalDesktop)
            SessionLauncher.CloseDesktop(_openedDesktop)
        Catch
        End Try
        _openedDesktop = IntPtr.Zero
    End Sub
End Class
