Imports System.Linq
Imports SAPConsBase
Imports DAO = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Holds the rows of GAXL_CHAR_DEPEND, each saying which characteristic depends on which and for
''' which usages.
''' </summary>
Friend Class CDependentChar


#Region "Constructor"

  Public Sub New()
  End Sub

#End Region 'Constructor



#Region "Public Methods"

  ''' <summary>
  ''' Load the dependent characteristics table.
  ''' </summary>
  ''' <param name="aDB">A reference to the database.</param>
  ''' <remarks>The definition of the data should have been loaded beforehand.</remarks>
  Friend Sub Load(ByVal aDB As DAO.Database)
    If (aDB Is Nothing) Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim RS_DEP_CHAR As DAO.Recordset = Nothing
    Dim lNewDepCharData As CDepCharDefinition

    ' Cleared before reading so a reload never appends to rows from an earlier load.
    m_Data.Clear()

    Try
      RS_DEP_CHAR = aDB.OpenRecordset("GAXL_CHAR_DEPEND", DAO.RecordsetTypeEnum.dbOpenTable, 0, DAO.RecordsetOptionEnum.dbReadOnly)

      While (RS_DEP_CHAR.EOF = False)
        lNewDepCharData = New CDepCharDefinition()

        lNewDepCharData.CharId = MyGlobals.NormalizeID(MyGlobals.GetString(RS_DEP_CHAR.Fields("char_id")))
        lNewDepCharData.DepCharId = MyGlobals.NormalizeID(MyGlobals.GetString(RS_DEP_CHAR.Fields("depchar_id")))
        ' A table with only the two id columns grants every usage; the four flag columns are read
        ' only when more than two fields exist.
        If RS_DEP_CHAR.Fields.Count > 2 Then
          lNewDepCharData.Usage(UsageType.Value) = MyGlobals.GetBoolean(RS_DEP_CHAR.Fields("single_value"))
          lNewDepCharData.Usage(UsageType.Hierarchy) = MyGlobals.GetBoolean(RS_DEP_CHAR.Fields("hierarchy"))
          lNewDepCharData.Usage(UsageType.Set) = MyGlobals.GetBoolean(RS_DEP_CHAR.Fields("Set"))
          lNewDepCharData.Usage(UsageType.Attribute) = MyGlobals.GetBoolean(RS_DEP_CHAR.Fields("Attribute"))
        Else
          lNewDepCharData.Usage(UsageType.Value) = True
          lNewDepCharData.Usage(UsageType.Hierarchy) = True
          lNewDepCharData.Usage(UsageType.Set) = True
          lNewDepCharData.Usage(UsageType.Attribute) = True
        End If

        m_Data.Add(lNewDepCharData)

        RS_DEP_CHAR.MoveNext()
      End While

    Catch ex As Exception
      ' Emptied on failure so callers never see a partially loaded list.
      m_Data.Clear()
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CDependentChar.Load: ", ex)
      End If
      Throw New CSAPConsAccessException("Error while working with database.", ex)
    Finally
      If (RS_DEP_CHAR IsNot Nothing) Then
        RS_DEP_CHAR.Close()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Retrieve the list of all dependent characteristics for a given characteristic. 
  ''' </summary>
  ''' <param name="aCharId">Characteristic to be checked.</param>
  ''' <param name="aUsage">Usage of the characteristic.</param>
  ''' <returns>List of dependent characteristic Ids.</returns>
  Friend Function GetDepCharList(ByVal aCharId As String, ByVal aUsage As UsageType) As IEnumerable(Of String)
    aCharId = MyGlobals.NormalizeID(aCharId)
    ' Both ids are normalized before the case-sensitive comparison; ToList takes a copy, so a
    ' later Load does not change a returned list.
    Return (From aData In m_Data Where (String.Compare(aData.CharId, aCharId, StringComparison.InvariantCulture) = 0) AndAlso (aData.Usage(aUsage) = True) Select aData.DepCharId).ToList()
  End Function

#End Region 'Public Methods

  
#Region "Public Properties"

  ''' <summary>
  ''' Return all dependent characteristics.
  ''' </summary>
  ''' <value>The data as a read only list of CDepCharDefinition.</value>
  Friend ReadOnly Property DepChars() As IEnumerable(Of CDepCharDefinition)
    Get
      ' Returns the internal list itself, so a later Load changes what earlier callers hold.
      Return m_Data
    End Get
  End Property

#End Region 'Public Properties
  

#Region "Private Member"

  Private ReadOnly m_Data As New List(Of CDepCharDefinition)

#End Region 'Private Member

End Class
