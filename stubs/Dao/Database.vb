' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), doing the database work on SQLite:
' a database is one SQLite file on one connection. Tables are SQLite tables; saved queries are
' the rows (Name, SQL, LastUpdated) of the stand-in's own table MSysQueryDefs, in Access SQL.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class TableInfo
    Public Columns As New List(Of String)
    Public PrimaryKey As New List(Of String)
End Class

Public Class Database
    Private Const QueryTable As String = "MSysQueryDefs"
    Private ReadOnly m_Path As String
    Private m_Conn As SqliteConnection
    Private m_Tables As List(Of String)
    Private ReadOnly m_Info As New Dictionary(Of String, TableInfo)(StringComparer.OrdinalIgnoreCase)
    Private m_Known As HashSet(Of String)
    Private m_QueryDefs As QueryDefs
    Friend TxDepth As Integer

    Friend Sub New(ByVal path As String)
        If Not IO.File.Exists(path) Then Throw Fail(3024, "Could not find file '" & path & "'.")
        m_Path = path
        RegisterFunctions()
        Try
            m_Conn = New SqliteConnection("Data Source=" & path & ";Version=3")
            m_Conn.Open()
        Catch ex As SqliteException
            Throw FromSqlite(ex)
        End Try
    End Sub

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return m_Conn IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Path
        End Get
    End Property

    ' The SQLite version that last wrote the file (file header, offset 96).
    Public ReadOnly Property Version As String
        Get
            Dim b(99) As Byte
            Using fs As New IO.FileStream(m_Path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                fs.Read(b, 0, 100)
            End Using
            ' DAO's Version gives the version of the database engine format that created the file.
            ' Here it is a SQLite release packed as X*1000000+Y*1000+Z, so 3008011 gives 3.8.11.
            Dim v As Integer = (CInt(b(96)) << 24) Or (CInt(b(97)) << 16) Or (CInt(b(98)) << 8) Or b(99)
            Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", v \ 1000000, (v \ 1000) Mod 1000, v Mod 1000)
        End Get
    End Property

    Public ReadOnly Property Properties As Properties
        Get
            ' AccessVersion here is the SQLite library version and Build is the file's
            ' user_version. In DAO these properties give the Access file format and build.
            Return New Properties(New [Property]("Name", m_Path), New [Property]("Version", Version),
                                  New [Property]("AccessVersion", Scalar("SELECT sqlite_version()")),
                                  New [Property]("Build", Scalar("PRAGMA user_version")))
        End Get
    End Property

    Public ReadOnly Property QueryDefs As QueryDefs
        Get
            If m_QueryDefs Is Nothing Then
                Dim items As New List(Of QueryDef)
                If Tables(True).Contains(QueryTable, StringComparer.OrdinalIgnoreCase) Then
                    Using cmd As SqliteCommand = Command("SELECT Name, SQL, LastUpdated FROM " & QueryTable, Nothing), r As SqliteDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Dim updated As Object = ReadRaw(r, 2)
                            Dim d As Date
                            If TypeOf updated Is String AndAlso Date.TryParse(CStr(updated), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then updated = d
                            items.Add(New QueryDef(Me, Convert.ToString(ReadRaw(r, 0)), Convert.ToString(ReadRaw(r, 1)), updated))
                        End While
                    End Using
                End If
                m_QueryDefs = New QueryDefs(items)
            End If
            Return m_QueryDefs
        End Get
    End Property

    Public ReadOnly Property TableDefs As TableDefs
        Get
            Return New TableDefs(Tables(False).Select(Function(t) New TableDef(t, IO.File.GetLastWriteTime(m_Path))).ToList())
        End Get
    End Property

    ' A temporary QueryDef; it is not added to QueryDefs.
    Public Function CreateQueryDef(ByVal Name As String, ByVal SQLText As String) As QueryDef
        Conn()
        ' Nothing is stored even when Name is not empty. DAO appends a named QueryDef to QueryDefs
        ' and saves it in the database at once.
        Return New QueryDef(Me, Name, SQLText, Date.Now)
    End Function

    ' A table name opens table-type (dynaset if asked), a saved query name or SQL text a dynaset.
    Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing,
                                  Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
        ' Options and LockEdit are accepted but never read. In DAO they set things such as
        ' read-only, append-only and locking.
        Dim rsType As Integer = ArgValue(Type)
        Dim table As String = TableName(Name)
        If table IsNot Nothing Then
            Dim plan As New SqlPlan With {.Sql = "SELECT * FROM [" & table & "]", .BaseTable = table,
                                          .RowidSql = "SELECT rowid AS [__rowid__], * FROM [" & table & "]"}
            Return OpenPlan(plan, Nothing, If(rsType = 0, RecordsetTypeEnum.dbOpenTable, rsType), table)
        End If
        Dim q As QueryDef = QueryDefs.Find(Name)
        If q IsNot Nothing Then Return q.OpenRecordset(Type)
        Return OpenPlan(Translate(Name, New List(Of String), Nothing), Nothing, If(rsType <= 1, RecordsetTypeEnum.dbOpenDynaset, rsType), Name)
    End Function

    Public Sub Execute(ByVal Query As String)
        Dim q As QueryDef = QueryDefs.Find(Query)
        If q IsNot Nothing Then
            q.Execute()
        Else
            ' Execute takes no Options here, so dbFailOnError cannot be asked for and failing rows
            ' of an INSERT or UPDATE are always skipped. DAO's Execute accepts Options.
            ExecPlan(Translate(Query, New List(Of String), Nothing), Nothing, False)
        End If
    End Sub

    Public Sub Close()
        If m_Conn IsNot Nothing Then m_Conn.Close()
        m_Conn = Nothing
    End Sub

    '----- for the other classes of the stand-in -----

    Friend Function Conn() As SqliteConnection
        If m_Conn Is Nothing Then Throw Fail(3420, "Object invalid or no longer set.")
        Return m_Conn
    End Function

    ' A command with @p<k> bound to values(k) (Nothing or missing = Null; True = -1 as in Jet).
    Friend Function Command(ByVal sql As String, ByVal values As Object()) As SqliteCommand
        Dim cmd As SqliteCommand = Conn().CreateCommand()
        cmd.CommandText = sql
        Dim used As New HashSet(Of Integer)
        For Each m As Match In Regex.Matches(sql, "@p([0-9]+)")
            Dim k As Integer = CInt(m.Groups(1).Value)
            If used.Add(k) Then
                cmd.Parameters.Add(New SqliteParameter("@p" & k, ToBind(If(values IsNot Nothing AndAlso k < values.Length, values(k), Nothing))))
            End If
        Next
        Return cmd
    End Function

    Friend Sub Run(ByVal sql As String, ByVal values As Object())
        Try
            Using cmd As SqliteCommand = Command(sql, values)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw FromSqlite(ex)
        End Try
    End Sub

    Friend Function Scalar(ByVal sql As String) As Object
        Try
            Using cmd As SqliteCommand = Command(sql, Nothing)
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As SqliteException
            Throw FromSqlite(ex)
        End Try
    End Function

    ' Without dbFailOnError failing rows are skipped (OR IGNORE); with it the statement is undone
    ' and the error raised.
    Friend Sub ExecPlan(ByVal plan As SqlPlan, ByVal values As Object(), ByVal failOnError As Boolean)
        Dim sql As String = plan.Sql
        If Not failOnError Then sql = Regex.Replace(sql, "^(INSERT|UPDATE)\s", "$1 OR IGNORE ", RegexOptions.IgnoreCase)
        If Not failOnError Then
            Run(sql, values)
            Return
        End If
        Run("SAVEPOINT dao_stmt", Nothing)
        Try
            Run(sql, values)
        Catch
            Run("ROLLBACK TO dao_stmt", Nothing)
            Run("RELEASE dao_stmt", Nothing)
            Throw
        End Try
        Run("RELEASE dao_stmt", Nothing)
    End Sub

    ' Runs a SELECT and keeps all its rows. On a single table the rowid comes along so that
    ' Edit/AddNew can write back.
    Friend Function OpenPlan(ByVal plan As SqlPlan, ByVal values As Object(), ByVal rsType As Integer, ByVal name As String) As Recordset
        Dim table As String = If(plan.RowidSql Is Nothing, Nothing, TableName(plan.BaseTable))
        Dim data As New RowSet With {.Table = table}
        Dim skip As Integer = If(table Is Nothing, 0, 1)
        Dim decl() As String
        Try
            Using cmd As SqliteCommand = Command(If(table Is Nothing, plan.Sql, plan.RowidSql), values), r As SqliteDataReader = cmd.ExecuteReader()
                Dim n As Integer = r.FieldCount - skip
                data.Names = New String(n - 1) {}
                decl = New String(n - 1) {}
                For i As Integer = 0 To n - 1
                    data.Names(i) = r.GetName(i + skip)
                    decl(i) = r.GetDataTypeName(i + skip)
                Next
                While r.Read()
                    Dim row(n) As Object
                    For i As Integer = 0 To n - 1
                        row(i) = ReadRaw(r, i + skip)
                    Next
                    If skip = 1 AndAlso Not r.IsDBNull(0) Then row(n) = r.GetInt64(0)
                    data.Rows.Add(row)
                End While
            End Using
        Catch ex As SqliteException
            Throw FromSqlite(ex)
        End Try
        Dim count As Integer = data.Names.Length
        data.Types = New Short(count - 1) {}
        data.BaseCols = New String(count - 1) {}
        For i As Integer = 0 To count - 1
            Dim fieldName As String = data.Names(i)
            If Not String.IsNullOrEmpty(decl(i)) Then
                data.Types(i) = MapDeclaredType(decl(i))
                If table IsNot Nothing Then
                    data.BaseCols(i) = TableInfo(table).Columns.FirstOrDefault(Function(c) String.Equals(c, fieldName, StringComparison.OrdinalIgnoreCase))
                End If
            ElseIf plan.Items.Count = count AndAlso (plan.Items(i) = "SUM" OrElse plan.Items(i) = "AVG") Then
                data.Types(i) = DataTypeEnum.dbDouble
            Else
                data.Types(i) = TypeFromValues(data.Rows, i)
            End If
        Next
        Return New Recordset(Me, data, rsType, name, 0)
    End Function

    ' User tables (not sqlite_* nor MSysQueryDefs unless asked), in the file's spelling.
    Friend Function Tables(ByVal withQueryTable As Boolean) As List(Of String)
        If m_Tables Is Nothing Then
            m_Tables = New List(Of String)
            Using cmd As SqliteCommand = Command("SELECT name FROM sqlite_master WHERE type = 'table' AND substr(name, 1, 7) <> 'sqlite_' ORDER BY name", Nothing), r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    m_Tables.Add(r.GetString(0))
                End While
            End Using
        End If
        If withQueryTable Then Return m_Tables
        Return m_Tables.Where(Function(t) Not String.Equals(t, QueryTable, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    Friend Function TableName(ByVal name As String) As String
        Dim key As String = Bare(name)
        Return Tables(False).FirstOrDefault(Function(t) String.Equals(t, key, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Function TableInfo(ByVal table As String) As TableInfo
        Dim info As TableInfo = Nothing
        If Not m_Info.TryGetValue(table, info) Then
            info = New TableInfo
            Dim pk As New SortedList(Of Long, String)
            Using cmd As SqliteCommand = Command("PRAGMA table_info([" & table & "])", Nothing), r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    info.Columns.Add(Convert.ToString(r.GetValue(1)))
                    Dim k As Long = Convert.ToInt64(r.GetValue(5))
                    If k > 0 Then pk.Add(k, Convert.ToString(r.GetValue(1)))
                End While
            End Using
            info.PrimaryKey.AddRange(pk.Values)
            m_Info(table) = info
        End If
        Return info
    End Function

    ' Tables, their columns and the saved queries: bracketed names that are none of these are
    ' parameters of a query.
    Friend Function KnownNames() As HashSet(Of String)
        If m_Known Is Nothing Then
            m_Known = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each t As String In Tables(False)
                m_Known.Add(t)
                m_Known.UnionWith(TableInfo(t).Columns)
            Next
            For Each q As QueryDef In QueryDefs
                m_Known.Add(q.Name)
            Next
        End If
        Return m_Known
    End Function

    '----- values between SQLite and DAO -----

    Friend Shared Function ReadRaw(ByVal r As SqliteDataReader, ByVal i As Integer) As Object
        Try
            Return r.GetValue(i)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' a value the declared type cannot hold (e.g. text in a DATETIME column) reads as Null
            Return DBNull.Value
        End Try
    End Function

    Friend Shared Function ToBind(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is Boolean Then Return If(CBool(value), -1L, 0L)
        If TypeOf value Is Char Then Return value.ToString()
        Return value
    End Function

    Friend Shared Function MapDeclaredType(ByVal decl As String) As Short
        Dim d As String = decl.ToUpperInvariant()
        If d.IndexOf("("c) >= 0 Then d = d.Substring(0, d.IndexOf("("c))
        Select Case d.Trim()
            Case "MEMO", "LONGTEXT", "CLOB"
                Return DataTypeEnum.dbMemo
            Case "CHAR", "CHARACTER"
                Return DataTypeEnum.dbChar
            Case "BIT", "YESNO", "BOOLEAN", "BOOL", "LOGICAL"
                Return DataTypeEnum.dbBoolean
            Case "BYTE", "TINYINT"
                Return DataTypeEnum.dbByte
            Case "SHORT", "SMALLINT", "INT16"
                Return DataTypeEnum.dbInteger
            Case "LONG", "INTEGER", "INT", "INT32", "BIGINT", "COUNTER", "AUTOINCREMENT"
                Return DataTypeEnum.dbLong
            Case "DOUBLE", "REAL", "FLOAT", "SINGLE", "NUMBER", "CURRENCY", "MONEY"
                Return DataTypeEnum.dbDouble
            Case "DECIMAL", "NUMERIC"
                Return DataTypeEnum.dbDecimal
            Case Else
                Return DataTypeEnum.dbText
        End Select
    End Function

    ' A computed column's type from its values: text, double, or the narrowest integer type.
    Private Shared Function TypeFromValues(ByVal rows As List(Of Object()), ByVal i As Integer) As Short
        Dim t As Short = 0
        For Each row As Object() In rows
            Dim v As Object = row(i)
            If TypeOf v Is String Then Return DataTypeEnum.dbText
            If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return DataTypeEnum.dbDouble
            If TypeOf v Is Boolean Then Return DataTypeEnum.dbBoolean
            If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
                Dim l As Long = Convert.ToInt64(v)
                Dim need As Short = If(l >= Short.MinValue AndAlso l <= Short.MaxValue, DataTypeEnum.dbInteger,
                                    If(l >= Integer.MinValue AndAlso l <= Integer.MaxValue, DataTypeEnum.dbLong, DataTypeEnum.dbDouble))
                t = Math.Max(t, need)
            End If
        Next
        Return If(t = 0, CShort(DataTypeEnum.dbText), t)
    End Function
End Class

Public Class TableDefs
    Implements IEnumerable

    Private ReadOnly m_Items As List(Of TableDef)

    Friend Sub New(ByVal items As List(Of TableDef))
        m_Items = items
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As TableDef
        Get
            Return ItemOf(m_Items, Index, Function(t) t.Name, 3265, "Item not found in this collection.")
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class

Public Class TableDef
    Private ReadOnly m_Name As String
    Private ReadOnly m_Updated As Date

    Friend Sub New(ByVal name As String, ByVal updated As Date)
        m_Name = name
        m_Updated = updated
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ' LastUpdated is the database file's write time.
    Public ReadOnly Property Properties As Properties
        Get
            Return New Properties(New [Property]("Name", m_Name), New [Property]("LastUpdated", m_Updated))
        End Get
    End Property
End Class

Public Class QueryDefs
    Implements IEnumerable

    Private ReadOnly m_Items As List(Of QueryDef)

    Friend Sub New(ByVal items As List(Of QueryDef))
        m_Items = items
    End Sub

    ' Lookup ignores case; a missing name raises 3265.
    Default Public ReadOnly Property Item(ByVal Index As Object) As QueryDef
        Get
            Return ItemOf(m_Items, Index, Function(q) q.Name, 3265, "Item not found in this collection.")
        End Get
    End Property

    Friend Function Find(ByVal name As String) As QueryDef
        Return m_Items.FirstOrDefault(Function(q) String.Equals(q.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class
