' Stand-in for ManagedEsent (Microsoft.Isam.Esent.Interop), the managed wrapper of Windows' ESE
' database engine, which no registry serves here. Only the members AppHistoryScanner calls are
' declared. ESE itself is not rebuilt: a database file is kept as JSON,
'
'   {"state": "Clean Shutdown" | "Dirty Shutdown",
'    "tables": {"<table>": {"columns": {"<column>": "<JET_coltyp member name>"},
'                           "rows": [{"<column>": value}]}}}
'
' with integers as JSON numbers, DateTime as ISO-8601 text, Binary/LongBinary as base64 text and
' Text/LongText as strings; a missing key or null is a NULL column. Attaching a file turns every
' cell into the bytes ESE keeps for its type (little-endian numbers, DateTime as an OLE Automation
' date, text as UTF-16), so a file that isn't such JSON fails on attach as a bad database would.
' Recovery replays log files, and a JSON database has none: a "Dirty Shutdown" file fails to
' attach with Recovery on or off, until esentutl /p marks it clean.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Isam.Esent.Interop

    ''' <summary>Column types, with ESE's numeric values.</summary>
    Public Enum JET_coltyp
        UnsignedByte = 2
        [Short] = 3
        [Long] = 4
        Currency = 5
        IEEESingle = 6
        IEEEDouble = 7
        DateTime = 8
        Binary = 9
        Text = 10
        LongBinary = 11
        LongText = 12
    End Enum

    <Flags>
    Public Enum AttachDatabaseGrbit
        [ReadOnly] = &H1
    End Enum

    <Flags>
    Public Enum OpenDatabaseGrbit
        [ReadOnly] = &H1
    End Enum

    <Flags>
    Public Enum OpenTableGrbit
        [ReadOnly] = &H4
    End Enum

    ''' <summary>An open database of a session; 0 (the default) names none.</summary>
    Public Structure JET_DBID
        Friend Value As Integer
    End Structure

    ''' <summary>A column of a table: its 1-based position in the table's column list.</summary>
    Public Structure JET_COLUMNID
        Friend Value As Integer
    End Structure

    Public Class EsentErrorException
        Inherits Exception
        Friend Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class EsentDatabaseDirtyShutdownException
        Inherits EsentErrorException
        Friend Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public NotInheritable Class ColumnInfo
        Friend Sub New(name As String, columnid As JET_COLUMNID, coltyp As JET_coltyp)
            Me.Name = name
            Me.Columnid = columnid
            Me.Coltyp = coltyp
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Columnid As JET_COLUMNID
        Public ReadOnly Property Coltyp As JET_coltyp
    End Class

    ''' <summary>Settings of an instance. They are kept; Recovery is named in a dirty-shutdown error.</summary>
    Public NotInheritable Class InstanceParameters
        Friend Sub New()
        End Sub
        Public Property Recovery As Boolean = True
        Public Property CircularLog As Boolean
        Public Property MaxTemporaryTables As Integer
        Public Property MaxCursors As Integer
        Public Property MaxOpenTables As Integer
        Public Property NoInformationEvent As Boolean
        Public Property CreatePathIfNotExist As Boolean
        Public Property TempDirectory As String
        Public Property LogFileDirectory As String
        Public Property SystemDirectory As String
    End Class

    Public Class Instance
        Implements IDisposable

        ' Instance names are unique within a process while the instance lives.
        Private Shared ReadOnly LiveNames As New HashSet(Of String)(StringComparer.Ordinal)
        Private ReadOnly _name As String
        Friend Initialised As Boolean
        ''' <summary>Attached databases by full path.</summary>
        Friend ReadOnly Attached As New Dictionary(Of String, EseDatabase)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(name As String)
            SyncLock LiveNames
                If Not LiveNames.Add(name) Then Throw New EsentErrorException($"Instance name '{name}' is already in use in this process.")
            End SyncLock
            _name = name
        End Sub

        Public ReadOnly Property Parameters As New InstanceParameters()

        Public Sub Init()
            Initialised = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Initialised = False
            Attached.Clear()
            SyncLock LiveNames
                LiveNames.Remove(_name)
            End SyncLock
        End Sub
    End Class

    Public Class Session
        Implements IDisposable

        Friend ReadOnly Owner As Instance
        ''' <summary>Databases opened in this session; a JET_DBID is its index + 1.</summary>
        Friend ReadOnly OpenDatabases As New List(Of EseDatabase)

        Public Sub New(instance As Instance)
            If instance Is Nothing OrElse Not instance.Initialised Then Throw New EsentErrorException("The instance is not initialised (Init has not run).")
            Owner = instance
        End Sub

        Friend Function Database(dbid As JET_DBID) As EseDatabase
            If dbid.Value < 1 OrElse dbid.Value > OpenDatabases.Count Then Throw New EsentErrorException("Invalid database id.")
            Return OpenDatabases(dbid.Value - 1)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            OpenDatabases.Clear()
        End Sub
    End Class

    ''' <summary>A cursor on one table, positioned before the first row when opened.</summary>
    Public Class Table
        Implements IDisposable

        Friend ReadOnly Data As EseTable
        Private _position As Integer = -1
        Private _closed As Boolean

        Public Sub New(sesid As Session, dbid As JET_DBID, name As String, grbit As OpenTableGrbit)
            Dim found As EseTable = Nothing
            If Not sesid.Database(dbid).Tables.TryGetValue(name, found) Then Throw New EsentErrorException($"Table '{name}' was not found in the database.")
            Data = found
        End Sub

        Friend Function MoveFirst() As Boolean
            CheckOpen()
            _position = 0
            Return _position < Data.Rows.Count
        End Function

        Friend Function MoveNext() As Boolean
            CheckOpen()
            If _position < Data.Rows.Count Then _position += 1
            Return _position < Data.Rows.Count
        End Function

        Friend Function CurrentRow() As Byte()()
            CheckOpen()
            If _position < 0 OrElse _position >= Data.Rows.Count Then Throw New EsentErrorException("There is no current record.")
            Return Data.Rows(_position)
        End Function

        Private Sub CheckOpen()
            If _closed Then Throw New ObjectDisposedException(NameOf(Table))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _closed = True
        End Sub
    End Class

    Public NotInheritable Class Api
        Private Sub New()
        End Sub

        Public Shared Sub JetAttachDatabase(sesid As Session, database As String, grbit As AttachDatabaseGrbit)
            Dim full = Path.GetFullPath(database)
            Dim db = EseDatabase.Load(full)
            If db.Dirty Then
                Throw New EsentDatabaseDirtyShutdownException($"Database '{full}' was not shut down cleanly (Dirty Shutdown); " &
                    If(sesid.Owner.Parameters.Recovery, "recovery found no log files to replay.", "recovery is off."))
            End If
            sesid.Owner.Attached(full) = db
        End Sub

        Public Shared Sub JetOpenDatabase(sesid As Session, database As String, connect As String, ByRef dbid As JET_DBID, grbit As OpenDatabaseGrbit)
            Dim db As EseDatabase = Nothing
            If Not sesid.Owner.Attached.TryGetValue(Path.GetFullPath(database), db) Then Throw New EsentErrorException($"Database '{database}' is not attached.")
            sesid.OpenDatabases.Add(db)
            dbid = New JET_DBID With {.Value = sesid.OpenDatabases.Count}
        End Sub

        Public Shared Function TryMoveFirst(sesid As Session, tableid As Table) As Boolean
            Return tableid.MoveFirst()
        End Function

        Public Shared Function TryMoveNext(sesid As Session, tableid As Table) As Boolean
            Return tableid.MoveNext()
        End Function

        Public Shared Function GetTableColumns(sesid As Session, tableid As Table) As IEnumerable(Of ColumnInfo)
            Return tableid.Data.Columns.AsReadOnly()
        End Function

        ''' <summary>The stored bytes of a column of the current row; Nothing for NULL.</summary>
        Public Shared Function RetrieveColumn(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Byte()
            Dim row = tableid.CurrentRow()
            If columnid.Value < 1 OrElse columnid.Value > row.Length Then Throw New EsentErrorException("The column was not found in the table.")
            Dim cell = row(columnid.Value - 1)
            If cell Is Nothing Then Return Nothing
            Return CType(cell.Clone(), Byte())
        End Function

        Public Shared Function RetrieveColumnAsInt64(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Long?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 8)
            If b Is Nothing Then Return Nothing
            Return BitConverter.ToInt64(b, 0)
        End Function

        Public Shared Function RetrieveColumnAsInt32(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Integer?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 4)
            If b Is Nothing Then Return Nothing
            Return BitConverter.ToInt32(b, 0)
        End Function

        Public Shared Function RetrieveColumnAsInt16(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Short?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 2)
            If b Is Nothing Then Return Nothing
            Return BitConverter.ToInt16(b, 0)
        End Function

        Public Shared Function RetrieveColumnAsByte(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Byte?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 1)
            If b Is Nothing Then Return Nothing
            Return b(0)
        End Function

        Public Shared Function RetrieveColumnAsDouble(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Double?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 8)
            If b Is Nothing Then Return Nothing
            Return BitConverter.ToDouble(b, 0)
        End Function

        Public Shared Function RetrieveColumnAsFloat(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As Single?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 4)
            If b Is Nothing Then Return Nothing
            Return BitConverter.ToSingle(b, 0)
        End Function

        ''' <summary>A DateTime column holds an OLE Automation date (days since 1899-12-30).</summary>
        Public Shared Function RetrieveColumnAsDateTime(sesid As Session, tableid As Table, columnid As JET_COLUMNID) As DateTime?
            Dim b = RetrieveFixed(sesid, tableid, columnid, 8)
            If b Is Nothing Then Return Nothing
            Return DateTime.FromOADate(BitConverter.ToDouble(b, 0))
        End Function

        ' A fixed-size read of a value of another size fails rather than reading part of it.
        Private Shared Function RetrieveFixed(sesid As Session, tableid As Table, columnid As JET_COLUMNID, size As Integer) As Byte()
            Dim b = RetrieveColumn(sesid, tableid, columnid)
            If b IsNot Nothing AndAlso b.Length <> size Then Throw New EsentErrorException($"The column holds {b.Length} bytes, not the {size} this read takes.")
            Return b
        End Function
    End Class

    ''' <summary>A table read from the file: its columns and each row's cells, as stored bytes.</summary>
    Friend NotInheritable Class EseTable
        Friend ReadOnly Columns As New List(Of ColumnInfo)
        Friend ReadOnly Rows As New List(Of Byte()())
    End Class

    ''' <summary>A database file read whole on attach; no handle stays open on it.</summary>
    Friend NotInheritable Class EseDatabase
        Friend Dirty As Boolean
        ' ESE table names compare case-insensitively.
        Friend ReadOnly Tables As New Dictionary(Of String, EseTable)(StringComparer.OrdinalIgnoreCase)

        Friend Shared Function Load(path As String) As EseDatabase
            If Not File.Exists(path) Then Throw New EsentErrorException($"Database file '{path}' was not found.")
            Dim where As String = ""
            Try
                Dim root As JObject
                Using reader As New JsonTextReader(New StreamReader(path))
                    ' Dates stay text so their offset is read here, not by the JSON reader.
                    reader.DateParseHandling = DateParseHandling.None
                    root = JObject.Load(reader)
                End Using
                Dim db As New EseDatabase()
                Select Case CStr(root("state"))
                    Case "Clean Shutdown" : db.Dirty = False
                    Case "Dirty Shutdown" : db.Dirty = True
                    Case Else : Throw New FormatException("the shutdown state is missing or unknown")
                End Select
                For Each tp In Part(Of JObject)(root, "tables").Properties()
                    where = $"table '{tp.Name}': "
                    Dim tdef = TryCast(tp.Value, JObject)
                    If tdef Is Nothing Then Throw New FormatException("not an object")
                    Dim t As New EseTable()
                    For Each cp In Part(Of JObject)(tdef, "columns").Properties()
                        Dim typeName = If(cp.Value.Type = JTokenType.String, CStr(cp.Value), "")
                        If Not [Enum].GetNames(Of JET_coltyp)().Contains(typeName) Then
                            Throw New FormatException($"column '{cp.Name}' has unknown type '{cp.Value}'")
                        End If
                        t.Columns.Add(New ColumnInfo(cp.Name, New JET_COLUMNID With {.Value = t.Columns.Count + 1}, [Enum].Parse(Of JET_coltyp)(typeName)))
                    Next
                    ' A table without "rows" is empty.
                    Dim rows = If(TryCast(tdef("rows"), JArray), New JArray())
                    For r = 0 To rows.Count - 1
                        Dim row = TryCast(rows(r), JObject)
                        If row Is Nothing Then Throw New FormatException($"row {r} is not an object")
                        For Each vp In row.Properties()
                            If Not t.Columns.Any(Function(col) col.Name = vp.Name) Then Throw New FormatException($"row {r} has column '{vp.Name}', which the table does not define")
                        Next
                        Dim cells = New Byte(t.Columns.Count - 1)() {}
                        For c = 0 To t.Columns.Count - 1
                            where = $"table '{tp.Name}' row {r} column '{t.Columns(c).Name}': "
                            cells(c) = Encode(t.Columns(c).Coltyp, row(t.Columns(c).Name))
                        Next
                        t.Rows.Add(cells)
                    Next
                    db.Tables(tp.Name) = t
                Next
                Return db
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException OrElse
                                      TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse
                                      TypeOf ex Is ArgumentException
                Throw New EsentErrorException($"'{path}' is not a readable database: {where}{ex.Message}")
            End Try
        End Function

        ' A part of the file that must be there, as the given kind of JSON.
        Private Shared Function Part(Of T As JToken)(parent As JObject, name As String) As T
            Dim p = TryCast(parent(name), T)
            If p Is Nothing Then Throw New FormatException($"""{name}"" is missing or of the wrong kind")
            Return p
        End Function

        ' The bytes ESE stores for a value of the column's type; Nothing for NULL.
        Private Shared Function Encode(coltyp As JET_coltyp, v As JToken) As Byte()
            If v Is Nothing OrElse v.Type = JTokenType.Null Then Return Nothing
            Select Case coltyp
                Case JET_coltyp.UnsignedByte : Return {CByte(Whole(v))}
                Case JET_coltyp.Short : Return BitConverter.GetBytes(CShort(Whole(v)))
                Case JET_coltyp.Long : Return BitConverter.GetBytes(CInt(Whole(v)))
                Case JET_coltyp.Currency : Return BitConverter.GetBytes(Whole(v))
                Case JET_coltyp.IEEESingle : Return BitConverter.GetBytes(CSng(Number(v)))
                Case JET_coltyp.IEEEDouble : Return BitConverter.GetBytes(Number(v))
                Case JET_coltyp.DateTime
                    Dim d = DateTime.Parse(Text(v), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
                    Return BitConverter.GetBytes(d.ToOADate())
                Case JET_coltyp.Binary, JET_coltyp.LongBinary : Return Convert.FromBase64String(Text(v))
                Case Else : Return Encoding.Unicode.GetBytes(Text(v))
            End Select
        End Function

        Private Shared Function Whole(v As JToken) As Long
            If v.Type <> JTokenType.Integer Then Throw New FormatException($"'{v}' is not an integer")
            Return v.ToObject(Of Long)()
        End Function

        Private Shared Function Number(v As JToken) As Double
            If v.Type <> JTokenType.Integer AndAlso v.Type <> JTokenType.Float Then Throw New FormatException($"'{v}' is not a number")
            Return v.ToObject(Of Double)()
        End Function

        Private Shared Function Text(v As JToken) As String
            If v.Type <> JTokenType.String Then Throw New FormatException($"'{v}' is not a string")
            Return CStr(v)
        End Function
    End Class

End Namespace
