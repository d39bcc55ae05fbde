Imports System.Runtime.InteropServices

Module WtsSessionFinder
    Private Const WTS_INFO_USERNAME As Integer = 5
    Private Const WTSActive As Integer = 0 ' Session is active

    <StructLayout(LayoutKind.Sequential)>
    Private Structure WTS_SESSION_INFO
        Public SessionId As Integer
        <MarshalAs(UnmanagedType.LPStr)>
        Public WinStationName As String
        Public State As Integer
    End Structure

    <DllImport("Wtsapi32.dll", EntryPoint:="WTSEnumerateSessions", SetLastError:=True)>
    Private Function WTSEnumerateSessions(ByVal hServer As IntPtr, ByVal reserved As Integer, ByVal version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Integer
    End Function

    <DllImport("Wtsapi32.dll", EntryPoint:="WTSQuerySessionInformation", SetLastError:=True)>
    Private Function WTSQuerySessionInformation(ByVal hServer As IntPtr, ByVal sessionId As Integer, ByVal infoClass As Integer, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As Integer) As Integer
    End Function

    <DllImport("Wtsapi32.dll", EntryPoint:="WTSFreeMemory")>
    Private Sub WTSFreeMemory(ByVal pMemory As IntPtr)
    End Sub

    <DllImport("kernel32.dll", EntryPoint:="WTSGetActiveConsoleSessionId")>
    Private Function WTSGetActiveConsoleSessionId() As UInteger
    End Function

    ''' <summary>
    ''' Returns the first active session with a non-empty user name, or -1 when enumeration
    ''' fails or none qualifies.
    ''' </summary>
    Public Function FindActiveUserSession() As Integer
        Dim ppSessionInfo As IntPtr = IntPtr.Zero
        Dim pCount As Integer = 0

        Try
            ' Enumerate all sessions on the system
            If WTSEnumerateSessions(IntPtr.Zero, 0, 1, ppSessionInfo, pCount) = 0 OrElse ppSessionInfo = IntPtr.Zero Then
                Return -1
            End If

            Try
                ' Iterate through sessions to find an active user session
                Dim sessionData As WTS_SESSION_INFO
                ' Entries sit back to back in native memory, so each step advances by the
                ' marshaled structure size.
                Dim dataSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                Dim currentSession As IntPtr = ppSessionInfo

                For i As Integer = 0 To pCount - 1
                    sessionData = Marshal.PtrToStructure(Of WTS_SESSION_INFO)(currentSession)

                    ' Check if session is active and has a username
                    If sessionData.State = WTSActive Then
                        Dim userName As String = QuerySessionUserName(sessionData.SessionId)
                        ' Returning here still runs the Finally below, so the session list is
                        ' always freed.
                        If Not String.IsNullOrEmpty(userName) Then
                            ' Found an active session with a logged-in user
                            Return sessionData.SessionId
                        End If
                    End If

                    currentSession = IntPtr.Add(currentSession, dataSize)
                Next
            Finally
                WTSFreeMemory(ppSessionInfo)
            End Try
        Catch
            ' If enumeration fails, fall back to default session
        End Try

        ' Exceptions also end up here, letting FindCaptureSession try the console session
        ' instead.
        Return -1
    End Function

    Public Function FindCaptureSession() As Integer
        Dim activeSession = FindActiveUserSession()
        If activeSession >= 0 Then
            Return activeSession
        End If

        ' Fallback: get active console session ID from kernel
        Dim consoleId = WTSGetActiveConsoleSessionId()
        ' 0xFFFFFFFF means no session is attached to the console; session 0 hosts services,
        ' not a user desktop.
        If consoleId <> UInteger.MaxValue AndAlso consoleId <> 0 Then
            Return CInt(consoleId)
        End If

        Return -1 ' No valid session found
    End Function

    Private Function QuerySessionUserName(ByVal sessionId As Integer) As String
        Dim buffer As IntPtr = IntPtr.Zero
        Dim byteCount As Integer = 0

        Try
            ' Failure and an empty name both give an empty string, so the caller skips the
            ' session either way.
            If WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTS_INFO_USERNAME, buffer, byteCount) = 0 OrElse buffer = IntPtr.Zero Then
                Return ""
            End If

            Try
                Return If(Marshal.PtrToStringAnsi(buffer), "").Trim()
            Finally
                WTSFreeMemory(buffer)
            End Try
        Catch
            Return ""
        End Try
    End Function
End Module
