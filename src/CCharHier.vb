Imports SAPConsBase
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Internal class used to access hierarchies for given characteristic.
''' </summary>
'''
''' <remarks>$Date: 2014-02-21 07:19:26 +0100 (pia, 21 II 2014) $ $Revision: 6815 $</remarks>
Friend Class CCharHier
  Inherits CCharBase
  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date: 2014-02-21 07:19:26 +0100 (pia, 21 II 2014) $ $Revision: 6815 $</remarks>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Population class object by data from DB.
  ''' </summary>
  ''' <param name="aParent">Accessor to methods of main SAPAccess class.</param>
  ''' <param name="aDB">Opened database with accessible structures and stored data.</param>
  ''' <param name="aAspectId">Aspect identifier.</param>
  ''' <param name="aCharId">Characteristic identifier.</param>
  ''' <param name="aBindingArray">Current binding values of characteristic(s).</param>
  '''
  ''' <exception cref="NullReferenceException">aDB DB is not available.</exception>
  '''
  ''' <remarks>$Date: 2014-02-21 07:19:26 +0100 (pia, 21 II 2014) $ $Revision: 6815 $</remarks>
  Friend Sub Load(aParent As GAXL, aDB As Database, aAspectId As String, aCharId As String, aBindingArray As IEnumerable(Of CCharIdValueId))
    If aDB Is Nothing Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim aQueryDef As QueryDef = Nothing
    Dim aRS As Recordset = Nothing

    Try
      ' Cleared first, so a failed test leaves no previous hierarchies behind.
      m_Data.Clear()

      'tests
      aCharId = NormalizeID(aCharId)
      aParent.IsValidAspect(aAspectId)
      aParent.IsValidCharacteristic(aCharId)
      ' Bindings are checked for hierarchy use before any query is opened.
      aParent.IsValidBinding(aBindingArray, aCharId, UsageType.Hierarchy)

      'open DAO querydef with sql statement (if exists)
      aQueryDef = OpenQuery("GAXL_CHAR_HIER_" + aCharId, aDB)

      ' No hierarchy query for this characteristic gives an empty list, not an error.
      If aQueryDef IsNot Nothing Then
        'fill paramaters of query with input values (including attributes)
        aParent.BindDependents(aQueryDef, aBindingArray)

        'open DAO recordset (result) by DAO querydef
        aRS = aQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenSnapshot, 0, RecordsetOptionEnum.dbReadOnly)

        ' Guards MoveLast, which fails on an empty recordset.
        If Not aRS.EOF Then
          'take result of query (primary key from table)
          aRS.MoveLast(0)
          aRS.MoveFirst()

          Dim aHierId As String
          Dim aText As String

          ' Check for the missing CHAR_ID column as necessary. Older queries include the char_ID column in the output, newer ones leave it out.
          Dim bHasCharIdColumn As Boolean = False
          For Each curField As Field In aRS.Fields
            ' The column name is matched case-insensitively; when it is absent, the requested
            ' characteristic ID is used for every row.
            If String.Compare(curField.Name, "CHAR_ID", StringComparison.InvariantCultureIgnoreCase) = 0 Then
              bHasCharIdColumn = True
              Exit For
            End If
          Next

          Do While Not aRS.EOF
            If bHasCharIdColumn Then
              ' Each row supplies its own length for normalizing the hierarchy ID.
              aHierId = NormalizeOutput(aParent, GetString(aRS.Fields("hier_id")), GetString(aRS.Fields("char_id")), GetInt32(aRS.Fields("length")))
            Else
              aHierId = NormalizeOutput(aParent, GetString(aRS.Fields("hier_id")), aCharId, GetInt32(aRS.Fields("length")))
            End If

            aText = NormalizeText(GetString(aRS.Fields("descr")))

            m_Data.Add(New CValue(aHierId, aText))

            aRS.MoveNext()
          Loop
        End If
      End If

    Catch ex As CSAPConsAccessException
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharHier.Load: ", ex)
      End If

      ' Errors of this library become an ApplicationException carrying the text from
      ' ProcessError.
      Throw New ApplicationException(aParent.ProcessError(ex))
    Catch ex As Exception
      m_Data.Clear()

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharHier.Load: ", ex)
      End If

      Throw
    Finally
      If aRS IsNot Nothing Then
        aRS.Close()
      End If

      If aQueryDef IsNot Nothing Then
        aQueryDef.Close()
      End If
    End Try
  End Sub
End Class
