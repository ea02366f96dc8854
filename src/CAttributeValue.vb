Imports SAPConsBase
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Internal class used to save selected attribute for given characteristic value.
''' </summary>
'''
''' <remarks>$Date$ $Revision$</remarks>
Friend Class CAttributeValue
  ''' <summary>
  ''' Stores (returns) value of attributes assigned to charasteristic.
  ''' </summary>
  ''' 
  ''' <remarks>$Date$ $Revision$ $Author$</remarks>
  Private m_Value As String

  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$ $Author$</remarks>
  Public Sub New()
    MyBase.New()
    m_Value = String.Empty
  End Sub

#Region "class properties"

  ''' <summary>
  ''' Accessor to local data.
  ''' </summary>
  ''' 
  ''' <value>
  ''' System.String
  ''' </value>
  ''' 
  ''' <remarks>$Date$ $Revision$ $Author$</remarks>
  Public ReadOnly Property Result() As String
    Get
      Return m_Value
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Set value of attribute for given characteristic.
  ''' </summary>
  ''' <param name="aParent">Accessor to methods of main SAPAccess class.</param>
  ''' <param name="aDB">Opened database with accessible structures and stored data.</param>
  ''' <param name="aAspectId">Aspect identifier.</param>
  ''' <param name="aCharId">Characteristic identifier.</param>
  ''' <param name="aAttribId">Attribute identifier.</param>
  ''' <param name="aCharValue">Characteristic value identifier.</param>
  ''' <param name="aBindingArray">Current binding values of characteristic(s).</param>
  '''
  ''' <exception cref="NullReferenceException">aDB DB is not available.</exception>
  '''
  ''' <remarks>$Date$ $Revision$ $Author$</remarks>
  Friend Sub Load(aParent As GAXL, aDB As Database, aAspectId As String, aCharId As String, aAttribId As String, aCharValue As String, aBindingArray As IEnumerable(Of CCharIdValueId))
    If aDB Is Nothing Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim aQueryDef As QueryDef = Nothing
    Dim aRS As Recordset = Nothing

    'initialization
    m_Value = String.Empty

    Try
      aCharId = NormalizeID(aCharId)
      aAttribId = NormalizeID(aAttribId)
      ' The characteristic ID is normalized first because the value normalization and the tests
      ' below use it; aAspectId is passed on as given.
      aCharValue = NormalizeInput(aParent, aCharValue, aCharId)

      'tests
      aParent.IsValidAspect(aAspectId)
      aParent.IsValidCharacteristic(aCharId)
      aParent.IsValidBinding(aBindingArray, aCharId, UsageType.AllSelections)
      aParent.IsValidAttribute(aCharId, aAttribId)
      aParent.IsValidValue(aCharId, aCharValue, aBindingArray)

      ' The attribute ID is cut at the first space after its first character, e.g. "GRP DESC"
      ' gives "GRP"; an empty ID makes IndexOf throw.
      Dim indexChar As Integer = aAttribId.IndexOf(" ", 1, StringComparison.InvariantCulture)
      If indexChar <> -1 Then
        aAttribId = aAttribId.Substring(0, indexChar)
      End If

      ' E.g. characteristic ACCT and attribute GRP give GAXL_ATTR_VAL_ACCT_GRP.
      Dim aQueryName As String = "GAXL_ATTR_VAL_" + aCharId + "_" + aAttribId

      'open DAO querydef with sql statement (if exists)
      aQueryDef = OpenQuery(aQueryName, aDB)

      ' No query under that name means an empty value, not an error.
      If aQueryDef Is Nothing Then
        m_Value = String.Empty
      Else
        'fill paramaters of query with input values (including attributes)
        aParent.BindDependents(aQueryDef, aBindingArray)
        ' The query must declare a parameter named P plus the characteristic ID, e.g. PACCT.
        aQueryDef.Parameters("P" + aCharId).Value = aCharValue

        'open DAO recordset (result) by DAO querydef
        aRS = aQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenSnapshot, 0, RecordsetOptionEnum.dbReadOnly)

        ' No row means the value has no attribute; this error is turned into an
        ' ApplicationException by the handler below.
        If aRS.EOF Then
          'value of attribute could not be found
          Dim aNewError As New CSAPConsAccessException()
          aNewError.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_ATTRIB
          aNewError.Parameter = aAttribId

          Throw aNewError
        Else
          'take result of query (primary key from table)
          If aRS.Fields.Count > 1 Then
            ' Only the first character of AlphaExit counts; an empty or null one means no exit.
            m_Value = NormalizeOutExit(aParent, GetString(aRS.Fields("Value")), GetString(aRS.Fields("AlphaExit")).FirstOrDefault())
          Else
            m_Value = NormalizeText(GetString(aRS.Fields("Value")))
          End If
        End If
      End If

    Catch ex As CSAPConsAccessException
      m_Value = String.Empty

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CAttributeValue.Load: ", ex)
      End If

      ' Errors of this library become an ApplicationException carrying the text from
      ' ProcessError; all others are rethrown as they are.
      Throw New ApplicationException(aParent.ProcessError(ex))
    Catch ex As Exception
      m_Value = String.Empty

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CAttributeValue.Load: ", ex)
      End If

      Throw
    Finally
      If aRS IsNot Nothing Then
        aRS.Close()
      End If

      If aQueryDef IsNot Nothing Then
        ' Closed after the recordset that was opened from it.
        aQueryDef.Close()
      End If
    End Try
  End Sub
End Class
