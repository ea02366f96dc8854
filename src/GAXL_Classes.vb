' Supplies the collection and error types the GAXL layer works with, plus a loader for hierarchy
' values. CListAsSet is a string list that drops duplicates. CharValList groups CharVal objects by
' characteristic id, reuses an existing value on creation, and marks values outside an alias's
' allowed set as Ignore_Invalid. CSAPConsAccessException carries an error code and parameter that
' GAXL.ProcessError turns into a message. CHierValues runs a top-level DAO query and then one
' child query per non-leaf node, flattening the tree depth-first into a list of CHryValue with
' level and parent.
Option Strict On

Imports SAPConsBase

Friend Class CListAsSet
  Inherits List(Of String)

  Sub New()
    MyBase.New()
  End Sub

  Sub New(capacity As Integer)
    MyBase.New(capacity)
  End Sub

  ''' <summary>
  ''' Contains scans linearly, so each Add costs O(n) and AddRange O(n·m). These methods shadow the
  ''' base ones by signature, so calls made through a List(Of String) or IList reference skip the
  ''' duplicate check.
  ''' </summary>
  Overloads Sub Add(item As String)
    If Not Contains(item) Then
      MyBase.Add(item)
    End If
  End Sub

  Overloads Sub AddRange(collection As IEnumerable(Of String))
    If collection IsNot Nothing Then
      For Each lVal In collection
        Add(lVal)
      Next
    End If
  End Sub

  Overloads Function Contains(item As String) As Boolean
    Return Me.Any(Function(p) String.Compare(p, item, StringComparison.InvariantCulture) = 0)
  End Function

  ''' <summary>
  ''' Uses the same invariant-culture comparison as Contains and returns the first matching
  ''' position, or -1.
  ''' </summary>
  Overloads Function IndexOf(item As String) As Integer
    Dim lResult As Integer = -1, lPos As Integer = 0
    For Each lVal In Me
      If String.Compare(lVal, item, StringComparison.InvariantCulture) = 0 Then
        lResult = lPos
        Exit For
      End If
      lPos += 1
    Next
    Return lResult
  End Function

  Overloads Function IndexOf(item As String, index As Integer) As Integer
    Throw New NotImplementedException()
  End Function

  Overloads Function IndexOf(item As String, index As Integer, count As Integer) As Integer
    Throw New NotImplementedException()
  End Function

  Overloads Sub Insert(index As Integer, item As String)
    Throw New NotImplementedException()
  End Sub

  Overloads Sub InsertRange(index As Integer, item As IEnumerable(Of String))
    Throw New NotImplementedException()
  End Sub
End Class

Friend Class CharValList
  Inherits Dictionary(Of String, IList(Of CharVal))

  Private ReadOnly m_GAXL As GAXL

  Public Sub New(aGAXL As GAXL)
    ' The base constructor must run first, so the null check follows it; keys compare by invariant
    ' culture.
    MyBase.New(StringComparer.InvariantCulture)
    If aGAXL Is Nothing Then Throw New ArgumentNullException("aGAXL", "Parameter aGAXL is nothing.")

    m_GAXL = aGAXL
  End Sub

  ''' <summary>
  ''' Find-or-create: the match uses the same fields as CharVal.Equals. A second call with identical
  ''' values returns the first instance unchanged, even if aParentId differs, and the list grows
  ''' only once. The characteristic's list is created on first use.
  ''' </summary>
  Public Function CreateCharVal(aCharId As String, aValueId As String, aIsSet As SetType, aIsNode As Boolean, aHierarchy As String, aParentId As String, Optional aIsAlias As Boolean = False) As CharVal
    If String.IsNullOrEmpty(aCharId) Then Throw New ArgumentException("Parameter aCharId is empty string or nothing.", "aCharId")

    Dim lVal As CharVal = Nothing
    Dim lList As IList(Of CharVal) = Nothing
    If Not TryGetValue(aCharId, lList) Then
      lList = New List(Of CharVal)
      Add(aCharId, lList)
    End If
    For Each p As CharVal In lList
      If String.Compare(p.ValueId, aValueId, StringComparison.InvariantCulture) = 0 AndAlso p.IsSet = aIsSet AndAlso String.Compare(p.HierarchyId, aHierarchy, StringComparison.InvariantCulture) = 0 AndAlso p.IsNode = aIsNode AndAlso p.IsAliasExpansion = aIsAlias Then
        lVal = p
        Exit For
      End If
    Next
    If lVal Is Nothing Then
      lVal = New CharVal(aCharId)
      lVal.CharIdAccess = m_GAXL.FieldTranslate(aCharId, False)
      lVal.ValueId = aValueId
      lVal.HierarchyId = aHierarchy
      lVal.ParentCharId = aParentId
      lVal.IsNode = aIsNode
      lVal.IsSet = aIsSet
      lVal.IsAliasExpansion = aIsAlias
      lList.Add(lVal)
    End If
    Return lVal
  End Function

  Public Sub RemoveCharVal(aCharVal As CharVal)
    If aCharVal Is Nothing Then Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is nothing.")

    ' The dictionary indexer throws KeyNotFoundException when no list exists for the CharId.
    ' Remove uses CharVal.Equals, so the first equal value is removed.
    Me(aCharVal.CharId).Remove(aCharVal)

  End Sub

  Public Sub InsertCharVal(aCharVal As CharVal)
    If aCharVal Is Nothing Then Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is nothing.")

    ' Also needs an existing key, and adds without checking for an equal value already present.
    Me(aCharVal.CharId).Add(aCharVal)

  End Sub

  ''' <summary>
  ''' Returns a new flat list, so callers may modify it while iterating or changing the dictionary.
  ''' </summary>
  Public Function GetAllCharVals() As IEnumerable(Of CharVal)
    Dim Result As New List(Of CharVal)
    For Each lKeyValuePair As KeyValuePair(Of String, IList(Of CharVal)) In Me
      Result.AddRange(lKeyValuePair.Value)
    Next

    Return Result
  End Function

  ''' <summary>
  ''' A value without set items is valid when its ValueId equals the ValueId of any of aCharVal's
  ''' set items; otherwise it becomes Ignore_Invalid. For example, allowed A and B with entry C
  ''' marks C. A set entry is never flagged itself; its leaves are checked recursively.
  ''' </summary>
  Public Sub FilterValue(aCharVal As CharVal, aEntry As CharVal)
    If aCharVal Is Nothing Then Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is Nothing.")

    If Not aEntry.HasSetItem Then
      'check if aCharVal Contains aEntry...if yes then return
      For Each lSetItem As CharVal In aCharVal.SetItems
        If String.Compare(lSetItem.ValueId, aEntry.ValueId, StringComparison.InvariantCulture) = 0 Then
          Return
        End If
      Next

      aEntry.Flag = FlagUseMatchesType.Ignore_Invalid
    Else
      For Each lSetItem As CharVal In aEntry.SetItems
        FilterValue(aCharVal, lSetItem)
      Next
    End If
  End Sub

  Public Function FilterFixed(aFixed As IEnumerable(Of CharVal), aCharValList As CharValList) As Boolean
    If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")

    ' Each alias's first set item supplies both the allowed values and the characteristic id to
    ' filter.
    For Each lFixed In aFixed.Where(Function(p) p.IsSet = MyGlobals.SetType.Alias)
      Dim lCharId As String = lFixed.SetItems(0).CharId
      For Each lValue In aFixed.Where(Function(p) String.Compare(p.CharId, lCharId, StringComparison.InvariantCulture) = 0)
        FilterValue(lFixed.SetItems(0), lValue)
        ' Returns True at the first invalid fixed value, leaving later aliases unprocessed. A
        ' value already at Ignore_Invalid before the call also triggers it.
        If lValue.Flag = FlagUseMatchesType.Ignore_Invalid Then
          Return True
        End If
      Next

      ' Unmatched values in the list are filtered too, but marking them invalid never changes the
      ' result.
      For Each lRemaining In aCharValList.GetAllCharVals().Where(Function(p) p.Flag = FlagUseMatchesType.Use_Unknown_NoMatch AndAlso p.CharId = lCharId)
        FilterValue(lFixed.SetItems(0), lRemaining)
      Next
    Next
    Return False
  End Function
End Class

Friend Class CSAPConsAccessException
  Inherits ApplicationException

  ''' <summary>
  ''' These map the base error codes to local names; the dependent-characteristic and
  ''' incomplete-binding names share one code.
  ''' </summary>
  Public Const ERR_CAS_INVALID_CHARACTERISTIC As Integer = ERR_INVALID_CHAR
  Public Const ERR_CAS_INVALID_ASPECT As Integer = ERR_INVALID_ASPECT
  Public Const ERR_CAS_INVALID_ATTRIB As Integer = ERR_INVALID_ATTRIBUTE
  Public Const ERR_CAS_INVALID_HIERARCHY As Integer = ERR_INVALID_HIERARCHY
  Public Const ERR_CAS_CHAR_IS_NOT_SUMMABLE As Integer = ERR_NOT_SUMMABLE
  Public Const ERR_CAS_AMBIGOUS_SIGNHANDLING As Integer = ERR_INCONSISTENT_SIGN
  Public Const ERR_CAS_INVALID_SET As Integer = ERR_INVALID_SET
  Public Const ERR_CAS_INVALID_CHAR_VALUE As Integer = ERR_INVALID_VALUE
  Public Const ERR_CAS_INVALID_X_HEADER As Integer = ERR_X_HEADER
  Public Const ERR_CAS_INVALID_Y_HEADER As Integer = ERR_Y_HEADER
  Public Const ERR_CAS_INVALID_DEP_CHAR As Integer = ERR_INVALID_BINDING
  Public Const ERR_CAS_INCOMPLETE_BINDING As Integer = ERR_INVALID_BINDING
  Public Const ERR_CAS_NO_KEYFIG As Integer = ERR_NO_KEYFIG
  Public Const ERR_CAS_MISSING_UNIT As Integer = ERR_MISSING_UNIT

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(aMessage As String)
    MyBase.new(aMessage)
  End Sub
  Public Sub New(aMessage As String, aInnerException As Exception)
    MyBase.new(aMessage, aInnerException)
  End Sub

  Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Private _ErrorCode As Integer
  Public Property ErrorCode() As Integer
    Get
      Return (_ErrorCode)
    End Get
    Set(ByVal Value As Integer)
      _ErrorCode = Value
    End Set
  End Property

  Private _MessageID As String
  Public Property MessageID() As String
    Get
      Return (_MessageID)
    End Get
    Set(ByVal Value As String)
      _MessageID = Value
    End Set
  End Property

  Private _Parameter As String
  Public Property Parameter() As String
    Get
      Return (_Parameter)
    End Get
    Set(ByVal Value As String)
      _Parameter = Value
    End Set
  End Property
End Class

Friend Class CHierValues
  ''' <summary>
  ''' Filled in depth-first order: each node appears directly before its descendants.
  ''' </summary>
  Private ReadOnly m_Data As List(Of CHryValue)
  ''' <summary>
  ''' Child-level query opened once per Load and reused by every recursive ReadHierarchy call; it is
  ''' reset at the start of Load and closed in its Finally.
  ''' </summary>
  Private m_Query As Microsoft.Office.Interop.Access.Dao.QueryDef

  Public Sub New()
    MyBase.New()

    m_Data = New List(Of CHryValue)
    m_Query = Nothing
  End Sub

  ''' <summary>
  ''' Replaces any earlier result. Ids are normalized and the aspect, characteristic, binding and
  ''' hierarchy are checked before any query runs.
  ''' </summary>
  Friend Sub Load(aParent As GAXL, aDB As Microsoft.Office.Interop.Access.Dao.Database, aAspectId As String, aCharId As String, aHierId As String, aBindingArray As IEnumerable(Of CCharIdValueId))
    If aDB Is Nothing Then Throw New NullReferenceException("Database connection is not available.")

    Dim lQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing
    Dim lRst As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

    Try
      '//Clear data
      m_Data.Clear()
      m_Query = Nothing

      aCharId = MyGlobals.NormalizeID(aCharId)
      aHierId = MyGlobals.NormalizeInput(aParent, aHierId, aCharId)

      aParent.IsValidAspect(aAspectId)
      aParent.IsValidCharacteristic(aCharId)
      aParent.IsValidBinding(aBindingArray, aCharId, UsageType.Hierarchy)
      aParent.IsValidHierarchy(aCharId, aHierId, aBindingArray)

      'query passes
      lQuery = OpenQuery("GAXL_HIER_TOP_" & aCharId, aDB)
      ' ERR_CAS_INVALID_HIERARCHY is used both for a missing query and for an empty top level; Parameter
      ' carries the hierarchy id.
      If lQuery Is Nothing Then
        'Error_Handling: throw appropriate exception
        Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_HIERARCHY, .Parameter = aHierId}
      End If
      ' Dependent characteristics are bound first; the named parameter "P" plus the characteristic
      ' id then receives the hierarchy id.
      aParent.BindDependents(lQuery, aBindingArray)

      lQuery.Parameters("P" & aCharId).Value = aHierId
      lRst = lQuery.OpenRecordset
      If lRst.EOF Then
        'Error_Handling: throw appropriate exception
        Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_HIERARCHY, .Parameter = aHierId}
      End If
      ' RecordCount counts only the rows reached so far; after MoveLast it counts all top nodes.
      lRst.MoveLast()
      lRst.MoveFirst()
      While Not lRst.EOF
        Dim lData As New CHryValue()
        lData.ValueDesc = MyGlobals.NormalizeText(MyGlobals.GetString(lRst.Fields("descr")))
        ' The top query reports a leaf as 1, while ReadHierarchy compares its field against -1.
        lData.IsLeaf = (MyGlobals.GetInt32(lRst.Fields("IsLeaf")) = 1)
        ' With one top node, that root gets level 0 and its children level 1. With two top nodes,
        ' both roots get level 1 and their children level 2.
        lData.HierLevel = (If(lRst.RecordCount = 1, 0, 1))
        lData.Value = MyGlobals.NormalizeOutput(aParent,
                                   MyGlobals.GetString(lRst.Fields("node_id")),
                                   MyGlobals.GetString(lRst.Fields("char_id")),
                                   MyGlobals.GetInt32(lRst.Fields("length")))

        lData.ParentCharId = String.Empty
        lData.NodeCharId = String.Empty
        lData.CompoundChar = String.Empty

        m_Data.Add(lData)

        If Not lData.IsLeaf Then
          ' A node the data calls non-leaf but that has no child rows is turned into a leaf.
          If Not ReadHierarchy(aParent, MyGlobals.NormalizeID(MyGlobals.GetString(lRst.Fields("node_id"))), aCharId, aDB, aBindingArray, lData.HierLevel + 1, lData.Value) Then lData.IsLeaf = True
        End If

        lRst.MoveNext()
      End While
    Catch lEx As CSAPConsAccessException
      If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CHierValues.Load: ", lEx)
      ' Domain errors are logged and rethrown as a plain ApplicationException carrying the message
      ' ProcessError builds.
      Throw New ApplicationException(aParent.ProcessError(lEx))
    Catch lEx As Exception
      ' Any other failure drops the partly built list before rethrowing unchanged.
      m_Data.Clear()
      If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CHierValues.Load: ", lEx)
      Throw
    Finally
      ' Both queries and the recordset are closed whether loading succeeded or not.
      If lRst IsNot Nothing Then lRst.Close()
      If lQuery IsNot Nothing Then lQuery.Close()
      If m_Query IsNot Nothing Then m_Query.Close()
    End Try


  End Sub

  ''' <summary>
  ''' Appends the children of aNodeId at aLevel, each with ParentCharId set to the parent's output
  ''' value, and recurses into non-leaf ones. Returns False only when the node has no child rows.
  ''' </summary>
  Private Function ReadHierarchy(aParent As GAXL,
                                 aNodeId As String,
                                 aCharId As String,
                                 aDB As Microsoft.Office.Interop.Access.Dao.Database,
                                 aBindingArray As IEnumerable(Of CCharIdValueId),
                                 aLevel As Integer,
                                 aParentCharId As String) As Boolean

    If m_Query Is Nothing Then
      ' A missing child query raises the hierarchy error without a Parameter.
      m_Query = OpenQuery("GAXL_HIER_VAL_" & aCharId, aDB)
      If m_Query Is Nothing Then
        'Error_Handling: throw appropriate exception!
        Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_HIERARCHY}
      End If
      aParent.BindDependents(m_Query, aBindingArray)
    End If

    ' Each call resets the shared query's parameter before opening its own recordset, so every
    ' nesting level keeps a separate recordset open.
    m_Query.Parameters("P" & aCharId).Value = aNodeId
    Dim lRst As Microsoft.Office.Interop.Access.Dao.Recordset = m_Query.OpenRecordset
    Try
      If lRst.EOF Then Return False

      While Not lRst.EOF
        Dim lData As New CHryValue()
        lData.ValueDesc = MyGlobals.NormalizeText(MyGlobals.GetString(lRst.Fields("descr")))
        lData.IsLeaf = (MyGlobals.GetInt(lRst.Fields("IsLeaf")) = -1)
        lData.HierLevel = aLevel
        lData.Value = MyGlobals.NormalizeOutput(aParent,
                                   MyGlobals.GetString(lRst.Fields("node_id")),
                                   MyGlobals.GetString(lRst.Fields("char_id")),
                                   MyGlobals.GetInt32(lRst.Fields("length")))

        lData.ParentCharId = aParentCharId
        lData.NodeCharId = String.Empty
        lData.CompoundChar = String.Empty

        m_Data.Add(lData)

        If Not lData.IsLeaf Then
          If Not ReadHierarchy(aParent, MyGlobals.GetString(lRst.Fields("node_id")), aCharId, aDB, aBindingArray, lData.HierLevel + 1, lData.Value) Then
            ' A False result means the recursive call added nothing, so the last item is still
            ' this row's entry.
            m_Data.Last().IsLeaf = True
          End If
        End If

        lRst.MoveNext()
      End While
    Finally
      lRst.Close()
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Returns the internal list itself, so a later Load clears and refills what callers already
  ''' hold.
  ''' </summary>
  Public ReadOnly Property Result() As IEnumerable(Of CHryValue)
    Get
      Return m_Data
    End Get
  End Property
End Class
