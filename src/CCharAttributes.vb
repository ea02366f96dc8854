Imports Microsoft.Office.Interop.Access.Dao
Imports SAPConsBase

''' <summary>
''' Internal class used to access attributes of characteristic.
''' </summary>
'''
''' <remarks>$Date: 2007-12-12 09:32:40 +0100 (st, 12 XII 2007) $ $Revision: 5647 $</remarks>
Friend Class CCharAttributes
  Inherits CCharBase
  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date: 2007-12-12 09:32:40 +0100 (st, 12 XII 2007) $ $Revision: 5647 $ $Author$</remarks>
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
  '''
  ''' <exception cref="NullReferenceException">aDB DB is not available.</exception>
  '''
  ''' <remarks>$Date: 2008-12-04 08:44:16 +0100 (čt, 04 XII 2008) $ $Revision: 6357 $ $Author$</remarks>
  Friend Sub Load(aParent As GAXL, aDB As Database, aAspectId As String, aCharId As String)
    If aDB Is Nothing Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim aQueryDef As QueryDef = Nothing
    Dim aRS As Recordset = Nothing

    Try
      ' Cleared inside the Try, so even a failed test leaves no previous attributes behind.
      m_Data.Clear()

      'tests
      aParent.IsValidAspect(aAspectId)
      aCharId = NormalizeID(aCharId)
      aParent.IsValidCharacteristic(aCharId)

      'open DAO querydef with sql statement
      'its exception if querydef does not exist or is serious error
      aQueryDef = OpenQuery("GAXL_CHAR_ATTRIBUTES", aDB)

      'open DAO recordset (result) by DAO querydef
      aRS = aQueryDef.OpenRecordset()
      ' MoveFirst on an empty result raises a DAO error, which reaches the general handler and
      ' is rethrown.
      aRS.MoveFirst()

      Dim aAttrId As String
      Dim aText As String

      'take result of query (primary key from table)
      Do Until aRS.EOF
        ' The query returns attributes of every characteristic, so rows are filtered here; the
        ' raw char_id must equal the normalized ID exactly, and hidden attributes are skipped.
        If (String.Compare(GetString(aRS.Fields("char_id")), aCharId, StringComparison.InvariantCulture) = 0) AndAlso (GetBoolean(aRS.Fields("visible"))) Then
          aAttrId = NormalizeID(GetString(aRS.Fields("attrib_id")))
          aText = NormalizeText(GetString(aRS.Fields("descr")))

          m_Data.Add(New CValue(aAttrId, aText))
        End If

        aRS.MoveNext()
      Loop

    Catch ex As CSAPConsAccessException
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharAttributes.Load: ", ex)
      End If

      ' Errors of this library become an ApplicationException carrying the text from
      ' ProcessError.
      Throw New ApplicationException(aParent.ProcessError(ex))
    Catch ex As Exception
      m_Data.Clear()

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharAttributes.Load: ", ex)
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
