' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), doing the database work on SQLite:
' query definitions (saved in MSysQueryDefs or temporary) and their parameters. A PARAMETERS
' clause declares parameters; a [bracketed] name that is no table, column or alias is one too.

' _QueryDef carries the members; QueryDef converts to it implicitly.
Public Class _QueryDef
    Private ReadOnly m_Db As Database
    Private ReadOnly m_Name As String
    Private ReadOnly m_Sql As String
    Private ReadOnly m_Updated As Object
    Private m_Plan As SqlPlan
    Private m_Parameters As Parameters

    Friend Sub New(ByVal db As Database, ByVal name As String, ByVal sql As String, ByVal updated As Object)
        m_Db = db
        m_Name = name
        m_Sql = sql
        m_Updated = updated
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ' The query's own Access SQL, PARAMETERS clause included.
    Public ReadOnly Property SQL As String
        Get
            Return m_Sql
        End Get
    End Property

    Public ReadOnly Property Parameters As Parameters
        Get
            Prepare()
            Return m_Parameters
        End Get
    End Property

    Public ReadOnly Property Properties As Properties
        Get
            Return New Properties(New [Property]("Name", m_Name), New [Property]("SQL", m_Sql), New [Property]("LastUpdated", m_Updated))
        End Get
    End Property

    Private Sub Prepare()
        If m_Plan Is Nothing Then
            Dim names As New List(Of String)
            m_Plan = Translate(m_Sql, names, m_Db.KnownNames())
            m_Parameters = New Parameters(names.Select(Function(n) New Parameter(n)).ToList())
        End If
    End Sub

    ' The rows are read at once: later parameter changes do not alter an opened recordset.
    Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing,
                                  Optional ByVal LockEdit As Object = Nothing) As Recordset
        Prepare()
        Dim rsType As Integer = ArgValue(Type)
        Return m_Db.OpenPlan(m_Plan, m_Parameters.Values(), If(rsType <= 1, RecordsetTypeEnum.dbOpenDynaset, rsType), m_Name)
    End Function

    Public Sub Execute(Optional ByVal Options As Object = Nothing)
        Prepare()
        m_Db.ExecPlan(m_Plan, m_Parameters.Values(), (ArgValue(Options) And RecordsetOptionEnum.dbFailOnError) <> 0)
    End Sub

    ' Nothing to release; recordsets opened from the query stay usable.
    Public Sub Close()
    End Sub
End Class

Public Class QueryDef
    Inherits _QueryDef

    Friend Sub New(ByVal db As Database, ByVal name As String, ByVal sql As String, ByVal updated As Object)
        MyBase.New(db, name, sql, updated)
    End Sub
End Class

Public Class Parameters
    Implements IEnumerable

    Private ReadOnly m_Items As List(Of Parameter)

    Friend Sub New(ByVal items As List(Of Parameter))
        m_Items = items
    End Sub

    ' By position, or by name with or without brackets, ignoring case; a missing name raises 3265.
    Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
        Get
            Return ItemOf(m_Items, Index, Function(p) p.Name, 3265, "Item not found in this collection.")
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Friend Function Values() As Object()
        Return m_Items.Select(Function(p) p.Value).ToArray()
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class

Public Class Parameter
    Private ReadOnly m_Name As String

    Friend Sub New(ByVal name As String)
        m_Name = name
    End Sub

    ' The name as declared, brackets kept.
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ' Nothing binds Null.
    Public Property Value As Object
End Class
