Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Desktop and session helpers of the Session 0 agent: which desktop receives input now, and
''' starting a process in a session's interactive desktop with the agent's own token.
''' </summary>
''' <remarks>
''' OpenInputDesktop, GetUserObjectInformationW and CloseDesktop are declared here once and
''' shared with DesktopManager.
''' </remarks>
Module SessionLauncher

    Private Const UOI_NAME As Integer = 2
    Private Const DESKTOP_READOBJECTS As UInteger = &H1UI
    Private Const MAXIMUM_ALLOWED As UInteger = &H2000000UI
    Private Const SecurityImpersonation As Integer = 2   ' SECURITY_IMPERSONATION_LEVEL
    Private Const TokenPrimary As Integer = 1            ' TOKEN_TYPE
    Private Const TokenSessionId As Integer = 12         ' TOKEN_INFORMATION_CLASS
    Private Const CREATE_NO_WINDOW As UInteger = &H8000000UI

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure STARTUPINFO
        Public cb As Integer
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Integer
        Public dwY As Integer
        Public dwXSize As Integer
        Public dwYSize As Integer
        Public dwXCountChars As Integer
        Public dwYCountChars As Integer
        Public dwFillAttribute As Integer
        Public dwFlags As Integer
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As Integer
        Public dwThreadId As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Friend Function OpenInputDesktop(dwFlags As UInteger, fInherit As Boolean, dwDesiredAccess As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Friend Function CloseDesktop(hDesktop As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' pvInfo may be Nothing (marshalled as NULL) to ask only for the size in lpnLengthNeeded.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetUserObjectInformationW(hObj As IntPtr, nIndex As Integer, pvInfo As Byte(), nLength As UInteger, ByRef lpnLengthNeeded As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Function DuplicateTokenEx(hExistingToken As IntPtr, dwDesiredAccess As UInteger, lpTokenAttributes As IntPtr,
                                      impersonationLevel As Integer, tokenType As Integer, ByRef phNewToken As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Function SetTokenInformation(hToken As IntPtr, tokenInformationClass As Integer, ByRef tokenInformation As Integer,
                                         tokenInformationLength As Integer) As Boolean
    End Function

    ''' <summary>
    ''' lpCommandLine is a StringBuilder because CreateProcessW may write into the buffer; a
    ''' String could be passed as a pointer into the immutable managed string.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function CreateProcessAsUserW(hToken As IntPtr, lpApplicationName As String, lpCommandLine As StringBuilder,
                                          lpProcessAttributes As IntPtr, lpThreadAttributes As IntPtr, bInheritHandles As Boolean,
                                          dwCreationFlags As UInteger, lpEnvironment As IntPtr, lpCurrentDirectory As String,
                                          ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Name of the desktop that receives user input now: "Default" for the user's desktop,
    ''' "Winlogon" for the lock, logon and UAC secure desktop, "Screen-saver" and so on.
    ''' Throws Win32Exception when the input desktop cannot be opened or read (for example an
    ''' account without access to the Winlogon desktop).
    ''' </summary>
    Public Function GetActiveDesktopName() As String
        Dim hDesktop = OpenInputDesktop(0, False, DESKTOP_READOBJECTS)
        If hDesktop = IntPtr.Zero Then Throw New Win32Exception(Marshal.GetLastWin32Error(), "OpenInputDesktop failed")
        Try
            Return GetDesktopName(hDesktop)
        Finally
            CloseDesktop(hDesktop)
        End Try
    End Function

    ''' <summary>
    ''' The name of a desktop handle (GetUserObjectInformationW, UOI_NAME). Throws Win32Exception
    ''' on failure.
    ''' </summary>
    Friend Function GetDesktopName(hDesktop As IntPtr) As String
        Dim needed As UInteger = 0
        ' The first call only reports the size in bytes, terminating NUL included.
        GetUserObjectInformationW(hDesktop, UOI_NAME, Nothing, 0, needed)
        If needed = 0 Then Throw New Win32Exception(Marshal.GetLastWin32Error(), "GetUserObjectInformationW(UOI_NAME) failed")
        Dim buffer(CInt(needed) - 1) As Byte
        If Not GetUserObjectInformationW(hDesktop, UOI_NAME, buffer, needed, needed) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error(), "GetUserObjectInformationW(UOI_NAME) failed")
        End If
        Return Encoding.Unicode.GetString(buffer).TrimEnd(ChrW(0))
    End Function

    ''' <summary>
    ''' Starts <paramref name="commandLine"/> in WTS session <paramref name="sessionId"/> with a
    ''' primary copy of the agent's own (LocalSystem) token moved into that session, on its
    ''' "winsta0\default" desktop, with the agent's environment and no console window. So the
    ''' helper can open the Winlogon desktop, capture the login screen when nobody is logged on,
    ''' and write to the agent's log. The caller must be LocalSystem (setting TokenSessionId needs
    ''' SE_TCB_NAME).
    ''' </summary>
    ''' <param name="sessionId">A session id as WtsSessionFinder.FindCaptureSession returns it.</param>
    ''' <param name="commandLine">Full command line, executable path quoted when it has spaces.</param>
    ''' <returns>
    ''' The started process. Its handle is opened before the launch handles are closed, so
    ''' HasExited and ExitCode stay readable after the process ends.
    ''' </returns>
    ''' <exception cref="Win32Exception">A Win32 call failed; the message names the call.</exception>
    Public Function LaunchInUserSession(sessionId As Integer, commandLine As String) As Process
        If sessionId < 0 Then Throw New ArgumentOutOfRangeException(NameOf(sessionId), sessionId, "No user session to launch into")

        Dim primaryToken As IntPtr = IntPtr.Zero
        Dim pi As New PROCESS_INFORMATION()
        Try
            ' CreateProcessAsUser needs a primary token, and this copy's session id can be changed.
            Using self = Security.Principal.WindowsIdentity.GetCurrent()
                If Not DuplicateTokenEx(self.Token, MAXIMUM_ALLOWED, IntPtr.Zero, SecurityImpersonation, TokenPrimary, primaryToken) Then
                    Throw New Win32Exception(Marshal.GetLastWin32Error(), "DuplicateTokenEx failed")
                End If
            End Using
            If Not SetTokenInformation(primaryToken, TokenSessionId, sessionId, 4) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error(), $"SetTokenInformation(TokenSessionId {sessionId}) failed")
            End If

            Dim si As New STARTUPINFO()
            si.cb = Marshal.SizeOf(Of STARTUPINFO)()
            si.lpDesktop = "winsta0\default"
            If Not CreateProcessAsUserW(primaryToken, Nothing, New StringBuilder(commandLine), IntPtr.Zero, IntPtr.Zero, False,
                                        CREATE_NO_WINDOW, IntPtr.Zero, Nothing, si, pi) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error(), "CreateProcessAsUserW failed")
            End If

            Program.InternalLog($"[SessionLauncher] Started pid {pi.dwProcessId} in session {sessionId}")
            ' Looked up while pi.hProcess is still open, so the id cannot be reused meanwhile.
            Dim started = Process.GetProcessById(pi.dwProcessId)
            ' Opens the Process object's own handle now, before pi.hProcess is closed.
            Dim ownHandle = started.SafeHandle
            Return started
        Finally
            If pi.hThread <> IntPtr.Zero Then CloseHandle(pi.hThread)
            If pi.hProcess <> IntPtr.Zero Then CloseHandle(pi.hProcess)
            If primaryToken <> IntPtr.Zero Then CloseHandle(primaryToken)
        End Try
    End Function

End Module
