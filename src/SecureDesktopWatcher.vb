' Polls the active desktop name every two seconds on a background task and raises DesktopChanged
' when the name differs, ignoring case, from the last one seen. Start stops any earlier loop, sets
' the baseline and creates a new cancellation source. Stop cancels and disposes that source. An
' optional check, read from the field on each pass, skips a poll whenever it returns false or
' throws.
Imports System.Threading
Imports System.Threading.Tasks

Friend Class SecureDesktopWatcher
    Private _cts As CancellationTokenSource
    Private _lastDesktop As String = ""
    Private _isActiveCheck As Func(Of Boolean)

    Public Event DesktopChanged As Action(Of String)

    Public Sub Start(Optional isActiveCheck As Func(Of Boolean) = Nothing)
        ' Stopping first means a second Start cancels the earlier loop instead of leaving two
        ' loops polling.
        [Stop]()
        _isActiveCheck = isActiveCheck
        Try
            _lastDesktop = SessionLauncher.GetActiveDesktopName()
        Catch
            ' If reading fails, the baseline becomes "Default", so the first poll that returns any
            ' other name raises the event.
            _lastDesktop = "Default"
        End Try

        _cts = New CancellationTokenSource()
        Dim token = _cts.Token
        ' Each loop keeps its own baseline, so a loop still finishing after Stop or a restart
        ' neither compares against the cleared field nor overwrites the new loop's baseline.
        Dim lastDesktop = _lastDesktop

        Task.Run(Async Function()
                     While Not token.IsCancellationRequested
                         Try
                             ' A cancellation during the wait throws here and ends the loop.
                             Await Task.Delay(2000, token)
                         Catch ex As OperationCanceledException
                             Exit While
                         End Try

                         Dim check = _isActiveCheck
                         If check IsNot Nothing Then
                             Dim isActive As Boolean = False
                             Try
                                 ' A check that throws leaves isActive False, so that poll is
                                 ' skipped.
                                 isActive = check()
                             Catch
                             End Try
                             If Not isActive Then
                                 Continue While
                             End If
                         End If
                         Try
                             Dim currentDesktop = SessionLauncher.GetActiveDesktopName()
                             ' An empty name keeps the old baseline, and "default" against
                             ' "Default" raises nothing.
                             If Not String.IsNullOrEmpty(currentDesktop) AndAlso Not currentDesktop.Equals(lastDesktop, StringComparison.OrdinalIgnoreCase) Then
                                 lastDesktop = currentDesktop
                                 ' Handlers run on the thread-pool task, not on the thread that
                                 ' called Start.
                                 RaiseEvent DesktopChanged(currentDesktop)
                             End If
                         Catch
                         End Try
                     End While
                 End Function)
    End Sub

    Public Sub [Stop]()
        Try
            _cts?.Cancel()
            _cts?.Dispose()
        Catch
        End Try
        _cts = Nothing
        _lastDesktop = ""
    End Sub
End Class
