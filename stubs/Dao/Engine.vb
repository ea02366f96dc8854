' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), doing the database work on SQLite:
' the engine, its workspaces (transactions as SQLite savepoints), properties and DAO's errors.
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Friend Module DaoErr
    ' DAO errors reach the caller as COMException with HRESULT &H800A0000 + the DAO error number.
    Friend Function Fail(ByVal number As Integer, ByVal message As String) As COMException
        Return New COMException(message, &H800A0000 + number)
    End Function

    Friend Function NoCurrentRecord() As COMException
        Return Fail(3021, "No current record.")
    End Function

    Friend Function FromSqlite(ByVal ex As SqliteException) As COMException
        Dim m As String = ex.Message.Replace(vbCr, " ").Replace(vbLf, " ").Replace("SQLite error", "").Trim()
        Dim n As Integer = 3075
        If m.Contains("no such table") Then
            n = 3078
        ElseIf m.Contains("no such column") Then
            n = 3061
        ElseIf m.Contains("constraint") Then
            n = 3022
        ElseIf m.Contains("syntax error") Then
            n = 3131
        End If
        Return Fail(n, m)
    End Function

    ' A name without its enclosing brackets: "[PUSER]" -> "PUSER".
    Friend Function Bare(ByVal name As String) As String
        If name IsNot Nothing AndAlso name.Length >= 2 AndAlso name.StartsWith("[") AndAlso name.EndsWith("]") Then
            Return name.Substring(1, name.Length - 2)
        End If
        Return name
    End Function

    ' Collection lookup by position or by name (case and brackets ignored).
    Friend Function ItemOf(Of T)(ByVal items As IList(Of T), ByVal index As Object, ByVal getName As Func(Of T, String),
                                 ByVal errNumber As Integer, ByVal errText As String) As T
        If TypeOf index Is String Then
            Dim key As String = Bare(DirectCast(index, String))
            For Each it As T In items
                If String.Equals(Bare(getName(it)), key, StringComparison.OrdinalIgnoreCase) Then Return it
            Next
        ElseIf index IsNot Nothing AndAlso IsNumeric(index) Then
            Dim i As Integer = CInt(index)
            If i >= 0 AndAlso i < items.Count Then Return items(i)
        End If
        Throw Fail(errNumber, errText)
    End Function

    ' An Optional Object argument as a number; omitted (Nothing or Type.Missing) is 0.
    Friend Function ArgValue(ByVal arg As Object) As Integer
        If arg Is Nothing OrElse TypeOf arg Is System.Reflection.Missing Then Return 0
        Return CInt(arg)
    End Function
End Module

Public Class [Property]
    Private ReadOnly m_Name As String
    Private ReadOnly m_Value As Object

    Friend Sub New(ByVal name As String, ByVal value As Object)
        m_Name = name
        m_Value = value
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            Return m_Value
        End Get
    End Property
End Class

Public Class Properties
    Implements IEnumerable

    Private ReadOnly m_Items As List(Of [Property])

    Friend Sub New(ParamArray items() As [Property])
        m_Items = New List(Of [Property])(items)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As [Property]
        Get
            Return ItemOf(m_Items, Index, Function(p) p.Name, 3270, "Property not found.")
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class

Public Class DBEngine
    ' Workspaces(0), the engine's default workspace; it never holds a database here.
    Private ReadOnly m_Default As New Workspace("#Default Workspace#", "admin")

    Public ReadOnly Property Version As String
        Get
            ' Gives the SQLite library's version, unlike DAO, whose DBEngine.Version is the
            ' version of DAO itself.
            Return SqliteConnection.SQLiteVersion
        End Get
    End Property

    Public ReadOnly Property Properties As Properties
        Get
            Return New Properties(New [Property]("Version", Version))
        End Get
    End Property

    Public ReadOnly Property Workspaces As Workspaces
        Get
            Return New Workspaces(m_Default)
        End Get
    End Property

    Public Function CreateWorkspace(ByVal Name As String, ByVal UserName As String, ByVal Password As String,
                                    Optional ByVal UseType As Object = Nothing) As Workspace
        ' Password and UseType are ignored, and the new workspace is not added to Workspaces. DAO
        ' checks the user name and password, and appends each workspace it creates to that
        ' collection.
        Return New Workspace(Name, UserName)
    End Function

    Public Sub BeginTrans()
        m_Default.BeginTrans()
    End Sub

    Public Sub CommitTrans(Optional ByVal Options As Integer = 0)
        m_Default.CommitTrans(Options)
    End Sub

    Public Sub Rollback()
        m_Default.Rollback()
    End Sub
End Class

Public Class Workspaces
    Private ReadOnly m_Items As List(Of Workspace)

    Friend Sub New(ParamArray items() As Workspace)
        m_Items = New List(Of Workspace)(items)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As Workspace
        Get
            Return ItemOf(m_Items, Index, Function(w) w.Name, 3265, "Item not found in this collection.")
        End Get
    End Property
End Class

Public Class Workspace
    Private ReadOnly m_Name As String
    Private ReadOnly m_User As String
    Private ReadOnly m_Databases As New List(Of Database)
    Private m_Depth As Integer
    Private m_Closed As Boolean

    Friend Sub New(ByVal name As String, ByVal user As String)
        m_Name = name
        m_User = user
    End Sub

    Friend ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Properties As Properties
        Get
            Return New Properties(New [Property]("Name", m_Name), New [Property]("UserName", m_User))
        End Get
    End Property

    Private Sub CheckOpen()
        If m_Closed Then Throw Fail(3420, "Object invalid or no longer set.")
    End Sub

    ' Opens the SQLite file; one connection per database carries all its statements and transactions.
    Public Function OpenDatabase(ByVal Name As String) As Database
        CheckOpen()
        Dim db As New Database(Name)
        m_Databases.Add(db)
        Return db
    End Function

    ' Transactions nest: each level is a savepoint on every open database of the workspace.
    Public Sub BeginTrans()
        CheckOpen()
        ' Nesting has no limit here, unlike DAO, where transactions nest at most five levels deep.
        m_Depth += 1
        For Each db As Database In m_Databases
            If db.IsOpen Then
                db.Run("SAVEPOINT dao_tx" & (db.TxDepth + 1), Nothing)
                db.TxDepth += 1
            End If
        Next
    End Sub

    Public Sub CommitTrans(Optional ByVal Options As Integer = 0)
        ' Options is ignored here, unlike DAO, which accepts dbForceOSFlush to flush the commit to
        ' disk.
        EndTrans(False)
    End Sub

    Public Sub Rollback()
        EndTrans(True)
    End Sub

    Private Sub EndTrans(ByVal undo As Boolean)
        CheckOpen()
        If m_Depth = 0 Then Throw Fail(3034, "You tried to commit or rollback a transaction without first beginning a transaction.")
        For Each db As Database In m_Databases
            If db.IsOpen AndAlso db.TxDepth > 0 Then
                If undo Then db.Run("ROLLBACK TO dao_tx" & db.TxDepth, Nothing)
                db.Run("RELEASE dao_tx" & db.TxDepth, Nothing)
                db.TxDepth -= 1
            End If
        Next
        ' Counted down only when it ended: a commit that fails leaves the transaction open, to be rolled back.
        m_Depth -= 1
    End Sub

    ' Closing a workspace closes its databases.
    Public Sub Close()
        For Each db As Database In m_Databases
            db.Close()
        Next
        m_Closed = True
    End Sub
End Class
