Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json.Linq

''' <summary>
''' Local store-and-forward database for time-series tag samples.
'''
''' Every logged tag value is persisted here first, then forwarded to the
''' central server, then marked sent.
''' </summary>
''' <remarks>
''' The database / table is created on first use, so the agent installer only
''' needs to ensure the SQL instance exists.  All write paths degrade gracefully:
''' if the instance is missing or unreachable the agent logs the fact once and
''' simply skips persistence.
''' </remarks>
Public Module LogStore

    ''' <summary>One historised tag value, ready to persist.</summary>
    Public Class Sample
        Public Property DeviceId As String
        Public Property ItemId As String
        Public Property SampleUtc As Date
        ''' <summary>Value rendered as text (JSON primitive from the bridge); Nothing for no-data rows.</summary>
        Public Property Value As String
        ''' <summary>OPC quality byte (0 = Bad).</summary>
        Public Property Quality As Byte
        ''' <summary>True → forward to central; False → agent-local only (Local mode).</summary>
        Public Property Forward As Boolean
    End Class

    ''' <summary>One unsent row handed to the egress timer.</summary>
    Public Class OutboundSample
        Public Property Id As Long
        Public Property DeviceId As String
        Public Property ItemId As String
        Public Property SampleUtc As Date
        Public Property Value As String
        Public Property Quality As Byte
    End Class

    Private ReadOnly _initLock As New Object()
    Private _ready As Boolean = False              ' set after successful init
    Private _lastError As String = ""              ' throttle repeated failure logging

    ''' <summary>Connection string for the agent's own database, via Windows auth.</summary>
    Private Function DbConnString() As String
        Return $"Data Source={AgentConfig.LocalSqlInstance};Initial Catalog={AgentConfig.LocalSqlDatabase};" &
               "Integrated Security=True;TrustServerCertificate=True;Encrypt=False;Connect Timeout=10"
    End Function

    ''' <summary>Connection string to the instance's master database (used only for CREATE DATABASE).</summary>
    Private Function MasterConnString() As String
        Return $"Data Source={AgentConfig.LocalSqlInstance};Initial Catalog=master;" &
               "Integrated Security=True;TrustServerCertificate=True;Encrypt=False;Connect Timeout=10"
    End Function

    ''' <summary>
    ''' Create the database and table if they don't exist.  Idempotent and cheap
    ''' to call repeatedly; returns True once the store is usable.
    ''' </summary>
    Public Function EnsureReady() As Boolean
        ' After the first success this check skips the lock entirely; the repeat check inside the
        ' lock covers a thread that finished initialising while this one waited.
        If _ready Then Return True

        SyncLock _initLock
            If _ready Then Return True

            Try
                ' 1) Database (may already exist from a previous run or the installer)
                Using cn As New SqlConnection(MasterConnString())
                    cn.Open()
                    Using cmd As SqlCommand = cn.CreateCommand()
                        ' CREATE DATABASE cannot take the name as a parameter, so it is built as
                        ' dynamic SQL; REPLACE doubles any ']' so the name stays inside the
                        ' bracket quoting (a]b becomes [a]]b]).
                        cmd.CommandText = "IF DB_ID(@db) IS NULL EXEC('CREATE DATABASE [' + REPLACE(@db, ']', ']]') + ']')"
                        cmd.Parameters.AddWithValue("@db", AgentConfig.LocalSqlDatabase)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using

                ' 2) Schema inside the agent database
                Using cn As New SqlConnection(DbConnString())
                    cn.Open()
                    Using cmd As SqlCommand = cn.CreateCommand()
                        ' The OBJECT_ID guard makes this safe to rerun. IX_TagSamples_Sent (Sent,
                        ' Id) matches the Sent = 0 ORDER BY Id scan in ReadUnsent and the count in
                        ' CountUnsent.
                        cmd.CommandText =
                            "IF OBJECT_ID('dbo.TagSamples','U') IS NULL" & vbLf &
                            "BEGIN" & vbLf &
                            "    CREATE TABLE dbo.TagSamples (" & vbLf &
                            "        Id        BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY," & vbLf &
                            "        DeviceId  NVARCHAR(50)  NOT NULL," & vbLf &
                            "        ItemId    NVARCHAR(450) NOT NULL," & vbLf &
                            "        SampleUtc DATETIME2     NOT NULL," & vbLf &
                            "        Value     NVARCHAR(MAX) NULL," & vbLf &
                            "        Quality   TINYINT       NOT NULL CONSTRAINT DF_TagSamples_Quality DEFAULT 0," & vbLf &
                            "        Sent      BIT           NOT NULL CONSTRAINT DF_TagSamples_Sent DEFAULT 0" & vbLf &
                            "    );" & vbLf &
                            "    CREATE INDEX IX_TagSamples_Sent ON dbo.TagSamples(Sent, Id);" & vbLf &
                            "    CREATE INDEX IX_TagSamples_DeviceItemTime ON dbo.TagSamples(DeviceId, ItemId, SampleUtc);" & vbLf &
                            "END"
                        cmd.ExecuteNonQuery()
                    End Using
                End Using

                ' Set only after both steps succeed, so any failure leaves it False and the next
                ' call retries from step 1.
                _ready = True
                ' Cleared so a failure after recovery is logged again even if its message matches
                ' the earlier one.
                _lastError = ""
                Program.InternalLog($"[LogStore] Ready — {AgentConfig.LocalSqlInstance}\{AgentConfig.LocalSqlDatabase}")
                Return True

            Catch ex As Exception
                ' Log once per distinct failure cause, then stay silent
                If _lastError <> ex.Message Then
                    _lastError = ex.Message
                    Program.InternalLog($"[LogStore] NOT ready ({AgentConfig.LocalSqlInstance}\{AgentConfig.LocalSqlDatabase}): {ex.Message}")
                End If
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>Bulk-insert a batch of samples.  Safe no-op when the store is unavailable.</summary>
    Public Sub WriteSamples(samples As IReadOnlyList(Of Sample))
        If samples Is Nothing OrElse samples.Count = 0 Then Return
        ' While the store is unavailable the batch is dropped, not queued. Every call retries
        ' init, so each call can wait up to the 10 s connect timeout.
        If Not EnsureReady() Then Return

        Try
            Dim t As New DataTable()
            t.Columns.Add("DeviceId", GetType(String))
            t.Columns.Add("ItemId", GetType(String))
            t.Columns.Add("SampleUtc", GetType(Date))
            t.Columns.Add("Value", GetType(String))
            t.Columns.Add("Quality", GetType(Byte))
            ' Names must match dbo.TagSamples because the bulk mappings are by name; Id is left
            ' out so IDENTITY assigns it.
            t.Columns.Add("Sent", GetType(Boolean))

            For Each s In samples
                Dim itemId = If(s.ItemId, "")
                ' ItemId is NVARCHAR(450); longer ids are cut to fit, so ids sharing their first
                ' 450 characters are stored identically.
                If itemId.Length > 450 Then itemId = itemId.Substring(0, 450)
                ' Local-mode tags (Forward = False) are written already "sent" so the
                ' egress timer never forwards them — they stay in the local store only.
                t.Rows.Add(s.DeviceId, itemId, s.SampleUtc, If(s.Value, CObj(DBNull.Value)), s.Quality, Not s.Forward)
            Next

            ' Any exception here, including a value that does not fit its column, loses the whole
            ' batch; it is logged and not retried.
            Using cn As New SqlConnection(DbConnString())
                cn.Open()
                Using bulk As New SqlBulkCopy(cn)
                    bulk.DestinationTableName = "dbo.TagSamples"
                    For Each col In {"DeviceId", "ItemId", "SampleUtc", "Value", "Quality", "Sent"}
                        bulk.ColumnMappings.Add(col, col)
                    Next
                    bulk.WriteToServer(t)
                End Using
            End Using

        Catch ex As Exception
            Program.InternalLog($"[LogStore] WriteSamples failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Read up to <paramref name="maxRows"/> unsent samples, oldest first.</summary>
    Public Function ReadUnsent(maxRows As Integer) As List(Of OutboundSample)
        Dim rows As New List(Of OutboundSample)()
        If maxRows <= 0 OrElse Not EnsureReady() Then Return rows

        Try
            Using cn As New SqlConnection(DbConnString())
                cn.Open()
                Using cmd As SqlCommand = cn.CreateCommand()
                    cmd.CommandText =
                        "SELECT TOP (@n) Id, DeviceId, ItemId, SampleUtc, Value, Quality " &
                        "FROM dbo.TagSamples WHERE Sent = 0 ORDER BY Id"
                    ' ORDER BY Id gives insertion order, which is oldest first by insert time
                    ' rather than by SampleUtc.
                    cmd.Parameters.AddWithValue("@n", maxRows)
                    Using r As SqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            rows.Add(New OutboundSample With {
                                .Id = r.GetInt64(0),
                                .DeviceId = If(r.IsDBNull(1), "", r.GetString(1)),
                                .ItemId = If(r.IsDBNull(2), "", r.GetString(2)),
                                .SampleUtc = r.GetDateTime(3),
                                .Value = If(r.IsDBNull(4), Nothing, r.GetString(4)),
                                .Quality = r.GetByte(5)
                            })
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Program.InternalLog($"[LogStore] ReadUnsent failed: {ex.Message}")
            ' Partial results are dropped so a read failure returns an empty list, never a
            ' truncated batch.
            rows.Clear()
        End Try

        Return rows
    End Function

    ''' <summary>Flag the given rows as forwarded.  Returns the number of rows updated.</summary>
    Public Function MarkSent(ids As IReadOnlyList(Of Long)) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        If Not EnsureReady() Then Return 0

        Dim total As Integer = 0
        Try
            Using cn As New SqlConnection(DbConnString())
                cn.Open()
                ' Chunk so the parameter list stays well under SQL Server's 2100 cap
                Dim i As Integer = 0
                Do While i < ids.Count
                    ' At most 1000 ids per UPDATE to stay under the parameter cap; 2500 ids run as
                    ' 1000, 1000 and 500.
                    Dim chunk As Integer = Math.Min(1000, ids.Count - i)
                    Using cmd As SqlCommand = cn.CreateCommand()
                        Dim paramNames As New List(Of String)()
                        For k As Integer = 0 To chunk - 1
                            Dim pn = "@p" & k
                            paramNames.Add(pn)
                            cmd.Parameters.AddWithValue(pn, ids(i + k))
                        Next
                        cmd.CommandText = "UPDATE dbo.TagSamples SET Sent = 1 WHERE Id IN (" & String.Join(",", paramNames) & ")"
                        ' Ids already sent or already purged don't count, so the total can be less
                        ' than ids.Count. Each chunk commits on its own; after a mid-way failure
                        ' the earlier chunks stay marked and the total counts only them.
                        total += cmd.ExecuteNonQuery()
                    End Using
                    i += chunk
                Loop
            End Using
        Catch ex As Exception
            Program.InternalLog($"[LogStore] MarkSent failed: {ex.Message}")
        End Try

        Return total
    End Function

    ''' <summary>Count unsent rows still waiting to be forwarded.</summary>
    Public Function CountUnsent() As Long
        If Not EnsureReady() Then Return 0

        Try
            Using cn As New SqlConnection(DbConnString())
                cn.Open()
                Using cmd As SqlCommand = cn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT_BIG(*) FROM dbo.TagSamples WHERE Sent = 0"
                    Dim o = cmd.ExecuteScalar()
                    Return If(o Is Nothing OrElse o Is DBNull.Value, CLng(0), Convert.ToInt64(o))
                End Using
            End Using
        Catch ex As Exception
            Program.InternalLog($"[LogStore] CountUnsent failed: {ex.Message}")
            ' A failure returns 0, which callers cannot tell apart from an empty backlog.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Delete unsent rows older than a cutoff.  Returns the number of rows removed.
    ''' </summary>
    Public Function PurgeUnsentOlderThan(olderThanUtc As Date) As Integer
        If Not EnsureReady() Then Return 0

        Dim total As Integer = 0
        Try
            Using cn As New SqlConnection(DbConnString())
                cn.Open()
                Dim removed As Integer
                Do
                    Using cmd As SqlCommand = cn.CreateCommand()
                        ' These rows are removed without ever being forwarded. Batches of 5000
                        ' keep each delete's transaction small; the loop ends on a short batch, so
                        ' 12000 matching rows run as 5000, 5000 and 2000.
                        cmd.CommandText = "DELETE TOP (5000) FROM dbo.TagSamples WHERE Sent = 0 AND SampleUtc < @cut"
                        cmd.Parameters.AddWithValue("@cut", olderThanUtc)
                        removed = cmd.ExecuteNonQuery()
                    End Using
                    total += removed
                Loop While removed >= 5000
            End Using
        Catch ex As Exception
            Program.InternalLog($"[LogStore] PurgeUnsentOlderThan failed: {ex.Message}")
        End Try

        Return total
    End Function

    ''' <summary>
    ''' Housekeeping: delete sent rows older than a cutoff so the local database
    ''' stays small.  Returns the number of rows removed.
    ''' </summary>
    Public Function PurgeForwarded(olderThanUtc As Date) As Integer
        If Not EnsureReady() Then Return 0

        Dim total As Integer = 0
        Try
            Using cn As New SqlConnection(DbConnString())
                cn.Open()
                Dim removed As Integer
                Do
                    Using cmd As SqlCommand = cn.CreateCommand()
                        ' Same batching as PurgeUnsentOlderThan; after a mid-way failure the
                        ' completed batches stay deleted and are still counted in the return
                        ' value.
                        cmd.CommandText = "DELETE TOP (5000) FROM dbo.TagSamples WHERE Sent = 1 AND SampleUtc < @cut"
                        cmd.Parameters.AddWithValue("@cut", olderThanUtc)
                        removed = cmd.ExecuteNonQuery()
                    End Using
                    total += removed
                Loop While removed >= 5000
            End Using
        Catch ex As Exception
            Program.InternalLog($"[LogStore] PurgeForwarded failed: {ex.Message}")
        End Try

        Return total
    End Function

End Module

''' <summary>
''' One configured LogProfile running on the agent: polls its items at the
''' configured interval through the data-acquisition bridge and pushes the
''' changed values into the local store.
''' </summary>
''' <remarks>
''' The next delay starts when the poll finishes, so a slow cycle simply skips
''' a beat rather than piling up catch-up polls.
''' </remarks>
Friend Class LogJob

    Public ReadOnly Property Profile As LogProfileMsg

    Private ReadOnly _runBridge As Func(Of String(), String, String)
    Private _cts As Threading.CancellationTokenSource

    ''' <summary>Last value stored per item, for deadband change-of-value filtering.</summary>
    Private ReadOnly _last As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(profile As LogProfileMsg, runBridge As Func(Of String(), String, String))
        Me.Profile = profile
        _runBridge = runBridge
    End Sub

    Public Sub Start()
        _cts = New Threading.CancellationTokenSource()
        Dim token = _cts.Token
        ' The token is captured before the task starts, so the loop watches the source that
        ' existed when Start was called.
        Task.Run(Function() RunLoop(token))
    End Sub

    Public Sub [Stop]()
        Try
            ' Before Start, _cts is Nothing and this does nothing.
            _cts?.Cancel()
        Catch
        End Try
    End Sub

    ''' <summary>Parse a readmany response and apply the deadband change-of-value filter.</summary>
    Private Function ParseAndDeadband(json As String, sampleUtc As Date) As List(Of Sample)
        Dim result As New List(Of Sample)()
        Dim token As JToken
        Try
            ' A Nothing response becomes "", which fails to parse, so empty or malformed output
            ' yields no samples.
            token = JToken.Parse(If(json, ""))
        Catch
            Return result
        End Try
        If token Is Nothing Then Return result

        ' An object reply carries no samples; it is logged only when it has an "error" member.
        If token.Type = JTokenType.Object Then
            If token("error") IsNot Nothing Then
                Program.InternalLog($"[Logging] readmany error ({Profile.DeviceId}): {token("error")}")
            End If
            Return result
        End If
        If token.Type <> JTokenType.Array Then Return result

        Dim deadband As Double = Profile.Deadband
        ' Any mode other than "Local", including empty, is forwarded.
        Dim forward = Not String.Equals(Profile.Mode, "Local", StringComparison.OrdinalIgnoreCase)

        For Each entry As JToken In CType(token, JArray)
            Dim itemId = If(entry("ItemId")?.ToString(), "")
            If itemId = "" Then Continue For

            Dim v = entry("Value")
            Dim hasValue = (v IsNot Nothing AndAlso v.Type <> JTokenType.Null)
            Dim valueText As String = If(hasValue, v.ToString(), Nothing)

            ' Change-of-value deadband — only meaningful for numeric tags
            If deadband > 0 AndAlso hasValue Then
                Dim num As Double
                ' InvariantCulture makes "1.5" parse the same on every locale; NumberStyles.Any
                ' also accepts thousands separators, so "1,000" is 1000.
                If Double.TryParse(valueText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, num) Then
                    Dim prev As Double
                    ' The baseline is the last stored value, not the last read. With deadband 0.5
                    ' and baseline 10.0, 10.4 is dropped and 10.6 is stored and becomes the new
                    ' baseline. A change exactly equal to the deadband is dropped.
                    If _last.TryGetValue(itemId, prev) AndAlso Math.Abs(num - prev) <= deadband Then
                        Continue For
                    End If
                    ' The first numeric value of an item is always stored because it has no
                    ' baseline yet.
                    _last(itemId) = num
                End If
            End If

            result.Add(New Sample With {
                .DeviceId = Profile.DeviceId,
                .ItemId = itemId,
                .SampleUtc = sampleUtc,
                .Value = valueText,
                .Quality = If(hasValue, CByte(192), CByte(0)),
                .Forward = forward
            })
        Next

        Return result
    End Function

    Private Async Function RunLoop(token As Threading.CancellationToken) As Task
        ' The interval has a floor of 1 s; 0 or a negative value polls every 1000 ms.
        Dim delayMs As Integer = Math.Max(1000, Profile.IntervalSeconds * 1000)
        Dim itemsJoined = String.Join(vbLf, Profile.Items)

        Do Until token.IsCancellationRequested
            ' ---- poll ----
            Try
                ' The timestamp is taken before the bridge call, so every sample in a poll carries
                ' the request time.
                Dim sampleUtc = Date.UtcNow
                Dim json = _runBridge(New String() {"readmany", Profile.ProgId}, itemsJoined)
                ' A reply that arrives after Stop is discarded, not written.
                If token.IsCancellationRequested Then Exit Do

                Dim samples = ParseAndDeadband(json, sampleUtc)
                If samples.Count > 0 Then
                    ' WriteSamples catches its own errors, so a store failure never ends the loop.
                    LogStore.WriteSamples(samples)
                End If
            Catch ex As Exception
                Program.InternalLog($"[Logging] poll failed ({Profile.DeviceId}): {ex.Message}")
            End Try

            ' ---- wait ----
            Try
                ' The delay starts after the poll ends; a 5 s interval with a 2 s poll gives one
                ' poll about every 7 s.
                Await Task.Delay(delayMs, token)
            Catch
                Exit Do  ' cancelled
            End Try
        Loop
    End Function

End Class
