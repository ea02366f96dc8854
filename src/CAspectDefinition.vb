Imports Microsoft.Office.Interop.Access.Dao
Imports SAPConsBase

''' <summary>
''' Internal class used to access characteristic definitions for aspect.
''' </summary>
'''
''' <remarks>$Date$ $Revision$</remarks>
Friend Class CAspectDefinition
  ''' <summary>
  ''' Local storage for readed data.
  ''' </summary>
  '''
  ''' <remarks>$Author$</remarks>
  Private ReadOnly m_CharList As List(Of CCharDefinitionAccess)

  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Public Sub New()
    MyBase.New()
    m_CharList = New List(Of CCharDefinitionAccess)()
  End Sub

#Region "class properties"

  ''' <summary>
  ''' Count of rows with data.
  ''' </summary>
  '''
  ''' <remarks>$Date: 2007-12-13 11:32:29 +0100 (čt, 13 XII 2007) $ $Revision: 5657 $</remarks>
  Public ReadOnly Property RowCount() As Integer
    Get
      ' Zero before Load and after a failed Load.
      Return m_CharList.Count
    End Get
  End Property

  ''' <summary>
  ''' Indexer - allows the array-like access of local data.
  ''' </summary>
  '''
  ''' <param name="aCharID">Characteristic R3 or UI identifier</param>
  ''' <param name="aR3ID">Option on whether R3 or UI identifier was sent.</param>
  '''
  ''' <returns>
  '''   <para>
  ''' System.String
  ''' </para>
  ''' </returns>
  '''
  ''' <remarks>$Date: 2018-09-07 11:20:00 +0200 (pá, 07 IX 2018) $ $Revision: 7317 $</remarks>
  Default Friend ReadOnly Property Description(aCharID As String, Optional aR3ID As Boolean = True) As String
    Get
      Dim result As String

      Dim aux As CCharDefinitionAccess
      If aR3ID Then
        ' CharId matching is case-sensitive; SingleOrDefault throws if two rows share the same
        ' ID.
        aux = m_CharList.SingleOrDefault(Function(row) String.Compare(row.CharId, aCharID, StringComparison.InvariantCulture) = 0)
      Else
        aux = m_CharList.SingleOrDefault(Function(row As CCharDefinitionAccess) String.Compare(row.AccessId, aCharID, StringComparison.InvariantCulture) = 0)
      End If

      If aux IsNot Nothing Then
        result = aux.Description
      Else
        ' An unknown ID falls back to the ID itself, so callers always get some text.
        result = aCharID
      End If

      Return result
    End Get
  End Property

  ''' <summary>
  ''' Indexer - allows the array-like access of local data.
  ''' </summary>
  ''' <param name="aCharID">Characteristic R3 identifier.</param>
  ''' <value>
  ''' System.Boolean
  ''' </value>
  ''' <returns>
  '''   <para>
  ''' System.Boolean
  ''' </para>
  ''' </returns>
  ''' <exception cref="ArgumentOutOfRangeException">aCharID - ID does not exist in the list.</exception>
  '''
  ''' <remarks>$Date: 2018-08-15 15:37:04 +0200 (st, 15 VIII 2018) $ $Revision: 7315 $</remarks>
  Friend ReadOnly Property HierRollup(aCharID As String) As Boolean
    Get
      ' Unlike Description, an unknown ID here is logged and thrown, not defaulted.
      Dim aux = m_CharList.SingleOrDefault(Function(row) String.Compare(row.CharId, aCharID, StringComparison.InvariantCulture) = 0)

      If aux IsNot Nothing Then
        Return aux.CanHierRollup
      Else
        If GAXL.m_Logger.IsErrorEnabled Then
          GAXL.m_Logger.Error("Method CAspectDefinition.HierRollup: CharId = '" + aCharID + "' was not found in the list of characteristics!")
        End If
        Throw New ArgumentOutOfRangeException("aCharID", aCharID, "Parameter with CharId '" + aCharID + "' was not found within the data.")
      End If
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Population class object by data from DB.
  ''' </summary>
  ''' <param name="aDB">Opened database with accessible structures and stored data.</param>
  '''
  ''' <exception cref="ArgumentNullException">aDB DB is not available.</exception>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Friend Sub Load(aDB As Database)
    ' Throws ArgumentNullException here, while the other loaders throw NullReferenceException
    ' for the same case.
    If aDB Is Nothing Then
      Throw New ArgumentNullException("Database connection is not available.")
    End If

    Dim aRS As Recordset = Nothing

    ' Cleared before the Try, so a failed Load never leaves rows from an earlier Load in the
    ' list.
    m_CharList.Clear()

    Try
      'open DAO recordset with tabs and columns of table
      aRS = aDB.OpenRecordset("GAXL_CHAR_DEF")

      'count record in table
      aRS.MoveLast(0)
      aRS.MoveFirst()

      'fill aspect data into table fields
      Do While (Not aRS.EOF)
        Dim aCharDefAccess As New CCharDefinitionAccess()
        aCharDefAccess.CharId = NormalizeID(GetString(aRS.Fields("char_id")))
        aCharDefAccess.IsSummable = GetBoolean(aRS.Fields("summable"))
        aCharDefAccess.IsSet = GetBoolean(aRS.Fields("IsSet"))
        aCharDefAccess.IsBreakdown = GetBoolean(aRS.Fields("IsBreakdown"))
        aCharDefAccess.Description = GetString(aRS.Fields("descr"))
        Dim anAuxText = GetString(aRS.Fields("AlphaExit"))
        If Not String.IsNullOrEmpty(anAuxText) Then
          ' Only the first character of AlphaExit is kept; an empty value leaves the Char
          ' default.
          aCharDefAccess.AlphaExit = anAuxText.Chars(0)
        End If
        aCharDefAccess.AllowWildcard = GetBoolean(aRS.Fields("AllowWildcard"))
        aCharDefAccess.Length = GetInt32(aRS.Fields("length"))
        aCharDefAccess.AccessId = GetString(aRS.Fields("Field"))

        ' Older tables lack the trailing columns, so the column count decides what is read; e.g.
        ' a 10-column table reads visible but not the has* flags.
        If aRS.Fields.Count > 9 Then
          aCharDefAccess.IsVisible = GetBoolean(aRS.Fields("visible"))
        Else
          aCharDefAccess.IsVisible = True
        End If

        ' At least 11 columns are needed to read the has* flags; otherwise all four default to
        ' True.
        If aRS.Fields.Count > 10 Then
          aCharDefAccess.HasSingle = GetBoolean(aRS.Fields("hasValues"))
          aCharDefAccess.HasSet = GetBoolean(aRS.Fields("hasSets"))
          aCharDefAccess.HasHierarchy = GetBoolean(aRS.Fields("hasHiers"))
          aCharDefAccess.HasAttribute = GetBoolean(aRS.Fields("hasAttribs"))
        Else
          aCharDefAccess.HasSingle = True
          aCharDefAccess.HasSet = True
          aCharDefAccess.HasHierarchy = True
          aCharDefAccess.HasAttribute = True
        End If

        ' At least 15 columns are needed for newGroup, lazyCompound and hierRollup.
        If aRS.Fields.Count > 14 Then
          aCharDefAccess.IsNewGroup = GetBoolean(aRS.Fields("newGroup"))
          aCharDefAccess.LazyCompound = CType(GetByte(aRS.Fields("lazyCompound")), LazyCompoundType)
          aCharDefAccess.CanHierRollup = GetBoolean(aRS.Fields("hierRollup"))
        Else
          aCharDefAccess.IsNewGroup = False
          aCharDefAccess.LazyCompound = LazyCompoundType.None
          aCharDefAccess.CanHierRollup = False
        End If

        aCharDefAccess.TextTypes = TextTypes.Name

        'add data to the collection
        m_CharList.Add(aCharDefAccess)

        aRS.MoveNext()
      Loop

    Catch ex As Exception
      ' Drops the rows added before the failure, so callers never see a partial list.
      m_CharList.Clear()

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CAspectDefinition.Load: ", ex)
      End If

      Throw New CSAPConsAccessException("Error occured while working with MS Access DB.", ex)
    Finally
      If aRS IsNot Nothing Then
        ' Runs on success and failure alike, so the recordset is always closed once opened.
        aRS.Close()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Access to local data.
  ''' </summary>
  ''' <value>
  ''' System.Collections.Generic.IEnumerable{CharDefinition}
  ''' </value>
  ''' <returns>
  '''   <para>
  ''' Local data.
  ''' </para>
  ''' </returns>
  '''
  ''' <remarks>$Date:: $ $Revision:: $ $Author:: $</remarks>
  Public ReadOnly Property Result() As IEnumerable(Of CCharDefinition)
    Get
      'return the result as the IEnunerable collection
      Dim aResult As New List(Of CCharDefinition)(m_CharList.Count)

      ' Callers get a new list holding Clone results, never m_CharList itself.
      For Each item As CCharDefinition In m_CharList
        aResult.Add(DirectCast(item.Clone(), CCharDefinition))
      Next

      Return aResult
    End Get
  End Property

  Friend ReadOnly Property AspectDefinitions() As IEnumerable(Of CCharDefinitionAccess)
    Get
      ' Returns the stored list itself, so callers see the contents of any later Load.
      Return m_CharList
    End Get
  End Property

  ''' <summary>
  ''' Single throws when no row matches; with aCanBeDefault a missing ID gives Nothing, but
  ''' duplicate IDs still throw.
  ''' </summary>
  Friend Function GetAspectDefinition(aCharId As String, Optional aCanBeDefault As Boolean = False) As CCharDefinitionAccess
    Dim def As CCharDefinitionAccess
    If aCanBeDefault Then
      def = m_CharList.SingleOrDefault(Function(item) String.Compare(item.CharId, aCharId, StringComparison.InvariantCulture) = 0)
    Else
      def = m_CharList.Single(Function(item) String.Compare(item.CharId, aCharId, StringComparison.InvariantCulture) = 0)
    End If

    Return def
  End Function

  ''' <summary>
  ''' Local storage for readed data.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$ $Author$</remarks>
  Friend Class CCharDefinitionAccess
    Inherits CCharDefinition

    ''' <summary>
    ''' AccessId comes from the Field column and is the key matched when Description is called
    ''' with aR3ID set to False.
    ''' </summary>
    Public AccessId As String
    Public IsSet As Boolean
    Public IsBreakdown As Boolean
    Public AlphaExit As Char
    Public Length As Integer
    Public AllowWildcard As Boolean
    Public CanHierRollup As Boolean
  End Class
End Class
