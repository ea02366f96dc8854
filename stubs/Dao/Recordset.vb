' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), doing the database work on SQLite:
' recordsets hold the rows read at open time; edits on a single table are written back by rowid.
Imports System.Globalization
Imports Mono.Data.Sqlite

' The rows shared by a recordset and its clones. Each row holds the field values and, last, the
' rowid in Table (Nothing when the recordset cannot be updated).
Friend Class RowSet
    Public Names As String()
    Public Types As Short()
    Public BaseCols As String()
    Public Table As String
    Public ReadOnly Rows As New List(Of Object())
End Class

Public Class Recordset
    Private ReadOnly m_Db As Database
    Private ReadOnly m_Data As RowSet
    Private ReadOnly m_Type As Integer
    Private ReadOnly m_Name As String
    Private ReadOnly m_Fields As Fields
    Private m_Pos As Integer
    Private m_Seen As Integer
    Private m_Buffer As Object()
    Private m_Assigned As Boolean()
    Private m_Adding As Boolean
    Private m_NoMatch As Boolean
    Private m_Closed As Boolean
    Private m_Index As String

    ''' <summary>
    ''' Rows are read once when the recordset opens and are never requeried, unlike a DAO dynaset,
    ''' which shows changes other users later make to its rows.
    ''' </summary>
    Friend Sub New(ByVal db As Database, ByVal data As RowSet, ByVal rsType As Integer, ByVal name As String, ByVal pos As Integer)
        m_Db = db
        m_Data = data
        m_Type = rsType
        m_Name = name
        m_Fields = New Fields(Enumerable.Range(0, data.Names.Length).Select(Function(i) New Field(Me, i)).ToList())
        MoveTo(pos)
    End Sub

    Friend ReadOnly Property Data As RowSet
        Get
            Return m_Data
        End Get
    End Property

    Private Sub Check()
        If m_Closed Then Throw Fail(3420, "Object invalid or no longer set.")
    End Sub

    Private ReadOnly Property HasCurrent As Boolean
        Get
            Return m_Pos >= 0 AndAlso m_Pos < m_Data.Rows.Count
        End Get
    End Property

    ' Moving discards a pending Edit/AddNew.
    Private Sub MoveTo(ByVal pos As Integer)
        m_Pos = pos
        If pos < m_Data.Rows.Count Then m_Seen = Math.Max(m_Seen, pos + 1)
        m_Buffer = Nothing
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            Check()
            Return m_Fields
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Check()
            Return m_Pos >= m_Data.Rows.Count
        End Get
    End Property

    Public Sub MoveFirst()
        Check()
        If m_Data.Rows.Count = 0 Then Throw NoCurrentRecord()
        MoveTo(0)
    End Sub

    Public Sub MoveLast(Optional ByVal Options As Integer = 0)
        Check()
        If m_Data.Rows.Count = 0 Then Throw NoCurrentRecord()
        MoveTo(m_Data.Rows.Count - 1)
    End Sub

    Public Sub MoveNext()
        Check()
        If m_Pos >= m_Data.Rows.Count Then Throw NoCurrentRecord()
        MoveTo(m_Pos + 1)
    End Sub

    ' As in DAO: the exact count for a table; for a dynaset or snapshot the rows reached so far.
    Public ReadOnly Property RecordCount As Integer
        Get
            Check()
            Return If(m_Type = RecordsetTypeEnum.dbOpenTable, m_Data.Rows.Count, m_Seen)
        End Get
    End Property

    ' 0-based, -1 without current record.
    Public ReadOnly Property AbsolutePosition As Integer
        Get
            Check()
            Return If(HasCurrent, m_Pos, -1)
        End Get
    End Property

    ' Own position (none yet), shared rows and edits.
    Public Function Clone() As Recordset
        Check()
        ' A clone shares the rows reached so far, so it counts them too.
        Return New Recordset(m_Db, m_Data, m_Type, m_Name, -1) With {.m_Seen = m_Seen}
    End Function

    Public ReadOnly Property NoMatch As Boolean
        Get
            Check()
            Return m_NoMatch
        End Get
    End Property

    Public Sub FindFirst(ByVal Criteria As String)
        Find(Criteria, 0)
    End Sub

    Public Sub FindNext(ByVal Criteria As String)
        Find(Criteria, Math.Max(m_Pos + 1, 0))
    End Sub

    ' Evaluates the criteria in SQLite against each row from start, the row's values bound as a
    ' one-row subquery (text columns compare without case). No match leaves the position alone.
    Private Sub Find(ByVal criteria As String, ByVal start As Integer)
        ' Find works on every recordset type here, unlike DAO, where the Find methods raise an
        ' error on a table-type recordset.
        Check()
        Dim d As RowSet = m_Data
        Dim cols As String = String.Join(", ", Enumerable.Range(0, d.Names.Length).Select(
            Function(i) "@c" & i & If(IsText(d.Types(i)), " COLLATE NOCASE", "") & " AS [" & d.Names(i) & "]"))
        Dim sql As String = "SELECT CASE WHEN (" & Expression(criteria) & ") THEN 1 ELSE 0 END FROM (SELECT " & cols & ")"
        m_NoMatch = True
        Try
            Using cmd As SqliteCommand = m_Db.Command(sql, Nothing)
                For i As Integer = 0 To d.Names.Length - 1
                    cmd.Parameters.Add(New SqliteParameter("@c" & i, DBNull.Value))
                Next
                For r As Integer = start To d.Rows.Count - 1
                    For i As Integer = 0 To d.Names.Length - 1
                        cmd.Parameters(i).Value = Database.ToBind(d.Rows(r)(i))
                    Next
                    If Convert.ToInt64(cmd.ExecuteScalar()) <> 0 Then
                        MoveTo(r)
                        m_NoMatch = False
                        Exit For
                    End If
                Next
            End Using
        Catch ex As SqliteException
            Throw FromSqlite(ex)
        End Try
    End Sub

    Public Property Index As String
        Get
            Return m_Index
        End Get
        Set(ByVal value As String)
            ' Any name is stored here without a check, unlike DAO, which accepts only an index of
            ' the table and only on a table-type recordset.
            m_Index = value
        End Set
    End Property

    ' Seek "=" on the index "PrimaryKey" (the table's PRIMARY KEY columns in order).
    Public Sub Seek(ByVal Comparison As String, ParamArray Keys() As Object)
        Check()
        Dim pk As List(Of String) = If(m_Data.Table Is Nothing, Nothing, m_Db.TableInfo(m_Data.Table).PrimaryKey)
        ' Only the "=" comparison on the PrimaryKey index works here, and anything else raises
        ' 3251. DAO's Seek also takes "<", "<=", ">=" and ">", and any index of the table.
        If m_Type <> RecordsetTypeEnum.dbOpenTable OrElse pk Is Nothing OrElse pk.Count < Keys.Length OrElse
           Not String.Equals(m_Index, "PrimaryKey", StringComparison.OrdinalIgnoreCase) OrElse Comparison.Trim() <> "=" Then
            Throw Fail(3251, "Operation is not supported for this type of object.")
        End If
        Dim at() As Integer = pk.Take(Keys.Length).Select(Function(c) Array.FindIndex(m_Data.Names, Function(n) String.Equals(n, c, StringComparison.OrdinalIgnoreCase))).ToArray()
        m_NoMatch = True
        For r As Integer = 0 To m_Data.Rows.Count - 1
            Dim row As Object() = m_Data.Rows(r)
            If Enumerable.Range(0, Keys.Length).All(Function(k) SameValue(row(at(k)), Keys(k))) Then
                MoveTo(r)
                m_NoMatch = False
                Exit For
            End If
        Next
    End Sub

    Private Shared Function SameValue(ByVal a As Object, ByVal b As Object) As Boolean
        If a Is Nothing OrElse b Is Nothing OrElse Convert.IsDBNull(a) OrElse Convert.IsDBNull(b) Then Return False
        If TypeOf a Is String OrElse TypeOf b Is String Then
            Return String.Equals(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
        End If
        Return Convert.ToDouble(a) = Convert.ToDouble(b)
    End Function

    Public Sub Edit()
        Check()
        If Not HasCurrent Then Throw NoCurrentRecord()
        ' a row without rowid (no single base table) cannot be written back
        If m_Data.Rows(m_Pos)(m_Data.Names.Length) Is Nothing Then Throw Fail(3027, "Cannot update. Database or object is read-only.")
        m_Buffer = DirectCast(m_Data.Rows(m_Pos).Clone(), Object())
        m_Assigned = New Boolean(m_Data.Names.Length - 1) {}
        m_Adding = False
    End Sub

    Public Sub AddNew()
        Check()
        If m_Data.Table Is Nothing Then Throw Fail(3027, "Cannot update. Database or object is read-only.")
        m_Buffer = Enumerable.Repeat(Of Object)(DBNull.Value, m_Data.Names.Length + 1).ToArray()
        m_Assigned = New Boolean(m_Data.Names.Length - 1) {}
        m_Adding = True
    End Sub

    ' Writes the assigned fields back (UPDATE by rowid, or INSERT), then reads the stored row.
    ' After Edit the row stays current with its new values; an added row is appended and the
    ' current record stays what it was.
    Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
        ' UpdateType and Force are ignored here, unlike DAO, which uses them for batch updates and
        ' for overriding a write conflict.
        Check()
        If m_Buffer Is Nothing Then Throw Fail(3020, "Update or CancelUpdate without AddNew or Edit.")
        Dim d As RowSet = m_Data
        Dim n As Integer = d.Names.Length
        Dim table As String = "[" & d.Table & "]"
        Dim cols As List(Of Integer) = Enumerable.Range(0, n).Where(Function(i) m_Assigned(i) AndAlso d.BaseCols(i) IsNot Nothing).ToList()
        Dim values As Object() = cols.Select(Function(i) m_Buffer(i)).ToArray()
        Dim rowid As Long
        If m_Adding Then
            If cols.Count = 0 Then
                m_Db.Run("INSERT INTO " & table & " DEFAULT VALUES", Nothing)
            Else
                m_Db.Run("INSERT INTO " & table & " (" & String.Join(", ", cols.Select(Function(i) "[" & d.BaseCols(i) & "]")) &
                         ") VALUES (" & String.Join(", ", Enumerable.Range(0, cols.Count).Select(Function(k) "@p" & k)) & ")", values)
            End If
            rowid = Convert.ToInt64(m_Db.Scalar("SELECT last_insert_rowid()"))
        Else
            rowid = Convert.ToInt64(m_Buffer(n))
            If cols.Count > 0 Then
                m_Db.Run("UPDATE " & table & " SET " & String.Join(", ", Enumerable.Range(0, cols.Count).Select(Function(k) "[" & d.BaseCols(cols(k)) & "] = @p" & k)) &
                         " WHERE rowid = " & rowid, values)
            End If
        End If
        Dim row As Object() = DirectCast(m_Buffer.Clone(), Object())
        row(n) = rowid
        Dim based As List(Of Integer) = Enumerable.Range(0, n).Where(Function(i) d.BaseCols(i) IsNot Nothing).ToList()
        If based.Count > 0 Then
            Using cmd As SqliteCommand = m_Db.Command("SELECT " & String.Join(", ", based.Select(Function(i) "[" & d.BaseCols(i) & "]")) &
                                                      " FROM " & table & " WHERE rowid = " & rowid, Nothing), r As SqliteDataReader = cmd.ExecuteReader()
                If r.Read() Then
                    For k As Integer = 0 To based.Count - 1
                        row(based(k)) = Database.ReadRaw(r, k)
                    Next
                End If
            End Using
        End If
        If m_Adding Then
            Dim atEnd As Boolean = m_Pos >= d.Rows.Count
            d.Rows.Add(row)
            m_Seen += 1
            If atEnd Then m_Pos = d.Rows.Count
        Else
            d.Rows(m_Pos) = row
        End If
        m_Buffer = Nothing
        m_Adding = False
    End Sub

    Public Sub Close()
        m_Closed = True
    End Sub

    '----- for Field -----

    Friend Function GetValue(ByVal i As Integer) As Object
        Check()
        If m_Buffer IsNot Nothing Then Return m_Buffer(i)
        If Not HasCurrent Then Throw NoCurrentRecord()
        Return m_Data.Rows(m_Pos)(i)
    End Function

    Friend Sub SetValue(ByVal i As Integer, ByVal raw As Object)
        Check()
        If m_Buffer Is Nothing Then Throw Fail(3020, "Update or CancelUpdate without AddNew or Edit.")
        m_Buffer(i) = raw
        m_Assigned(i) = True
    End Sub

    Friend Shared Function IsText(ByVal t As Short) As Boolean
        Return t = DataTypeEnum.dbText OrElse t = DataTypeEnum.dbMemo OrElse t = DataTypeEnum.dbChar
    End Function
End Class

Public Class Fields
    Implements IEnumerable

    Private ReadOnly m_Items As List(Of Field)

    Friend Sub New(ByVal items As List(Of Field))
        m_Items = items
    End Sub

    ' By position, or by name ignoring case; a missing name raises 3265.
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return ItemOf(m_Items, Index, Function(f) f.Name, 3265, "Item not found in this collection.")
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class

Public Class Field
    Private ReadOnly m_Rs As Recordset
    Private ReadOnly m_Index As Integer

    Friend Sub New(ByVal rs As Recordset, ByVal index As Integer)
        m_Rs = rs
        m_Index = index
    End Sub

    ' The stored or alias spelling.
    Public ReadOnly Property Name As String
        Get
            Return m_Rs.Data.Names(m_Index)
        End Get
    End Property

    ' DataTypeEnum from the column's declared type; for computed columns from the expression/values.
    Public ReadOnly Property Type As Short
        Get
            Return m_Rs.Data.Types(m_Index)
        End Get
    End Property

    ' DBNull.Value for Null, else a value of the field type's .NET type.
    Public Property Value As Object
        Get
            Dim raw As Object = m_Rs.GetValue(m_Index)
            If raw Is Nothing OrElse Convert.IsDBNull(raw) Then Return DBNull.Value
            Select Case CInt(Type)
                Case DataTypeEnum.dbBoolean
                    If TypeOf raw Is Boolean Then Return raw
                    Dim b As Boolean
                    If TypeOf raw Is String AndAlso Boolean.TryParse(CStr(raw), b) Then Return b
                    Return Convert.ToDouble(raw, CultureInfo.InvariantCulture) <> 0
                Case DataTypeEnum.dbByte
                    Return Convert.ToByte(raw, CultureInfo.InvariantCulture)
                Case DataTypeEnum.dbInteger
                    Return Convert.ToInt16(raw, CultureInfo.InvariantCulture)
                Case DataTypeEnum.dbLong
                    Return Convert.ToInt32(raw, CultureInfo.InvariantCulture)
                Case DataTypeEnum.dbDouble
                    Return Convert.ToDouble(raw, CultureInfo.InvariantCulture)
                Case DataTypeEnum.dbDecimal
                    Return Convert.ToDecimal(raw, CultureInfo.InvariantCulture)
                Case DataTypeEnum.dbFloat
                    Return Convert.ToSingle(raw, CultureInfo.InvariantCulture)
                Case Else
                    Return Convert.ToString(raw, CultureInfo.InvariantCulture)
            End Select
        End Get
        Set(ByVal value As Object)
            Dim raw As Object = DBNull.Value
            If value IsNot Nothing AndAlso Not Convert.IsDBNull(value) Then
                Try
                    Select Case CInt(Type)
                        Case DataTypeEnum.dbBoolean
                            raw = If(CBool(value), -1L, 0L)
                        Case DataTypeEnum.dbByte, DataTypeEnum.dbInteger, DataTypeEnum.dbLong
                            raw = CLng(value)
                        Case DataTypeEnum.dbDouble, DataTypeEnum.dbDecimal, DataTypeEnum.dbFloat
                            raw = CDbl(value)
                        Case Else
                            raw = Convert.ToString(value, CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    Throw Fail(3421, "Data type conversion error.")
                End Try
            End If
            m_Rs.SetValue(m_Index, raw)
        End Set
    End Property
End Class
