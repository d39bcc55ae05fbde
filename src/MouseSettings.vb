Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Manages the Windows "swap primary/secondary mouse buttons" preference.
''' </summary>
''' <remarks>
''' Windows persists the preference per-user in the registry value
''' HKCU\Control Panel\Mouse\SwapMouseButtons ("0" / "1").  The agent reads and
''' writes the active console user's hive via HKU\&lt;SID&gt;.
''' </remarks>
Public Module MouseSettings

    <DllImport("kernel32.dll")>
    Private Function WTSGetActiveConsoleSessionId() As UInteger
    End Function

    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Function WTSQueryUserToken(SessionId As UInteger, ByRef phToken As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Current swap state, or Nothing when it cannot be determined (no
    ''' interactive user, registry unreadable).  Windows reads the value as a
    ''' REG_SZ "0"/"1"; a missing value reads as the default (not swapped).
    ''' </summary>
    Public Function GetSwapped() As Boolean?
        Dim sid = GetActiveUserSid()
        If String.IsNullOrEmpty(sid) Then Return Nothing
        Try
            ' The key is opened read-only; OpenSubKey returns Nothing when the key is absent, for
            ' example when the user's hive is not loaded.
            Using k = Registry.Users.OpenSubKey($"{sid}\Control Panel\Mouse", False)
                If k Is Nothing Then
                    Program.InternalLog($"[MouseSettings] HKU\{sid}\Control Panel\Mouse not present")
                    Return Nothing
                End If
                ' A missing value defaults to "0", so it reads as not swapped.
                Dim v = k.GetValue("SwapMouseButtons", "0")
                ' Anything other than exactly "1" counts as not swapped.
                Return v IsNot Nothing AndAlso v.ToString() = "1"
            End Using
        Catch ex As Exception
            Program.InternalLog($"[MouseSettings] GetSwapped: {ex.GetType().Name}: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Write the swap preference.  Returns True when the registry value was set.
    ''' </summary>
    Public Function SetSwapped(swapped As Boolean) As Boolean
        Dim sid = GetActiveUserSid()
        If String.IsNullOrEmpty(sid) Then
            Program.InternalLog("[MouseSettings] SetSwapped skipped — no interactive user logged on")
            Return False
        End If
        Try
            ' The key is opened writable; an absent key returns Nothing, and denied access throws
            ' into the catch below.
            Using k = Registry.Users.OpenSubKey($"{sid}\Control Panel\Mouse", True)
                If k Is Nothing Then
                    Program.InternalLog($"[MouseSettings] HKU\{sid}\Control Panel\Mouse not writable")
                    Return False
                End If
                ' Stored as REG_SZ to keep the string form Windows uses for this value; a DWORD
                ' would change the value's kind.
                k.SetValue("SwapMouseButtons", If(swapped, "1", "0"), RegistryValueKind.String)
                Return True
            End Using
        Catch ex As Exception
            Program.InternalLog($"[MouseSettings] SetSwapped: {ex.GetType().Name}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SID ("S-1-5-21-...") of the user logged on at the console, or Nothing when no session is
    ''' attached to the console, nobody is logged on there, or the WTS calls fail.  Failures are
    ''' logged and not thrown, since the callers call this outside their Try blocks.
    ''' WTSQueryUserToken needs the LocalSystem account of the service.
    ''' </summary>
    Private Function GetActiveUserSid() As String
        Try
            Dim sessionId = WTSGetActiveConsoleSessionId()
            ' 0xFFFFFFFF means no session is attached to the console.
            If sessionId = UInteger.MaxValue Then Return Nothing
            Dim token As IntPtr = IntPtr.Zero
            ' Fails (ERROR_NO_TOKEN) when no user is logged on in that session.
            If Not WTSQueryUserToken(sessionId, token) Then Return Nothing
            Try
                ' WindowsIdentity duplicates the token, so the original is closed below either way.
                Using identity As New System.Security.Principal.WindowsIdentity(token)
                    Return identity.User?.Value
                End Using
            Finally
                CloseHandle(token)
            End Try
        Catch ex As Exception
            Program.InternalLog($"[MouseSettings] GetActiveUserSid: {ex.GetType().Name}: {ex.Message}")
            Return Nothing
        End Try
    End Function

End Module
