Imports Microsoft.Office.Interop.Access.Dao
Imports SAPConsBase

''' <summary>
''' Internal class used to access aspect itself.
''' </summary>
'''
''' <remarks>$Date$ $Revision$</remarks>
Friend Class CAspects
  ''' <summary>
  ''' Local storage for readed data.
  ''' </summary>
  '''
  ''' <remarks>$Author$</remarks>
  Private ReadOnly m_Aspect As CAspectInstance

#Region "class properties"

  ''' <summary>
  ''' Accessor to Aspect ID.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Friend ReadOnly Property AspectId() As String
    Get
      ' Empty after a failed Load.
      Return m_Aspect.AspectID
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Public Sub New()
    MyBase.New()
    m_Aspect = New CAspectInstance()
  End Sub

  ''' <summary>
  ''' Population class object by data from DB.
  ''' </summary>
  ''' <param name="aDB">Opened database with accessible structures and stored data.</param>
  '''
  ''' <exception cref="NullReferenceException">aDB DB is not available.</exception>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Friend Sub Load(aDB As Database)
    If aDB Is Nothing Then
      ' Null database is reported as NullReferenceException, not ArgumentNullException.
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim aRS As Recordset = Nothing

    Try
      'open DAO recordset with tabs and columns of table
      aRS = aDB.OpenRecordset("GAXL_ASPECTS", RecordsetTypeEnum.dbOpenTable, 0, RecordsetOptionEnum.dbReadOnly)

      'fill aspect data into table fields
      m_Aspect.AspectID = NormalizeID(GetString(aRS.Fields("aspect_id")))
      m_Aspect.AspectDescription = GetString(aRS.Fields("descr"))
      ' These flags are never read from the database; every loaded aspect gets the same fixed
      ' values.
      m_Aspect.NoSets = False
      m_Aspect.NoHierarchies = False
      m_Aspect.NoAttributes = False
      m_Aspect.NoPost = False
      m_Aspect.NoValidate = False
      m_Aspect.NoPivot = False
      m_Aspect.NoSignHandling = False
      m_Aspect.HasMassInterface = False
      m_Aspect.UpdateModes = UpdateModeType.ReadFromDb

    Catch ex As Exception
      ' Reset so AspectId reads empty after a failed Load.
      m_Aspect.AspectID = String.Empty
      m_Aspect.AspectDescription = String.Empty

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CAspects.Load: ", ex)
      End If

      Throw New CSAPConsAccessException("Error while working with database.", ex)
    Finally
      If aRS IsNot Nothing Then
        aRS.Close()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Access to local data.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision:</remarks>
  Public ReadOnly Property AspectInstance() As CAspectInstance
    Get
      ' Callers get a Clone result, not m_Aspect itself.
      Return DirectCast(m_Aspect.Clone(), CAspectInstance)
    End Get
  End Property

  Public ReadOnly Property AspectInstance(aAspectID As String) As CAspectInstance
    Get
      ' Only one aspect is held; any other ID, compared case-sensitively, throws.
      If String.Compare(m_Aspect.AspectID, aAspectID, StringComparison.InvariantCulture) = 0 Then
        'return the result
        Return DirectCast(m_Aspect.Clone(), CAspectInstance)
      Else
        Throw New ApplicationException("Aspect with ID '" + aAspectID + "' does not exist.")
      End If
    End Get
  End Property
End Class
